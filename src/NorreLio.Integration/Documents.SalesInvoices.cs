/*
 * Posts one sales document through a fixed sequence on the shared connection and transaction
 * fields. It settles the document number and prefix, inserts any missing customer, items and sales
 * person, calculates tax, runs the overdue and credit checks, and posts the journal. It then
 * writes the header, lines, bins, serials and component rows, tax rows, customer ledger rows, any
 * credit-note allocation and any order updates. Common.Release and Common.DatabaseVersion choose
 * the SQL text and the parameters, so each version gate for a table must agree with its parameter
 * gates. Customer and sales person totals are recomputed and the number counter is saved before
 * the commit.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using NorreLio.Integration.GL;
using NorreLio.Integration.AR;
using NorreLio.Integration.AP;
using Document = NorreLio.Integration.AR.Document;
using Customers = NorreLio.Integration.AR.Customers;
using NorreLio.Integration.Inv;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
		#region Private Members
        /// <summary>
        /// Posts one sales invoice or credit note. Every database write after the transaction
        /// begins shares that one transaction, so a thrown exception rolls all of it back. Returns
        /// true only after a commit. On every path, errorMessage holds either an empty string or
        /// the message from the step that failed.
        /// </summary>
        private bool ProcessSalesInvoiceOrCreditNote(Document document, out string errorMessage)
        {
            // Stays false on every failure path. It becomes true only on the line right after the
            // commit, and its value is what the method returns at the end. The early returns
            // inside the body return false directly and never read it.
            bool success = false;
            // Scratch message shared by the inner try blocks below. It is reset before each
            // guarded insert, so an older message cannot trigger an early return. Its final value
            // is copied to errorMessage after the finally block.
            string errorMsg = string.Empty;
            try
            {
                // A connection that is already open is used as it is. Either way, the finally
                // block closes it before the method returns, on success, on failure and on the
                // early returns, so callers always get it back closed.
                if (connection.State != ConnectionState.Open)
                {
					connection.Open();
				}
                // Needs the open connection. Loads the counters used to generate and later save
                // document numbers.
                Common.GetLastIDs(connection);
                List<DocumentLine> _tempLines;
                SqlCommand cmd;
                Term term;
                long custTransID;
                string custTransInsertSQL;
                SqlCommand cmdCustTran;
                long lastID;

                #region new code
                //create Document Number if not given
                if (document.DocumentNumber.Length == 0)
                {
                    // The number comes from the counters loaded above, but the counter is not
                    // saved here. It is saved near the end, inside the transaction, and only if
                    // the number still matches. The lastID returned here is not used.
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastID);
                }

                //append IN- or CN-
                if (document.ConvertingDocNumber.Length == 0)
                {
                    // Company invoice notes are put ahead of the document notes only for documents
                    // not converted from another. For example, "Terms apply" and "Urgent" become
                    // "Terms apply", a new line, then "Urgent".
                    document.Notes = string.Format("{0}{1}{2}", Common.CompanyOptions.Notes_SI, Environment.NewLine, document.Notes);
                }
                // The prefix test ignores case, so "cn-7" is not prefixed again. For example,
                // "1042" becomes "CN-1042".
                if (document.DocumentType == DocumentTypes.CN && !document.DocumentNumber.ToUpper().StartsWith("CN-"))
                {
                    document.DocumentNumber = string.Format("CN-{0}", document.DocumentNumber);
                }
                else if ((document.DocumentType == DocumentTypes.SI) && !document.DocumentNumber.ToUpper().StartsWith("IN-"))
                {
                    // Invoices get IN- through the same case-insensitive test, so a number such as
                    // "in-55" keeps its lowercase prefix and is not prefixed again. Any document
                    // type other than CN or SI keeps its number unchanged. Later steps match the
                    // number against these prefixes again to decide which component rows to save.
                    document.DocumentNumber = string.Format("IN-{0}", document.DocumentNumber);
                }

                // Tax codes are loaded on the connection before the transaction starts.
                _taxCodesAR = new clTaxCodes(modTxFunctions.PL_TaxType.AR, ref connection);
                // From here on every command must be given this transaction.
                transaction = connection.BeginTransaction();

                #region check for customer credit hold
                if (document.Customer != null)
                {
                    // Credit notes are allowed while the customer is on hold; only invoices are
                    // stopped.
                    if (document.Customer.CreditHold && document.DocumentType != DocumentTypes.CN)
                    {
                        // Thrown after BeginTransaction but before any write. The outer catch
                        // rolls back the still empty transaction and returns this text as
                        // errorMessage.
                        throw new InvalidUserOperationException("Customer is on credit hold. No further sales can be made to this Customer.");
                    }
                }
                #endregion

                #region add customer if doesn't exist
                // A missing customer is inserted, and the saved record replaces the input so later
                // steps use the stored number and settings.
                if (!document.Customer.Exists)
                {
                    // Reset so that only a failure from this insert can cause the early return
                    // below.
                    errorMsg = string.Empty;
                    try
                    {
                        Customer _customer = null;
                        // If Save returns false without throwing, no message is set, the input
                        // customer stays on the document, and posting continues with it.
                        if (Customers.Save(Action.Insert, document.Customer, ref connection, ref transaction, out _customer))
                        {
                            document.Customer = _customer;
                        }
                    }
                    catch (Exception ex)
                    {
                        // The exception is caught here rather than by the outer catch, so only its
                        // message is kept and the method decides below whether to stop.
                        errorMsg = ex.Message;
                    }
                    if (errorMsg.Length > 0)
                    {
                        errorMessage = errorMsg;
                        // Returning here bypasses the outer catch, so the explicit Rollback there
                        // does not run on this path. The finally block still closes the
                        // connection, and success is not read because false is returned directly.
                        return false;
                    }
                }
                #endregion

                #region ensure all inventory items exist and add if they don't exist
                // Every line is kept, new items included. Document.Lines is replaced only when the
                // list is not empty.
                _tempLines = new List<DocumentLine>();
                // Rebuilds the line list in its original order. Lines whose part already exists
                // are copied across unchanged, and the others have their item inserted first,
                // inside the transaction.
                foreach (DocumentLine line in document.Lines)
                {
                    if (line.Part.Exists)
                    {
                        _tempLines.Add(line);
                    }
                    else if (!line.Part.Exists)
                    {
                        // Cleared for each line, so the insert of each new item is judged on its
                        // own.
                        errorMsg = string.Empty;
                        try
                        {
                            // A new item takes the line's unit of measure for all four buy and
                            // sell units, and the line's type.
                            line.Part.BuyUnit = line.UnitOfMeasure;
                            line.Part.BuyStockUnit = line.UnitOfMeasure;
                            line.Part.SellUnit = line.UnitOfMeasure;
                            line.Part.SellStockUnit = line.UnitOfMeasure;
                            // The new item takes its type from the line, so the item and the line
                            // agree on type when the line row and any cost-of-goods lookup use it
                            // later.
                            line.Part.Type = line.Type;
                            InventoryItem _invItem = null;
                            // On success the saved item replaces the line's part. Later reads of
                            // line.Part, such as StandardCost and LastPPPerUnit for the line row
                            // and the part number for the BOM lookup, then come from that record.
                            if (InventoryItems.Save(Action.Insert, line.Part, ref connection, ref transaction, out _invItem))
                            {
                                line.Part = _invItem;
                            }
                            // The line is kept even when Save returned false without throwing. It
                            // then carries the part exactly as it was supplied.
                            _tempLines.Add(line);
                        }
                        catch (Exception ex)
                        {
                            // A failure while inserting any one item stops the whole posting here.
                            // Item inserts for earlier lines are still pending in the open
                            // transaction at that point.
                            errorMsg = ex.Message;
                        }
                        if (errorMsg.Length > 0)
                        {
                            errorMessage = errorMsg;
                            // As with the customer insert, this return skips the outer catch and
                            // its explicit Rollback, and the finally block closes the connection.
                            return false;
                        }
                    }
                }
                if (_tempLines.Count > 0)
                {
                    document.Lines = _tempLines;
                }
                #endregion

                #region add sales person if given and doesn't exist
                // A sales person is created only when a name was given.
                if (!document.SalesPerson.Exists && document.SalesPerson.SalesName.Length > 0)
                {
                    // Reset before the sales person insert for the same reason as before the
                    // customer insert.
                    errorMsg = string.Empty;
                    try
                    {
                        SalesPerson _SalesPerson = null;
                        // If Save returns false without throwing, the input sales person stays on
                        // the document. Its Exists is then still false, so the header parameter
                        // below stores NULL for the sales name.
                        if (SalesPersons.Save(Action.Insert, document.SalesPerson, ref connection, ref transaction, out _SalesPerson))
                        {
                            document.SalesPerson = _SalesPerson;
                        }
                    }
                    catch (Exception ex)
                    {
                        errorMsg = ex.Message;
                    }
                    if (errorMsg.Length > 0)
                    {
                        errorMessage = errorMsg;
                        // This is the same early-return path as for the customer and item inserts,
                        // and it skips the outer catch in the same way.
                        return false;
                    }
                }
                #endregion

                // Tax is worked out before the checks and inserts because the totals written below
                // come from it.
                calculateTax(ref transaction, document, _taxCodesAR, document.Total, document.VAT, document.SubTotal);

                #region OverDue Check
                // Runs only for invoices that ask for it. Credit notes, and invoices with
                // DoOverdueCheck off, go straight on to the credit check.
                if (document.DoOverdueCheck && document.DocumentType == DocumentTypes.SI)
                {
                    // These zero defaults stand when tblCoOpts returns no row. The option then
                    // compares as 0 against the NoBlock value, and the limit is 0.
                    decimal decOverDue = 0;
                    decimal decOverDueMax = 0;
                    decimal decBlockInvLimit = 0;
                    int blockOnOverdue = 0;
                    // The reader below takes values by ordinal, so the column order in this SELECT
                    // must stay in step with GetInt32(0) and GetDecimal(3).
                    SqlCommand _SqlComd = new SqlCommand("SELECT intBlockOnOverdueINV , intBlockOnOverdueORD , bitBlockOnOverdueORDConvert , decCreditBlockSILimit FROM tblCoOpts", connection, transaction);
                    using (SqlDataReader reader = _SqlComd.ExecuteReader())
                    {
                        if (reader.HasRows)
                        {
                            // Only the first row of tblCoOpts is read, whatever the table holds.
                            reader.Read();
                            // GetInt32 and GetDecimal throw on a NULL column value. That sends
                            // control to the outer catch, which rolls back and returns the
                            // exception message.
                            blockOnOverdue = reader.GetInt32(0);
                            decBlockInvLimit = reader.GetDecimal(3);
                        }
                        reader.Close();
                    }
                    // The exchange rate divides the limit in the foreign branch, so a rate of 0
                    // makes the decimal division throw. That failure also ends in the rollback
                    // through the outer catch.
                    if (document.IsForeign)
                    {
                        // The block limit is held in base currency. Foreign documents compare
                        // against the limit divided by the exchange rate, rounded to 2 places. For
                        // example, a limit of 1000 at a rate of 2 gives 500.00.
                        decOverDueMax = Math.Round(decBlockInvLimit / document.ExchangeRate, 2);
                    }
                    else
                    {
                        // Base-currency documents compare against the stored limit unchanged.
                        decOverDueMax = decBlockInvLimit;
                    }
                    // Sums the outstanding detail amounts of this customer's unsettled, non-zero
                    // invoices whose due date is before today. The base or foreign column is used
                    // according to each ledger row's own flag. Only the first result row is read.
                    SqlCommand overdueCommand = new SqlCommand("SELECT CASE tblCustTrans.bitIsForeign WHEN 0 THEN SUM(tblCustTransDT.decAmount) ELSE SUM(tblCustTransDT.decAmountF) END FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTransDT.lngCustTrID = tblCustTrans.lngCustTrID WHERE decInvAmount <> 0 AND bitSettled = 0 AND strCustName = @SQstrCustName AND dteDueDate < @SQAsAt GROUP BY tblCustTrans.bitIsForeign", connection, transaction);
                    // The customer is matched by number. If the customer was inserted above, this
                    // is the stored number from the saved record.
                    overdueCommand.Parameters.AddWithValue("@SQstrCustName", document.Customer.Number);
                    // The due-date comparison is strict, so an invoice due yesterday counts as
                    // overdue and one due today does not.
                    overdueCommand.Parameters.AddWithValue("@SQAsAt", DateTime.Today);
                    using (SqlDataReader reader = overdueCommand.ExecuteReader())
                    {
                        if (reader.HasRows)
                        {
                            reader.Read();
                            // When no unsettled, non-zero, past-due rows exist, the grouped query
                            // returns no rows. decOverDue then stays 0, and the block test below
                            // cannot throw.
                            decOverDue = reader.GetDecimal(0);
                        }
                        reader.Close();
                    }
                    // Blocks only when the company option is on, something is overdue and the
                    // overdue amount is at or above the limit. With a limit of 0, any positive
                    // overdue amount blocks the invoice.
                    if (blockOnOverdue != (int)mEnums.PL_ARCreditBlockOnOverdueINV.PL_ARCreditBlockOnOverdueINV_NoBlock && decOverDue > 0 && decOverDue >= decOverDueMax && document.DocumentType == DocumentTypes.SI)
                    {
                        // The message uses the configured name for a customer from the system
                        // variables. It is thrown before any document row exists.
                        throw new InvalidUserOperationException(string.Format("{0} has Overdue Invoices.", mSystemVariables.PL_NameCustomer));
                    }
                }
                #endregion

                #region Credit Check
                // The credit check runs only for invoices with the check requested, and only for
                // positive totals on customers under credit control.
                if (document.DoCreditCheck && document.DocumentType == DocumentTypes.SI)
                {
                    // Foreign documents are checked in the document currency, using TotalF and
                    // BalanceDueF. Base documents use Total and BalanceDue in the else branch.
                    if (document.IsForeign)
                    {
                        // A zero or negative foreign total skips the check, as does a customer
                        // that is not under credit control.
                        if (document.TotalF > 0 && document.Customer.CreditControl)
                        {
                            decimal decSelectedMaxCreditLimit = 0;
                            decimal decThisCreditlimit = 0;
                            decimal decCreditlimitoverride = 0;
                            decimal decBlockInvLimit = 0;
                            int blockOverCreditLimit = 0;
                            // Reads by ordinal like the overdue query: column 0 is the block limit
                            // and column 1 is the block option.
                            SqlCommand _SqlComd = new SqlCommand("SELECT decBlockOverCreditLimitINV , intBlockOverCreditLimitINV FROM tblCoOpts", connection, transaction);
                            using (SqlDataReader reader = _SqlComd.ExecuteReader())
                            {
                                if (reader.HasRows)
                                {
                                    reader.Read();
                                    decBlockInvLimit = reader.GetDecimal(0);
                                    blockOverCreditLimit = reader.GetInt32(1);
                                }
                                reader.Close();
                            }
                            // Converts the base-currency block limit the same way as the overdue
                            // limit. For example, 1000 at a rate of 4 gives 250.00.
                            decBlockInvLimit = Math.Round(decBlockInvLimit / document.ExchangeRate, 2);
                            // The balance comes from the customer object attached to the document,
                            // not from a query inside this transaction.
                            decimal decCCBalance = document.Customer.BalanceDueF;
                            decThisCreditlimit = document.Customer.CreditLimit;
                            decCreditlimitoverride = document.Customer.CreditLimitOverride;
                            DateTime dteCreditlimitoverride = document.Customer.CreditLimitExpiryDate;
                            //compare the current limit and set the limit.
                            decSelectedMaxCreditLimit = decThisCreditlimit;
                            // The override replaces the normal limit only when it is above 0 and
                            // its expiry date is on or after the document date. An override that
                            // expires the day before the document is ignored.
                            if (dteCreditlimitoverride >= document.DocumentDate && decCreditlimitoverride > 0)
                            {
                                // For example, a normal limit of 2000 and an override of 5000 that
                                // expires on or after the document date give a limit of 5000. With
                                // an override of 0, the 2000 limit stays.
                                decSelectedMaxCreditLimit = decCreditlimitoverride;
                            }

                            decimal decSelectedBalance;
                            // The foreign balance and the foreign document total are added in the
                            // document currency. For example, a foreign balance of 300 plus a
                            // total of 200 gives 500.
                            decSelectedBalance = decCCBalance + document.TotalF;
                            // All three conditions must hold to block. The balance must exceed the
                            // selected credit limit, the company option must be set to 2, and the
                            // balance must also exceed the block limit. With any other option
                            // value, over-limit invoices still post.
                            if (decSelectedBalance > decSelectedMaxCreditLimit && blockOverCreditLimit == 2 && decSelectedBalance > decBlockInvLimit)
                            {
                                // Thrown before the journal is posted or any document row is
                                // written. The outer catch then undoes whatever this transaction
                                // has done so far, including the customer, item and sales person
                                // inserts above.
                                throw new InvalidUserOperationException(string.Format("Processing this invoice will exceed this {0}'s credit limit. This transaction is cancelled.", mSystemVariables.PL_NameCustomer));
                            }
                        }
                    }
                    else
                    {
                        // Base-currency branch. As in the foreign branch, only a positive total
                        // and a customer under credit control are checked.
                        if (document.Total > 0 && document.Customer.CreditControl)
                        {
                            decimal decSelectedMaxCreditLimit = 0;
                            decimal decThisCreditlimit = 0;
                            decimal decCreditlimitoverride = 0;
                            decimal decBlockInvLimit = 0;
                            int blockOverCreditLimit = 0;
                            // The options row is read again here. Only one of the two branches
                            // runs for a given document.
                            SqlCommand _SqlComd = new SqlCommand("SELECT decBlockOverCreditLimitINV , intBlockOverCreditLimitINV FROM tblCoOpts", connection, transaction);
                            using (SqlDataReader reader = _SqlComd.ExecuteReader())
                            {
                                if (reader.HasRows)
                                {
                                    reader.Read();
                                    decBlockInvLimit = reader.GetDecimal(0);
                                    blockOverCreditLimit = reader.GetInt32(1);
                                }
                                reader.Close();
                            }
                            // Unlike the foreign branch, the block limit read above is used as
                            // stored, with no division by the exchange rate.
                            decimal decCCBalance = document.Customer.BalanceDue;
                            decThisCreditlimit = document.Customer.CreditLimit;
                            decCreditlimitoverride = document.Customer.CreditLimitOverride;
                            DateTime dteCreditlimitoverride = document.Customer.CreditLimitExpiryDate;
                            //compare the current limit and set the limit.
                            decSelectedMaxCreditLimit = decThisCreditlimit;
                            // This uses the same override rule as the foreign branch: a positive
                            // override that has not expired by the document date.
                            if (dteCreditlimitoverride >= document.DocumentDate && decCreditlimitoverride > 0)
                            {
                                decSelectedMaxCreditLimit = decCreditlimitoverride;
                            }
                            decimal decSelectedBalance;
                            // The base-currency balance is the stored balance plus this document.
                            // For example, 800 plus 300 is 1100, which is compared against the
                            // limit.
                            decSelectedBalance = decCCBalance + document.Total;
                            // For example, a combined balance of 1100 against a limit of 1000,
                            // with option 2 and a block limit of 500, blocks the invoice. With a
                            // block limit of 1200, the same invoice posts.
                            if (decSelectedBalance > decSelectedMaxCreditLimit && blockOverCreditLimit == 2 && decSelectedBalance > decBlockInvLimit)
                            {
                                // The message is the same as in the foreign branch, so callers
                                // cannot tell the two branches apart by the text.
                                throw new InvalidUserOperationException(string.Format("Processing this invoice will exceed this {0}'s credit limit. This transaction is cancelled.", mSystemVariables.PL_NameCustomer));
                            }
                        }
                    }
                }
                #endregion

                // Stock and ledger are posted before the rows that carry their numbers.
                PostSalesJournal(document);

                // The header insert text is chosen by release, and for Update_2 by database
                // version. The version ranges run contiguously from below 1163 to 1435 and above,
                // so exactly one branch matches. For any other release the command stays empty
                // with no connection and fails at ExecuteNonQuery, which lands in the catch and
                // rolls back.
                cmd = new SqlCommand();
                // ESK uses a single text that includes the strVAT column. The ESK parameter block
                // further down adds @strVAT to match. In every text, dteSystemDateTime takes the
                // server clock through getdate(), while dteSystemDate takes the document's
                // SystemDate parameter.
                if (Common.Release == Release.ESK)
                {
                    cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT) " +
                                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT)", connection, transaction);
                }
                else if (Common.Release == Release.Update_2)
                {
                    // Below 1163 the column list has no strVAT. The Update_2 parameter block adds
                    // @strVAT only from 1163 on, so the two stay in step.
                    if (Common.DatabaseVersion < 1163)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc)", connection, transaction);
                    }
                    // From 1163 the strVAT column is added.
                    if (Common.DatabaseVersion >= 1163 && Common.DatabaseVersion < 1200)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT)", connection, transaction);
                    }
                    // From 1200 strDelMethodCode is added. Its parameter is added under the same
                    // 1200 gate below.
                    if (Common.DatabaseVersion >= 1200 && Common.DatabaseVersion < 1212)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode)", connection, transaction);
                    }
                    // From 1212 the total weight and volumetric weight columns are added, matching
                    // the 1212 parameter gate.
                    if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1221)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode, " +
                                            "decTotalWeight,decTotalVolWeight) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight)", connection, transaction);
                    }
                    // From 1221 the delivery cost, foreign delivery cost and formatted delivery
                    // cost columns are added, matching the 1221 parameter gate.
                    if (Common.DatabaseVersion >= 1221 && Common.DatabaseVersion < 1255)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode, " +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted)", connection, transaction);
                    }
                    // From 1255 bitShipmentsAuditTrail is written as the literal 0, so it needs no
                    // parameter.
                    if (Common.DatabaseVersion >= 1255 && Common.DatabaseVersion < 1273)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode, " +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0)", connection, transaction);
                    }
                    // From 1273 intRevisionNumber is written as the literal 1.
                    if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1280)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1)", connection, transaction);
                    }
                    // From 1280 strStoreNumber and strEDI are written as NULL literals.
                    if (Common.DatabaseVersion >= 1280 && Common.DatabaseVersion < 1320)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL)", connection, transaction);
                    }
                    // From 1320 bitNoPODRequired is written as 0.
                    if (Common.DatabaseVersion >= 1320 && Common.DatabaseVersion < 1333)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0)", connection, transaction);
                    }
                    // From 1333 intSalesAccrualProcess is written as 0.
                    if (Common.DatabaseVersion >= 1333 && Common.DatabaseVersion < 1339)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired,intSalesAccrualProcess) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0,0)", 
                                            connection, transaction);
                    }
                    // From 1339 bitIsFromWorkshop is written as 0.
                    if (Common.DatabaseVersion >= 1339 && Common.DatabaseVersion < 1344)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired,intSalesAccrualProcess,bitIsFromWorkshop) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0,0,0)", connection, transaction);
                    }
                    // From 1344 bitNewsSubscribed and strEmail are written as NULL, and
                    // intDocumentSourceModules as 0.
                    if (Common.DatabaseVersion >= 1344 && Common.DatabaseVersion < 1358)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired,intSalesAccrualProcess,bitIsFromWorkshop,bitNewsSubscribed,strEmail, " +
                                            "intDocumentSourceModules) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0,0,0,NULL, NULL, 0)",
                                            connection, transaction);
                    }
                    // From 1358 strLPO is written as an empty string, not NULL.
                    if (Common.DatabaseVersion >= 1358 && Common.DatabaseVersion < 1435)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired,intSalesAccrualProcess,bitIsFromWorkshop,bitNewsSubscribed,strEmail, " +
                                            "intDocumentSourceModules, strLPO) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0,0,0,NULL, NULL, 0, '')",
                                            connection, transaction);
                    }
                    // This last range has no upper bound, so any newer database version uses this
                    // text, with varDocumentSignature written as NULL.
                    if (Common.DatabaseVersion >= 1435)
                    {
                        cmd = new SqlCommand("insert into tblInvoiceDoc(strInvDocID,lngInvTrackID,lngJourID,dteSystemDate,dteJournalDate,dteRequired,strUserName,strCustName,strSoldTo,strShipTo, " +
                                            "strReference,decSubTotal,decVAT,decTotal,bitFromSO,strOrdDocID,bitHistoryTrans,strNotes,bitPrinted,bitEmailed,intPaidBy,intAccount,strSalesName, " +
                                            "strAddInfo,bitReserved,strCurrency,bitIsForeign,decSubTotalF,decVATF,decTotalF,decExchange,strTerm,intDept,strField1,strField2,strField3, " +
                                            "strField4,strField5,strField6,strField7,strField8,strField9,strField10,strField11,strField12,strSubFormated,strVATFormatted,strTotFormatted, " +
                                            "dteField13,dteField14,decDiscPerc,decDiscAmt,decDiscAmtF,strDiscFormatted,strOrdFQDocID,strStatusTypeCode,strCNReasonCode,bitBookmark, " +
                                            "dteSystemDateTime,strPaidBy,intSentDoc,strVAT,strDelMethodCode," +
                                            "decTotalWeight,decTotalVolWeight, decDeliveryCost, decDeliveryCostF, strDeliveryCostFormatted, bitShipmentsAuditTrail, intRevisionNumber, " +
                                            "strStoreNumber, strEDI,bitNoPODRequired,intSalesAccrualProcess,bitIsFromWorkshop,bitNewsSubscribed,strEmail, " +
                                            "intDocumentSourceModules, strLPO,varDocumentSignature) " +
                                            "values (@strInvDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, " +
                                            "@strReference, @decSubTotal, @decVAT, @decTotal, @bitFromSO, @strOrdDocID, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strSalesName, " +
                                            "@strAddInfo, @bitReserved, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, " +
                                            "@strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                            "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @strCNReasonCode, @bitBookmark, " +
                                            "getdate(), @strPaidBy, @intSentDoc, @strVAT,@strDelMethodCode,@decTotalWeight,@decTotalVolWeight, @decDeliveryCost, @decDeliveryCostF, @strDeliveryCostFormatted,0,1, NULL, NULL,0,0,0,NULL, NULL, 0, '', NULL)",
                                            connection, transaction);
                    }
                }
                // Parameters are added for every name used in any branch. Columns that some
                // versions fill with literals (0, 1, NULL, '') get no parameter. When adding a
                // column, add both its name and its value in the matching version branch, and add
                // the parameter under the same version gate below.
                cmd.Parameters.AddWithValue("@strInvDocID", document.DocumentNumber);
                // The tracking ID here and the journal ID on the next line are read from instance
                // state after PostSalesJournal has run above.
                cmd.Parameters.AddWithValue("@lngInvTrackID", oInvEntries.InvTrackingID);
                cmd.Parameters.AddWithValue("@lngJourID", journalID);
                // The header's system date comes from the document, while the tax and ledger rows
                // below use DateTime.Today for theirs.
                cmd.Parameters.AddWithValue("@dteSystemDate", document.SystemDate);
                cmd.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                cmd.Parameters.AddWithValue("@dteRequired", document.RequiredDate);
                cmd.Parameters.AddWithValue("@strUserName", document.UserName);
                // The header, the tax rows, the ledger rows and the balance updates all identify
                // the customer by this number.
                cmd.Parameters.AddWithValue("@strCustName", document.Customer.Number);
                cmd.Parameters.AddWithValue("@strSoldTo", document.SoldTo);
                cmd.Parameters.AddWithValue("@strShipTo", document.ShipTo);
                cmd.Parameters.AddWithValue("@strReference", document.Reference);
                // The discount values are bound for every release and version, because every
                // header text includes the discount columns.
                cmd.Parameters.AddWithValue("@decDiscPerc", document.DiscountPerc);
                cmd.Parameters.AddWithValue("@decSubTotal", document.SubTotal);
                cmd.Parameters.AddWithValue("@decDiscAmt", document.DiscountAmt);
                cmd.Parameters.AddWithValue("@decVAT", document.VAT);
                cmd.Parameters.AddWithValue("@decTotal", document.Total);
                cmd.Parameters.AddWithValue("@bitFromSO", document.IsFromOrder);
                // The order ID is stored only for documents flagged as coming from an order.
                if (!document.IsFromOrder)
                {
                    cmd.Parameters.AddWithValue("@strOrdDocID", DBNull.Value);
                }    
                else
                {
                    // ConvertingDocNumber is stored here as the order ID. It is also stored as the
                    // order number in tblCustTrans below, whether or not this flag is set.
                    cmd.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                }                
                cmd.Parameters.AddWithValue("@bitHistoryTrans", document.IsHistoryTrans);
                cmd.Parameters.AddWithValue("@strNotes", document.Notes);
                cmd.Parameters.AddWithValue("@bitPrinted", document.IsPrinted);
                cmd.Parameters.AddWithValue("@bitEmailed", document.IsEmailed);
                // The tender is stored twice: its index here and its name in strPaidBy further
                // down.
                cmd.Parameters.AddWithValue("@intPaidBy", document.TenderType.Index);
                // An account number with no value is stored as NULL.
                if (!document.AccountNumber.HasValue)
                {
                    cmd.Parameters.AddWithValue("@intAccount", DBNull.Value);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@intAccount", document.AccountNumber);
                }
                // The name is stored only for a sales person that exists, either already or after
                // the insert above. Otherwise NULL is stored, even if a name was given.
                if (document.SalesPerson.Exists)
                {
                    cmd.Parameters.AddWithValue("@strSalesName", document.SalesPerson.SalesName);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@strSalesName", DBNull.Value);
                }    
                cmd.Parameters.AddWithValue("@strAddInfo", document.AdditionalInfo);
                cmd.Parameters.AddWithValue("@bitReserved", document.IsReserved);
                cmd.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                cmd.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                cmd.Parameters.AddWithValue("@decSubTotalF", document.SubTotalF);
                    cmd.Parameters.AddWithValue("@decDiscAmtF", document.DiscountAmtF);
                cmd.Parameters.AddWithValue("@decVATF", document.VATF);
                cmd.Parameters.AddWithValue("@decTotalF", document.TotalF);
                // This is the same exchange rate that divided the block limits in the foreign
                // credit and overdue checks above.
                cmd.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                // Only the term's name is stored. The full term object is used later to work out
                // the ledger's discount expiry and due date.
                cmd.Parameters.AddWithValue("@strTerm", document.Term.Name);
                // Department 0 is stored as NULL, here and in tblTax.
                if (document.Department == 0)
                {
                    cmd.Parameters.AddWithValue("@intDept", DBNull.Value);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@intDept", document.Department);
                }    
                // The twelve text fields map one to one onto strField1 to strField12, and their
                // values are passed through unchanged.
                cmd.Parameters.AddWithValue("@strField1", document.Field01);
                cmd.Parameters.AddWithValue("@strField2", document.Field02);
                cmd.Parameters.AddWithValue("@strField3", document.Field03);
                cmd.Parameters.AddWithValue("@strField4", document.Field04);
                cmd.Parameters.AddWithValue("@strField5", document.Field05);
                cmd.Parameters.AddWithValue("@strField6", document.Field06);
                cmd.Parameters.AddWithValue("@strField7", document.Field07);
                cmd.Parameters.AddWithValue("@strField8", document.Field08);
                cmd.Parameters.AddWithValue("@strField9", document.Field09);
                cmd.Parameters.AddWithValue("@strField10", document.Field10);
                cmd.Parameters.AddWithValue("@strField11", document.Field11);
                cmd.Parameters.AddWithValue("@strField12", document.Field12);
                cmd.Parameters.AddWithValue("@strSubFormated", document.FormattedSubtotal);
                cmd.Parameters.AddWithValue("@strDiscFormatted", document.FormattedDiscountAmt);
                cmd.Parameters.AddWithValue("@strVATFormatted", document.FormattedVAT);
                cmd.Parameters.AddWithValue("@strTotFormatted", document.FormattedTotal);
                // Field13 and Field14 go to the date columns dteField13 and dteField14.
                cmd.Parameters.AddWithValue("@dteField13", document.Field13);
                cmd.Parameters.AddWithValue("@dteField14", document.Field14);
                // An empty FQ document number, status or credit note reason is each stored as NULL
                // rather than as an empty string.
                if (document.FQDocumentNumber.Length == 0)
                {
                    cmd.Parameters.AddWithValue("@strOrdFQDocID", DBNull.Value);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@strOrdFQDocID", document.FQDocumentNumber);
                }                
                if (document.Status.Length == 0)
                {
                    cmd.Parameters.AddWithValue("@strStatusTypeCode", DBNull.Value);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@strStatusTypeCode", document.Status);
                }    
                if (document.CreditNoteReason.Length == 0)
                {
                    cmd.Parameters.AddWithValue("@strCNReasonCode", DBNull.Value);
                }
                else 
                {
                    cmd.Parameters.AddWithValue("@strCNReasonCode", document.CreditNoteReason);
                }    
                cmd.Parameters.AddWithValue("@bitBookmark", document.IsBookmark);       
                cmd.Parameters.AddWithValue("@strPaidBy", document.TenderType.Name);
                cmd.Parameters.AddWithValue("@intSentDoc", document.SentDoc);
                // These version gates must mirror the ranges used to pick the insert text above. A
                // placeholder that appears in the SQL without a parameter makes the insert fail.
                if (Common.Release == Release.ESK)
                {
                    // ESK binds @strVAT from the customer's VAT number, matching its single header
                    // text.
                    cmd.Parameters.AddWithValue("@strVAT", document.Customer.VATNumber);
                }
                else if (Common.Release == Release.Update_2)
                {
                    if (Common.DatabaseVersion >= 1163)
                    {
                        cmd.Parameters.AddWithValue("@strVAT", document.Customer.VATNumber);
                    }
                    if (Common.DatabaseVersion >= 1200)
                    {
                        // An empty delivery method code is stored as NULL.
                        if (document.DelMethodCode != "")
                        {
                            cmd.Parameters.AddWithValue("@strDelMethodCode", document.DelMethodCode);
                        }
                        else
                        {
                            cmd.Parameters.AddWithValue("@strDelMethodCode", DBNull.Value);
                        }
                    }
                    if (Common.DatabaseVersion >= 1212)
                    {
                        cmd.Parameters.AddWithValue("@decTotalWeight", document.TotalWeight);
                        cmd.Parameters.AddWithValue("@decTotalVolWeight", document.TotalVolWeight);
                    }
                    if (Common.DatabaseVersion >= 1221)
                    {
                        cmd.Parameters.AddWithValue("@decDeliveryCost", document.DelCost);
                        cmd.Parameters.AddWithValue("@decDeliveryCostF", document.DelCostF);
                        cmd.Parameters.AddWithValue("@strDeliveryCostFormatted", document.FormattedDelCost);
                    }
                }
                // A SQL error here, such as a constraint violation, throws to the outer catch and
                // rolls back everything written so far, including the journal posting.
                cmd.ExecuteNonQuery();

                // Optional fields are saved after the header row exists, within the same
                // transaction.
                SaveAROptionalFields(ref document, ref connection, ref transaction);
                            
                // Each line is written in list order, together with its own sales person, line
                // row, bin rows and serials. The list is the one rebuilt in the item step.
                foreach (DocumentLine line in document.Lines)
                {
                    #region Add Sales Person if Doesn't exist
                    // Line-level sales persons are created only for Update_2, under the same rule
                    // as the header: the record does not exist and a name is given.
                    if ((Common.Release == Release.Update_2) && (!line.SalesPerson.Exists && line.SalesPerson.SalesName.Length > 0))
                    {
                        errorMsg = string.Empty;
                        try
                        {
                            SalesPerson _SalesPerson = null;
                            if (SalesPersons.Save(Action.Insert, line.SalesPerson, ref connection, ref transaction, out _SalesPerson))
                            {
                                line.SalesPerson = _SalesPerson;
                            }
                        }
                        catch (Exception ex)
                        {
                            errorMsg = ex.Message;
                        }
                        if (errorMsg.Length > 0)
                        {
                            errorMessage = errorMsg;
                            // A failed line sales person insert stops posting after the header and
                            // any earlier lines were written. As above, this return skips the
                            // outer catch.
                            return false;
                        }
                    }
                    #endregion
                    // The default text is used for ESK. It ends with cost of goods and the
                    // extended description and has no sales name column.
                    string insertSQL;
                    // These inserts have no column list, so values bind by position. For each
                    // database version, the order and count of values must match the column order
                    // of tblInvoiceDocDT exactly. Literal 0 and null entries fill columns this
                    // method has no data for.
                    insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @decCOGS, @strPartExtendedDesc)";
                    // Update_2 starts from a shorter text with no cost of goods or extended
                    // description, and that text stays in use for database versions below 1128.
                    if (Common.Release == Release.Update_2)
                    {
                        insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit)";
                        // Each range below appends values to the previous range's list. From 1128
                        // the line sales name is added.
                        if (Common.DatabaseVersion >= 1128 && Common.DatabaseVersion < 1130)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName)";
                        }
                        // From 1130 the cost of goods follows the sales name.
                        if (Common.DatabaseVersion >= 1130 && Common.DatabaseVersion < 1145)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS)";
                        }
                        // From 1145 the sales order quantity and remaining quantity are added.
                        if (Common.DatabaseVersion >= 1145 && Common.DatabaseVersion < 1165)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain)";
                        }
                        // From 1165 the extended part description is added.
                        if (Common.DatabaseVersion >= 1165 && Common.DatabaseVersion < 1212)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc)";
                        }
                        // From 1212 the item weight and volumetric weight are added.
                        if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1219)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight)";
                        }
                        // From 1219 the container flag is added.
                        if (Common.DatabaseVersion >= 1219 && Common.DatabaseVersion < 1221)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem)";
                        }
                        // From 1221 the delivery cost flag is added.
                        if (Common.DatabaseVersion >= 1221 && Common.DatabaseVersion < 1256)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost)";
                        }
                        // From 1256 a literal 0 is appended after the delivery cost flag.
                        if (Common.DatabaseVersion >= 1256 && Common.DatabaseVersion < 1273)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0)";
                        }
                        // From 1273 the transaction field ID follows that literal.
                        if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1293)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0, @uidTransactionFieldID)";
                        }
                        // From 1293 the container item ID is added.
                        if (Common.DatabaseVersion >= 1293 && Common.DatabaseVersion < 1322)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0, @uidTransactionFieldID, @uidContainerItem)";
                        }
                        // From 1322 the used quantity is added.
                        if (Common.DatabaseVersion >= 1322 && Common.DatabaseVersion < 1333)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0, @uidTransactionFieldID, @uidContainerItem, @decUsedQty)";
                        }
                        // From 1333 six more literals (0, null, null, 0, null, null) fill columns
                        // that have no data here.
                        if (Common.DatabaseVersion >= 1333 && Common.DatabaseVersion < 1341)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0, @uidTransactionFieldID, @uidContainerItem, @decUsedQty, 0, null, null, 0, null, null)";
                        }
                        // From 1341 a final literal 0 is appended. This range has no upper bound.
                        if (Common.DatabaseVersion >= 1341)
                        {
                            insertSQL = "insert into tblInvoiceDocDT values (@strInvDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @decLastPPUnit, @strSalesName, @decCOGS, @decSOQty, @decSOQtyRemain, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight, @bitContainerItem, @bitDelCost, 0, @uidTransactionFieldID, @uidContainerItem, @decUsedQty, 0, null, null, 0, null, null, 0)";
                        }
                    }

                    clTaxCodeDefinition _defineTax = new clTaxCodeDefinition();

                    // An empty description is filled from the stored inventory item before the
                    // line is written.
                    line.Part.Description = !string.IsNullOrEmpty(line.Part.Description) ? line.Part.Description :
                        InventoryItems.GetDescriptionforInvParts(line.Part.Number, ref connection, ref  transaction);

                    // A new command is built for each line on the shared connection and
                    // transaction.
                    SqlCommand cmd2 = new SqlCommand(insertSQL, connection, transaction);
                    // The line row carries the header's document number, which by now has its IN-
                    // or CN- prefix, so both rows join on the same value.
                    cmd2.Parameters.AddWithValue("@strInvDocID", document.DocumentNumber);
                    // The line number ties this row to its bin and serial rows, its cost-of-goods
                    // lookup, its BOM components, its tax detail rows and any matching order line.
                    cmd2.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                    cmd2.Parameters.AddWithValue("@strPartNumber", line.Part.Number);
                    cmd2.Parameters.AddWithValue("@strLocation", line.Location);
                    cmd2.Parameters.AddWithValue("@strPartDesc", line.Part.Description);
                    cmd2.Parameters.AddWithValue("@decQty", line.Quantity);
                    cmd2.Parameters.AddWithValue("@strUnit", line.UnitOfMeasure);
                    // The line type is stored as its integer enum value.
                    cmd2.Parameters.AddWithValue("@intType", (int)line.Type);
                    cmd2.Parameters.AddWithValue("@decPriceEaExc", line.UnitPriceExcl);
                    cmd2.Parameters.AddWithValue("@decLineTotExc", line.LineTotalExcl);
                    cmd2.Parameters.AddWithValue("@decLineTaxAmt", line.LineTaxAmt);
                    cmd2.Parameters.AddWithValue("@decPriceEaExcF", line.UnitPriceExclF);
                    cmd2.Parameters.AddWithValue("@decLineTotExcF", line.LineTotalExclF);
                    cmd2.Parameters.AddWithValue("@decLineTaxAmtF", line.LineTaxAmtF);     
                    // An empty tax code falls back to the customer's code for zero or positive
                    // inclusive prices. A negative inclusive price gets an empty code.
                    if (line.TaxCode.Length == 0)
                    {
                        if (line.UnitPriceIncl >= 0)
                        {
                            // The customer's tax code is a fallback for this row only.
                            // line.TaxCode itself is not changed.
                            cmd2.Parameters.AddWithValue("@strTaxCode", document.Customer.TaxCode);
                        }
                        else
                        {
                            cmd2.Parameters.AddWithValue("@strTaxCode", "");
                        }
                    }
                    else
                    {
                        cmd2.Parameters.AddWithValue("@strTaxCode", line.TaxCode);
                    }
                    cmd2.Parameters.AddWithValue("@decLineDiscPerc", line.LineDiscountPerc);
                    cmd2.Parameters.AddWithValue("@decLineDiscAmt", line.LineDiscountAmt);
                    cmd2.Parameters.AddWithValue("@decPriceEaInc", line.UnitPriceIncl);
                    cmd2.Parameters.AddWithValue("@decLineTotInc", line.LineTotalIncl);
                    // The tax object is stored as a serialized image only when tax is set up;
                    // otherwise it is NULL, with the type still set to Image.
                    if (_taxCodes.TaxNotSetup)
                    {
                        // Setting SqlDbType.Image keeps the NULL typed as an image value for the
                        // image column.
                        cmd2.Parameters.AddWithValue("@imgTaxObj", DBNull.Value).SqlDbType = SqlDbType.Image;
                    }
                    else
                    {
                        // TaxObjectSerialize turns the line's tax breakdown into bytes for the
                        // image column.
                        cmd2.Parameters.AddWithValue("@imgTaxObj", modTxFunctions.TaxObjectSerialize(line.TaxLine)).SqlDbType = SqlDbType.Image;
                    }
                    // Currency and the foreign flag come from the line here, while the header took
                    // them from the document.
                    cmd2.Parameters.AddWithValue("@strCurrency", line.CurrencyCode);
                    cmd2.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
                    cmd2.Parameters.AddWithValue("@decLineDiscAmtF", line.LineDiscountAmtF);
                    cmd2.Parameters.AddWithValue("@decEaIncTaxF", line.UnitPriceInclF);
                    cmd2.Parameters.AddWithValue("@decTotIncTaxF", line.LineTotalInclF);                   
                    // The six inventory fields and the twelve line fields map by number onto the
                    // matching parameters.
                    cmd2.Parameters.AddWithValue("@strInvField1", line.InvField01);
                    cmd2.Parameters.AddWithValue("@strInvField2", line.InvField02);
                    cmd2.Parameters.AddWithValue("@strInvField3", line.InvField03);
                    cmd2.Parameters.AddWithValue("@strInvField4", line.InvField04);
                    cmd2.Parameters.AddWithValue("@strInvField5", line.InvField05);
                    cmd2.Parameters.AddWithValue("@strInvField6", line.InvField06);
                    cmd2.Parameters.AddWithValue("@strLineField1", line.LineField01);
                    cmd2.Parameters.AddWithValue("@strLineField2", line.LineField02);
                    cmd2.Parameters.AddWithValue("@strLineField3", line.LineField03);
                    cmd2.Parameters.AddWithValue("@strLineField4", line.LineField04);
                    cmd2.Parameters.AddWithValue("@strLineField5", line.LineField05);
                    cmd2.Parameters.AddWithValue("@strLineField6", line.LineField06);
                    cmd2.Parameters.AddWithValue("@strLineField7", line.LineField07);
                    cmd2.Parameters.AddWithValue("@strLineField8", line.LineField08);
                    cmd2.Parameters.AddWithValue("@strLineField9", line.LineField09);
                    cmd2.Parameters.AddWithValue("@strLineField10", line.LineField10);
                    cmd2.Parameters.AddWithValue("@strLineField11", line.LineField11);
                    cmd2.Parameters.AddWithValue("@strLineField12", line.LineField12);
                    cmd2.Parameters.AddWithValue("@bitDiscountTax", line.IsVATDiscount);
                    // StockQuantity is stored here and also scales the BOM component quantities
                    // further down.
                    cmd2.Parameters.AddWithValue("@decStockQty", line.StockQuantity);
                    cmd2.Parameters.AddWithValue("@strStockUnit", line.StockUnitOfMeasure);
                    // Both costs come from line.Part. For a new item, that is the record returned
                    // by the insert above.
                    cmd2.Parameters.AddWithValue("@decStandardCost", line.Part.StandardCost);
                    cmd2.Parameters.AddWithValue("@decLastPPUnit", line.Part.LastPPPerUnit);
                    // Each gate here matches the version ranges of the Update_2 line texts. It
                    // adds a parameter from the version where its placeholder first appears, so a
                    // new column needs both a text change and a gate here.
                    if (Common.Release == Release.Update_2)
                    {
                        if (Common.DatabaseVersion >= 1128)
                        {
                            // A line sales person that does not exist is stored as NULL, even when
                            // a name was given.
                            if (line.SalesPerson.Exists)
                            {
                                cmd2.Parameters.AddWithValue("@strSalesName", line.SalesPerson.SalesName);
                            }
                            else
                            {
                                cmd2.Parameters.AddWithValue("@strSalesName", DBNull.Value);
                            }
                        }
                        if (Common.DatabaseVersion >= 1130)
                        {
                            decimal _COGS = 0;
                            // Cost of goods is looked up by line number only for ITEM lines; all
                            // other types store 0.
                            if (line.Type == ItemTypes.ITEM)
                            {
                                // The cost is taken from oInvEntries by line number. That is the
                                // same object whose tracking ID went into the header.
                                _COGS = oInvEntries.ReturnCOGS(line.LineNumber);
                            }
                            cmd2.Parameters.AddWithValue("@decCOGS", _COGS);
                        }
                        if (Common.DatabaseVersion >= 1145)
                        {
                            // The order quantities are written as the line carries them. The order
                            // itself is changed later, and only when the document was converted
                            // from a sales order.
                            cmd2.Parameters.AddWithValue("@decSOQty", line.SalesOrderQuantity);
                            cmd2.Parameters.AddWithValue("@decSOQtyRemain", line.SalesOrderQuantityRemaining);
                        }
                        if (Common.DatabaseVersion >= 1165)
                        {
                            cmd2.Parameters.AddWithValue("@strPartExtendedDesc", line.PartExtendedDesc);
                        }
                        if (Common.DatabaseVersion >= 1212)
                        {
                            cmd2.Parameters.AddWithValue("@decItemWeight", line.ItemWeight);
                            cmd2.Parameters.AddWithValue("@decVolumetricWeight", line.VolumetricWeight);
                        }
                        if (Common.DatabaseVersion >= 1219)
                        {
                            // Container, delivery-cost, ID and used-quantity columns get fixed
                            // defaults because documents posted here carry none of them.
                            cmd2.Parameters.AddWithValue("@bitContainerItem", false);
                        }
                        if (Common.DatabaseVersion >= 1221)
                        {
                            cmd2.Parameters.AddWithValue("@bitDelCost", false);
                        }
                        if (Common.DatabaseVersion >= 1273)
                        {
                            cmd2.Parameters.AddWithValue("@uidTransactionFieldID", System.Guid.Empty);
                        }
                        if (Common.DatabaseVersion >= 1293)
                        {
                            cmd2.Parameters.AddWithValue("@uidContainerItem", System.Guid.Empty);
                        }
                        if (Common.DatabaseVersion >= 1322)
                        {
                            // The used quantity is the only one of these defaults stored as NULL.
                            cmd2.Parameters.AddWithValue("@decUsedQty", DBNull.Value);
                        }
                    }
                    else if (Common.Release == Release.ESK)
                    {
                        // ESK binds cost of goods and the extended description, matching the last
                        // two values of its line text. Cost of goods follows the same ITEM-only
                        // rule as Update_2.
                        decimal _COGS = 0;
                        if (line.Type == ItemTypes.ITEM)
                        {
                            _COGS = oInvEntries.ReturnCOGS(line.LineNumber);
                        }
                        cmd2.Parameters.AddWithValue("@decCOGS", _COGS);
                        cmd2.Parameters.AddWithValue("@strPartExtendedDesc", line.PartExtendedDesc);
                    }
                    // Each line row is inserted before its bin rows and serials are written.
                    cmd2.ExecuteNonQuery();

                    // Bin rows and serials are written only for Update_2. Bin rows also need
                    // version 1298 or later, while the serial loop further down has no version
                    // gate.
                    if (Common.Release == Release.Update_2)
                    {
                        if (Common.DatabaseVersion >= 1298)
                        {
                            // loop through the array list and insert into invoice doc dt bin.
                            for (int i = 0; i < line.BinIds.Count; i++)
                            {
                                // One bin row is written per bin entry on the line, with the
                                // quantity held in that bin.
                                SqlCommand cmd2a = new SqlCommand("insert into tblInvoiceDocDTBin values (@strInvPDocID, @intLineNo, @lngBinID, @decQty)", connection, transaction);
                                // The bin row uses the same document number and line number as the
                                // line row it belongs to.
                                cmd2a.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                                cmd2a.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                                cmd2a.Parameters.AddWithValue("@lngBinID", line.BinIds[i].BinID);
                                // One row is written per bin entry. A line with no bin entries
                                // writes no bin rows and records no serials.
                                cmd2a.Parameters.AddWithValue("@decQty", line.BinIds[i].Quantity);
                                cmd2a.ExecuteNonQuery();
                            }
                        }
                        //Serial
                        for (int i = 0; i < line.BinIds.Count; i++)
                        {
                            // Serial numbers are recorded per bin, using the sales-invoice serial
                            // type for both invoices and credit notes.
                            TrackSerials("tblInvoiceDocDTSerial", "strInvDocID", line.LineNumber, document.DocumentNumber, line.Part.Number, Convert.ToInt32(mEntEnums.PL_SerialNumberTypes.SalesInvoice), line.Location, line.BinIds[i].BinID, line.BinIds[i].SerialNumbers, ref transaction);
                        }
                    }
                }

                // Component rows are built and saved only for Update_2 on database version 1325 or
                // later.
                if (Common.Release == Release.Update_2)
                {
                    if (Common.DatabaseVersion >= 1325)
                    {
                        // Component line numbers run on across the whole document starting at 1,
                        // not per invoice line.
                        int _SOBOMLine = 1;
                        // The components of all lines are gathered into this one list and then
                        // saved with a single call after the loop.
                        List<InvBOM> salesBom = new List<InvBOM>();

                        foreach (var invItem in document.Lines)
                        {
                            // Reads the bill of materials for each line's part. A part with no
                            // rows in tblInvBOM adds nothing to the list.
                            SqlCommand _SqlCmd = new SqlCommand("SELECT strPartItemNumber , intQtyToUse , strLocName FROM tblInvBOM WHERE strPartNumber = @SQPart", connection, transaction);
                            _SqlCmd.Parameters.AddWithValue("@SQPart", invItem.Part.Number);
                            using (SqlDataReader reader = _SqlCmd.ExecuteReader())
                            {
                                if (reader.HasRows)
                                {
                                    while (reader.Read())
                                    {
                                        // Each component quantity is its quantity per unit times
                                        // the line's stock quantity, rounded to 2 places. For
                                        // example, 2 per unit on a stock quantity of 3.5 gives
                                        // 7.00.
                                        InvBOM bomItem = new InvBOM()
                                        {
                                            strItemPartNumber = Convert.ToString(reader[0]),
                                            strLocName = invItem.Location,
                                            decQty = Math.Round((Convert.ToDecimal(reader[1]) * Convert.ToDecimal(invItem.StockQuantity)), 2),
                                            intMainLineNo = invItem.LineNumber,
                                            intLineNo = _SOBOMLine,
                                            strDocId = document.DocumentNumber,
                                            decBOMQty = Convert.ToDecimal(reader[1]),
                                            decSelling = 0
                                        };
                                        // Negative results are made positive, so a stock quantity
                                        // of -3 at 2 per unit gives 6, not -6.
                                        if (bomItem.decQty < 0 && bomItem.decQty.HasValue)
                                            bomItem.decQty *= -1;
                                        // Only the last bin of the line is kept on the component,
                                        // so a line spread over several bins records just one bin
                                        // ID.
                                        for (int i = 0; i < invItem.BinIds.Count; i++)
                                        {
                                            // A line with no bin entries leaves lngBinId unset on
                                            // the component.
                                            bomItem.lngBinId = invItem.BinIds[i].BinID.ToString();
                                        }
                                        salesBom.Add(bomItem);
                                        // The counter goes up once for each component read, across
                                        // all lines.
                                        _SOBOMLine = _SOBOMLine + 1;
                                    }
                                }
                                reader.Close();
                            }
                        }

                        // The prefix was added at the start, so for SI and CN documents these
                        // checks always pass. Any other document type saves no BOM rows.
                        if (document.DocumentType == DocumentTypes.CN && document.DocumentNumber.ToUpper().StartsWith("CN-"))
                        {
                            // The string passed tells SaveSalesBOM whether the rows belong to a
                            // credit note or to an invoice.
                            SaveSalesBOM(salesBom, connection, transaction, "CN");
                        }
                        else if ((document.DocumentType == DocumentTypes.SI) && document.DocumentNumber.ToUpper().StartsWith("IN-"))
                        {
                            SaveSalesBOM(salesBom, connection, transaction, "SI");
                        }
                    }
                }
                
                // Tax header and detail rows are written only when tax is set up. The same flag
                // decided whether the line rows got a serialized tax object.
                if (!_taxCodes.TaxNotSetup)
                {
                    #region Save to tblTax and tblTaxDT
                    long taxID;
                    // The next tax ID is max plus one, read inside the transaction. The header and
                    // all detail rows written below share this ID.
                    taxID = Convert.ToInt64(new SqlCommand("select isnull(max(lngTaxID), 0) + 1 from tblTax", connection, transaction).ExecuteScalar());

                    // Values bind by position, so their order must match the columns of tblTax.
                    SqlCommand _SqlComd3 = new SqlCommand("insert into tblTax values (@lngTaxID, @dteSystemDate, @dteJournalDate, @strUserName, @strInvOrPayID, @lngJournalID, @strVendCustName, @strDocNumber, @decAmount, @decVAT, @decTotal, @intModule, @intType, @strCurrency, @bitIsForeign, @decAmountF, @decVATF, @decTotalF, @decExchange, @intDept)", connection, transaction);
                    _SqlComd3.Parameters.AddWithValue("@lngTaxID", taxID);
                    _SqlComd3.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                    _SqlComd3.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                    _SqlComd3.Parameters.AddWithValue("@strUserName", document.UserName);
                    // The document number is written both as the invoice or payment ID and as the
                    // document number.
                    _SqlComd3.Parameters.AddWithValue("@strInvOrPayID", document.DocumentNumber);
                    _SqlComd3.Parameters.AddWithValue("@lngJournalID", journalID);
                    _SqlComd3.Parameters.AddWithValue("@strVendCustName", document.Customer.Number);
                    _SqlComd3.Parameters.AddWithValue("@strDocNumber", document.DocumentNumber);
                    // The tax amount is the value before discount: subtotal plus discount. For
                    // example, a subtotal of 90 and a discount of 10 give 100.
                    _SqlComd3.Parameters.AddWithValue("@decAmount", document.SubTotal + document.DiscountAmt);
                    _SqlComd3.Parameters.AddWithValue("@decVAT", document.VAT);
                    _SqlComd3.Parameters.AddWithValue("@decTotal", document.Total);
                    // Module and type are both the AR values, which mark these rows as sales tax.
                    _SqlComd3.Parameters.AddWithValue("@intModule", modTxFunctions.PL_TaxModule.AR);
                    _SqlComd3.Parameters.AddWithValue("@intType", modTxFunctions.PL_TaxType.AR);
                    // The currency here is the customer's, whereas the header and the tax detail
                    // rows use the document's currency code.
                    _SqlComd3.Parameters.AddWithValue("@strCurrency", document.Customer.CurrencyCode);
                    _SqlComd3.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                    // The foreign amount is worked out the same way. For example, a foreign
                    // subtotal of 45 and a foreign discount of 5 give 50.
                    _SqlComd3.Parameters.AddWithValue("@decAmountF", document.SubTotalF + document.DiscountAmtF);
                    _SqlComd3.Parameters.AddWithValue("@decVATF", document.VATF);
                    _SqlComd3.Parameters.AddWithValue("@decTotalF", document.TotalF);
                    _SqlComd3.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                    if (document.Department == 0)
                    {
                        _SqlComd3.Parameters.AddWithValue("@intDept", DBNull.Value);
                    }
                    else 
                    {
                        _SqlComd3.Parameters.AddWithValue("@intDept", document.Department);
                    }                    
                    // The header row is written before its detail rows, all of which carry the
                    // same taxID.
                    _SqlComd3.ExecuteNonQuery();

                    // One detail row is written per tax definition per line. A line with two
                    // definitions gives two rows, and a line with none gives no rows.
                    foreach (DocumentLine line in document.Lines)
                    {
                        for (int i = 0; i < line.TaxLine.Count; i++)
                        {
                            SqlCommand _SqlComd4 = new SqlCommand("insert into tblTaxDT (lngTaxID, intLine, strTaxCode, strTaxName, intStatus, decRate, bitRefundable, intType, decAmtSubTax, decTaxAmt, decTotOthTax, strCurrency, bitIsForeign, decAmtSubTaxF, decTaxAmtF, decTotOthTaxF) values (@lngTaxID, @intLine, @strTaxCode, @strTaxName, @intStatus, @decRate, @bitRefundable, @intType, @decAmtSubTax, @decTaxAmt, @decTotOthTax, @strCurrency, @bitIsForeign, @decAmtSubTaxF, @decTaxAmtF, @decTotOthTaxF)", connection, transaction);
                            _SqlComd4.Parameters.AddWithValue("@lngTaxID", taxID);
                            _SqlComd4.Parameters.AddWithValue("@intLine", line.LineNumber);
                            _SqlComd4.Parameters.AddWithValue("@strTaxCode", line.TaxCode);
                            _SqlComd4.Parameters.AddWithValue("@strTaxName", line.TaxLine[i].DefinitionName);
                            _SqlComd4.Parameters.AddWithValue("@intStatus", line.TaxLine[i].Status);
                            _SqlComd4.Parameters.AddWithValue("@decRate", line.TaxLine[i].Rate);
                            _SqlComd4.Parameters.AddWithValue("@bitRefundable", line.TaxLine[i].Refundable);
                            _SqlComd4.Parameters.AddWithValue("@intType", modTxFunctions.PL_TaxType.AR);
                            // The taxable amount and the tax amount come from the definition's own
                            // methods for this line.
                            _SqlComd4.Parameters.AddWithValue("@decAmtSubTax", line.TaxLine[i].ReturnAmountSubjectToTax());
                            _SqlComd4.Parameters.AddWithValue("@decTaxAmt", line.TaxLine[i].ReturnTaxAmount());
                            // "Other tax" is the line's total tax minus this definition's share.
                            // For example, a total of 15 with this share at 10 gives 5.
                            _SqlComd4.Parameters.AddWithValue("@decTotOthTax", line.TaxLine.ReturnTotalTax() - line.TaxLine[i].ReturnTaxAmount());
                            _SqlComd4.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                            _SqlComd4.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
                            // Foreign tax detail amounts are always written as 0 here.
                            _SqlComd4.Parameters.AddWithValue("@decAmtSubTaxF", 0.0);
                            _SqlComd4.Parameters.AddWithValue("@decTaxAmtF", 0.0);
                            _SqlComd4.Parameters.AddWithValue("@decTotOthTaxF", 0.0);
                            _SqlComd4.ExecuteNonQuery();
                        }
                    }
                    #endregion
                }
                
                // The term sets both the discount expiry date and the due date on the ledger row
                // below.
                term = document.Term;
                // The ledger ID is also max plus one inside the transaction. The detail row and
                // any credit-note allocation below reference it.
                custTransID = Convert.ToInt64(new SqlCommand("select isnull(max(lngCustTrID), 0) + 1 from tblCustTrans", connection, transaction).ExecuteScalar());
                #region Save to tblCustTrans
                // The insert has no column list, so values bind by position. The two optional
                // values appended below must follow the table's column order.
                custTransInsertSQL = "insert into tblCustTrans values (@lngCustTrID, @strCustID, @dteSystemDate, @dteJournalDate, @strUserName, @strInvDocID, @strInvDepNumber, @strSoNumber, @intTransType, @decInvAmount, @decInvAmountF, @strCurrency, @bitIsForeign, @decExchange, @bitDocReRated, @dteReRated, @decReRateCumltveValue, @bitSettled, @decDiscAvail, @decDiscAvailF, @dteDiscExpires, @dteDueDate";
                // These two gates test only the database version, not the release, unlike the
                // header and line inserts.
                if (Common.DatabaseVersion >= 1220)
                {
                    custTransInsertSQL += ",@strJEDocID";
                }
                if (Common.DatabaseVersion >= 1275)
                {
                    custTransInsertSQL += ",@strOrdDocID";
                }
                // The closing parenthesis is added only after the optional values have been
                // appended.
                custTransInsertSQL += ")";
                cmdCustTran = new SqlCommand(custTransInsertSQL, connection, transaction);
                cmdCustTran.Parameters.AddWithValue("@lngCustTrID", custTransID);
                cmdCustTran.Parameters.AddWithValue("@strCustID", document.Customer.Number);
                cmdCustTran.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                cmdCustTran.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                cmdCustTran.Parameters.AddWithValue("@strUserName", document.UserName);
                // The ledger row carries the prefixed document number, which links it to the
                // header row.
                cmdCustTran.Parameters.AddWithValue("@strInvDocID", document.DocumentNumber);
                // This is false only when the original number is exactly an empty string.
                // Otherwise the original number is stored, and the document reference is stored in
                // its place when it is empty.
                if (document.OriginalDocumentNumber != "" || document.OriginalDocumentNumber != string.Empty)
                {
                    cmdCustTran.Parameters.AddWithValue("@strInvDepNumber", document.OriginalDocumentNumber);
                }
                else
                {
                    cmdCustTran.Parameters.AddWithValue("@strInvDepNumber", document.Reference);
                }
                // The converting document number is stored whether or not the document is flagged
                // as coming from an order.
                cmdCustTran.Parameters.AddWithValue("@strSoNumber", document.ConvertingDocNumber);
                // Credit notes are recorded with the same invoice transaction type as invoices.
                cmdCustTran.Parameters.AddWithValue("@intTransType", mEnums.PL_CustTransType.Invoice);
                // The ledger amount is the document total after tax, in base currency here and in
                // foreign currency on the next line.
                cmdCustTran.Parameters.AddWithValue("@decInvAmount", document.Total);
                cmdCustTran.Parameters.AddWithValue("@decInvAmountF", document.TotalF);
                cmdCustTran.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                cmdCustTran.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                cmdCustTran.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                // A new ledger row starts as not re-rated, unsettled and with no discount
                // available. The overdue query above counts only rows with bitSettled set to 0.
                cmdCustTran.Parameters.AddWithValue("@bitDocReRated", false);
                cmdCustTran.Parameters.AddWithValue("@dteReRated", DBNull.Value);
                cmdCustTran.Parameters.AddWithValue("@decReRateCumltveValue", 0.0);
                cmdCustTran.Parameters.AddWithValue("@bitSettled", false);
                cmdCustTran.Parameters.AddWithValue("@decDiscAvail", 0.0);
                cmdCustTran.Parameters.AddWithValue("@decDiscAvailF", 0.0);
                // The discount expiry is SettleDays added to either the document date or the
                // statement date. For example, 10 March plus 30 days gives 9 April.
                if (term.SettleCalcBy == mEntEnums.PL_TermsSettleCalculatedFrom.TransactionDate)
                {
                    DateTime discEx = document.DocumentDate.AddDays(Convert.ToDouble(term.SettleDays));
                    cmdCustTran.Parameters.AddWithValue("@dteDiscExpires", discEx);
                }
                else
                {
                    // GetStatementDate works out a statement date from the document date using the
                    // term's statement setting. The settlement days are then counted from that
                    // date.
                    DateTime sdate = mSysFunctions.GetStatementDate(document.DocumentDate, term.StatementCalcBy);
                    sdate = sdate.AddDays(Convert.ToDouble(term.SettleDays));
                    cmdCustTran.Parameters.AddWithValue("@dteDiscExpires", sdate);
                }
                // Net terms add NetDays to either the document date or the statement date. Other
                // term types fall through to the calendar rules below.
                if (term.TermType == mEntEnums.PL_TermType.cdNet)
                {
                    // Net terms choose their base date separately from the discount expiry, so the
                    // two dates can start from different points.
                    if (term.NetCalcBy == mEntEnums.PL_TermsNetCalculatedFrom.TransactionDate)
                    {
                        // For example, 1 May plus 30 net days gives 31 May.
                        DateTime discEx = document.DocumentDate.AddDays(Convert.ToDouble(term.NetDays));
                        cmdCustTran.Parameters.AddWithValue("@dteDueDate", discEx);
                    }
                    else
                    {
                        DateTime sdate = mSysFunctions.GetStatementDate(document.DocumentDate, term.StatementCalcBy);
                        sdate = sdate.AddDays(Convert.ToDouble(term.NetDays));
                        cmdCustTran.Parameters.AddWithValue("@dteDueDate", sdate);
                    }
                }
                else
                {
                    // txnDate is only a step in the month arithmetic and is not stored.
                    DateTime txnDate = document.DocumentDate;
                    DateTime dueDate = document.DocumentDate;
                    switch (term.CalNetCalcBy)
                    {
                        // "Next" means the last day of the month two months after the document.
                        // For example, 15 January gives 31 March.
                        case mEntEnums.PL_TermsCalNetCalculatedBy.Next:
                            // AddMonths keeps the day within range, so 31 December moves to the
                            // end of February before the last day of that month is taken.
                            txnDate = document.DocumentDate.AddMonths(2);
                            dueDate = new DateTime(txnDate.Year, txnDate.Month, DateTime.DaysInMonth(txnDate.Year, txnDate.Month));
                            break;
                        // "Following" means the last day of the next month. For example, 15
                        // January gives the last day of February, and DaysInMonth handles leap
                        // years.
                        case mEntEnums.PL_TermsCalNetCalculatedBy.Following:
                            txnDate = document.DocumentDate.AddMonths(1);
                            dueDate = new DateTime(txnDate.Year, txnDate.Month, DateTime.DaysInMonth(txnDate.Year, txnDate.Month));
                            break;
                        // "Current" means the last day of the document's own month. For example,
                        // 15 January gives 31 January. Any other setting leaves the due date equal
                        // to the document date.
                        case mEntEnums.PL_TermsCalNetCalculatedBy.Current:
                            dueDate = new DateTime(document.DocumentDate.Year, document.DocumentDate.Month, DateTime.DaysInMonth(document.DocumentDate.Year, document.DocumentDate.Month));
                            break;
                    }
                    // This due date is what the overdue query compares with today when later
                    // invoices for this customer are checked.
                    cmdCustTran.Parameters.AddWithValue("@dteDueDate", dueDate);
                }
                if (Common.DatabaseVersion >= 1220)
                {
                    // Both optional values are written as NULL for a new ledger row.
                    cmdCustTran.Parameters.AddWithValue("@strJEDocID", DBNull.Value);
                }
                if (Common.DatabaseVersion >= 1275)
                {
                    cmdCustTran.Parameters.AddWithValue("@strOrdDocID", DBNull.Value);
                }
                cmdCustTran.ExecuteNonQuery();
                #endregion

                #region Save in tblCustTransDT
                // The single detail row records the full total as both the amount and the amount
                // owing.
                SqlCommand cmd4 = new SqlCommand("insert into tblCustTransDT (dteJournalDate, lngCustTrID, lngCustPayID, decAmount, intTransType, decAmtOwingAtTime, bitReversed, dteIntDate, decAmountF, decAmtOwingAtTimeF, bitIsForeign) values (@dteJournalDate, @lngCustTrID, @lngCustPayID, @decAmount, @intTransType, @decAmtOwingAtTime, @bitReversed, NULL, @decAmountF, @decAmtOwingAtTimeF, @bitIsForeign)", connection, transaction);
                cmd4.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                cmd4.Parameters.AddWithValue("@lngCustTrID", custTransID);
                // No payment is linked to a new document's detail row.
                cmd4.Parameters.AddWithValue("@lngCustPayID", DBNull.Value);
                cmd4.Parameters.AddWithValue("@decAmount", document.Total);
                // The amount owing equals the full amount because nothing has been paid against
                // the new document yet.
                cmd4.Parameters.AddWithValue("@decAmtOwingAtTime", document.Total);
                cmd4.Parameters.AddWithValue("@decAmountF", document.TotalF);
                cmd4.Parameters.AddWithValue("@decAmtOwingAtTimeF", document.TotalF);
                cmd4.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                // The detail type marks this as a customer invoice row, for invoices and credit
                // notes alike.
                cmd4.Parameters.AddWithValue("@intTransType", mEnums.PL_CustTransDTType.CustomerInvoice);
                // The row is written unreversed, so the balance recalculation below includes it.
                cmd4.Parameters.AddWithValue("@bitReversed", false);
                cmd4.ExecuteNonQuery();
                #endregion

                #region Save CN Allocations, Credit Notes only
                // Auto-allocation applies only to credit notes that carry an original document
                // number and only when the system option is on. Account tenders post against the
                // default bank; other tenders post against the tender's own account.
                if (document.OriginalDocumentNumber != "" || document.OriginalDocumentNumber != string.Empty)
                {
                    if (document.DocumentType == DocumentTypes.CN && mSystemVariables.PL_AutoApplyCreditNotes)
                    {
                        if (document.TenderType.IsAccount)
                        {
                            // custTransID ties the allocation to the ledger row just written, and
                            // the full base-currency total is applied.
                            ProcessCreditNote(document, 0, custTransID, document.IsForeign, oGLnJ.LinkedAccounts.DefaultBank, document.Total, document.TenderType.Index, document.TenderType.Name, ref connection, ref transaction);
                        }
                        else
                        {
                            // Non-account tenders pass their own account number instead of the
                            // default bank.
                            ProcessCreditNote(document, 0, custTransID, document.IsForeign, document.TenderType.AccountNumber, document.Total, document.TenderType.Index, document.TenderType.Name, ref connection, ref transaction);
                        }
                    }
                }
                #endregion

                #region Converted from orders
                // Runs for any document with a converting number, whether or not IsFromOrder is
                // set.
                if (document.ConvertingDocNumber.Length > 0)
                {
                    mEnums.PL_OrderDocType _ordTypeCN = mEnums.PL_OrderDocType.Sales;
                    SqlCommand cmdOrderTypeOfCN = new SqlCommand("select intDocType from tblOrderDoc where strOrdDocID = @strOrdDocID", connection, transaction);
                    cmdOrderTypeOfCN.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                    // A missing order row leaves the type as Sales, so the line-by-line update
                    // path runs.
                    object outputOrder = cmdOrderTypeOfCN.ExecuteScalar();
                    if (outputOrder != null)
                    {
                        // The stored integer is cast to the order type enum.
                        _ordTypeCN = (mEnums.PL_OrderDocType)Convert.ToInt32(outputOrder);
                    }
                    // Sales orders have their lines reduced. Any other order type is cleared as a
                    // whole in the else branch.
                    if (_ordTypeCN == mEnums.PL_OrderDocType.Sales)
                    {
                        #region Order info
                        // Only order lines with a remaining quantity are loaded. Lines already
                        // fully invoiced are neither matched nor rewritten.
                        SqlCommand cmdOrderLines = new SqlCommand("select strPartNumber, strLocation, intLineNo, decQty, decQtyRemaining, decStockQty, decStockQtyRemain from tblOrderDocDT where strOrdDocID = @strOrdDocID and decQtyRemaining <> 0", connection, transaction);
                        cmdOrderLines.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                        // The loaded open lines are held by line number for the matching below.
                        OrderConvert _oldLines = new OrderConvert();
                        using (SqlDataReader reader = cmdOrderLines.ExecuteReader())
                        {
                            while (reader.Read())
                            {
                                OrderLine _aLine = new OrderLine();
                                // Columns are read by ordinal in the order of the SELECT.
                                _aLine.PartNumber = Convert.ToString(reader[0]);
                                _aLine.Location = Convert.ToString(reader[1]);
                                _aLine.LineNo = Convert.ToInt32(reader[2]);
                                _aLine.QuantityOriginal = Convert.ToDecimal(reader[3]);
                                _aLine.QuantityOriginalRemaining = Convert.ToDecimal(reader[4]);
                                _aLine.QuantityOriginalStock = Convert.ToDecimal(reader[5]);
                                _aLine.QuantityOriginalStockRemaining = Convert.ToDecimal(reader[6]);
                                _oldLines.Add(_aLine);
                            }
                            reader.Close();
                        }
                        #endregion

                        #region update sales order lines
                        foreach (DocumentLine line in document.Lines)
                        {
                            // Invoice lines are matched to order lines by line number only.
                            // Invoice lines with no matching open order line leave the order
                            // unchanged.
                            if (_oldLines.LineExists(line.LineNumber))
                            {
                                // Both the invoice quantity and the stock quantity are recorded on
                                // the matched order line before its remaining values are worked
                                // out.
                                _oldLines.LineByLineNo(line.LineNumber).QuantityOnInvoice = line.Quantity;
                                _oldLines.LineByLineNo(line.LineNumber).QuantityOnInvoiceStock = line.StockQuantity;
                            }
                        }

                        // Every loaded open line is written back, including lines not on this
                        // invoice, which had no invoice quantity set above.
                        foreach (KeyValuePair<int, OrderLine> line in _oldLines.Lines)
                        {
                            SqlCommand cmdOrdDocUpdate = new SqlCommand("update tblOrderDocDT set decQtyRemaining = @decQtyRemaining, decStockQtyRemain = @decStockQtyRemain, strPartExtendedDesc = @strPartExtendedDesc where strOrdDocID = @strOrdDocID and intLineNo = @intLineNo", connection, transaction);
                            // The new remaining quantities come from the order line's own methods,
                            // based on the quantities read from the order and the invoice
                            // quantities set above.
                            cmdOrdDocUpdate.Parameters.AddWithValue("@decQtyRemaining", line.Value.QuantityRemaining());
                            cmdOrdDocUpdate.Parameters.AddWithValue("@decStockQtyRemain", line.Value.QuantityRemainingStock());
                            cmdOrdDocUpdate.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                            cmdOrdDocUpdate.Parameters.AddWithValue("@intLineNo", line.Value.LineNo);
                            cmdOrdDocUpdate.Parameters.AddWithValue("@strPartExtendedDesc", line.Value.PartExtendDesc);
                            // Each update targets one order line by document ID and line number.
                            cmdOrdDocUpdate.ExecuteNonQuery();
                        }
                        #endregion

                        #region update order header, clear the order
                        // The order is cleared when every line is complete, or when the customer
                        // closes partial back orders regardless of what remains.
                        if (_oldLines.IsCompleted() || document.Customer.AllowPartialBackOrders == NorreLio.Classes.mEnums.PL_ARPartialBackorders.PartialBackOrderClose)
                        {
                            // Clearing sets bitCleared, which takes the order out of the
                            // open-order totals recalculated further down.
                            SqlCommand cmdOrderHeader = new SqlCommand("update tblOrderDoc set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdDocID = @strOrdDocID", connection, transaction);
                            // The user recorded on the order is the session user from Common, not
                            // the document's UserName.
                            cmdOrderHeader.Parameters.AddWithValue("@strUserName", Common.Username);
                            cmdOrderHeader.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                            cmdOrderHeader.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                            cmdOrderHeader.Parameters.AddWithValue("@strPartExtendedDesc", document.PartExtendedDesc);
                            cmdOrderHeader.ExecuteNonQuery();
                        }
                        #endregion

                        #region update allocated in inventory
                        // SyncAllocated receives the order number and the database version. It
                        // runs after the order lines have been rewritten.
                        clInvAllocated allocated = new clInvAllocated();
                        // Allocated stock is resynced from the order after its remaining
                        // quantities change, and still within the transaction.
                        allocated.SyncAllocated(ref connection, ref transaction, false, document.ConvertingDocNumber, null, Common.DatabaseVersion);
                        #endregion

                        #region update customer's open orders
                        SqlCommand _oorCmd = new SqlCommand("UPDATE tblCustomers SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @CustNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @CustNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strCustName = @CustNumber2", connection, transaction);
                        _oorCmd.Parameters.AddWithValue("@CustNumber1", document.Customer.Number);
                        _oorCmd.Parameters.AddWithValue("@CustNumber2", document.Customer.Number);
                        #endregion

                    }
                    else
                    {
                        // Non-sales orders are cleared outright with no line updates.
                        SqlCommand cmdOrderHeader = new SqlCommand("update tblOrderDoc set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdDocID = @strOrdDocID", connection, transaction);
                        cmdOrderHeader.Parameters.AddWithValue("@strUserName", Common.Username);
                        cmdOrderHeader.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                        cmdOrderHeader.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                        // The clear runs without reading or changing any order lines.
                        cmdOrderHeader.ExecuteNonQuery();
                    }
                }
                #endregion

                #region Update associated data
                // Open orders are recalculated for every document, not just converted ones. Each
                // uncleared sales-order line contributes its unit price multiplied by the quantity
                // still remaining, rounded to 2 places. For example, a line total of 100 over a
                // quantity of 4 with 1 remaining gives 25.00.
                SqlCommand cmdUpdateCust = new SqlCommand("UPDATE tblCustomers SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strCustName = @Cust2", connection, transaction);
                // The same customer number fills both placeholders: one in the subqueries and one
                // in the outer WHERE.
                cmdUpdateCust.Parameters.AddWithValue("@Cust1", document.Customer.Number);
                cmdUpdateCust.Parameters.AddWithValue("@Cust2", document.Customer.Number);
                // Lines of cleared orders and of non-sales document types are left out of the sum.
                cmdUpdateCust.ExecuteNonQuery();
                // Balances and year-to-date totals are recalculated from the stored rows rather
                // than incremented. Because this runs after the header and ledger inserts, the new
                // document is already included. Only unreversed ledger details count toward the
                // balance. Year-to-date totals count only non-history invoices dated on or after
                // the start of the current year.
                cmdUpdateCust = new SqlCommand("update tblCustomers set decBalDue = (select isnull(sum(tblCustTransDT.decAmount), 0) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0), decYTDPurch = (select isnull(sum(decTotal), 0) from tblInvoiceDoc where strCustName = @Customer and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), decBalDueF = (select isnull(sum(tblCustTransDT.decAmountF), 0) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0), decYTDPurchF = (select isnull(sum(decTotalF), 0) from tblInvoiceDoc where strCustName = @Customer and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts) where strCustName = @Customer", connection, transaction);
                // The balance, the foreign balance and both year-to-date totals are set in one
                // statement.
                cmdUpdateCust.Parameters.AddWithValue("@Customer", document.Customer.Number);
                // The year start comes from the system variables, and invoices dated before it
                // drop out of the year-to-date totals. Credit notes are written to the same header
                // table, so their totals are summed as well.
                cmdUpdateCust.Parameters.AddWithValue("@CurrentYrStarts", mSysVariables.dteCurrentYearBegan);
                cmdUpdateCust.ExecuteNonQuery();
                // The sales person's year-to-date figure is rebuilt from header rows by sales
                // name. Line-level sales persons are not counted.
                SqlCommand _updYtdSale = new SqlCommand("update tblSalesPersons set decYTDSales = (select isnull(sum(decTotal), 0) from tblInvoiceDoc where strSalesName = @SalesPerson and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts) where strSalesName = @SalesPerson", connection, transaction);
                // When this name matches no sales person row, the update changes nothing.
                _updYtdSale.Parameters.AddWithValue("@SalesPerson", document.SalesPerson.SalesName);
                _updYtdSale.Parameters.AddWithValue("@CurrentYrStarts", mSysVariables.dteCurrentYearBegan);
                _updYtdSale.ExecuteNonQuery();
                #endregion

                #region Save Last IDs
                // Receives the counter value produced by the second GenerateDocumentNumber call,
                // which is the value that gets saved.
                long lastIDsBeforeTran;
                lastIDsBeforeTran = 0;
                // Generates the next number again and saves the counter only when it equals the
                // number being posted. A caller-supplied number that differs from the counter's
                // next value therefore leaves the stored counter unchanged. The save runs inside
                // the transaction, so it is rolled back with the document.
                string currID = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastIDsBeforeTran);
                if (currID == document.DocumentNumber)
                {
                    // The counter is saved inside the same transaction, after every other write
                    // and just before the commit.
                    Common.LastIDs.Save(lastIDsBeforeTran, ref connection, ref transaction, document.DocumentType);
                }
                #endregion
                #endregion

                // Committing here makes the customer, item, document, tax, ledger and order
                // changes permanent together.
                transaction.Commit();
                // success is set only after Commit returns. A commit that throws goes to the catch
                // instead.
                success = true;
                errorMsg = string.Empty;
            }
            catch (Exception ex)
            {
                // Rolls back every write made in this transaction.
                if (transaction != null)
                {
                    transaction.Rollback();
                }
                success = false;
                // The exception's message becomes errorMessage, and the exception itself is not
                // rethrown.
                errorMsg = ex.Message;
            }
            finally
            {
                // Errors while closing are ignored so the message from the body is the one
                // returned.
                try
                {
                    // Closes the connection whether the method committed, rolled back or returned
                    // early.
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch
                {
                }
            }
            // errorMsg is empty after a commit and holds the failure message after the catch.
            errorMessage = errorMsg;
            return success;
        }

		#endregion	
	}
}
