/*
 * Reads general-ledger journal data and related tax and security settings from SQL Server through
 * static methods, each running its own parameterized query. Each query method follows the same
 * connection rule: it opens the caller's connection only if it is not already open, and enlists
 * the caller's transaction when one is passed. In finally it closes the connection only if it
 * opened it, so a caller holding an open connection across several calls keeps it open. GetDetails
 * builds a full JournalEntry from a header row and its lines, calling Accounts.GetDetails for each
 * line. The other methods return a single value, flag, number or list.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Linq;
using NorreLio.Classes;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;

namespace NorreLio.Integration.GL
{
    internal class JournalEntries
    {

        #region "Public Methods"

        /// <summary>
        /// Returns the journal entry for documentNumber, or null when no header row matches. Header
        /// and line columns are read by ordinal position, and the positions depend on
        /// Common.DatabaseVersion: below 1220 the older layout applies, and from 1220 on the newer
        /// one. Any change to these tables must therefore update both sets of indexes.
        /// </summary>
        public static JournalEntry GetDetails(string documentNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
          
            JournalEntry value = new JournalEntry();
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    connection.Open();
         }
                else {
                    // The caller already had the connection open, so the finally block must leave
                    // it open for them.
                    close=false;
         }
        
                SqlCommand cmd = new SqlCommand("select * from tblJournalEntryDoc where strJEDocID = @strJEDocID", connection);
                cmd.Parameters.AddWithValue("@strJEDocID", documentNumber);

                if (transaction != null) {
                    cmd.Transaction = transaction;
         }

                using (SqlDataReader dr = cmd.ExecuteReader()) {

                    // Exists mirrors whether any header row matched. Only the first row is read,
                    // because the query selects by document ID.
                    value.Exists = dr.HasRows;
                    if (dr.HasRows) {
                        dr.Read();
                        value.DocumentNumber = Convert.ToString(dr[0]);
                        value.JournalID = Convert.ToInt64(dr[1]);
                        value.DocumentDate = Convert.ToDateTime(dr[3]);
                        value.UserName = Convert.ToString(dr[4]);
                        value.Comment = Convert.ToString(dr[5]);
                        // In the older layout the totals and the three tax flags sit at columns 6
                        // to 10, with currency and rate at 11 and 12. The newer layout has no
                        // totals or flags here and puts currency and rate at 6 and 7. On newer
                        // databases, TotalDebits, TotalCredits and the flags therefore keep their
                        // JournalEntry defaults.
                        if (Common.DatabaseVersion < 1220) {
                            value.TotalDebits = Convert.ToDecimal(dr[6]);
                            value.TotalCredits = Convert.ToDecimal(dr[7]);
                            value.ReportTaxes = Convert.ToBoolean(dr[8]);
                            value.SalesTaxes = Convert.ToBoolean(dr[9]);
                            value.PurchasesTaxes = Convert.ToBoolean(dr[10]);
                            // Currency code and exchange rate are read only for the ENT and PRE
                            // editions; other editions leave them at their defaults.
                            if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE) {
                                value.CurrencyCode = Convert.ToString(dr[11]);
                                value.ExchangeRate = Convert.ToDecimal(dr[12]);                                
                            }
                        }
                        else {
                            if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE) {
                                value.CurrencyCode = Convert.ToString(dr[6]);
                                value.ExchangeRate = Convert.ToDecimal(dr[7]);
                            }
                        }
                        dr.Close();
                    }
                }

                // Lines are loaded only when the header exists; otherwise the method returns null
                // rather than an empty entry.
                if (value.Exists) {
                    //  Get the lines
                    SqlCommand cmd1 = new SqlCommand("select * from tblJournalEntryDocDT where strJEDocID = @strJEDocID", connection);
                    cmd1.Parameters.AddWithValue("@strJEDocID", documentNumber);

                    if (transaction != null) {
                        cmd1.Transaction = transaction;
                    }

                    // The lines are buffered into a DataTable after the header reader is disposed.
                    // As a result, no data reader is open on the connection while each line calls
                    // Accounts.GetDetails with the same connection and transaction.
                    DataTable dtLines = new DataTable("JournalLines");
                    SqlDataAdapter da = new SqlDataAdapter(cmd1);
             da.Fill(dtLines);
                    da.Dispose();
         

                    JournalEntryLine totalLines = null;
                    foreach (DataRow dr in dtLines.Rows) {
                        totalLines = new JournalEntryLine();
                        // Line columns also depend on the version. Older rows hold account,
                        // description, debit, credit and comment at 1 to 5, and department, line
                        // number and reference at 6 to 8. Newer rows put line number at 1, account
                        // at 3, description at 5, reference at 6, comment at 7, debit at 9, credit
                        // at 10 and department at 12.
                        if (Common.DatabaseVersion < 1220) {
                            totalLines.Account = Accounts.GetDetails(dr[1].ToString(), ref connection, ref transaction);
                            // The description stored on the line replaces the one loaded with the
                            // account, so the entry shows the text saved for that line.
                            totalLines.Account.Description = Convert.ToString(dr[2]);
                            totalLines.Debit = Convert.ToDecimal(dr[3]);
           totalLines.Credit = Convert.ToDecimal(dr[4]);
                            totalLines.LineComment = Convert.ToString(dr[5]);
                            if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE) {
                                // Department may be NULL in the table. In that case the line keeps
                                // its default Department instead of failing in Convert.ToInt32 on
                                // DBNull.
                                if (!dr.IsNull(6)) {
                                    totalLines.Department = Convert.ToInt32(dr[6]);
                                }
                                totalLines.LineNumber = Convert.ToInt32(dr[7]);
                                totalLines.Reference = Convert.ToString(dr[8]);
                            }
                        }
                        else {
                            totalLines.Account = Accounts.GetDetails(dr[3].ToString(), ref connection, ref transaction);
                            totalLines.Account.Description = Convert.ToString(dr[5]);
                            totalLines.Debit = Convert.ToDecimal(dr[9]);
                            totalLines.Credit = Convert.ToDecimal(dr[10]);
                            totalLines.LineComment = Convert.ToString(dr[7]);
                            if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE) {
                                if (!dr.IsNull(12)) {
                                    totalLines.Department = Convert.ToInt32(dr[12]);
                                }
                                totalLines.LineNumber = Convert.ToInt32(dr[1]);
                                totalLines.Reference = Convert.ToString(dr[6]);
                            }
                        }
              
                        // Lines are appended in the order the adapter returned the rows; the query
                        // has no ORDER BY.
                        value.Lines.Add(totalLines);
                    }
                    }
                else {
                    value = null;
         }
     }
                catch (Exception ex) {
                value = null;
                throw ex;
     }
            finally {
                // Closes only a connection this call opened; one that was already open when passed
                // in stays open.
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }
            return value;
        }

        /// <summary>
        /// Returns strTaxName from tblCustomerEx for the given customer name, taking the first row
        /// if several match. With no match the result stays string.Empty. A NULL strTaxName also
        /// yields an empty string, because Convert.ToString turns DBNull into String.Empty.
        /// </summary>
        public static string GetCustomerExExemptions(string CustName, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string taxName = string.Empty;
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    connection.Open();
                }
                else {
                    close = false;
                }

                SqlCommand cmd = new SqlCommand("SELECT strTaxName FROM tblCustomerEx WHERE strCustName = @SQCustName", connection);
                cmd.Parameters.AddWithValue("@SQCustName", CustName);

                if (transaction != null) {
                    cmd.Transaction = transaction;
         }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    if (dr.HasRows) {
                        dr.Read();
                        taxName = Convert.ToString(dr[0]);
                        dr.Close();
                    }
                }
         }
            catch (Exception ex) {
                throw ex;
         }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

            return taxName;
        }

        /// <summary>
        /// Performs the same lookup as GetCustomerExExemptions, but against tblVendorEx by vendor
        /// name; no match gives string.Empty.
        /// </summary>
        public static string GetVendorExExemptions(string VendName, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string taxName = string.Empty;
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    connection.Open();
                }
                else {
                    close = false;
                }

                SqlCommand cmd = new SqlCommand("SELECT strTaxName FROM tblVendorEx WHERE strVendName = @SQVendName", connection);
                cmd.Parameters.AddWithValue("@SQVendName", VendName);

                if (transaction != null) {
                    cmd.Transaction = transaction;
         }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    if (dr.HasRows) {
                        dr.Read();
                        taxName = Convert.ToString(dr[0]);
                        dr.Close();
                    }
                }
         }
            catch (Exception ex) {
                throw ex;
         }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

            return taxName;
        }

        /// <summary>
        /// Finds the tax definition tied to a GL account and tags it with the module it came from.
        /// The account searched is GLNumber when the line's own account class is TaxAccounts, and
        /// ContraGLNumber otherwise.
        /// </summary>
        public static TaxDef GetTaxForGL(int LineAccountClass, string GLNumber, string ContraGLNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            TaxDef ltax = new TaxDef();
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    connection.Open();
         }
                else {
                    close = false;
         }


                // The first branch matches definitions whose purchase account is the searched
                // account and tags the row with the AP module value. The second branch matches the
                // sales account and tags it with AR. Each branch yields at most one row, and only
                // the first row the union returns is read below.
                SqlCommand cmd = new SqlCommand("SELECT TOP 1 strTaxName, @SQModuleAP AS Module FROM tblTaxDef WHERE intPurchAcct = @SQGLContrAccount " +
                                                "UNION ALL " +
                            "SELECT TOP 1 strTaxName, @SQModuleAR AS Module FROM tblTaxDef WHERE intSalesAcct = @SQGLContrAccount", connection);

                if (LineAccountClass == (int)mEnums.PL_AccountClass.TaxAccounts) {
                    cmd.Parameters.AddWithValue("@SQGLContrAccount", GLNumber);
                }
                else {
                    cmd.Parameters.AddWithValue("@SQGLContrAccount", ContraGLNumber);
                }

                // The module values are passed as enum parameters and read back with
                // Convert.ToInt32, so TaxModule holds the enum's integer value.
                cmd.Parameters.AddWithValue("@SQModuleAP", mEnums.PL_JournalEntryModules.AP);
                cmd.Parameters.AddWithValue("@SQModuleAR", mEnums.PL_JournalEntryModules.AR);

                if (transaction != null) {
                    cmd.Transaction = transaction;
                }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    // With no match, the freshly constructed TaxDef is returned with its default
                    // fields, so callers get an object rather than null.
                    if (dr.HasRows) {
                        dr.Read();
                        ltax.TaxName = Convert.ToString(dr[0]);
                        ltax.TaxModule = Convert.ToInt32(dr[1]);
                        dr.Close();
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

            return ltax;
        }
        
        /// <summary>
        /// Lists active tax codes (intStatus = 0) linked to taxName whose intAllowedJournals is 2
        /// or 0. The AR variant uses 1 or 0, so codes with 0 appear in both lists. The bitIncluded
        /// = 1 filter applies only when neither the line account nor its contra account is of class
        /// TaxAccounts. When either one is a tax account, linked codes are listed whatever their
        /// bitIncluded value.
        /// </summary>
        public static List<LineTaxCodes> GetGLTaxCodeListForAP(string taxName, int LineAccountClass, int LineAccountClassContra, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<LineTaxCodes> lItems = new List<LineTaxCodes>();
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    close = true;
                    connection.Open();
        }
                else {
                    close = false;
                }

                SqlCommand cmd;
                if (LineAccountClassContra == (int)mEnums.PL_AccountClass.TaxAccounts || LineAccountClass == (int)mEnums.PL_AccountClass.TaxAccounts) {

                    cmd = new SqlCommand("SELECT tblTaxCodes.strTaxCode, tblTaxCodes.strDescription " +
                                     "FROM tblTaxCodeExt INNER JOIN tblTaxCodes ON tblTaxCodeExt.strTaxCode = tblTaxCodes.strTaxCode " +
                                     "WHERE ((tblTaxCodes.intAllowedJournals = 2) OR (tblTaxCodes.intAllowedJournals = 0)) AND (tblTaxCodeExt.strTaxName = @SQTaxDef) AND " +
            "(tblTaxCodeExt.intStatus = 0)", connection);

                }
                else {

                    cmd = new SqlCommand("SELECT tblTaxCodes.strTaxCode, tblTaxCodes.strDescription " +
                                     "FROM tblTaxCodeExt INNER JOIN tblTaxCodes ON tblTaxCodeExt.strTaxCode = tblTaxCodes.strTaxCode " +
                                     "WHERE ((tblTaxCodes.intAllowedJournals = 2) OR (tblTaxCodes.intAllowedJournals = 0)) AND (tblTaxCodeExt.strTaxName = @SQTaxDef) AND " +
                                     "(tblTaxCodeExt.intStatus = 0) AND (tblTaxCodeExt.bitIncluded) = 1", connection);

                }

                cmd.Parameters.AddWithValue("@SQTaxDef", taxName);

                if (transaction != null) {
                    cmd.Transaction = transaction;
                }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    // Each matching row becomes one LineTaxCodes; no match gives an empty list,
                    // not null.
                    while (dr.Read()) {
                        LineTaxCodes tax = new LineTaxCodes();
                        tax.Code = Convert.ToString(dr[0]);
                        tax.Description = Convert.ToString(dr[1]);
                        lItems.Add(tax);
                    }
                    dr.Close();
                }
            }
            catch (Exception ex) {
                lItems = new List<LineTaxCodes>();
                throw ex;
            }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

            return lItems;
        }

        /// <summary>
        /// Mirrors GetGLTaxCodeListForAP, with intAllowedJournals 1 or 0 in place of 2 or 0. The
        /// connection handling, the bitIncluded rule and the empty-list result are the same.
        /// </summary>
        public static List<LineTaxCodes> GetGLTaxCodeListForAR(string taxName, int LineAccountClass, int LineAccountClassContra, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<LineTaxCodes> lItems = new List<LineTaxCodes>();
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    close = true;
                    connection.Open();
                }
                else {
                    close = false;
                }
         
                SqlCommand cmd;
                if (LineAccountClassContra == (int)mEnums.PL_AccountClass.TaxAccounts || LineAccountClass == (int)mEnums.PL_AccountClass.TaxAccounts) {

                    cmd = new SqlCommand("SELECT tblTaxCodes.strTaxCode, tblTaxCodes.strDescription " +
                                     "FROM tblTaxCodeExt INNER JOIN tblTaxCodes ON tblTaxCodeExt.strTaxCode = tblTaxCodes.strTaxCode " +
                                     "WHERE ((tblTaxCodes.intAllowedJournals = 1) OR (tblTaxCodes.intAllowedJournals = 0)) AND (tblTaxCodeExt.strTaxName = @SQTaxDef) AND " +
                                     "(tblTaxCodeExt.intStatus = 0)", connection);
                } else {

                    cmd = new SqlCommand("SELECT tblTaxCodes.strTaxCode, tblTaxCodes.strDescription " +
                                     "FROM tblTaxCodeExt INNER JOIN tblTaxCodes ON tblTaxCodeExt.strTaxCode = tblTaxCodes.strTaxCode " +
                                     "WHERE ((tblTaxCodes.intAllowedJournals = 1) OR (tblTaxCodes.intAllowedJournals = 0)) AND (tblTaxCodeExt.strTaxName = @SQTaxDef) AND " +
                                     "(tblTaxCodeExt.intStatus = 0) AND (tblTaxCodeExt.bitIncluded) = 1", connection);
                
                }

                cmd.Parameters.AddWithValue("@SQTaxDef", taxName);

                if (transaction != null) {
                    cmd.Transaction = transaction;
         }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    while (dr.Read()) {
                        LineTaxCodes tax = new LineTaxCodes();
                        tax.Code = Convert.ToString(dr[0]);
                        tax.Description = Convert.ToString(dr[1]);
                        lItems.Add(tax);
            }
                    dr.Close();
                }
            }
            catch (Exception ex) {
                lItems = new List<LineTaxCodes>();
                throw ex;
            }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

            return lItems;
        }   
     
        /// <summary>
        /// Proposes the next journal entry number as one more than the largest lngJENumber in
        /// tblLastIDs. An empty table, or one where every value is NULL, gives ISNULL(NULL, 0) + 1
        /// = 1; a largest value of 57 gives 58. Nothing is written back, so this call does not
        /// reserve the number.
        /// </summary>
        public static long GetNextJENumber(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            long jeNumber = 0;
            bool close = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    close = true;
                    connection.Open();
         }
                else {
                    close=false;
         }
        
                SqlCommand cmd = new SqlCommand("SELECT ISNULL(MAX(lngJENumber), 0) + 1 FROM tblLastIDs", connection);

                if (transaction != null) {
                    cmd.Transaction = transaction;
                }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    if (dr.HasRows) {
                        dr.Read();
                        jeNumber = Convert.ToInt64(dr[0]);
                        dr.Close();
                    }
                }
            }
            catch (Exception ex) {
                throw ex;
            }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
    }
            }

            return jeNumber;
        }

        /// <summary>
        /// Decides whether userName may use GL account glNumber in three steps. With no rows at all
        /// in tblAccountsSec, every account is open. An account with no rows of its own is open to
        /// everyone. An account with rows is open only to the users listed for it. The early
        /// returns sit inside try, so finally still closes a connection this call opened.
        /// </summary>
        public static bool GLAccountAccess(string glNumber, string userName, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            int recordCount = 0;
            bool close = true;

            try {
                if (connection.State != ConnectionState.Open) {
                    close = true;
                    connection.Open();
                }
                else {
                    close = false;
                }

                // Counts the whole security table first; a zero count means no restrictions exist
                // anywhere.
                SqlCommand cmd = new SqlCommand("SELECT COUNT(intGLNumber) FROM tblAccountsSec", connection);

                if (transaction != null) {
                    cmd.Transaction = transaction;
                }

                using (SqlDataReader dr = cmd.ExecuteReader()) {
                    if (dr.HasRows) {
                        dr.Read();
                        recordCount = Convert.ToInt32(dr[0]);
                        dr.Close();
                    }
                }

                // If no record in tblAccountsSec exist it means no security limits
                if (recordCount == 0) {
                    return true;
                }

                // If empty values are passed as parameters deny access
                if (glNumber == "" && userName == "") {
                    return false;
                }

                // Counts the users listed for this account; zero means the account has no
                // restrictions of its own.
                SqlCommand cmd1 = new SqlCommand("SELECT COUNT(strUserName) FROM tblAccountsSec WHERE intGLNumber = @SQAcctNumber", connection, transaction);
                cmd1.Parameters.AddWithValue("@SQAcctNumber", glNumber);
                recordCount = Convert.ToInt32(cmd1.ExecuteScalar());

                // If account has some users
                if (recordCount > 0) { 
                
                    // The account is restricted, so access needs a row pairing this account with
                    // this user. Example: the account has rows for two other users and none for
                    // userName, so the count is 0 and access is denied.
                    SqlCommand cmd2 = new SqlCommand("SELECT COUNT(intGLNumber) FROM tblAccountsSec WHERE intGLNumber = @SQGLNumber AND strUserName = @SQUserName", connection, transaction);                   
                    cmd2.Parameters.AddWithValue("@SQGLNumber", glNumber);
                    cmd2.Parameters.AddWithValue("@SQUserName", userName);
                    recordCount = Convert.ToInt32(cmd2.ExecuteScalar());

                    if (recordCount > 0) {
                        return true;
                    }
                    else {
                        return false;
                    }
                }
                else {
                    return true;
                }
            }   
            catch (Exception ex) {
                throw ex;
            }
            finally {
                if (close && connection.State != ConnectionState.Closed) {
                    connection.Close();
                }
            }

        }
    
        #endregion

        /// <summary>
        /// The class keeps no state and every other member is static, so this constructor has
        /// nothing to set up.
        /// </summary>
        public JournalEntries()
        {
        }

    }
}
