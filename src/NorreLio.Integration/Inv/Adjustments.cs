/*
 * Loads inventory adjustment documents from SQL Server into Adjustment objects, each with its list
 * of AdjustmentLine rows. Both methods take the same path: use the caller's connection, opening it
 * only if it is not already open, then read header rows from tblInvAdjDoc. They then run one line
 * query per header against tblInvAdjDocDT, ordered by line number. When a transaction is passed,
 * every command joins it, and the connection is closed afterwards only if the method opened it, so
 * an open connection handed in by the caller stays open.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace NorreLio.Integration.Inv
{
    class Adjustments
    {
        /// <summary>
        /// Returns every adjustment with its lines, or an empty list when the table has no rows. It
        /// costs one header query plus one line query per document, so 50 documents mean 51 round
        /// trips.
        /// </summary>
        public static List<Adjustment> GetAllItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {            
            List<Adjustment> output = new List<Adjustment>();
            // Records whether this method owns the connection; it becomes false when the caller
            // passed the connection in already open, so the finally block leaves it open.
            bool needsToClose = true;

            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    needsToClose = false;
                }

                SqlCommand command = new SqlCommand("SELECT strAdjDocID, dteJournalDate, strUserName, strLocName, strComment, intAccount, decTotal, intDept " +
                                                    "FROM tblInvAdjDoc", connection);
                // SqlClient will not execute a command on a connection with a pending local
                // transaction unless the command is given that transaction, so it is attached
                // whenever one is supplied.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // Headers are buffered and their reader closed before any line query runs, because
                // a connection without multiple active result sets allows only one open reader at
                // a time.
                List<Adjustment> tempAll = new List<Adjustment>();
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        Adjustment adj = new Adjustment();
                        adj.DocNumber = Convert.ToString(reader[0]);
                        adj.JournalDate = Convert.ToDateTime(reader[1]);
                        adj.UserName = Convert.ToString(reader[2]);
                        adj.Location = Convert.ToString(reader[3]);
                        adj.Comment = Convert.ToString(reader[4]);
                        // intAccount is read as a number and stored as text, for example 4010
                        // becomes "4010".
                        adj.AccountNumber = Convert.ToString(reader[5]);
                        adj.Total = Convert.ToDecimal(reader[6]);
                        // A null department becomes 0. The other columns have no such check:
                        // Convert.ToString turns DBNull into an empty string, while the date and
                        // decimal conversions throw on DBNull.
                        adj.Department = (reader[7] == DBNull.Value ? 0 : Convert.ToInt32(reader[7]));

                        tempAll.Add(adj);
                    }
                    reader.Close();
                }

                foreach (Adjustment adj in tempAll)
                {
                    // Ordering by intLineNo keeps each Lines list in the document's line sequence,
                    // whatever order the rows are stored in.
                    SqlCommand command2 = new SqlCommand("SELECT tblInvAdjDocDT.intLineNo, tblInvAdjDocDT.strPartNumber, tblInvAdjDocDT.decQty, tblInvAdjDocDT.decUnitCost, tblInvAdjDocDT.decAmount " +
                                                         "FROM tblInvAdjDocDT " +
                                                         "WHERE tblInvAdjDocDT.strAdjDocID = @SQDocNumber " +
                                                         "ORDER BY tblInvAdjDocDT.intLineNo", connection);
                    // The parameter is the current header's document id, so each pass fetches only
                    // that document's lines.
                    command2.Parameters.AddWithValue("@SQDocNumber", adj.DocNumber);
                    if (transaction != null)
                    {
                        command2.Transaction = transaction;
                    }

                    List<AdjustmentLine> lines = new List<AdjustmentLine>();
                    using (SqlDataReader reader2 = command2.ExecuteReader())
                    {
                        while (reader2.Read())
                        {
                            AdjustmentLine line = new AdjustmentLine();
                            line.LineNo = Convert.ToInt32(reader2[0]);
                            line.PartNumber = Convert.ToString(reader2[1]);
                            line.Quantity = Convert.ToDecimal(reader2[2]);
                            line.UnitCost = Convert.ToDecimal(reader2[3]);
                            line.Amount = Convert.ToDecimal(reader2[4]);
                            
                            lines.Add(line);
                        }
                    }

                    adj.Lines = lines;
                }

                output = tempAll;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The connection is closed only when this method opened it, so an open connection
                // owned by the caller, and any transaction on it, survives the call.
                if (needsToClose && connection.State != System.Data.ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            return output;
        }

        /// <summary>
        /// Fetches one adjustment and its lines by document id. If several header rows match, the
        /// last one read wins; if none match, the header keeps whatever the constructor set, and
        /// the line query still runs.
        /// </summary>
        public static Adjustment GetDetails(string number, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Adjustment adjustment = new Adjustment(number);
            bool needsToClose = true;

            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    needsToClose = false;
                } 
                
                SqlCommand command = new SqlCommand("SELECT strAdjDocID, dteJournalDate, strUserName, strLocName, strComment, intAccount, decTotal, intDept " +
                                                    "FROM tblInvAdjDoc " + 
                                                    "WHERE strAdjDocID = @SQDocNumber", connection);
                command.Parameters.AddWithValue("@SQDocNumber", number);
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        adjustment.JournalDate = Convert.ToDateTime(reader[1]);
                        adjustment.UserName = Convert.ToString(reader[2]);
                        adjustment.Location = Convert.ToString(reader[3]);
                        adjustment.Comment = Convert.ToString(reader[4]);
                        adjustment.AccountNumber = Convert.ToString(reader[5]);
                        adjustment.Total = Convert.ToDecimal(reader[6]);
                        adjustment.Department = (reader[7] == DBNull.Value ? 0 : Convert.ToInt32(reader[7]));
                    }
                    // The reader is closed before command2 executes, for the same one-open-reader
                    // rule as in GetAllItems.
                    reader.Close();
                }

                SqlCommand command2 = new SqlCommand("SELECT tblInvAdjDocDT.intLineNo, tblInvAdjDocDT.strPartNumber, tblInvAdjDocDT.decQty, tblInvAdjDocDT.decUnitCost, tblInvAdjDocDT.decAmount " +
                                                         "FROM tblInvAdjDocDT " +
                                                         "WHERE tblInvAdjDocDT.strAdjDocID = @SQDocNumber " +
                                                         "ORDER BY tblInvAdjDocDT.intLineNo", connection);
                // The line query is keyed on adjustment.DocNumber rather than the number argument,
                // so it depends on the value the Adjustment constructor gave that property.
                command2.Parameters.AddWithValue("@SQDocNumber", adjustment.DocNumber);
                if (transaction != null)
                {
                    command2.Transaction = transaction;
                }
                
                List<AdjustmentLine> lines = new List<AdjustmentLine>();
                using (SqlDataReader reader2 = command2.ExecuteReader())
                {
                    while (reader2.Read())
                    {
                        AdjustmentLine line = new AdjustmentLine();
                        line.LineNo = Convert.ToInt32(reader2[0]);
                        line.PartNumber = Convert.ToString(reader2[1]);
                        line.Quantity = Convert.ToDecimal(reader2[2]);
                        line.UnitCost = Convert.ToDecimal(reader2[3]);
                        line.Amount = Convert.ToDecimal(reader2[4]);
                        lines.Add(line);
                    }
                }

                adjustment.Lines = lines;
            }
            catch (Exception ex)
            {
                adjustment = new Adjustment(number);
                throw ex;
            }
            finally
            {
                if (needsToClose && connection.State != System.Data.ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            return adjustment;
        }
    }
}
