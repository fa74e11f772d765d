using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Microsoft.VisualBasic;

namespace NorreLio.Integration.Configuration
{
    /// <summary>
    ///     Encryption Class, to Encrypt and Decrypt Strings
    /// </summary>
    public static class Encryption
    {
        #region "Encryption/Decryption routins"

        public static string PL_EncryptKeyOwnership = "Brightledger Accounting (c) 2017 Brightledger Software - All Rights Reserved";

		/// <summary>
		///     Encrypt a String
		/// </summary>
		/// <param name="textToEncrypt">Text To Be Encrypted</param>
		/// <param name="encryptionKey">Password to Encrypt With</param>
		/// <returns>An Encrypted string, that can be decrypted by the same password.</returns>
		public static string EncryptString(string textToEncrypt, string encryptionKey)
		{
			string functionReturnValue = string.Empty;
			try
			{
				if (!string.IsNullOrEmpty(textToEncrypt))
				{
					byte[] DataToEncrypt;
					byte[] SaltBytes = {
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00
					};
					byte[] KeyBytes;
					int Length = 0;
					int Difference = 0;

					MemoryStream mStream = new MemoryStream();
					RijndaelManaged objDecrypt = null;
					string Data = StripNullCharacters(textToEncrypt);

					DataToEncrypt = Encoding.UTF8.GetBytes(Data.ToCharArray());

					//Evaluate the key
					Length = encryptionKey.Length;
					if (Length >= 32)
					{
						encryptionKey = Strings.Left(encryptionKey, 32);
					}
					else
					{
						Length = encryptionKey.Length;
						Difference = 32 - Length;
						encryptionKey += Strings.StrDup(Difference, "X");
					}
					KeyBytes = Encoding.ASCII.GetBytes(encryptionKey.ToCharArray());

					objDecrypt = new RijndaelManaged();
					objDecrypt.Mode = CipherMode.CFB;

					//Write encrypted data to memory stream
					CryptoStream cStream = new CryptoStream(mStream, objDecrypt.CreateEncryptor(KeyBytes, SaltBytes), CryptoStreamMode.Write);
					cStream.Write(DataToEncrypt, 0, DataToEncrypt.Length);
					cStream.FlushFinalBlock();


					byte[] encrptedData = mStream.ToArray();
					mStream.Close();
					cStream.Close();

					functionReturnValue = Convert.ToBase64String(encrptedData);
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return functionReturnValue;

		}

		/// <summary>
		///     Decrypt a String
		/// </summary>
		/// <param name="textToDecrypt">Text To Be Decrypted</param>
		/// <param name="decryptionKey">Password that the string was encrypted with</param>
		/// <returns>The decrypted version of the encrypted string.</returns>
		public static string DecryptString(string textToDecrypt, string decryptionKey)
		{
			
			string functionReturnValue = string.Empty;
			try
			{
				if (!string.IsNullOrEmpty(textToDecrypt))
				{
					byte[] DataToDecrypt;
					byte[] SaltBytes = {
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00,
						0x00
					};
					byte[] KeyBytes;
					int decLength = 0;
					int decDifference = 0;
					MemoryStream mStream = null;
					RijndaelManaged myDecryption = null;

					byte[] Data = Convert.FromBase64String(textToDecrypt);

					//Evaluate key
					decLength = decryptionKey.Length;
					if (decLength >= 32)
					{
						decryptionKey = Strings.Left(decryptionKey, 32);
					}
					else
					{
						decLength = decryptionKey.Length;
						decDifference = 32 - decLength;
						decryptionKey += Strings.StrDup(decDifference, "X");
					}
					KeyBytes = Encoding.ASCII.GetBytes(decryptionKey.ToCharArray());

					DataToDecrypt = new byte[Data.Length];
					mStream = new MemoryStream(Data);

					//Decrypt Data
					myDecryption = new RijndaelManaged();
					myDecryption.Mode = CipherMode.CFB;

					CryptoStream cStream = new CryptoStream(mStream, myDecryption.CreateDecryptor(KeyBytes, SaltBytes), CryptoStreamMode.Read);
					cStream.Read(DataToDecrypt, 0, DataToDecrypt.Length);

					mStream.Close();
					cStream.Close();

					functionReturnValue = StripNullCharacters(Encoding.UTF8.GetString(DataToDecrypt));
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return functionReturnValue;
		
		}

        /// <summary>
        ///     Remove trailing null characters from a string.
        /// </summary>
        /// <param name="stringWithNulls">A string with null characters.</param>
        /// <returns>Returns the string without any trailing null characters.</returns>
        private static string StripNullCharacters(string stringWithNulls)
        {
            return stringWithNulls.TrimEnd(Convert.ToChar(0));
        }

        #endregion
    }
}
