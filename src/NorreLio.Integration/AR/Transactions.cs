/*
 * Looks up one open customer document for a receipt and copies its date, order number, outstanding
 * local and foreign amounts, transaction type and transaction id onto the receipt line. GetDetails
 * runs its queries on the caller's connection and, when one is given, the caller's transaction.
 * The query text is picked at run time: a grouped invoice query by default or, when
 * Common.DatabaseVersion exceeds 1276 and tblCoOpts.bitARReceiptsOnSalesOrder is true, a union
 * that also returns orders. The first returned row supplies the values, and that row's customer
 * name must equal customer.Number or the call throws.
 */
using System;

using System.Data;
using System.Data.SqlClient;

using NorreLio.Classes;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Has no fields, and GetDetails is static, so each call gets everything it uses through its
    /// parameters and keeps nothing between calls.
    /// </summary>
    class Transactions
    {
        /// <summary>
        /// Finds the open, unsettled document named by receiptLine.DocumentNumber. It fills the
        /// line from the first row and throws if there is no row or if the row's customer name
        /// differs from customer.Number.
        /// </summary>
        public static void GetDetails(Customer customer, ref ReceiptLine receiptLine, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Starts true and is cleared only when the connection was already open on entry, so
            // the finally block closes only a connection that this method opened itself.
            bool closeOnExit = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    closeOnExit = false;
                // 2013.07.11 Upgrade 2012.1
                // Also check that it has not yet been settled.
                string qry = "SELECT tblCustTrans.strCustName, tblCustTrans.strInvDepNumber, tblCustTrans.strInvDocID, ";
                qry += "tblCustTrans.dteJournalDate, tblCustTrans.strSoNumber, tblCustTrans.decInvAmount, tblCustTrans.decInvAmountF, ";
                qry += "sum(tblCustTransDT.decAmount), sum(tblCustTransDT.decAmountF), tblCustTrans.intTransType, ";
                qry += "tblCustTrans.decDiscAvail, tblCustTrans.decDiscAvailF, tblCustTrans.dteDiscExpires, ";
                qry += "tblCustTrans.lngCustTrID ";
                qry += "FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID ";
                // Only detail rows that are not reversed and headers that are not settled count.
                // The sums give the amount still owing, not the invoice amount.
                qry += "WHERE tblCustTrans.strInvDocID = @strInvDocID AND tblCustTransDT.bitReversed = 0 AND tblCustTrans.bitSettled = 0 ";
                // Every selected non-aggregated column appears here because SQL Server requires it
                // in GROUP BY. The SUMs then total the detail rows within each group, and
                // strCurrency is grouped on but not returned.
                qry += "GROUP BY tblCustTrans.lngCustTrID, tblCustTrans.strInvDepNumber, tblCustTrans.dteJournalDate, tblCustTrans.strInvDocID, ";
                qry += "tblCustTrans.strSoNumber, tblCustTrans.decInvAmount, tblCustTrans.decInvAmountF, tblCustTrans.intTransType, ";
                qry += "tblCustTrans.decDiscAvail, tblCustTrans.decDiscAvailF, tblCustTrans.dteDiscExpires, tblCustTrans.strCustName, tblCustTrans.strCurrency ";
                // The WHERE clause fixes strInvDocID, so when several groups match, intTransType
                // alone decides which row comes first and is read below.
                qry += "ORDER BY tblCustTrans.intTransType,tblCustTrans.strInvDocID";

                // The order-aware query applies only above this database version and only when the
                // company option is on. Otherwise the plain invoice query is used.
                if (Common.DatabaseVersion > 1276)
                {
                    // ExecuteScalar returns the first column of the first row. If tblCoOpts has no
                    // row it returns null, which Convert.ToBoolean turns into false, so the plain
                    // query is kept.
                    SqlCommand cmdQry = new SqlCommand("SELECT bitARReceiptsOnSalesOrder FROM tblCoOpts", connection);
                    // When the caller supplies a transaction, the command must be enlisted in it.
                    // SqlClient refuses to run a command without its Transaction set on a
                    // connection that has a pending local transaction.
                    if (transaction != null) cmdQry.Transaction = transaction;
                    // In the replacement text, UNION rather than UNION ALL drops identical rows
                    // across the three sources. The invoice source drops a row whose
                    // strInvDepNumber contains 'OVERDUE INTEREST (' only when tblPaymentPlan also
                    // lists its document, while the order source drops every such row. The
                    // order-document source takes decTotal as both invoice amount and amount owing
                    // and supplies 0 for the discount columns and lngCustTrID. It also skips an
                    // order already present in tblCustTrans or whose total, in the currency chosen
                    // by bitIsForeign, is zero.
                    if (Convert.ToBoolean(cmdQry.ExecuteScalar()))
                    {
                        // This query unions three sources: invoices, orders with no invoice yet,
                        // and order documents with no customer transaction. All three give the
                        // same column order, so the reader indexes below work for either query.
                        qry = " ;WITH cteInvoices AS "
                            + "( "
                            + "    SELECT Z.strInvDepNumber,Z.strInvDocID AS DocID,Z.dteJournalDate,Z.strSoNumber, "
                            + "    Z.decInvAmount,Z.decInvAmountF,Z.decAmount,Z.decAmountF,Z.intTransType,Z.decDiscAvail,Z.decDiscAvailF,Z.dteDiscExpires,Z.lngCustTrID, "
                            + "    ISNULL(tblInvoiceDoc.decVAT, 0) AS decVAT,ISNULL(tblInvoiceDoc.decVATF, 0) AS decVATF,Z.strCustName,Z.strJEDocID  "
                            + "    FROM ( "
                            + "        SELECT tblCustTrans.strInvDepNumber,tblCustTrans.strInvDocID,tblCustTrans.dteJournalDate,tblCustTrans.strSoNumber,tblCustTrans.decInvAmount, "
                            + "        tblCustTrans.decInvAmountF,SUM(tblCustTransDT.decAmount) AS decAmount,SUM(tblCustTransDT.decAmountF) AS decAmountF,tblCustTrans.intTransType, "
                            + "        tblCustTrans.decDiscAvail,tblCustTrans.decDiscAvailF,tblCustTrans.dteDiscExpires,tblCustTrans.lngCustTrID,tblCustTrans.strCustName, "
                            + "        ISNULL((SELECT COUNT(strInvDocID) FROM tblPaymentPlan WHERE tblPaymentPlan.strInvDocId = tblCustTrans.strInvDocID), 0) AS intPaymentPlan, tblCustTrans.strJEDocID "
                            + "        FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID "
                            + "        WHERE tblCustTransDT.bitReversed = 0 AND tblCustTrans.bitSettled = 0 "
                            + "        AND (tblCustTrans.strOrdDocID IS NULL OR (tblCustTrans.strInvDocID IS NOT NULL AND tblCustTrans.strOrdDocID IS NOT NULL )) "
                            + "        GROUP BY tblCustTrans.strCustName ,tblCustTrans.lngCustTrID,tblCustTrans.strInvDepNumber,tblCustTrans.dteJournalDate,tblCustTrans.strInvDocID, "
                            + "        tblCustTrans.strSoNumber,tblCustTrans.decInvAmount,tblCustTrans.decInvAmountF,tblCustTrans.intTransType,tblCustTrans.decDiscAvail, "
                            + "        tblCustTrans.decDiscAvailF,tblCustTrans.dteDiscExpires,tblCustTrans.strJEDocID "
                            + "    ) Z "
                            + "    LEFT JOIN tblInvoiceDoc ON Z.strInvDocID = tblInvoiceDoc.strInvDocID "
                            + "    WHERE Z.intPaymentPlan = 0 OR Z.strInvDepNumber NOT LIKE ('%OVERDUE INTEREST (%') "
                            + "), "
                            + " "
                            + "cteOrders AS "
                            + "( "
                            + "    SELECT Z.strInvDepNumber,Z.strOrdDocID AS DocID,Z.dteJournalDate,Z.strSoNumber,Z.decInvAmount,Z.decInvAmountF,Z.decAmount, "
                            + "    Z.decAmountF,Z.intTransType,Z.decDiscAvail,Z.decDiscAvailF,Z.dteDiscExpires,Z.lngCustTrID,ISNULL(tblOrderDoc.decVAT, 0) AS decVAT "
                            + "    ,ISNULL(tblOrderDoc.decVATF, 0) AS decVATF,Z.strCustName,Z.strJEDocID "
                            + "    FROM ( "
                            + "        SELECT tblCustTrans.strInvDepNumber,tblCustTrans.strOrdDocID, tblCustTrans.dteJournalDate,tblCustTrans.strSoNumber,"
                            + "        tblCustTrans.decInvAmount,tblCustTrans.decInvAmountF,SUM(tblCustTransDT.decAmount) AS decAmount,"
                            + "        SUM(tblCustTransDT.decAmountF) AS decAmountF,tblCustTrans.intTransType,tblCustTrans.decDiscAvail,tblCustTrans.decDiscAvailF, "
                            + "        tblCustTrans.dteDiscExpires,tblCustTrans.lngCustTrID,tblCustTrans.strCustName,tblCustTrans.strJEDocID "
                            + "        FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID "
                            + "        WHERE tblCustTransDT.bitReversed = 0 AND tblCustTrans.bitSettled = 0 AND tblCustTrans.strOrdDocID IS NOT NULL AND tblCustTrans.strInvDocID IS NULL "
                            + "        GROUP BY tblCustTrans.strCustName ,tblCustTrans.lngCustTrID,tblCustTrans.strInvDepNumber, "
                            + "        tblCustTrans.dteJournalDate,tblCustTrans.strOrdDocID,tblCustTrans.strSoNumber,tblCustTrans.decInvAmount,tblCustTrans.decInvAmountF, "
                            + "        tblCustTrans.intTransType,tblCustTrans.decDiscAvail,tblCustTrans.decDiscAvailF,tblCustTrans.dteDiscExpires,tblCustTrans.strJEDocID "
                            + "    ) Z "
                            + "    LEFT JOIN tblOrderDoc ON Z.strOrdDocID = tblOrderDoc.strOrdDocID "
                            + "    WHERE Z.strInvDepNumber NOT LIKE ('%OVERDUE INTEREST (%') "
                            + "), "  
                            + " "
                            + "cteOrdersFromOrderDoc AS "
                            + "( "
                            + "    SELECT tblOrderDoc.strReference AS strInvDepNumber,tblOrderDoc.strOrdDocID AS DocID,tblOrderDoc.dteJournalDate,"
                            + "    tblOrderDoc.strOrdDocID AS strSoNumber,tblOrderDoc.decTotal AS decInvAmount,tblOrderDoc.decTotalF AS decInvAmountF,tblOrderDoc.decTotal AS decAmount, "
                            + "    tblOrderDoc.decTotalF AS decAmountF,1 AS intTransType,0 AS decDiscAvail,0 AS decDiscAvailF, "
                            + "    0 AS dteDiscExpires,0 AS lngCustTrID,ISNULL(decVAT, 0) AS decVAT,ISNULL(decVATF, 0) AS decVATF,tblOrderDoc.strCustName,null AS strJEDocID "
                            + "    FROM tblOrderDoc WHERE intDocType = 1 AND bitCleared = 0 AND tblOrderDoc.strOrdDocID NOT IN (SELECT strOrdDocID FROM tblCustTrans WHERE strOrdDocID IS NOT NULL) AND "
                            + "    (CASE WHEN tblOrderDoc.bitIsForeign = 1 THEN tblOrderDoc.decTotalF ELSE tblOrderDoc.decTotal END <> 0) "
                            + ") "      
                            + "SELECT * FROM "
                            + "( "
                            + "    SELECT strCustName, strInvDepNumber, DocID, dteJournalDate, strSoNumber, decInvAmount, decInvAmountF, decAmount, decAmountF, "
                            + "                intTransType, decDiscAvail, decDiscAvailF, dteDiscExpires, lngCustTrID FROM cteInvoices "
                            + "    UNION "
                            + "    SELECT strCustName, strInvDepNumber, DocID, dteJournalDate, strSoNumber, decInvAmount, decInvAmountF, decAmount, decAmountF, "
                            + "                intTransType, decDiscAvail, decDiscAvailF, dteDiscExpires, lngCustTrID FROM cteOrders "
                            + "    UNION "
                            + "    SELECT strCustName, strInvDepNumber, DocID, dteJournalDate, strSoNumber, decInvAmount, decInvAmountF, decAmount, decAmountF, "
                            + "                intTransType, decDiscAvail, decDiscAvailF, dteDiscExpires, lngCustTrID FROM cteOrdersFromOrderDoc "
                            + ")v "
                            + "WHERE DocID = @strInvDocID "
                            + "ORDER BY strCustName, intTransType, DocID "; 
                    }
                }

                // Both queries give the same column positions: 0 customer name, 3 date, 4 order
                // number, 7 and 8 summed amounts, 9 transaction type, 13 transaction id. The order
                // query uses column 2 for DocID.
                SqlCommand cmd = new SqlCommand(qry, connection);
                // The same @strInvDocID parameter serves both query texts. AddWithValue infers the
                // SQL type from the .NET value. A null DocumentNumber leaves the parameter
                // unsupplied and execution fails, while an empty string simply matches no row and
                // reaches the not-found exception.
                cmd.Parameters.AddWithValue("@strInvDocID", receiptLine.DocumentNumber);
                // Enlisted for the same reason as the option query above.
                if (transaction != null) cmd.Transaction = transaction;

                // The using block disposes the reader on every exit path, including both throws
                // below.
                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    // Filled only from a found row. When no row comes back the method throws
                    // before the comparison, so this starting value is never compared.
                    string transCustName = string.Empty;

                    if (reader.HasRows)
                    {
                        // Only the first row is used. Several rows for one document are ordered by
                        // transaction type in the plain query, and by customer name first in the
                        // order query.
                        reader.Read();
                        transCustName = Convert.ToString(reader[0]);
                        // Convert.ToDateTime throws InvalidCastException on a NULL date column,
                        // and that exception leaves through the catch and finally like any other.
                        receiptLine.Date = Convert.ToDateTime(reader[3]);
                        receiptLine.OrderNumber = Convert.ToString(reader[4]);
                        // In the order query these come from decAmount. For documents taken
                        // straight from tblOrderDoc that is the order total, so the full total is
                        // reported as owing.
                        receiptLine.AmountOwingAtTime = Convert.ToDecimal(reader[7]);
                        receiptLine.AmountOwingAtTimeF = Convert.ToDecimal(reader[8]);
                        // The cast accepts any integer, including one with no named member in
                        // PL_CustTransDTType. Rows from the order-document source give the literal
                        // 1 here.
                        receiptLine.TransType = (NorreLio.Classes.mEnums.PL_CustTransDTType)Convert.ToInt32(reader[9]);
                        // Rows from order documents give 0 here, because the query supplies a
                        // literal 0 for lngCustTrID.
                        receiptLine.TransactionID = Convert.ToInt64(reader[13]);
                        // Closes the reader as soon as its one row is read, and any further rows
                        // are ignored. The using block still disposes it afterwards.
                        reader.Close();
                    }
                    else
                    {
                        // Settled headers and reversed details are filtered out in SQL, so a
                        // settled document and a missing one both end up here and get the same
                        // message.
                        throw new InvalidUserOperationException(string.Format("Document {0} cannot be found or a payment has already been processed for the document.", receiptLine.DocumentNumber));
                    }

                    // Compares the customer number with the stored customer name column. The match
                    // is exact and case-sensitive in C#.
                    if (customer.Number != transCustName)
                    {
                        // Thrown after receiptLine has already been filled from the row, so a
                        // caller that catches it holds a line carrying the other customer's
                        // document values.
                        throw new InvalidUserOperationException(string.Format("Document {0} cannot be process as it doesn't belong to the customer specified.", receiptLine.DocumentNumber));
                    }

                }
                return;
            }
            catch (Exception ex)
            {
                // Rethrowing resets the stack trace. The finally block still closes a connection
                // this method opened.
                throw ex;
            }
            finally
            {
                // Runs on success and after every exception, including both
                // InvalidUserOperationExceptions, so a connection opened here is closed whichever
                // way the method ends.
                if ((closeOnExit) &&
                    (connection.State != ConnectionState.Closed))
                    connection.Close();
            }
        }        
    }
}
