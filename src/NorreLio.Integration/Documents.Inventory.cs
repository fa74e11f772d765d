/*
 * Turns XML batches of inventory adjustments, inventory transfers and stock picks into document
 * objects, and posts each mapped document to the database. Each Map method walks the elements of
 * one tag and validates every field through shared helpers that throw
 * InvalidUserOperationException. It then puts each document either in the returned list or, with
 * its error message, in the invalid list, so one bad document does not stop the others. Each
 * Process method opens the shared connection and starts a transaction in the shared transaction
 * field, which the lookup helpers, stock journal and ledger journal also use. It then writes its
 * rows and commits or rolls back as a unit before closing the connection. Adjustments and
 * transfers post the stock journal first, build the ledger journal from its entries, and then
 * commit the ledger journal to get the journal number that the stock transactions are stored
 * under.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using NorreLio.Classes;
using NorreLio.Integration.Inv;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region Inventory Map Methods

        /// <summary>
        /// Reads inventoryAdjustment elements, in the shape the adjustment enquiry writes them
        /// (docNumber, journalDate, location, comment, accountNumber, department, lines of lineNo,
        /// partNumber, quantity and unitCost). A positive quantity adds stock and a negative one
        /// removes it; a unit cost values the line, otherwise stock is valued at its average cost.
        /// </summary>
        private List<Adjustment> MapInventoryAdjustments(string xmlString, out List<Adjustment> invalidAdjustments)
        {
            // Both lists start empty, so an XML text with no inventoryAdjustment elements returns
            // two empty lists.
            List<Adjustment> adjustments = new List<Adjustment>();
            invalidAdjustments = new List<Adjustment>();

            XmlDocument xmlDoc = new XmlDocument();
            // LoadXml sits outside the per-document try, so XML that does not parse throws out of
            // the method instead of landing in the invalid list.
            xmlDoc.LoadXml(xmlString);

            // GetElementsByTagName matches elements with this exact, case-sensitive name at any
            // depth of the document, not only direct children of the root.
            foreach (XmlNode node in xmlDoc.GetElementsByTagName("inventoryAdjustment"))
            {
                Adjustment adjustment = new Adjustment();
                adjustment.UserName = Common.Username;
                // Any exception raised while this element is mapped ends only this adjustment.
                // This covers a failed lookup, conversion or database query, and the catch below
                // records it.
                try
                {
                    XmlNode linesNode = null;
                    // Child names are lower-cased before the switch, so element names match in any
                    // case, and two spellings are accepted for the number and the date. Unknown
                    // children are ignored. A repeated element overwrites the earlier value, and
                    // only the last lines element is kept.
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        switch (child.Name.ToLower())
                        {
                            case "docnumber":
                            case "docno":
                                // MapDocumentNumber rejects an empty number, one longer than 50
                                // characters, and one already stored in tblInvAdjDoc.
                                adjustment.DocNumber = MapDocumentNumber(child.InnerText, "SELECT COUNT(strAdjDocID) FROM tblInvAdjDoc WHERE strAdjDocID = @SQDocNumber");
                                break;
                            case "journaldate":
                            case "docdate":
                                adjustment.JournalDate = MapDate(child.InnerText);
                                break;
                            case "location":
                                adjustment.Location = MapLocation(child.InnerText);
                                break;
                            case "comment":
                                // A comment of exactly 200 characters is accepted; 201 characters
                                // throws and sends the adjustment to the invalid list.
                                if (child.InnerText.Length > 200)
                                {
                                    throw new InvalidUserOperationException("The max length for comment is 200.");
                                }
                                adjustment.Comment = child.InnerText;
                                break;
                            case "accountnumber":
                                // An empty accountNumber leaves AccountNumber as it is.
                                // ProcessInventoryAdjustment then uses the linked adjustment
                                // write-off account whenever AccountNumber is empty.
                                if (child.InnerText.Length > 0)
                                {
                                    GL.Account account = GL.Accounts.GetDetails(child.InnerText, ref connection, ref transaction);
                                    if (!account.Exists)
                                        throw new InvalidUserOperationException("The specified account number does not exist.");
                                    if (account.InActive)
                                        throw new InvalidUserOperationException("The specified account number is not active.");
                                    // The GL number from the account record is stored, not the
                                    // input text.
                                    adjustment.AccountNumber = account.GLNumber;
                                }
                                break;
                            case "department":
                                // The department ID is stored as returned.
                                // ProcessInventoryAdjustment writes a department of 0 as NULL.
                                adjustment.Department = Departments.GetDepartmentID(child.InnerText, ref connection, ref transaction);
                                break;
                            case "lines":
                                linesNode = child;
                                break;
                        }
                    }

                    // These checks run only after every child has been read, so element order does
                    // not matter and an absent element is caught here.
                    if (adjustment.DocNumber.Length == 0)
                        throw new InvalidUserOperationException("Document Number is required.");
                    if (adjustment.Location.Length == 0)
                        throw new InvalidUserOperationException("Location is required.");
                    // A missing lines element and an empty one are both rejected.
                    if (linesNode == null || linesNode.ChildNodes.Count == 0)
                        throw new InvalidUserOperationException("An inventory adjustment needs at least one line.");

                    // Every child of lines is read as a line, whatever its element name.
                    foreach (XmlNode lineNode in linesNode.ChildNodes)
                    {
                        AdjustmentLine line = new AdjustmentLine();
                        foreach (XmlNode child in lineNode.ChildNodes)
                        {
                            switch (child.Name.ToLower())
                            {
                                case "lineno":
                                    line.LineNo = MapLineNumber(child.InnerText);
                                    break;
                                case "partnumber":
                                    // Only the part number is kept. MapStockItem has already
                                    // thrown if the item does not exist or is not a stock item.
                                    line.PartNumber = MapStockItem(child.InnerText).Number;
                                    break;
                                case "quantity":
                                    line.Quantity = MapDecimal(child.InnerText, "Quantity");
                                    break;
                                case "unitcost":
                                    // An empty unitCost leaves UnitCost unset. When posting, any
                                    // unit cost that is not above zero is treated as no cost, so
                                    // the stock journal values the line itself.
                                    if (child.InnerText.Length > 0)
                                        line.UnitCost = MapDecimal(child.InnerText, "Unit Cost");
                                    break;
                            }
                        }
                        // CheckInventoryLine rejects line number 0, a missing part and a zero
                        // quantity. The sign of the quantity is free here: a positive value adds
                        // stock and a negative value removes it.
                        CheckInventoryLine(line.LineNo, line.PartNumber, line.Quantity);
                        // A unit cost of zero passes this check; only a negative cost such as
                        // -1.50 is rejected.
                        if (line.UnitCost < 0)
                            throw new InvalidUserOperationException(string.Format("The unit cost for line {0} cannot be negative.", line.LineNo));
                        // A line is added only after all its checks pass. A failing line still
                        // sends the whole adjustment, with the lines already added, to the invalid
                        // list.
                        adjustment.Lines.Add(line);
                    }

                    adjustments.Add(adjustment);
                }
                catch (Exception e)
                {
                    // The invalid entry is the partly filled adjustment, carrying whatever was
                    // mapped before the failure plus the exception message.
                    adjustment.ErrorMessage = e.Message;
                    invalidAdjustments.Add(adjustment);
                }
            }

            return adjustments;
        }

        /// <summary>
        /// Reads inventoryTransfer elements: docNumber, journalDate, fromLocation, toLocation,
        /// comment, department and lines of lineNo, partNumber, quantity (positive, moved from the
        /// first location to the second) and, for databases with bins, fromBin, toBin and
        /// stockUnit.
        /// </summary>
        private List<Transfer> MapInventoryTransfers(string xmlString, out List<Transfer> invalidTransfers)
        {
            // Follows the same element-by-element pattern as MapInventoryAdjustments, with two
            // locations instead of one and no account.
            List<Transfer> transfers = new List<Transfer>();
            invalidTransfers = new List<Transfer>();

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xmlString);

            foreach (XmlNode node in xmlDoc.GetElementsByTagName("inventoryTransfer"))
            {
                Transfer transfer = new Transfer();
                transfer.UserName = Common.Username;
                try
                {
                    XmlNode linesNode = null;
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        switch (child.Name.ToLower())
                        {
                            case "docnumber":
                            case "docno":
                                // The duplicate check counts rows in tblInvTrfDoc, the table
                                // ProcessInventoryTransfer writes to.
                                transfer.DocNumber = MapDocumentNumber(child.InnerText, "SELECT COUNT(strTrfDocID) FROM tblInvTrfDoc WHERE strTrfDocID = @SQDocNumber");
                                break;
                            case "journaldate":
                            case "docdate":
                                transfer.JournalDate = MapDate(child.InnerText);
                                break;
                            case "fromlocation":
                                transfer.FromLocation = MapLocation(child.InnerText);
                                break;
                            case "tolocation":
                                transfer.ToLocation = MapLocation(child.InnerText);
                                break;
                            case "comment":
                                if (child.InnerText.Length > 200)
                                {
                                    throw new InvalidUserOperationException("The max length for comment is 200.");
                                }
                                transfer.Comment = child.InnerText;
                                break;
                            case "department":
                                transfer.Department = Departments.GetDepartmentID(child.InnerText, ref connection, ref transaction);
                                break;
                            case "lines":
                                linesNode = child;
                                break;
                        }
                    }

                    if (transfer.DocNumber.Length == 0)
                        throw new InvalidUserOperationException("Document Number is required.");
                    if (transfer.FromLocation.Length == 0 || transfer.ToLocation.Length == 0)
                        throw new InvalidUserOperationException("From Location and To Location are required.");
                    // The comparison ignores case, so "Main" and "MAIN" count as the same location
                    // and are rejected.
                    if (string.Compare(transfer.FromLocation, transfer.ToLocation, true) == 0)
                        throw new InvalidUserOperationException("From Location and To Location must differ.");
                    if (linesNode == null || linesNode.ChildNodes.Count == 0)
                        throw new InvalidUserOperationException("An inventory transfer needs at least one line.");

                    foreach (XmlNode lineNode in linesNode.ChildNodes)
                    {
                        TransferLine line = new TransferLine();
                        foreach (XmlNode child in lineNode.ChildNodes)
                        {
                            switch (child.Name.ToLower())
                            {
                                case "lineno":
                                    line.LineNo = MapLineNumber(child.InnerText);
                                    break;
                                case "partnumber":
                                    // The whole item record stays on the line, and its number is
                                    // copied to PartNumber for the checks and the insert.
                                    line.Part = MapStockItem(child.InnerText);
                                    line.PartNumber = line.Part.Number;
                                    break;
                                case "quantity":
                                    line.Quantity = MapDecimal(child.InnerText, "Quantity");
                                    break;
                                case "frombin":
                                    // Convert.ToInt64 throws on text that is not a whole number.
                                    // That exception is caught below and marks the transfer
                                    // invalid. An empty bin leaves the value unset, and posting
                                    // writes a bin entry only for a bin above zero.
                                    if (child.InnerText.Length > 0)
                                        line.FromBin = Convert.ToInt64(child.InnerText);
                                    break;
                                case "tobin":
                                    if (child.InnerText.Length > 0)
                                        line.ToBin = Convert.ToInt64(child.InnerText);
                                    break;
                                case "stockunit":
                                    // The stock unit is copied verbatim into the transfer line
                                    // row, without any lookup.
                                    line.StockUnit = child.InnerText;
                                    break;
                            }
                        }
                        CheckInventoryLine(line.LineNo, line.PartNumber, line.Quantity);
                        // Zero was already rejected by CheckInventoryLine, so only quantities
                        // above zero reach the transfer. For example, -2 is rejected here because
                        // direction comes only from the from and to locations.
                        if (line.Quantity < 0)
                            throw new InvalidUserOperationException(string.Format("The quantity for line {0} must be positive.", line.LineNo));
                        transfer.Lines.Add(line);
                    }

                    transfers.Add(transfer);
                }
                catch (Exception e)
                {
                    transfer.ErrorMessage = e.Message;
                    invalidTransfers.Add(transfer);
                }
            }

            return transfers;
        }

        /// <summary>
        /// Reads document elements of a warehouse document. For a stock pick the document number
        /// is that of the open sales order picked, and each line gives lineNo (the order line),
        /// partNumber, location (the order line's when empty), unitOfMeasure and picked.
        /// </summary>
        private List<WH.Document> MapWarehouseDocuments(string xmlString, DocumentTypes documentType, out List<WH.Document> invalidDocuments)
        {
            List<WH.Document> documents = new List<WH.Document>();
            invalidDocuments = new List<WH.Document>();

            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml(xmlString);

            foreach (XmlNode node in xmlDoc.GetElementsByTagName("document"))
            {
                WH.Document document = new WH.Document();
                // The document type comes from the caller, not the XML. The date is today unless a
                // docdate element overrides it.
                document.DocumentType = documentType;
                document.UserName = Common.Username;
                document.DocumentDate = DateTime.Today;
                try
                {
                    XmlNode linesNode = null;
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        switch (child.Name.ToLower())
                        {
                            case "docno":
                            case "docnumber":
                                // An empty number is rejected here, and the check after the loop
                                // also catches a document with no number element at all.
                                if (child.InnerText.Length == 0)
                                    throw new InvalidUserOperationException("Document Number is required.");
                                document.DocumentNumber = child.InnerText;
                                // The number must match an order row that passes the type and
                                // cleared filters in IsOpenSalesOrder's query; otherwise the
                                // document is invalid.
                                if (!IsOpenSalesOrder(document.DocumentNumber))
                                    throw new InvalidUserOperationException("The sales order " + document.DocumentNumber + " does not exist or is closed.");
                                break;
                            case "docdate":
                                document.DocumentDate = MapDate(child.InnerText);
                                break;
                            case "notes":
                                document.Notes = child.InnerText;
                                break;
                            case "lines":
                                linesNode = child;
                                break;
                        }
                    }

                    if (document.DocumentNumber.Length == 0)
                        throw new InvalidUserOperationException("Document Number is required.");
                    if (linesNode == null || linesNode.ChildNodes.Count == 0)
                        throw new InvalidUserOperationException("A stock pick needs at least one line.");

                    foreach (XmlNode lineNode in linesNode.ChildNodes)
                    {
                        WH.DocumentLine line = new WH.DocumentLine();
                        foreach (XmlNode child in lineNode.ChildNodes)
                        {
                            switch (child.Name.ToLower())
                            {
                                case "lineno":
                                    line.LineNumber = MapLineNumber(child.InnerText);
                                    break;
                                case "partnumber":
                                    line.Part = MapStockItem(child.InnerText);
                                    break;
                                case "location":
                                    // An empty location leaves line.Location unset, so
                                    // ProcessWHStockPick fills it from the sales order line.
                                    if (child.InnerText.Length > 0)
                                        line.Location = MapLocation(child.InnerText);
                                    break;
                                case "unitofmeasure":
                                    // The unit of measure is copied without any check.
                                    line.UnitOfMeasure = child.InnerText;
                                    break;
                                case "picked":
                                    line.Picked = MapDecimal(child.InnerText, "Picked");
                                    break;
                            }
                        }
                        // A line without a partNumber element has no Part, so it passes an empty
                        // string and fails the part-number check instead of dereferencing null.
                        CheckInventoryLine(line.LineNumber, line.Part == null ? string.Empty : line.Part.Number, line.Picked);
                        // Zero is already rejected, so a pick must be above zero; for example, -1
                        // fails here.
                        if (line.Picked < 0)
                            throw new InvalidUserOperationException(string.Format("The picked quantity for line {0} must be positive.", line.LineNumber));
                        document.Lines.Add(line);
                    }

                    documents.Add(document);
                }
                catch (Exception e)
                {
                    document.ErrorMessage = e.Message;
                    invalidDocuments.Add(document);
                }
            }

            return documents;
        }

        private string MapDocumentNumber(string number, string countSql)
        {
            if (number.Length == 0)
                throw new InvalidUserOperationException("Document Number is required.");
            if (number.Length > 50)
                throw new InvalidUserOperationException("The max length for document number is 50.");
            if (Convert.ToInt32(ExecuteInventoryScalar(countSql, "@SQDocNumber", number)) > 0)
                throw new InvalidUserOperationException("The document number " + number + " already exists.");
            return number;
        }

        private bool IsOpenSalesOrder(string number)
        {
            // The count query runs through ExecuteInventoryScalar, so any count above zero means a
            // matching order exists.
            return Convert.ToInt32(ExecuteInventoryScalar("SELECT COUNT(strOrdDocID) FROM tblOrderDoc WHERE strOrdDocID = @SQDocNumber AND intDocType = 1 AND bitCleared = 0", "@SQDocNumber", number)) > 0;
        }

        private object ExecuteInventoryScalar(string sql, string parameter, string value)
        {
            // opened records whether this call opened the connection, so the connection is left in
            // the state it was found in. The command is not attached to the shared transaction.
            bool opened = connection.State != ConnectionState.Open;
            try
            {
                if (opened)
                {
                    connection.Open();
                }
                SqlCommand command = new SqlCommand(sql, connection);
                command.Parameters.AddWithValue(parameter, value);
                return command.ExecuteScalar();
            }
            finally
            {
                // The connection is closed only when this call opened it, and only if it is not
                // already closed.
                if (opened && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// DateTime.TryParse uses the current culture. The time of day is dropped, so text carrying
        /// 14:30 yields midnight of that day.
        /// </summary>
        private static DateTime MapDate(string text)
        {
            DateTime date;
            if (!DateTime.TryParse(text, out date))
                throw new InvalidUserOperationException("A valid Document Date is required.");
            return date.Date;
        }

        /// <summary>
        /// "0", "-3" and "abc" all throw, so only whole numbers from 1 upward pass.
        /// </summary>
        private static int MapLineNumber(string text)
        {
            int lineNumber;
            if (!int.TryParse(text, out lineNumber) || lineNumber <= 0)
                throw new InvalidUserOperationException("Line Number is required.");
            return lineNumber;
        }

        /// <summary>
        /// Parses with the current culture. The name goes into the message, so "abc" for Quantity
        /// gives "Quantity must be a number."
        /// </summary>
        private static decimal MapDecimal(string text, string name)
        {
            decimal value;
            if (!decimal.TryParse(text, out value))
                throw new InvalidUserOperationException(name + " must be a number.");
            return value;
        }

        /// <summary>
        /// Returns the name held on the location record. An empty name from the lookup is taken to
        /// mean the location does not exist.
        /// </summary>
        private string MapLocation(string name)
        {
            Location location = Locations.GetDetails(name, ref connection, ref transaction);
            if (location.Name.Length == 0)
                throw new InvalidUserOperationException("The location " + name + " does not exist.");
            return location.Name;
        }

        /// <summary>
        /// The item must exist and be of type ITEM; services and other item types are rejected.
        /// </summary>
        private InventoryItem MapStockItem(string partNumber)
        {
            InventoryItem item = InventoryItems.GetDetails(partNumber, ref connection, ref transaction);
            if (!item.Exists)
                throw new InvalidUserOperationException("The item " + partNumber + " does not exist.");
            if (item.Type != ItemTypes.ITEM)
                throw new InvalidUserOperationException("The item " + partNumber + " is not a stock item.");
            return item;
        }

        /// <summary>
        /// Shared by all three mappers, and run after each line's children are read.
        /// </summary>
        private static void CheckInventoryLine(int lineNumber, string partNumber, decimal quantity)
        {
            if (lineNumber == 0)
                throw new InvalidUserOperationException("Line Number is required.");
            if (string.IsNullOrEmpty(partNumber))
                throw new InvalidUserOperationException(string.Format("Part Number for line {0} is required.", lineNumber));
            if (quantity == 0)
                throw new InvalidUserOperationException(string.Format("The quantity for line {0} cannot be zero.", lineNumber));
        }

        #endregion

        #region Inventory Process Methods

        /// <summary>
        /// Posts an adjustment through the stock journal, books the stock movements to the ledger
        /// against the adjustment account (the linked adjustment write-off account when none is
        /// given), and stores the document with each line's value.
        /// </summary>
        private bool ProcessInventoryAdjustment(Adjustment adjustment, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                // The connection is opened only if it is not already open. The finally block below
                // closes it in every case.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // Lookup helpers and NewInventoryJournal read the transaction field, so every
                // command and journal in this method joins this single transaction.
                transaction = connection.BeginTransaction();

                // The stock journal shares the transaction and connection, and is dated with the
                // adjustment's journal date.
                clInvEntry invEntry = new clInvEntry(ref transaction, clInvEntry.InvEntryType.Adjustments, adjustment.JournalDate, connection);
                foreach (AdjustmentLine line in adjustment.Lines)
                {
                    // With a cost, the line value is passed rounded to cents. For example,
                    // quantity 3 at 2.555 gives Math.Round(7.665, 2) = 7.66 under the default
                    // to-even rounding, and quantity -2 at 5.00 gives -10.00.
                    if (line.UnitCost > 0)
                        invEntry.Add(line.PartNumber, adjustment.Location, line.Quantity, line.LineNo, true, Math.Round(line.Quantity * line.UnitCost, 2));
                    else
                        invEntry.Add(line.PartNumber, adjustment.Location, line.Quantity, line.LineNo);
                }
                // PostInventoryEntries and LineAssetAmount read entry amounts only after
                // uCommitJournal has run, so this call must come first.
                invEntry.uCommitJournal();

                clGLEntry glEntry = NewInventoryJournal(adjustment.JournalDate, adjustment.Comment, adjustment.DocNumber);
                // net is the debits less the credits of all stock entries. It goes to
                // AddSignedEntry with the offset account: the given adjustment account, or the
                // linked write-off account when none was given.
                decimal net = PostInventoryEntries(glEntry, invEntry, adjustment.DocNumber, adjustment.Department);
                string account = adjustment.AccountNumber.Length > 0 ? adjustment.AccountNumber : glEntry.LinkedAccounts.AdjustmentWriteoff;
                AddSignedEntry(glEntry, account, net, 0, true, adjustment.DocNumber, adjustment.Department);

                // The ledger journal is committed before the stock transactions, because
                // uCommitInvTrans needs the journal number it returns.
                glEntry.uCommit(adjustment.UserName, false);
                long journalNumber = glEntry.RETURNTransJournalNumber;
                invEntry.uCommitInvTrans(journalNumber, mEnums.PL_InvTrackingModuleTypes.Inventory, adjustment.DocNumber, adjustment.Comment, adjustment.UserName, Common.DatabaseVersion);

                // Total is reset and rebuilt as the signed sum of line values. For example, lines
                // of +30.00 and -12.50 give 17.50.
                adjustment.Total = 0;
                foreach (AdjustmentLine line in adjustment.Lines)
                {
                    line.Amount = LineAssetAmount(invEntry, line.LineNo, adjustment.Location);
                    // The stored unit cost is the line value over quantity, as a positive number.
                    // For example, -12.50 over -5 gives 2.50. Quantity can't be zero because
                    // CheckInventoryLine rejected it.
                    line.UnitCost = Math.Round(Math.Abs(line.Amount / line.Quantity), 2);
                    adjustment.Total += line.Amount;
                }

                SqlCommand command = new SqlCommand("INSERT INTO tblInvAdjDoc (strAdjDocID, dteJournalDate, strUserName, strLocName, strComment, intAccount, decTotal, intDept) VALUES (@SQDocNumber, @SQJournalDate, @SQUserName, @SQLocName, @SQComment, @SQAccount, @SQTotal, @SQDept)", connection, transaction);
                command.Parameters.AddWithValue("@SQDocNumber", adjustment.DocNumber);
                command.Parameters.AddWithValue("@SQJournalDate", adjustment.JournalDate);
                command.Parameters.AddWithValue("@SQUserName", adjustment.UserName);
                command.Parameters.AddWithValue("@SQLocName", adjustment.Location);
                command.Parameters.AddWithValue("@SQComment", adjustment.Comment);
                // account holds the fallback write-off account when none was given, so the stored
                // document always shows the account actually used.
                command.Parameters.AddWithValue("@SQAccount", account);
                command.Parameters.AddWithValue("@SQTotal", adjustment.Total);
                // A department of 0 is stored as NULL.
                command.Parameters.AddWithValue("@SQDept", adjustment.Department == 0 ? (object)DBNull.Value : adjustment.Department);
                command.ExecuteNonQuery();

                foreach (AdjustmentLine line in adjustment.Lines)
                {
                    SqlCommand lineCommand = new SqlCommand("INSERT INTO tblInvAdjDocDT (strAdjDocID, intLineNo, strPartNumber, decQty, decUnitCost, decAmount) VALUES (@SQDocNumber, @SQLineNo, @SQPartNumber, @SQQty, @SQUnitCost, @SQAmount)", connection, transaction);
                    lineCommand.Parameters.AddWithValue("@SQDocNumber", adjustment.DocNumber);
                    lineCommand.Parameters.AddWithValue("@SQLineNo", line.LineNo);
                    lineCommand.Parameters.AddWithValue("@SQPartNumber", line.PartNumber);
                    lineCommand.Parameters.AddWithValue("@SQQty", line.Quantity);
                    lineCommand.Parameters.AddWithValue("@SQUnitCost", line.UnitCost);
                    lineCommand.Parameters.AddWithValue("@SQAmount", line.Amount);
                    lineCommand.ExecuteNonQuery();
                }

                // Only the commit makes the journals and document rows permanent; any exception
                // before it rolls all of them back.
                transaction.Commit();
                success = true;
            }
            catch (Exception e)
            {
                // SqlTransaction.Connection becomes null once a transaction has been committed or
                // rolled back, so this guard only rolls back a transaction that is still pending.
                if (transaction != null && transaction.Connection != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
                adjustment.ErrorMessage = e.Message;
            }
            finally
            {
                // Errors while closing are swallowed, so the returned message stays the one from
                // the failed posting.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        /// <summary>
        /// Moves stock between two locations: the stock journal removes each line from the first
        /// location at its cost there and adds it to the second at the same value, so the ledger
        /// only moves the value between the locations' asset accounts. A rounding difference goes
        /// to the variance account.
        /// </summary>
        private bool ProcessInventoryTransfer(Transfer transfer, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                transaction = connection.BeginTransaction();

                // Bin entries are written only when the release and database version match this
                // condition.
                bool bins = Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298;
                clInvEntry invEntry = new clInvEntry(ref transaction, clInvEntry.InvEntryType.Adjustments, transfer.JournalDate, connection);
                transfer.Total = 0;
                foreach (TransferLine line in transfer.Lines)
                {
                    // Each line is valued at the source location's unit cost. For example, a cost
                    // of 10/3 and quantity 2 gives Amount 6.67, and UnitCost is 6.67/2 = 3.335,
                    // which rounds to 3.34 under to-even rounding.
                    line.Amount = Math.Round(StockUnitCost(line.PartNumber, transfer.FromLocation) * line.Quantity, 2);
                    line.UnitCost = Math.Round(line.Amount / line.Quantity, 2);
                    transfer.Total += line.Amount;

                    // The removal leaves valuation to the stock journal. The addition passes
                    // Amount, so the destination receives the value computed above.
                    invEntry.Add(line.PartNumber, transfer.FromLocation, line.Quantity * -1, line.LineNo);
                    invEntry.Add(line.PartNumber, transfer.ToLocation, line.Quantity, line.LineNo, true, line.Amount);
                    // A bin entry is added per side only when that side's bin is above zero.
                    if (bins && line.FromBin > 0)
                        invEntry.AddBinEntries(line.PartNumber, transfer.FromLocation, line.Quantity * -1, line.LineNo, line.FromBin, null);
                    if (bins && line.ToBin > 0)
                        invEntry.AddBinEntries(line.PartNumber, transfer.ToLocation, line.Quantity, line.LineNo, line.ToBin, null);
                }
                invEntry.uCommitJournal();

                clGLEntry glEntry = NewInventoryJournal(transfer.JournalDate, transfer.Comment, transfer.DocNumber);
                decimal net = PostInventoryEntries(glEntry, invEntry, transfer.DocNumber, transfer.Department);
                // A nonzero net means the journal's values for removal and addition differ, and
                // the remainder is posted to the variance account of the first stock entry. Mapped
                // transfers always have lines, so that entry exists.
                if (net != 0)
                {
                    // Only nonzero nets are posted, so a transfer whose removal and addition
                    // values match adds no variance line.
                    AddSignedEntry(glEntry, invEntry[0].VarianceAccount, net, 0, true, transfer.DocNumber, transfer.Department);
                }

                glEntry.uCommit(transfer.UserName, false);
                long journalNumber = glEntry.RETURNTransJournalNumber;
                invEntry.uCommitInvTrans(journalNumber, mEnums.PL_InvTrackingModuleTypes.Inventory, transfer.DocNumber, transfer.Comment, transfer.UserName, Common.DatabaseVersion);

                SqlCommand command = new SqlCommand("INSERT INTO tblInvTrfDoc (strTrfDocID, dteJournalDate, strUserName, strFromLoc, strToLoc, strComment, decTotal, intDept) VALUES (@SQDocNumber, @SQJournalDate, @SQUserName, @SQFromLoc, @SQToLoc, @SQComment, @SQTotal, @SQDept)", connection, transaction);
                command.Parameters.AddWithValue("@SQDocNumber", transfer.DocNumber);
                command.Parameters.AddWithValue("@SQJournalDate", transfer.JournalDate);
                command.Parameters.AddWithValue("@SQUserName", transfer.UserName);
                command.Parameters.AddWithValue("@SQFromLoc", transfer.FromLocation);
                command.Parameters.AddWithValue("@SQToLoc", transfer.ToLocation);
                command.Parameters.AddWithValue("@SQComment", transfer.Comment);
                command.Parameters.AddWithValue("@SQTotal", transfer.Total);
                command.Parameters.AddWithValue("@SQDept", transfer.Department == 0 ? (object)DBNull.Value : transfer.Department);
                command.ExecuteNonQuery();

                foreach (TransferLine line in transfer.Lines)
                {
                    SqlCommand lineCommand = new SqlCommand("INSERT INTO tblInvTrfDocDT (strTrfDocID, intLineNo, strPartNumber, decQty, decUnitCost, decAmount, lngToBinID, lngFromBinID, strStockUnit) VALUES (@SQDocNumber, @SQLineNo, @SQPartNumber, @SQQty, @SQUnitCost, @SQAmount, @SQToBin, @SQFromBin, @SQStockUnit)", connection, transaction);
                    lineCommand.Parameters.AddWithValue("@SQDocNumber", transfer.DocNumber);
                    lineCommand.Parameters.AddWithValue("@SQLineNo", line.LineNo);
                    lineCommand.Parameters.AddWithValue("@SQPartNumber", line.PartNumber);
                    lineCommand.Parameters.AddWithValue("@SQQty", line.Quantity);
                    lineCommand.Parameters.AddWithValue("@SQUnitCost", line.UnitCost);
                    lineCommand.Parameters.AddWithValue("@SQAmount", line.Amount);
                    // Bin values are stored as the line holds them, even when no bin entry was
                    // made.
                    lineCommand.Parameters.AddWithValue("@SQToBin", line.ToBin);
                    lineCommand.Parameters.AddWithValue("@SQFromBin", line.FromBin);
                    lineCommand.Parameters.AddWithValue("@SQStockUnit", line.StockUnit);
                    lineCommand.ExecuteNonQuery();
                }

                transaction.Commit();
                success = true;
            }
            catch (Exception e)
            {
                if (transaction != null && transaction.Connection != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
                transfer.ErrorMessage = e.Message;
            }
            finally
            {
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        /// <summary>
        /// Records the picked quantities of a stock pick on the lines of its sales order. A line
        /// must be an order line for the same item, and no more may be picked than remains on the
        /// order or is on hand at the location.
        /// </summary>
        private bool ProcessWHStockPick(WH.Document document, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                transaction = connection.BeginTransaction();

                // Each line is read, checked and updated in turn. A failure on a later line rolls
                // back the updates already made for earlier lines.
                foreach (WH.DocumentLine line in document.Lines)
                {
                    string partNumber = null;
                    decimal remaining = 0;
                    // The order line is found by order number and line number, within the
                    // transaction.
                    SqlCommand orderLine = new SqlCommand("SELECT strPartNumber, strLocation, decQtyRemaining FROM tblOrderDocDT WHERE strOrdDocID = @SQDocNumber AND intLineNo = @SQLineNo", connection, transaction);
                    orderLine.Parameters.AddWithValue("@SQDocNumber", document.DocumentNumber);
                    orderLine.Parameters.AddWithValue("@SQLineNo", line.LineNumber);
                    using (SqlDataReader reader = orderLine.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            partNumber = Convert.ToString(reader[0]);
                            // The order line's location is used only when the pick line gave none.
                            if (line.Location.Length == 0)
                                line.Location = Convert.ToString(reader[1]);
                            remaining = Convert.ToDecimal(reader[2]);
                        }
                    }

                    // With no matching order line, partNumber stays null. The same message then
                    // covers both a missing line and an order line for another item, and the item
                    // comparison ignores case.
                    if (partNumber == null || string.Compare(partNumber, line.Part.Number, true) != 0)
                        throw new InvalidUserOperationException(string.Format("Line {0} of sales order {1} is not for item {2}.", line.LineNumber, document.DocumentNumber, line.Part.Number));
                    // A pick equal to the remaining quantity is allowed. With 5 remaining, 5
                    // passes and 6 throws.
                    if (line.Picked > remaining)
                        throw new InvalidUserOperationException(string.Format("The picked quantity {0} for line {1} is more than the {2} remaining on the order.", line.Picked, line.LineNumber, remaining));

                    // ISNULL turns the SUM over no rows into 0, so any pick at a location without
                    // a stock row fails the on-hand check.
                    SqlCommand onHand = new SqlCommand("SELECT ISNULL(SUM(decOnHand), 0) FROM tblInvExt WHERE strPartNumber = @SQPartNumber AND strLocName = @SQLocation", connection, transaction);
                    onHand.Parameters.AddWithValue("@SQPartNumber", partNumber);
                    onHand.Parameters.AddWithValue("@SQLocation", line.Location);
                    decimal available = Convert.ToDecimal(onHand.ExecuteScalar());
                    if (line.Picked > available)
                        throw new InvalidUserOperationException(string.Format("The picked quantity {0} for line {1} is more than the {2} on hand at {3}.", line.Picked, line.LineNumber, available, line.Location));

                    // decQtyPicked is set to the picked quantity, not added to. If the line showed
                    // 2 and the pick says 3, it ends at 3.
                    SqlCommand update = new SqlCommand("UPDATE tblOrderDocDT SET decQtyPicked = @SQPicked WHERE strOrdDocID = @SQDocNumber AND intLineNo = @SQLineNo", connection, transaction);
                    update.Parameters.AddWithValue("@SQPicked", line.Picked);
                    update.Parameters.AddWithValue("@SQDocNumber", document.DocumentNumber);
                    update.Parameters.AddWithValue("@SQLineNo", line.LineNumber);
                    update.ExecuteNonQuery();
                }

                transaction.Commit();
                success = true;
            }
            catch (Exception e)
            {
                if (transaction != null && transaction.Connection != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
                document.ErrorMessage = e.Message;
            }
            finally
            {
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        /// <summary>
        /// The journal uses the home currency and shares the current transaction and connection. It
        /// is tagged as an inventory adjustment journal from the inventory module, with the
        /// document number as its source.
        /// </summary>
        private clGLEntry NewInventoryJournal(DateTime date, string comment, string documentNumber)
        {
            clGLEntry glEntry = new clGLEntry(ref transaction, date, _currencyFormat.ReturnHomeCurrencyCode(), 1, false, connection, (int)Common.Edition, Common.Release == Release.Update_2);
            glEntry.CallingModule = clGLEntry.JournalModule.aecjm_InventoryAndServices;
            glEntry.EntryType = clGLEntry.JournalEntryType.aecjet_InventoryAdjustments;
            glEntry.Comment = comment;
            glEntry.Source = documentNumber;
            glEntry.DBVersion = Common.DatabaseVersion;
            return glEntry;
        }

        /// <summary>
        /// Adds the revenue, expense, variance and (with integrated stock) asset amounts of every
        /// stock entry to the ledger journal, and returns the debits less the credits added.
        /// </summary>
        private static decimal PostInventoryEntries(clGLEntry glEntry, clInvEntry invEntry, string documentNumber, int department)
        {
            // Debits count positive and credits negative. For example, an asset debit of 20.00 and
            // an expense credit of 20.00 leave a net of 0.
            decimal net = 0;
            for (int i = 0; i < invEntry.EntriesCount; i++)
            {
                clInvEntryLine entry = invEntry[i];
                net += PostInventoryAmount(glEntry, entry.RevenueAccount, entry.AmountRevenue, entry.AmountRevenueIsCredit, documentNumber, department);
                net += PostInventoryAmount(glEntry, entry.ExpenseAccount, entry.AmountExp, entry.AmountExpIsCredit, documentNumber, department);
                net += PostInventoryAmount(glEntry, entry.VarianceAccount, entry.AmountVariance, entry.AmountVarianceIsCredit, documentNumber, department);
                // Asset amounts are posted only when stock is integrated with the ledger;
                // otherwise they neither post nor count in net.
                if (!mSystemVariables.PL_NonIntegratedStock)
                    net += PostInventoryAmount(glEntry, entry.AssetAccount, entry.AmountAsset, entry.AmountAssetIsCredit, documentNumber, department);
            }
            return net;
        }

        private static decimal PostInventoryAmount(clGLEntry glEntry, string account, decimal amount, bool isCredit, string documentNumber, int department)
        {
            // Zero amounts add no ledger line and contribute nothing to net.
            if (amount == 0)
                return 0;
            glEntry.AddEntry(account, amount, isCredit, documentNumber, department);
            // The ledger gets the amount as given, while net gets it signed and rounded. For
            // example, a credit of 12.345 returns -12.34.
            return Math.Round(isCredit ? amount * -1 : amount, 2);
        }

        /// <summary>
        /// The stock value a line moved at the location: positive for stock added, negative for
        /// stock removed.
        /// </summary>
        private static decimal LineAssetAmount(clInvEntry invEntry, int lineNumber, string location)
        {
            // Sums the signed asset amounts of the stock entries whose line number and location
            // match. For example, a debit of 30.00 and a credit of 4.00 on the same line give
            // 26.00.
            decimal amount = 0;
            for (int i = 0; i < invEntry.EntriesCount; i++)
            {
                clInvEntryLine entry = invEntry[i];
                // Matching on location as well as line number keeps entries for the same line at
                // another location out of the total. The location comparison ignores case.
                if (entry.LineNo == lineNumber && string.Compare(entry.Location, location, true) == 0)
                    amount += entry.AmountAssetIsCredit ? entry.AmountAsset * -1 : entry.AmountAsset;
            }
            return amount;
        }

        /// <summary>
        /// The cost of one stock unit at a location, as the stock journal values a removal: the
        /// average cost while stock is on hand, else the last purchase price per stock unit.
        /// </summary>
        private decimal StockUnitCost(string partNumber, string location)
        {
            // The part must have a stock row at the location; with no row,
            // InventoryNotFoundException is thrown and the transfer rolls back.
            SqlCommand command = new SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblInv.decLastPPUnit, tblInv.decBuyToStock FROM tblInvExt INNER JOIN tblInv ON tblInv.strPartNumber = tblInvExt.strPartNumber WHERE tblInvExt.strPartNumber = @SQPartNumber AND tblInvExt.strLocName = @SQLocation", connection, transaction);
            command.Parameters.AddWithValue("@SQPartNumber", partNumber);
            command.Parameters.AddWithValue("@SQLocation", location);
            using (SqlDataReader reader = command.ExecuteReader())
            {
                if (!reader.Read())
                    throw new InventoryNotFoundException("Part: " + partNumber);
                decimal onHand = Convert.ToDecimal(reader[0]);
                // While stock is on hand, the cost is value over quantity, unrounded. For example,
                // 100.00 over 8 gives 12.5.
                if (onHand > 0)
                    return Convert.ToDecimal(reader[1]) / onHand;
                decimal buyToStock = Convert.ToDecimal(reader[3]);
                // With nothing on hand, or a negative quantity, the cost is the last purchase
                // price divided by buy-to-stock, rounded to cents. For example, 24.00 over 12
                // gives 2.00, and a buy-to-stock of 0 gives a cost of 0.
                return buyToStock == 0 ? 0 : Math.Round(Convert.ToDecimal(reader[2]) / buyToStock, 2);
            }
        }

        #endregion
    }
}
