/*
 * Loads one inventory transfer by number. A header query fills a Transfer, then a second query
 * fills its TransferLine list, sorted by intLineNo. Common.Release and Common.DatabaseVersion
 * decide which line query runs, and the wider one adds bin and stock unit columns. The connection
 * is opened only if needed and closed only if it was opened here.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;


namespace NorreLio.Integration.Inv
{
    class Transfers
    {
        /// <summary>
        /// If no header row matches, the result keeps the passed number and default values; if
        /// several matched, the last row read would win.
        /// </summary>
        public static Transfer GetDetails(string number, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Transfer transfer = new Transfer(number);
            bool doClose = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    doClose = false;
                }

                SqlCommand command = new SqlCommand("SELECT strTrfDocID, dteJournalDate, strUserName, strFromLoc, strToLoc, strComment, decTotal, intDept FROM tblInvTrfDoc WHERE strTrfDocID = @SQDocNumber", connection);
                command.Parameters.AddWithValue("@SQDocNumber", number);
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        transfer.DocNumber = Convert.ToString(reader[0]);
                        transfer.JournalDate = Convert.ToDateTime(reader[1]);
                        transfer.UserName = Convert.ToString(reader[2]);
                        transfer.FromLocation = Convert.ToString(reader[3]);
                        transfer.ToLocation = Convert.ToString(reader[4]);
                        transfer.Comment = Convert.ToString(reader[5]);
                        transfer.Total = Convert.ToDecimal(reader[6]);
                        // A null intDept maps to 0, so a stored 0 and a missing department look
                        // the same.
                        transfer.Department = reader[7] == DBNull.Value ? 0 : Convert.ToInt32(reader[7]);
                    }
                    // The header reader is closed before the line command runs, since the
                    // connection serves one open reader at a time.
                    reader.Close();
                }

                // The inner join to tblInv leaves out any line whose part number has no tblInv
                // row.
                command = new SqlCommand("SELECT  tblInvTrfDocDT.intLineNo, tblInvTrfDocDT.strPartNumber,tblInvTrfDocDT.decQty, tblInvTrfDocDT.decUnitCost, tblInvTrfDocDT.decAmount FROM tblInvTrfDocDT INNER JOIN tblInvTrfDoc ON tblInvTrfDocDT.strTrfDocID = tblInvTrfDoc.strTrfDocID INNER JOIN tblInv ON tblInvTrfDocDT.strPartNumber = tblInv.strPartNumber  LEFT JOIN tblInvSerialTypes ON tblInv.strInvSerialType = tblInvSerialTypes.strInvSerialType WHERE tblInvTrfDocDT.strTrfDocID = @SQDocNumber ORDER BY tblInvTrfDocDT.intLineNo", connection);
                // The bin query runs only for Release.Update_2 with DatabaseVersion at least 1298.
                // Its inner joins also require from and to bin rows for the line's part, so lines
                // lacking either are left out.
                if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298)
                {
                    command = new SqlCommand("SELECT  tblInvTrfDocDT.intLineNo, tblInvTrfDocDT.strPartNumber,tblInvTrfDocDT.decQty, tblInvTrfDocDT.decUnitCost, tblInvTrfDocDT.decAmount, tblInvTrfDocDT.lngToBinID, tblInvTrfDocDT.lngFromBinID, tblInvTrfDocDT.strStockUnit FROM tblInvTrfDocDT INNER JOIN tblInvTrfDoc ON tblInvTrfDocDT.strTrfDocID = tblInvTrfDoc.strTrfDocID INNER JOIN tblInv ON tblInvTrfDocDT.strPartNumber = tblInv.strPartNumber INNER JOIN (Select lngId,strBinCode,decAvail,decMaximumQty,strPartNumber from tblInvLocBin as a INNER JOIN tblInvExtBin as b on a.lngId=b.lngBinId) as FBin ON FBin.lngId=lngFromBinId AND FBin.strPartNumber = tblInvTrfDocDT.strPartNumber INNER JOIN (Select lngId,strBinCode,decAvail,decMaximumQty,strPartNumber from tblInvLocBin as a INNER JOIN tblInvExtBin as b on a.lngId=b.lngBinId) as TBin ON TBin.lngId=lngToBinId  And TBin.strPartNumber = tblInvTrfDocDT.strPartNumber LEFT JOIN tblInvSerialTypes ON tblInv.strInvSerialType = tblInvSerialTypes.strInvSerialType WHERE tblInvTrfDocDT.strTrfDocID = @SQDocNumber ORDER BY tblInvTrfDocDT.intLineNo", connection);
                }

                // This is the header's number, or the passed number when no header row was found.
                command.Parameters.AddWithValue("@SQDocNumber", transfer.DocNumber);
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                List<TransferLine> lines = new List<TransferLine>();
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        TransferLine transferLine = new TransferLine();
                        transferLine.LineNo = Convert.ToInt32(reader[0]);
                        transferLine.PartNumber = Convert.ToString(reader[1]);
                        transferLine.Quantity = Convert.ToDecimal(reader[2]);
                        transferLine.UnitCost = Convert.ToDecimal(reader[3]);
                        transferLine.Amount = Convert.ToDecimal(reader[4]);
                        // The basic query returns 5 columns and the bin query 8. Otherwise ToBin,
                        // FromBin and StockUnit keep 0, 0 and empty.
                        if (reader.FieldCount > 5)
                        {
                            transferLine.ToBin = (long)reader[5];
                            transferLine.FromBin = (long)reader[6];
                            transferLine.StockUnit = Convert.ToString(reader[7]);
                        }
                        lines.Add(transferLine);
                    }
                }

                transfer.Lines = lines;
            }
            catch (Exception ex)
            {
                transfer = new Transfer(number);
                throw ex;
            }
            finally
            {
                if (doClose && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            return transfer;
        }
    }
}
