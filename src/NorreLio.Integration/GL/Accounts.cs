/*
 * Reads general ledger account data from tblAccounts, or from its last-year copy tblAccountsLY,
 * over a connection and optional transaction supplied by the caller. GetDetails loads one full
 * Account by GL number. It reads columns by position and reads the later columns only for the
 * editions and release that have them. SetAccountClassForLine chooses the current or last-year
 * table by comparing a document date with the start of the current year, then returns the account
 * class number. Both methods open the connection only if it is closed and close it afterwards only
 * in that case, so a caller holding an open connection inside a transaction keeps it open.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using static NorreLio.Classes.mEnums;

namespace NorreLio.Integration.GL
{
    internal class Accounts
    {
        /// <summary>
        /// When no row matches, it returns an Account whose Exists is false and whose other
        /// properties keep their defaults. Errors are rethrown to the caller.
        /// </summary>
        public static Account GetDetails(string glNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            var tmp = new Account(glNumber);
            var openConn = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                // The select * result is read by ordinal below, so the column order of tblAccounts
                // must match indexes 1 to 43. Column 0 is not read because the GL number is
                // already known.
                var cmd = new SqlCommand(
                    "select * from tblAccounts" +
                    " where intGLNumber = @intGLNumber",
                    connection);
                cmd.Parameters.AddWithValue("@intGLNumber", glNumber);
                if (transaction != null) cmd.Transaction = transaction;
                using (var dr = cmd.ExecuteReader())
                {
                    tmp.Exists = dr.HasRows;
                    if (tmp.Exists)
                    {
                        // Only the first row is read; any further rows with the same GL number are
                        // ignored.
                        dr.Read();
                        tmp.Description = Convert.ToString(dr[1]);
                        tmp.AccountType = (PL_AccountType)Convert.ToInt32(dr[2]);
                        tmp.GroupCode = (PL_GroupCode)Convert.ToInt32(dr[3]);
                        tmp.AccountClass = (PL_AccountClass)Convert.ToInt32(dr[4]);
                        tmp.InActive = Convert.ToBoolean(dr[5]);
                        tmp.OpenBalance = Convert.ToDecimal(dr[6]);
                        tmp.Balance = Convert.ToDecimal(dr[7]);
                        tmp.OpenBalanceLY = Convert.ToDecimal(dr[8]);
                        tmp.EndBalanceLY = Convert.ToDecimal(dr[9]);
                        tmp.IsBankAccount = Convert.ToBoolean(dr[10]);
                        tmp.Recon = Convert.ToBoolean(dr[11]);
                        tmp.Inventory = Convert.ToBoolean(dr[12]);
                        tmp.Budget = Convert.ToBoolean(dr[13]);
                        tmp.IsUsed = Convert.ToBoolean(dr[14]);
                        tmp.IsUsedLY = Convert.ToBoolean(dr[15]);
                        tmp.LinkRetainedEarning = Convert.ToBoolean(dr[16]);
                        tmp.LinkCurrentEarning = Convert.ToBoolean(dr[17]);
                        tmp.LinkAP = Convert.ToBoolean(dr[18]);
                        tmp.LinkPurchaseDisc = Convert.ToBoolean(dr[19]);
                        tmp.LinkAR = Convert.ToBoolean(dr[20]);
                        tmp.LinkSalesDisc = Convert.ToBoolean(dr[21]);
                        tmp.LinkAssemblyCost = Convert.ToBoolean(dr[22]);
                        tmp.LinkAdjWriteOff = Convert.ToBoolean(dr[23]);
                        tmp.IsLinkedAccount = Convert.ToBoolean(dr[24]);
                        tmp.DefaultBank = Convert.ToBoolean(dr[25]);
                        tmp.LinkDeposit = Convert.ToBoolean(dr[26]);
                        tmp.LinkPrepayment = Convert.ToBoolean(dr[27]);
                        tmp.Field01 = Convert.ToString(dr[28]);
                        tmp.Field02 = Convert.ToString(dr[29]);
                        tmp.Field03 = Convert.ToString(dr[30]);
                        tmp.Field04 = Convert.ToString(dr[31]);
                        tmp.Field05 = Convert.ToString(dr[32]);
                        tmp.Field06 = Convert.ToString(dr[33]);
                        // Columns 34 to 42 are read only on ENT and PRE editions, so on other
                        // editions a table with fewer columns is never indexed past 33.
                        if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
                        {
                            tmp.LinkExchangeRate = Convert.ToBoolean(dr[34]);
                            tmp.AllowCenterAllocation = Convert.ToBoolean(dr[35]);
                            tmp.ChequeNumber = Convert.ToInt32(dr[36]);
                            tmp.CurrencyCode = Convert.ToString(dr[37]);
                            tmp.OpenBalanceF = Convert.ToDecimal(dr[38]);
                            tmp.BalanceF = Convert.ToDecimal(dr[39]);
                            tmp.OpenBalanceLYF = Convert.ToDecimal(dr[40]);
                            tmp.EndBalanceLYF = Convert.ToDecimal(dr[41]);
                            tmp.LinkGRV = Convert.ToBoolean(dr[42]);
                            // This is a further gate inside the edition check. For example, an ENT
                            // database on a release other than Update_2 reads columns 34 to 42 and
                            // leaves LinkAddCost false.
                            if (Common.Release == Release.Update_2)
                            {
                                tmp.LinkAddCost = Convert.ToBoolean(dr[43]);
                            }
                        }
                        dr.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                tmp = new Account(glNumber);
                throw ex;
            }
            finally
            {
                if (openConn && connection.State != ConnectionState.Closed) connection.Close();
            }
            return tmp;
        }

        /// <summary>
        /// Returns 0 when the GL number has no row in the chosen table.
        /// </summary>
        public static int SetAccountClassForLine(DateTime DocumentDate, DateTime dteCurrentYearBegan, string GLNumber,
            ref SqlConnection connection, ref SqlTransaction transaction)
        {
            var num = 0;
            var openConn = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                SqlCommand cmd;
                // A document dated strictly before the year start reads the last-year table, so a
                // date one day before the year began looks up tblAccountsLY. A date exactly on the
                // start date or later reads the current table.
                if (DocumentDate < dteCurrentYearBegan)
                {
                    cmd = new SqlCommand("SELECT intAccClass FROM tblAccountsLY WHERE intGLNumber = @SQGLNumber",
                        connection);
                    cmd.Parameters.AddWithValue("@SQGLNumber", GLNumber);
                }
                else
                {
                    cmd = new SqlCommand("SELECT intAccClass FROM tblAccounts WHERE intGLNumber = @SQGLNumber",
                        connection);
                    cmd.Parameters.AddWithValue("@SQGLNumber", GLNumber);
                }
                if (transaction != null) cmd.Transaction = transaction;
                using (var dr = cmd.ExecuteReader())
                {
                    if (dr.HasRows)
                    {
                        dr.Read();
                        // Convert.ToInt32 throws on a DBNull intAccClass, so the column is
                        // expected to be filled for any existing row.
                        num = Convert.ToInt32(dr[0]);
                        dr.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (openConn && connection.State != ConnectionState.Closed) connection.Close();
            }
            return num;
        }
    }
}
