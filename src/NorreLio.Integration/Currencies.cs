/*
 * Resolves a currency code against tblCurrency and falls back to the home currency when the code
 * is empty or unknown, unless the caller asks for a blank result instead. The home currency is
 * read from the bitHome row once and then cached in the static
 * mSystemVariables.PL_HomeCurrencyCode for later calls. Each method opens the passed connection
 * only when it is not open and closes it only if it opened it.
 */
using NorreLio.Classes;
using System;
using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration
{
    internal class Currencies
    {
        /// <summary>
        /// Passes blankCurrency as false, so an empty or unknown code resolves to the home
        /// currency.
        /// </summary>
        public static string CheckIfCurrencyExists(string code, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            return CheckIfCurrencyExists(code, ref connection, ref transaction, false);
        }

        public static string CheckIfCurrencyExists(string code, ref SqlConnection connection, ref SqlTransaction transaction, bool blankCurrency)
        {
            string retVal = string.Empty;
            bool connectionOpenedLocally = true;
            try
            {
                //If no currency code , then use home currency
                if ((code.Length == 0) && (!blankCurrency))                
                    return GetHomeCurrency(ref connection, ref transaction);
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    connectionOpenedLocally = false;

                //Check if code exists, sets course, if not then set to home currency
                SqlCommand sqlCmd = new SqlCommand("select strCurrency from tblCurrency where strCurrency = @strCurrency", connection);                
                sqlCmd.Parameters.AddWithValue("@strCurrency", code);
                if(transaction != null)
                    sqlCmd.Transaction = transaction;

                object scalar = sqlCmd.ExecuteScalar();
                if (scalar != null)
                    retVal = Convert.ToString(scalar);
                else
                {
                    // For example, code "XYZ" with no matching row returns the home currency when
                    // blankCurrency is false, and an empty string when it is true.
                    if (!blankCurrency)
                        retVal = GetHomeCurrency(ref connection, ref transaction);
                    else
                        retVal = string.Empty;
                }
            }
            catch (Exception ex)
            {
                retVal = string.Empty;
                throw ex;
            }
            finally
            {
                // An empty code with blankCurrency false returned early through GetHomeCurrency,
                // which handled its own connection. Since connectionOpenedLocally is still true on
                // that path, this guard stops a caller's open connection from being closed here.
                if (code.Length > 0 || blankCurrency)
                {
                    if (connectionOpenedLocally)
                        if (connection.State != ConnectionState.Closed)
                            connection.Close();
                }
            }
            return retVal;
        }

        public static string GetHomeCurrency(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string retVal = string.Empty;
            bool connectionOpenedLocally = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    connectionOpenedLocally = false;

                // Once cached, the value is returned without a query, although a closed connection
                // is still opened and closed around it; this code never clears the cache.
                if (!string.IsNullOrEmpty(mSystemVariables.PL_HomeCurrencyCode))
                {
                    retVal = mSystemVariables.PL_HomeCurrencyCode;
                }
                else
                {
                    SqlCommand sqlCmd = new SqlCommand("select top 1 strCurrency from tblCurrency where bitHome = 1", connection);
                    if (transaction != null)
                        sqlCmd.Transaction = transaction;
                    object scalar = sqlCmd.ExecuteScalar();
                    // When no row has bitHome = 1, the result is empty and nothing is cached, so
                    // the next call queries again.
                    if (scalar != null)
                    {
                        retVal = Convert.ToString(scalar);
                        mSystemVariables.PL_HomeCurrencyCode = retVal;
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = string.Empty;
                throw ex;
            }
            finally
            {
                if (connectionOpenedLocally)
                    if (connection.State != ConnectionState.Closed)
                        connection.Close();
            }
            return retVal;
        }
    }
}
