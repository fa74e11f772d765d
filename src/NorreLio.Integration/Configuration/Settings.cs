/*
 * Keeps a name-keyed set of Setting entries for the integration application and stores them as XML
 * under the machine-wide common application data folder. The constructor reads that file through
 * the SettingSets data set and decrypts each text field with Encryption.DecryptString, using the
 * ownership string as key. SaveSettings reverses this with EncryptString and rewrites the whole
 * file. Add, Update and Remove change only the in-memory dictionary, so their changes stay in
 * memory until SaveSettings runs.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Xml.XPath;
using System.Data;
using System.Management;
using NorreLio.Classes;

namespace NorreLio.Integration.Configuration
{
	public class Settings : BaseClass
	{

		/// <summary>
		/// This picks the file that the constructor and SaveSettings use; any value other than
		/// Integration leaves the path empty.
		/// </summary>
		public enum ObberenApplication
		{
			Integration = 0
		}

		private ObberenApplication AppSettingsFor;

		/// <summary>
		/// The dictionary is keyed by Setting.Name. SettingList returns this same dictionary, so
		/// callers who change it there bypass Add's duplicate check.
		/// </summary>
		private Dictionary<string, Setting> settingList;

		private const int previousYear = 0;
		private const int currentYear = 2013;

		public Dictionary<string, Setting> SettingList
		{
			get
			{
				return settingList;
			}
		}

		public int ActiveCount
		{
			get
			{
				int count = 0;
				foreach (Setting setting in settingList.Values)
				{
					if (setting.Active == true)
					{
						count++;
					}
				}

				return count;
			}
		}

		public int Total
		{
			get
			{
				return settingList.Count;
			}
		}

		private string ownerShip = string.Empty;
		private string folderLocation = Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Brightledger");
		private string integrationSet = string.Empty;

		public Settings(ObberenApplication application)
		{
			AppSettingsFor = application;
			settingList = new Dictionary<string, Setting>();
			// This string is the key for every field encrypted on save and decrypted on load.
			// Stored values decrypt correctly only while it stays unchanged.
			ownerShip = string.Format("Brightledger Accounting (c) {0} Brightledger Software - All Rights Reserved", currentYear);
			// The file name includes currentYear, so a different currentYear reads and writes a
			// different file.
			integrationSet = Path.Combine(folderLocation, string.Format("IntServerSet{0}.xml", currentYear));

			string settingsFile = string.Empty;

			switch (AppSettingsFor)
			{
				case ObberenApplication.Integration:
					settingsFile = integrationSet;
					break;
				default:
					settingsFile = string.Empty;
					break;
			}

			try
			{
				System.IO.FileInfo settingsFileInfo = new System.IO.FileInfo(settingsFile);
				// A missing file leaves the list empty, with no error.
				if (settingsFileInfo.Exists)
				{
					SettingSets settingSets = new SettingSets();
					settingSets.ReadXml(settingsFile, System.Data.XmlReadMode.IgnoreSchema);
					if (settingSets.Setting.Rows.Count > 0)
					{
						var sRow = default(SettingSets.SettingRow);
						Setting setting = null;

						for (int i = 0; i <= settingSets.Setting.Rows.Count - 1; i++)
						{
							sRow = (SettingSets.SettingRow)settingSets.Setting.Rows[i];
							setting = new Setting();
							if (!sRow.IsNameNull())
							{
								setting.Name = sRow.Name;
							}
							if (!sRow.IsServerNameNull())
							{
								setting.ServerName = Encryption.DecryptString(sRow.ServerName, ownerShip);
							}
							if (!sRow.IsDatabaseNameNull())
							{
								setting.DatabaseName = Encryption.DecryptString(sRow.DatabaseName, ownerShip);
							}
							if (!sRow.IsPortNumberNull())
							{
								setting.Port = sRow.PortNumber;
							}
							if (!sRow.IsUsernameNull())
							{
								setting.Username = Encryption.DecryptString(sRow.Username, ownerShip);
							}
							if (!sRow.IsPasswordNull())
							{
								setting.Password = Encryption.DecryptString(sRow.Password, ownerShip);
							}
							if (!sRow.IsObberenUserNull())
							{
								setting.ObberenUser = Encryption.DecryptString(sRow.ObberenUser, ownerShip);
							}
							if (!sRow.IsActiveNull())
							{
								setting.Active = sRow.Active;
							}
							if (!sRow.IsInstallationKeyNull())
							{
								setting.InstallationKey = Encryption.DecryptString(sRow.InstallationKey, ownerShip);
							}
							if (!sRow.IsActivationPasswordNull())
							{
								setting.ActivationPassword = Encryption.DecryptString(sRow.ActivationPassword, ownerShip);
							}
							// A duplicate name in the file makes Add throw. Like any failure in
							// this block it is swallowed, leaving only the rows read before it.
							settingList.Add(setting.Name, setting);
						}

					}
				}
			}
			catch
			{
				//Ignored
			}
		}

		public bool Exists(string name)
		{
			return settingList.ContainsKey(name);
		}

		/// <summary>
		/// Add throws InvalidUserOperationException for a name already present, rather than
		/// replacing that entry.
		/// </summary>
		public void Add(Setting setting)
		{
			if (this.Exists(setting.Name))
			{
				throw new InvalidUserOperationException("This connection name already exists.");
			}
			settingList.Add(setting.Name, setting);
		}

		/// <summary>
		/// Update replaces by name: it drops the old entry first so Add succeeds. Passing an entry
		/// under a new name keeps the old one, which needs Remove.
		/// </summary>
		public void Update(Setting setting)
		{
			if (this.Exists(setting.Name))
			{
				settingList.Remove(setting.Name);
			}

			this.Add(setting);
		}

		public void Remove(string name)
		{
			settingList.Remove(name);
		}

		public void SaveSettings()
		{

			SettingSets settingSets = new SettingSets();
			SettingSets.SettingRow settingItem;

			// Port and Active are written as plain values. The text fields go through
			// EncryptString, which returns an empty string for empty input.
			foreach (KeyValuePair<string, Setting> setting in settingList)
			{
				settingItem = (SettingSets.SettingRow)settingSets.Setting.NewSettingRow();

				settingItem.Name = setting.Value.Name;
				settingItem.ServerName = Encryption.EncryptString(setting.Value.ServerName, ownerShip);
				settingItem.DatabaseName = Encryption.EncryptString(setting.Value.DatabaseName, ownerShip);
				settingItem.PortNumber = setting.Value.Port;
				settingItem.Username = Encryption.EncryptString(setting.Value.Username, ownerShip);
				settingItem.Password = Encryption.EncryptString(setting.Value.Password, ownerShip);
				settingItem.ObberenUser = Encryption.EncryptString(setting.Value.ObberenUser, ownerShip);
				settingItem.Active = setting.Value.Active;
				settingItem.InstallationKey = Encryption.EncryptString(setting.Value.InstallationKey, ownerShip);
				settingItem.ActivationPassword = Encryption.EncryptString(setting.Value.ActivationPassword, ownerShip);

				settingSets.Setting.AddSettingRow(settingItem);
			}

			string settingsFile = string.Empty;

			switch (AppSettingsFor)
			{
				case ObberenApplication.Integration:
					settingsFile = integrationSet;
					break;
				default:
					settingsFile = string.Empty;
					break;
			}

			if (!System.IO.Directory.Exists(folderLocation))
			{
				System.IO.Directory.CreateDirectory(folderLocation);
			}

			// WriteXml overwrites the file with the current dictionary, so entries removed in
			// memory also disappear from disk.
			settingSets.WriteXml(settingsFile, XmlWriteMode.IgnoreSchema);

		}

		public Setting GetDetail(string name)
		{
			Setting setting = null;
			// TryGetValue leaves setting null when the name is absent, so callers get null rather
			// than an exception.
			settingList.TryGetValue(name, out setting);
			return setting;
		}

		/// <summary>
		/// Returns the name of the first active entry in dictionary enumeration order, or an empty
		/// string when none is active.
		/// </summary>
		public string GetFirstActiveSetting()
		{
			string connection = string.Empty;
			foreach (Setting setting in settingList.Values)
			{
				if (setting.Active)
				{
					connection = setting.Name;
					break;
				}
			}

			return connection;
		}

	}
}
