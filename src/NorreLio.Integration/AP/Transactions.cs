using System;

using System.Data;
using System.Data.SqlClient;

using NorreLio.Classes;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// The vendor side of AR.Transactions: open purchase documents in tblVendTrans.
    /// </summary>
    class Transactions
    {
        /// <summary>
        /// Finds the open, unsettled document named by paymentLine.DocumentNumber. It fills the
        /// amount still owing and the transaction id from the first row, and throws if there is no
        /// row or if the row's vendor name differs from vendor.Number.
        /// </summary>
        public static void GetDetails(Vendor vendor, ref PaymentLine paymentLine, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            bool closeOnExit = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    closeOnExit = false;

                // Only detail rows that are not reversed and headers that are not settled count.
                // The sums give the amount still owing, not the invoice amount.
                string qry = "SELECT tblVendTrans.strVendName, sum(tblVendTransDT.decAmount), sum(tblVendTransDT.decAmountF), tblVendTrans.lngVendTrID "
                           + "FROM tblVendTrans INNER JOIN tblVendTransDT ON tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID "
                           + "WHERE tblVendTrans.strInvPDocID = @strInvPDocID AND tblVendTransDT.bitReversed = 0 AND tblVendTrans.bitSettled = 0 "
                           + "GROUP BY tblVendTrans.lngVendTrID, tblVendTrans.strVendName, tblVendTrans.intTransType "
                           + "ORDER BY tblVendTrans.intTransType";
                SqlCommand cmd = new SqlCommand(qry, connection);
                cmd.Parameters.AddWithValue("@strInvPDocID", paymentLine.DocumentNumber);
                if (transaction != null) cmd.Transaction = transaction;

                string transVendName = string.Empty;
                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    if (!reader.Read())
                    {
                        throw new InvalidUserOperationException(string.Format("Document {0} cannot be found or a payment has already been processed for the document.", paymentLine.DocumentNumber));
                    }
                    transVendName = Convert.ToString(reader[0]);
                    paymentLine.AmountOwingAtTime = Convert.ToDecimal(reader[1]);
                    paymentLine.AmountOwingAtTimeF = Convert.ToDecimal(reader[2]);
                    paymentLine.TransactionID = Convert.ToInt64(reader[3]);
                }

                if (vendor.Number != transVendName)
                {
                    throw new InvalidUserOperationException(string.Format("Document {0} cannot be process as it doesn't belong to the vendor specified.", paymentLine.DocumentNumber));
                }
            }
            finally
            {
                if ((closeOnExit) &&
                    (connection.State != ConnectionState.Closed))
                    connection.Close();
            }
        }
    }
}
