/*
 * Looks up rows in tblCountries by country code and returns either the stored code, to confirm it
 * exists, or its display name. Both methods return an empty string when the code is empty or not
 * found. Both open the passed connection only if it is not already open, and close it afterwards
 * only in that case, so a caller's open connection and transaction stay in use.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration
{
    internal class Countries
    {
        /// <summary>
        /// Returns the code as stored when a row matches, so an empty result means not found;
        /// connection and transaction are passed by ref but never reassigned here.
        /// </summary>
        public static string CheckIfCountryCodeExists(string code, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string retVal = string.Empty;
            bool connectionOpenedLocally = true;
            try
            {
                // An empty code returns before any connection work, and the matching Length check
                // in finally skips the close step for that case.
                if (code.Length == 0)
                    return retVal;
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    connectionOpenedLocally = false;

                SqlCommand sqlCmd = new SqlCommand("select strCountryCode from tblCountries where strCountryCode = @strCountryCode", connection);
                sqlCmd.Parameters.AddWithValue("@strCountryCode", code);
                // Enlisting the command is needed when the connection has a pending transaction,
                // since SqlClient rejects commands on such a connection without it.
                if (transaction != null)
                    sqlCmd.Transaction = transaction;

                object scalar = sqlCmd.ExecuteScalar();
                // ExecuteScalar yields null when no row matches; a NULL column value comes back as
                // DBNull, which Convert.ToString turns into an empty string.
                if (scalar != null)
                    retVal = Convert.ToString(scalar);
            }
            catch (Exception ex)
            {
                retVal = string.Empty;
                throw ex;
            }
            finally
            {
                if (code.Length > 0)
                {
                    if (connectionOpenedLocally)
                        if (connection.State != ConnectionState.Closed)
                            connection.Close();
                }
            }
            return retVal;
        }

        public static string GetCountryName(string code, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string retVal = string.Empty;
            bool connectionOpenedLocally = true;
            try
            {
                if (code.Length == 0)
                    return retVal;
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    connectionOpenedLocally = false;

                SqlCommand sqlCmd = new SqlCommand("select strDisplayName from tblCountries where strCountryCode = @strCountryCode", connection);
                sqlCmd.Parameters.AddWithValue("@strCountryCode", code);
                if (transaction != null)
                    sqlCmd.Transaction = transaction;

                object scalar = sqlCmd.ExecuteScalar();
                if (scalar != null)
                    retVal = Convert.ToString(scalar);
            }
            catch (Exception ex)
            {
                retVal = string.Empty;
                throw ex;
            }
            finally
            {
                if (code.Length > 0)
                {
                    if (connectionOpenedLocally)
                        if (connection.State != ConnectionState.Closed)
                            connection.Close();
                }
            }
            return retVal;
        }
    }
}
