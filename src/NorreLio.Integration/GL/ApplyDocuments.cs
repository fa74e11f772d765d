/*
 * Looks up one open document for a customer or vendor so that it can be applied against. It
 * returns the document's date, identifier, base and foreign totals, currency and exchange rate in
 * an ApplyDocument. Both methods build the identifier the same way: the journal entry ID if
 * present, else the invoice ID, else the transaction number as text. Both total only non-reversed
 * detail lines of unsettled transactions in the given currency. The customer version matches the
 * identifier in SQL and reads the first row; the vendor version fetches every open document for
 * the vendor and picks the match in C#. Both return null for an empty name.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration.GL
{
    internal class ApplyDocuments
    {
        public static ApplyDocument GetDetailsAR(string CustName, string CurrencyCode, string ApplyDoc,
            ref SqlConnection connection, ref SqlTransaction transaction)
        {
            var tmp = new ApplyDocument();
            var openConn = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                // This check runs after the connection may have been opened. The finally block
                // still closes it in that case, so returning null here leaves the connection as it
                // was found.
                if (CustName.Length == 0)
                {
                    tmp = null;
                    return tmp;
                }
                // For example, a transaction with no journal entry ID, no invoice ID and
                // transaction number 42 is grouped under "42", so ApplyDoc must be "42" to find
                // it. The inner query also counts payment plan rows per invoice. The outer filter
                // keeps a row only if that count is zero or its strInvDepNumber is not an
                // overdue-interest line.
                var cmd = new SqlCommand(
                    "SELECT Z.strCustName, Z.strCustDesc, Z.dteJournalDate, ISNULL(Z.strInvDocID,'') AS strInvDocID, "
                    + "Z.strInvDepNumber, Z.decAmount, Z.bitIsForeign, Z.decAmountF, Z.strCurrency, Z.decExchange "
                    + "FROM (SELECT tblCustTrans.strCustName, tblCustomers.strCustDesc, tblCustTrans.dteJournalDate, "
                    + "CASE WHEN ISNULL(tblCustTrans.strJEDocID,'') = '' THEN "
                    + "CASE WHEN ISNULL(tblCustTrans.strInvDocID,'') = '' THEN CAST(tblCustTrans.lngCustTrID AS nvarchar(50)) "
                    + "ELSE tblCustTrans.strInvDocID END ELSE tblCustTrans.strJEDocID END AS strInvDocID, tblCustTrans.strInvDepNumber, "
                    + "SUM(tblCustTransDT.decAmount) AS decAmount, tblCustTrans.bitIsForeign, SUM(tblCustTransDT.decAmountF) AS decAmountF, "
                    + "tblCustTrans.strCurrency, tblCustTrans.decExchange, ISNULL((SELECT COUNT(strInvDocID) FROM tblPaymentPlan "
                    + "WHERE tblPaymentPlan.strInvDocId = tblCustTrans.strInvDocID),0) AS intPaymentPlan "
                    + "FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID "
                    + "INNER JOIN tblCustomers ON tblCustTrans.strCustName = tblCustomers.strCustName "
                    + "WHERE (tblCustTrans.strCurrency = @CurrencyCode) AND (tblCustTransDT.bitReversed = 0) AND (tblCustTrans.bitSettled = 0) "
                    + "GROUP BY tblCustTrans.strCustName, tblCustomers.strCustDesc, tblCustTrans.dteJournalDate, tblCustTrans.strInvDocID, "
                    + "CASE WHEN ISNULL(tblCustTrans.strJEDocID,'') = '' THEN "
                    + "CASE WHEN ISNULL(tblCustTrans.strInvDocID,'') = '' THEN CAST(tblCustTrans.lngCustTrID AS nvarchar(50)) "
                    + "ELSE tblCustTrans.strInvDocID END ELSE tblCustTrans.strJEDocID END, tblCustTrans.strInvDepNumber, tblCustTrans.bitIsForeign, "
                    + "tblCustTrans.strCurrency, tblCustTrans.decExchange) Z "
                    + "LEFT JOIN tblInvoiceDoc ON Z.strInvDocID = tblInvoiceDoc.strInvDocID "
                    + "WHERE (Z.intPaymentPlan = 0 OR Z.strInvDepNumber NOT LIKE ('%OVERDUE INTEREST (%')) "
                    + "AND Z.strCustName = @CustName AND z.strInvDocID = @ApplyDoc", connection);
                if (transaction != null) cmd.Transaction = transaction;
                cmd.Parameters.AddWithValue("@CurrencyCode", CurrencyCode);
                cmd.Parameters.AddWithValue("@CustName", CustName);
                cmd.Parameters.AddWithValue("@ApplyDoc", ApplyDoc);
                using (var dr = cmd.ExecuteReader())
                {
                    tmp.Exists = dr.HasRows;
                    // The grouping also splits rows by journal date, InvDepNumber, foreign flag,
                    // currency and exchange rate, so one identifier can yield several rows; only
                    // the first row returned is read.
                    if (tmp.Exists)
                    {
                        dr.Read();
                        tmp.CustName = Convert.ToString(dr[0]);
                        tmp.CustDesc = Convert.ToString(dr[1]);
                        tmp.JournalDate = Convert.ToDateTime(dr[2]);
                        tmp.InvoiceDocID = Convert.ToString(dr[3]);
                        tmp.InvDeptNumber = Convert.ToString(dr[4]);
                        // Column 5 is the summed base-currency amount and column 7 the summed
                        // foreign amount; they map to AmountorCredits and AmountForDebit.
                        tmp.AmountorCredits = Convert.ToDecimal(dr[5]);
                        tmp.IsForeign = Convert.ToBoolean(dr[6]);
                        tmp.AmountForDebit = Convert.ToDecimal(dr[7]);
                        tmp.Currency = Convert.ToString(dr[8]);
                        tmp.Exchange = Convert.ToDecimal(dr[9]);
                        dr.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                tmp = null;
                throw ex;
            }
            finally
            {
                if (openConn && connection.State != ConnectionState.Closed) connection.Close();
            }
            return tmp;
        }

        public static ApplyDocument GetDetailsAP(string CustName, string CurrencyCode, string ApplyDoc,
            ref SqlConnection connection, ref SqlTransaction transaction)
        {
            var tmp = new ApplyDocument();
            var openConn = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                // Returns null for an empty name, as the customer version does, after the
                // connection may have been opened.
                if (CustName.Length == 0)
                {
                    tmp = null;
                    return tmp;
                }
                // Unlike the customer query, this one does not filter on the identifier in SQL.
                // HAVING limits the rows to the vendor, and the WHERE clause keeps only rows whose
                // computed identifier is not empty.
                var cmd = new SqlCommand(
                    "SELECT tblVendors.strVendName, tblVendors.strVendDesc, tblVendTrans.dteJournalDate, CASE WHEN ISNULL(tblVendTrans.strJEDocID,'') = '' THEN CASE WHEN ISNULL(tblVendTrans.strInvPDocID, '') = '' THEN CAST(tblVendTrans.lngVendTrID AS nvarchar(50)) ELSE tblVendTrans.strInvPDocID END ELSE tblVendTrans.strJEDocID END AS strInvPDocID, "
                    + "tblVendTrans.strInvDepNumber, SUM(tblVendTransDT.decAmount) as Credits, tblVendTrans.bitIsForeign, "
                    + "SUM(tblVendTransDT.decAmountF) as debit, tblVendTrans.strCurrency, tblVendTrans.decExchange "
                    + "FROM tblVendTrans INNER JOIN tblVendTransDT ON tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID "
                    + "INNER JOIN tblVendors ON tblVendTrans.strVendName = tblVendors.strVendName "
                    + "LEFT JOIN tblInvoiceDocP ON tblVendTrans.strInvPDocID = tblInvoiceDocP.strInvPDocID "
                    + "WHERE(tblVendTrans.strCurrency = @CurrencyCode)  AND "
                    + "(tblVendTransDT.bitReversed = 0) AND(tblVendTrans.bitSettled = 0) AND((CASE WHEN ISNULL(tblVendTrans.strJEDocID,'')='' THEN CASE WHEN ISNULL(tblVendTrans.strInvPDocID,'')='' THEN CAST(tblVendTrans.lngVendTrID AS nvarchar(50)) ELSE tblVendTrans.strInvPDocID END ELSE tblVendTrans.strJEDocID END)<>'') "
                    + "GROUP BY tblVendors.strVendName, tblVendors.strVendDesc, tblVendTrans.dteJournalDate, CASE WHEN ISNULL(tblVendTrans.strJEDocID,'') = '' THEN CASE WHEN ISNULL(tblVendTrans.strInvPDocID, '') = '' THEN CAST(tblVendTrans.lngVendTrID AS nvarchar(50)) ELSE tblVendTrans.strInvPDocID END ELSE tblVendTrans.strJEDocID END, tblVendTrans.strInvDepNumber, "
                    + "tblVendTrans.bitIsForeign, tblVendTrans.strCurrency, tblVendTrans.decExchange HAVING(tblVendors.strVendName = @CustName)", connection);
                if (transaction != null) cmd.Transaction = transaction;
                cmd.Parameters.AddWithValue("@CurrencyCode", CurrencyCode);
                cmd.Parameters.AddWithValue("@CustName", CustName);
                cmd.Parameters.AddWithValue("@ApplyDoc", ApplyDoc);
                using (var dr = cmd.ExecuteReader())
                {
                    // Each row whose identifier equals ApplyDoc overwrites the fields, so when
                    // several rows match, the last one read wins. The comparison is an exact
                    // ordinal string match in C#, not the database collation used by the customer
                    // query.
                    while (dr.Read())
                        if (Convert.ToString(dr[3]) == ApplyDoc)
                        {
                            // Exists is set only on a match. When nothing matches, the method
                            // returns a non-null object without touching Exists, whereas the
                            // customer version sets it from HasRows.
                            tmp.Exists = true;
                            tmp.CustName = Convert.ToString(dr[0]);
                            tmp.CustDesc = Convert.ToString(dr[1]);
                            tmp.JournalDate = Convert.ToDateTime(dr[2]);
                            tmp.InvoiceDocID = Convert.ToString(dr[3]);
                            tmp.InvDeptNumber = Convert.ToString(dr[4]);
                            // Column 5 is the summed decAmount aliased Credits, and column 7 the
                            // summed decAmountF aliased debit.
                            tmp.AmountorCredits = Convert.ToDecimal(dr[5]);
                            tmp.IsForeign = Convert.ToBoolean(dr[6]);
                            tmp.AmountForDebit = Convert.ToDecimal(dr[7]);
                            tmp.Currency = Convert.ToString(dr[8]);
                            tmp.Exchange = Convert.ToDecimal(dr[9]);
                        }

                    dr.Close();
                }
            }
            catch (Exception ex)
            {
                tmp = null;
                throw ex;
            }
            finally
            {
                if (openConn && connection.State != ConnectionState.Closed) connection.Close();
            }
            return tmp;
        }
    }
}
