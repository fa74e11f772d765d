/*
 * Saves sales freehand quotes, quotes and orders, builds generated discount, delivery and
 * difference lines, and balances line tax against the document. It also posts invoices and credit
 * notes to stock and the ledger, applies credit notes, tracks bins and serials, maps and posts
 * customer receipts from XML, and reads sales documents back. The process methods share the
 * class's connection and transaction fields: each opens the connection if needed, takes a number
 * from the loaded counters, writes in one transaction, then commits or rolls back and closes.
 * calculateTax must run before lines are inserted, and PostSalesJournal creates the journal that
 * AddSalesEntry writes to.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using NorreLio.Integration.AR;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region Quotes and Orders

        /// <summary>
        /// Saves a sales freehand quote in tblOrderDocFQ and tblOrderDocFQDT. A freehand quote may
        /// name no customer and parts that are not in stock, so neither customers nor items are
        /// created, and nothing is posted. Returns true once the transaction commits, otherwise
        /// false with the exception message.
        /// </summary>
        private bool ProcessSalesFHQuote(Document document, out string errorMessage)
        {
            // success turns true only after the commit; errorMsg stays empty on success and holds
            // the exception message otherwise, and both reach the caller through the out parameter
            // and return value after the finally block.
            bool success = false;
            string errorMsg = string.Empty;
            try
            {
                // The connection is the class's shared field; it is opened here only when it is
                // not already open, and the finally block closes it whatever the outcome.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // GetLastIDs loads the document counters that GenerateDocumentNumber reads, so it
                // must run before a number is made here and before the counter check near the end.
                Common.GetLastIDs(connection);
                // An empty number leaves numbering to the counter; a number the caller sent is
                // kept as it is. The out value is not used here, because the counter is saved
                // later inside the transaction.
                if (document.DocumentNumber.Length == 0)
                {
                    long lastID;
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastID);
                }
                // Only a quote not converted from another document gets the company's default
                // quote notes in front of its own, joined by a newline; for example notes "Rush"
                // after default notes "Valid 30 days" become "Valid 30 days", newline, "Rush". A
                // converted document keeps its notes unchanged.
                if (document.ConvertingDocNumber.Length == 0)
                {
                    document.Notes = string.Format("{0}{1}{2}", Common.CompanyOptions.Notes_SQ, Environment.NewLine, document.Notes);
                }

                // The receivables tax codes are loaded on the open connection before the
                // transaction begins; calculateTax reads them, including their TaxNotSetup flag.
                _taxCodesAR = new clTaxCodes(modTxFunctions.PL_TaxType.AR, ref connection);
                // Every write after this point, the counter save included, belongs to this one
                // transaction, so a failure anywhere leaves neither a header without lines nor a
                // moved counter.
                transaction = connection.BeginTransaction();

                // calculateTax fills each line's tax and amounts including tax and throws when the
                // lines' tax or total differ from the document's by more than 0.05; it must run
                // before the inserts, which store those amounts.
                calculateTax(ref transaction, document, _taxCodesAR, document.Total, document.VAT, document.SubTotal);

                // The cost is what the lines cost at their standard cost; the markup is what the
                // quote earns over it. For example, a subtotal of 150 over a cost of 100 gives 50.
                document.TotalCost = document.Lines.Sum(l => l.StandardCost * l.Quantity);
                // A subtotal below the cost gives a negative markup; nothing here prevents it.
                document.TotalMarkup = document.SubTotal - document.TotalCost;

                // Printed, emailed, cleared and declined are written as literal zeros, so a new
                // quote starts unprinted, unemailed, open and not declined. Every other
                // placeholder needs a parameter from the lines below or from
                // AddSalesHeaderParameters, or the insert fails and the save rolls back.
                SqlCommand cmd = new SqlCommand("insert into tblOrderDocFQ (strOrdFQDocID, dteSystemDate, dteJournalDate, dteRequired, strUserName, strCustName, strSoldTo, strShipTo, strReference, decSubTotal, decVAT, decTotal, " +
                                                "strNotes, bitPrinted, bitEmailed, bitCleared, strSalesName, strAddInfo, strCurrency, bitIsForeign, decSubTotalF, decVATF, decTotalF, decExchange, strTerm, intDept, " +
                                                "strField1, strField2, strField3, strField4, strField5, strField6, strField7, strField8, strField9, strField10, strField11, strField12, strSubFormated, strVATFormatted, strTotFormatted, " +
                                                "dteField13, dteField14, decDiscPerc, decDiscAmt, decDiscAmtF, strDiscFormatted, strStatusTypeCode, bitBookmark, decTotalCost, decTotalMarkup, bitApproved, strApprovedBy, dteApproved, bitDeclined) " +
                                                "values (@strOrdFQDocID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, @strReference, @decSubTotal, @decVAT, @decTotal, " +
                                                "@strNotes, 0, 0, 0, @strSalesName, @strAddInfo, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, " +
                                                "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                                "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strStatusTypeCode, @bitBookmark, @decTotalCost, @decTotalMarkup, @bitApproved, @strApprovedBy, @dteApproved, 0)", connection, transaction);
                // The document ID parameter is added here because its name differs between the
                // freehand and the ordinary quote tables, so the shared header helper leaves it
                // out.
                cmd.Parameters.AddWithValue("@strOrdFQDocID", document.DocumentNumber);
                // AddSalesHeaderParameters adds the header parameters both quote tables name
                // alike; it reads the sales person and term directly, so both must be set on the
                // document.
                AddSalesHeaderParameters(cmd, document);
                cmd.Parameters.AddWithValue("@decTotalCost", document.TotalCost);
                cmd.Parameters.AddWithValue("@decTotalMarkup", document.TotalMarkup);
                // Without the approval option a quote counts as approved by its author when saved.
                cmd.Parameters.AddWithValue("@bitApproved", document.IsApproved);
                // An unapproved quote stores an empty approver and, below, a NULL approval date;
                // an approved one stores its own user name and today's date without a time.
                cmd.Parameters.AddWithValue("@strApprovedBy", document.IsApproved ? document.UserName : string.Empty);
                if (document.IsApproved)
                {
                    cmd.Parameters.AddWithValue("@dteApproved", DateTime.Today);
                }
                else
                {
                    cmd.Parameters.AddWithValue("@dteApproved", DBNull.Value);
                }
                // The header is inserted before its lines, within the same transaction.
                cmd.ExecuteNonQuery();

                // Lines are inserted in list order with the LineNumber each already carries;
                // nothing here renumbers them or checks for duplicates.
                foreach (DocumentLine line in document.Lines)
                {
                    SqlCommand cmdLine = new SqlCommand("insert into tblOrderDocFQDT (strOrdFQDocID, intLineNo, strPartNumber, strLocation, strPartDesc, decQty, strUnit, intType, decPriceEaExc, decLineTotExc, decLineTaxAmt, decPriceEaInc, decLineTotInc, strTaxCode, " +
                                                        "strCurrency, bitIsForeign, decPriceEaExcF, decLineTotExcF, decLineTaxAmtF, decEaIncTaxF, decTotIncTaxF, decLineDiscPerc, decLineDiscAmt, decLineDiscAmtF, bitDiscountTax, decStockQty, strStockUnit, decStandardCost, strPartExtendedDesc) " +
                                                        "values (@strOrdFQDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, " +
                                                        "@strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @strStockUnit, @decStandardCost, @strPartExtendedDesc)", connection, transaction);
                    cmdLine.Parameters.AddWithValue("@strOrdFQDocID", document.DocumentNumber);
                    // The shared line helper takes the tax code from the line, falling back to the
                    // customer's when the line has none.
                    AddSalesLineParameters(cmdLine, document, line);
                    cmdLine.Parameters.AddWithValue("@decStandardCost", line.StandardCost);
                    cmdLine.ExecuteNonQuery();
                }

                // The counter is asked for the next number again; only when it equals this
                // document's number is the counter saved, so a number the caller chose leaves the
                // counter alone. For example, if the counter gives SQ0012 and the quote was saved
                // as SQ0012, the counter moves on; a quote saved as ABC leaves it unchanged.
                long lastIDsBeforeTran;
                string currID = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastIDsBeforeTran);
                if (currID == document.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDsBeforeTran, ref connection, ref transaction, document.DocumentType);
                }

                // Commit is the last step; success is set only after it returns.
                transaction.Commit();
                success = true;
            }
            catch (Exception ex)
            {
                // When the failure happened before BeginTransaction there is nothing to roll back;
                // rollback errors are swallowed so the first exception's message is the one
                // returned.
                if (transaction != null)
                {
                    try { transaction.Rollback(); } catch { }
                }
                success = false;
                errorMsg = ex.Message;
            }
            finally
            {
                // Closing is attempted whatever happened, and an error while closing is swallowed
                // so it cannot replace the result already decided.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch
                {
                }
            }
            errorMessage = errorMsg;
            return success;
        }

        /// <summary>
        /// Saves a sales quote (SQ) or order (SO) in tblOrderDoc and tblOrderDocDT. Unknown
        /// customers, items and sales persons are created as for invoices. Nothing is posted to
        /// stock or the ledger; an order allocates stock and adds to the customer's open orders,
        /// and an order made from a quote clears the quote. Returns true once the transaction
        /// commits, otherwise false with the exception message.
        /// </summary>
        private bool ProcessSalesQuoteOrOrder(Document document, out string errorMessage)
        {
            // Same result contract as the freehand quote: false with the exception message unless
            // the commit is reached.
            bool success = false;
            string errorMsg = string.Empty;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                Common.GetLastIDs(connection);
                if (document.DocumentNumber.Length == 0)
                {
                    long lastID;
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastID);
                }
                // Any document type other than SO is treated as a quote here: it gets the quote
                // notes, the quote document type and no stock allocation.
                bool isOrder = document.DocumentType == DocumentTypes.SO;
                if (document.ConvertingDocNumber.Length == 0)
                {
                    // The default notes follow the type: order notes for SO, quote notes
                    // otherwise; a converted document keeps its notes as sent.
                    document.Notes = string.Format("{0}{1}{2}", isOrder ? Common.CompanyOptions.Notes_SO : Common.CompanyOptions.Notes_SQ, Environment.NewLine, document.Notes);
                }

                _taxCodesAR = new clTaxCodes(modTxFunctions.PL_TaxType.AR, ref connection);
                // The transaction begins before the credit hold check, so a customer on hold
                // throws with nothing yet written, and its message is returned as errorMessage.
                transaction = connection.BeginTransaction();

                // Orders are stopped for customers on credit hold, as invoices are.
                if (isOrder && document.Customer.CreditHold)
                {
                    throw new InvalidUserOperationException("Customer is on credit hold. No further sales can be made to this Customer.");
                }

                #region Add customer, items and sales person that don't exist
                // An unknown customer is inserted within the transaction; when Save returns false
                // the unsaved customer stays on the document and its number is still written to
                // the header.
                if (!document.Customer.Exists)
                {
                    Customer _customer = null;
                    if (Customers.Save(Action.Insert, document.Customer, ref connection, ref transaction, out _customer))
                    {
                        document.Customer = _customer;
                    }
                }
                foreach (DocumentLine line in document.Lines)
                {
                    if (!line.Part.Exists)
                    {
                        // A new item takes the line's unit for buying, selling and both stock
                        // units, and the line's type, before it is saved.
                        line.Part.BuyUnit = line.UnitOfMeasure;
                        line.Part.BuyStockUnit = line.UnitOfMeasure;
                        line.Part.SellUnit = line.UnitOfMeasure;
                        line.Part.SellStockUnit = line.UnitOfMeasure;
                        line.Part.Type = line.Type;
                        InventoryItem _invItem = null;
                        // When Save succeeds the line's part is replaced by the saved item, so the
                        // later description lookup and line insert use it.
                        if (InventoryItems.Save(Action.Insert, line.Part, ref connection, ref transaction, out _invItem))
                        {
                            line.Part = _invItem;
                        }
                    }
                }
                // A sales person is created only when it has a name; an empty name is stored as
                // NULL by AddSalesHeaderParameters.
                if (!document.SalesPerson.Exists && document.SalesPerson.SalesName.Length > 0)
                {
                    SalesPerson _SalesPerson = null;
                    if (SalesPersons.Save(Action.Insert, document.SalesPerson, ref connection, ref transaction, out _SalesPerson))
                    {
                        document.SalesPerson = _SalesPerson;
                    }
                }
                #endregion

                // calculateTax runs after the customer may have been replaced by the saved one,
                // because it reads the customer's tax code and exemptions.
                calculateTax(ref transaction, document, _taxCodesAR, document.Total, document.VAT, document.SubTotal);

                // Printed, emailed and cleared are literal zeros, so every new quote or order
                // starts open; the clearing step below and invoices set the cleared flag later.
                SqlCommand cmd = new SqlCommand("insert into tblOrderDoc (strOrdDocID, intDocType, dteSystemDate, dteJournalDate, dteRequired, strUserName, strCustName, strSoldTo, strShipTo, strReference, decSubTotal, decVAT, decTotal, " +
                                                "strNotes, bitPrinted, bitEmailed, bitCleared, strSalesName, strAddInfo, strCurrency, bitIsForeign, decSubTotalF, decVATF, decTotalF, decExchange, strTerm, intDept, " +
                                                "strField1, strField2, strField3, strField4, strField5, strField6, strField7, strField8, strField9, strField10, strField11, strField12, strSubFormated, strVATFormatted, strTotFormatted, " +
                                                "dteField13, dteField14, decDiscPerc, decDiscAmt, decDiscAmtF, strDiscFormatted, strOrdFQDocID, strStatusTypeCode, bitBookmark, strDelMethodCode, decDeliveryCost, decDeliveryCostF, decTotalWeight, decTotalVolWeight) " +
                                                "values (@strOrdDocID, @intDocType, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strCustName, @strSoldTo, @strShipTo, @strReference, @decSubTotal, @decVAT, @decTotal, " +
                                                "@strNotes, 0, 0, 0, @strSalesName, @strAddInfo, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, " +
                                                "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, " +
                                                "@dteField13, @dteField14, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @strStatusTypeCode, @bitBookmark, @strDelMethodCode, @decDeliveryCost, @decDeliveryCostF, @decTotalWeight, @decTotalVolWeight)", connection, transaction);
                cmd.Parameters.AddWithValue("@strOrdDocID", document.DocumentNumber);
                // Quotes and orders share this table and are told apart by intDocType; the
                // readers, the quote clearing update and the open orders total all filter on it.
                cmd.Parameters.AddWithValue("@intDocType", (int)(isOrder ? mEnums.PL_OrderDocType.Sales : mEnums.PL_OrderDocType.Quote));
                AddSalesHeaderParameters(cmd, document);
                // The quote an order is converted from is kept in the quote column.
                if (document.ConvertingDocNumber.Length == 0)
                {
                    // A document not converted from another stores NULL as its source quote.
                    cmd.Parameters.AddWithValue("@strOrdFQDocID", DBNull.Value);
                }
                else
                {
                    cmd.Parameters.AddWithValue("@strOrdFQDocID", document.ConvertingDocNumber);
                }
                // An empty delivery method is stored as NULL; delivery cost, weights and
                // volumetric weight are stored as given.
                if (document.DelMethodCode.Length == 0)
                {
                    cmd.Parameters.AddWithValue("@strDelMethodCode", DBNull.Value);
                }
                else
                {
                    cmd.Parameters.AddWithValue("@strDelMethodCode", document.DelMethodCode);
                }
                cmd.Parameters.AddWithValue("@decDeliveryCost", document.DelCost);
                cmd.Parameters.AddWithValue("@decDeliveryCostF", document.DelCostF);
                cmd.Parameters.AddWithValue("@decTotalWeight", document.TotalWeight);
                cmd.Parameters.AddWithValue("@decTotalVolWeight", document.TotalVolWeight);
                cmd.ExecuteNonQuery();

                // SaveAROptionalFields updates the header just inserted, so it must follow that
                // insert; below database version 1319 or without a buyer it writes nothing.
                SaveAROptionalFields(ref document, ref connection, ref transaction);

                foreach (DocumentLine line in document.Lines)
                {
                    // A line without a description gets the item's description from stock inside
                    // the transaction; the helper below then stores that description in
                    // strPartDesc.
                    line.Part.Description = !string.IsNullOrEmpty(line.Part.Description) ? line.Part.Description :
                        InventoryItems.GetDescriptionforInvParts(line.Part.Number, ref connection, ref transaction);

                    // The same quantity parameters fill both the quantity and the remaining
                    // quantity columns, for the sold and the stock units alike.
                    SqlCommand cmdLine = new SqlCommand("insert into tblOrderDocDT (strOrdDocID, intLineNo, strPartNumber, strLocation, strPartDesc, decQty, decQtyRemaining, strUnit, intType, decPriceEaExc, decLineTotExc, decLineTaxAmt, decPriceEaInc, decLineTotInc, strTaxCode, imgTaxObj, " +
                                                        "strCurrency, bitIsForeign, decPriceEaExcF, decLineTotExcF, decLineTaxAmtF, decEaIncTaxF, decTotIncTaxF, strInvField1, strInvField2, strInvField3, strInvField4, strInvField5, strInvField6, " +
                                                        "strLineField1, strLineField2, strLineField3, strLineField4, strLineField5, strLineField6, strLineField7, strLineField8, strLineField9, strLineField10, strLineField11, strLineField12, " +
                                                        "decLineDiscPerc, decLineDiscAmt, decLineDiscAmtF, bitDiscountTax, decStockQty, decStockQtyRemain, strStockUnit, strSalesName, strPartExtendedDesc, decItemWeight, decVolumetricWeight) " +
                                                        "values (@strOrdDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decQty, @decQty, @strUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @decPriceEaInc, @decLineTotInc, @strTaxCode, @imgTaxObj, " +
                                                        "@strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, " +
                                                        "@strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, " +
                                                        "@decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decStockQty, @decStockQty, @strStockUnit, @strLineSalesName, @strPartExtendedDesc, @decItemWeight, @decVolumetricWeight)", connection, transaction);
                    cmdLine.Parameters.AddWithValue("@strOrdDocID", document.DocumentNumber);
                    // The remaining quantities start at the full quantities; invoices made from
                    // the order bring them down.
                    AddSalesLineParameters(cmdLine, document, line);
                    // The serialized tax object is stored only when tax is set up and calculateTax
                    // gave the line a TaxLine; the image type is set so that NULL is typed too.
                    if (_taxCodesAR.TaxNotSetup || line.TaxLine == null)
                    {
                        cmdLine.Parameters.AddWithValue("@imgTaxObj", DBNull.Value).SqlDbType = SqlDbType.Image;
                    }
                    else
                    {
                        cmdLine.Parameters.AddWithValue("@imgTaxObj", modTxFunctions.TaxObjectSerialize(line.TaxLine)).SqlDbType = SqlDbType.Image;
                    }
                    // Inventory and line custom fields are stored exactly as the line carries
                    // them.
                    cmdLine.Parameters.AddWithValue("@strInvField1", line.InvField01);
                    cmdLine.Parameters.AddWithValue("@strInvField2", line.InvField02);
                    cmdLine.Parameters.AddWithValue("@strInvField3", line.InvField03);
                    cmdLine.Parameters.AddWithValue("@strInvField4", line.InvField04);
                    cmdLine.Parameters.AddWithValue("@strInvField5", line.InvField05);
                    cmdLine.Parameters.AddWithValue("@strInvField6", line.InvField06);
                    cmdLine.Parameters.AddWithValue("@strLineField1", line.LineField01);
                    cmdLine.Parameters.AddWithValue("@strLineField2", line.LineField02);
                    cmdLine.Parameters.AddWithValue("@strLineField3", line.LineField03);
                    cmdLine.Parameters.AddWithValue("@strLineField4", line.LineField04);
                    cmdLine.Parameters.AddWithValue("@strLineField5", line.LineField05);
                    cmdLine.Parameters.AddWithValue("@strLineField6", line.LineField06);
                    cmdLine.Parameters.AddWithValue("@strLineField7", line.LineField07);
                    cmdLine.Parameters.AddWithValue("@strLineField8", line.LineField08);
                    cmdLine.Parameters.AddWithValue("@strLineField9", line.LineField09);
                    cmdLine.Parameters.AddWithValue("@strLineField10", line.LineField10);
                    cmdLine.Parameters.AddWithValue("@strLineField11", line.LineField11);
                    cmdLine.Parameters.AddWithValue("@strLineField12", line.LineField12);
                    // A line's own sales person is stored only when it has a name; generated lines
                    // carry an empty one and so store NULL.
                    if (line.SalesPerson != null && line.SalesPerson.SalesName.Length > 0)
                    {
                        cmdLine.Parameters.AddWithValue("@strLineSalesName", line.SalesPerson.SalesName);
                    }
                    else
                    {
                        cmdLine.Parameters.AddWithValue("@strLineSalesName", DBNull.Value);
                    }
                    // Item and volumetric weights are stored per line as given.
                    cmdLine.Parameters.AddWithValue("@decItemWeight", line.ItemWeight);
                    cmdLine.Parameters.AddWithValue("@decVolumetricWeight", line.VolumetricWeight);
                    cmdLine.ExecuteNonQuery();
                }

                // The quote an order is made from is cleared, as an invoice clears the order.
                if (document.ConvertingDocNumber.Length > 0)
                {
                    // The update matches the converting number only among quotes, so an order with
                    // the same number is untouched; it also stamps the current user and today's
                    // date on the quote. It runs whenever a converting number is present, whatever
                    // this document's type.
                    SqlCommand cmdClear = new SqlCommand("update tblOrderDoc set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdDocID = @strOrdDocID and intDocType = @intDocType", connection, transaction);
                    cmdClear.Parameters.AddWithValue("@strUserName", document.UserName);
                    cmdClear.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                    cmdClear.Parameters.AddWithValue("@strOrdDocID", document.ConvertingDocNumber);
                    cmdClear.Parameters.AddWithValue("@intDocType", (int)mEnums.PL_OrderDocType.Quote);
                    cmdClear.ExecuteNonQuery();
                }

                // Only orders allocate stock and count as the customer's open orders.
                if (isOrder)
                {
                    // Allocation is synchronised inside the transaction, after the order lines are
                    // inserted, for this order's number.
                    clInvAllocated allocated = new clInvAllocated();
                    allocated.SyncAllocated(ref connection, ref transaction, false, document.DocumentNumber, null, Common.DatabaseVersion);

                    // The customer's open orders are recalculated from all its uncleared orders:
                    // each line's price per unit times its remaining quantity, rounded to two
                    // places, summed in home and foreign amounts. For example a line totalling 100
                    // for 4 units with 3 remaining adds 75.00. ISNULL turns no open orders into 0.
                    SqlCommand cmdUpdateCust = new SqlCommand("UPDATE tblCustomers SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decQty) * DTL.decQtyRemaining, 2)) FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strCustName = @Cust2", connection, transaction);
                    cmdUpdateCust.Parameters.AddWithValue("@Cust1", document.Customer.Number);
                    cmdUpdateCust.Parameters.AddWithValue("@Cust2", document.Customer.Number);
                    cmdUpdateCust.ExecuteNonQuery();
                }

                // Same counter rule as for freehand quotes: the counter is saved only when it
                // would give exactly this document's number.
                long lastIDsBeforeTran;
                string currID = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastIDsBeforeTran);
                if (currID == document.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDsBeforeTran, ref connection, ref transaction, document.DocumentType);
                }

                // Commit covers the header, lines, any new customer, items and sales person, the
                // quote clearing, allocation and the customer total together.
                transaction.Commit();
                success = true;
            }
            catch (Exception ex)
            {
                if (transaction != null)
                {
                    try { transaction.Rollback(); } catch { }
                }
                success = false;
                errorMsg = ex.Message;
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
                catch
                {
                }
            }
            errorMessage = errorMsg;
            return success;
        }

        /// <summary>
        /// The header values that quotes and orders store under the same names as invoices.
        /// </summary>
        private void AddSalesHeaderParameters(SqlCommand cmd, Document document)
        {
            // The caller adds the ID parameter; these are the values whose placeholder names match
            // in both quote tables and in the order table.
            cmd.Parameters.AddWithValue("@dteSystemDate", document.SystemDate);
            cmd.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
            cmd.Parameters.AddWithValue("@dteRequired", document.RequiredDate);
            cmd.Parameters.AddWithValue("@strUserName", document.UserName);
            // The customer's number, not its name, goes into strCustName; the readers load the
            // customer back by it.
            cmd.Parameters.AddWithValue("@strCustName", document.Customer.Number);
            cmd.Parameters.AddWithValue("@strSoldTo", document.SoldTo);
            cmd.Parameters.AddWithValue("@strShipTo", document.ShipTo);
            cmd.Parameters.AddWithValue("@strReference", document.Reference);
            cmd.Parameters.AddWithValue("@decSubTotal", document.SubTotal);
            cmd.Parameters.AddWithValue("@decVAT", document.VAT);
            cmd.Parameters.AddWithValue("@decTotal", document.Total);
            // Notes already carry the default notes prepended by the caller when the document was
            // not converted.
            cmd.Parameters.AddWithValue("@strNotes", document.Notes);
            // The sales person must not be null, since its name is read directly; an empty name is
            // stored as NULL.
            if (document.SalesPerson.SalesName.Length > 0)
            {
                cmd.Parameters.AddWithValue("@strSalesName", document.SalesPerson.SalesName);
            }
            else
            {
                cmd.Parameters.AddWithValue("@strSalesName", DBNull.Value);
            }
            cmd.Parameters.AddWithValue("@strAddInfo", document.AdditionalInfo);
            cmd.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
            cmd.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
            cmd.Parameters.AddWithValue("@decSubTotalF", document.SubTotalF);
            cmd.Parameters.AddWithValue("@decVATF", document.VATF);
            cmd.Parameters.AddWithValue("@decTotalF", document.TotalF);
            cmd.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
            // The term must be set, as its name is read directly; only the name is stored.
            cmd.Parameters.AddWithValue("@strTerm", document.Term.Name);
            // Department 0 means none and is stored as NULL; the readers leave Department at its
            // default when they meet NULL.
            if (document.Department == 0)
            {
                cmd.Parameters.AddWithValue("@intDept", DBNull.Value);
            }
            else
            {
                cmd.Parameters.AddWithValue("@intDept", document.Department);
            }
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
            // The formatted totals are stored as given; nothing here formats them.
            cmd.Parameters.AddWithValue("@strSubFormated", document.FormattedSubtotal);
            cmd.Parameters.AddWithValue("@strVATFormatted", document.FormattedVAT);
            cmd.Parameters.AddWithValue("@strTotFormatted", document.FormattedTotal);
            // The two date custom fields are passed as they are, without a NULL check.
            cmd.Parameters.AddWithValue("@dteField13", document.Field13);
            cmd.Parameters.AddWithValue("@dteField14", document.Field14);
            cmd.Parameters.AddWithValue("@decDiscPerc", document.DiscountPerc);
            cmd.Parameters.AddWithValue("@decDiscAmt", document.DiscountAmt);
            cmd.Parameters.AddWithValue("@decDiscAmtF", document.DiscountAmtF);
            cmd.Parameters.AddWithValue("@strDiscFormatted", document.FormattedDiscountAmt);
            // An empty status is stored as NULL rather than an empty code.
            if (document.Status.Length == 0)
            {
                cmd.Parameters.AddWithValue("@strStatusTypeCode", DBNull.Value);
            }
            else
            {
                cmd.Parameters.AddWithValue("@strStatusTypeCode", document.Status);
            }
            // The bookmark flag is stored as sent.
            cmd.Parameters.AddWithValue("@bitBookmark", document.IsBookmark);
        }

        /// <summary>
        /// The line values that quotes and orders store under the same names as invoice lines.
        /// </summary>
        private void AddSalesLineParameters(SqlCommand cmd, Document document, DocumentLine line)
        {
            // The caller adds the ID parameter; these line values share placeholder names in the
            // quote and order line tables.
            cmd.Parameters.AddWithValue("@intLineNo", line.LineNumber);
            cmd.Parameters.AddWithValue("@strPartNumber", line.Part.Number);
            cmd.Parameters.AddWithValue("@strLocation", line.Location);
            // For quotes and orders the description may have been filled from stock just before
            // this call.
            cmd.Parameters.AddWithValue("@strPartDesc", line.Part.Description);
            cmd.Parameters.AddWithValue("@decQty", line.Quantity);
            cmd.Parameters.AddWithValue("@strUnit", line.UnitOfMeasure);
            // The item type is stored as its integer value; the readers cast it back to ItemTypes.
            cmd.Parameters.AddWithValue("@intType", (int)line.Type);
            cmd.Parameters.AddWithValue("@decPriceEaExc", line.UnitPriceExcl);
            cmd.Parameters.AddWithValue("@decLineTotExc", line.LineTotalExcl);
            cmd.Parameters.AddWithValue("@decLineTaxAmt", line.LineTaxAmt);
            cmd.Parameters.AddWithValue("@decPriceEaInc", line.UnitPriceIncl);
            cmd.Parameters.AddWithValue("@decLineTotInc", line.LineTotalIncl);
            // The line's own tax code wins; an empty one falls back to the customer's, and with no
            // customer the empty code is kept. For example an empty line code on a customer with
            // code S stores S.
            cmd.Parameters.AddWithValue("@strTaxCode", line.TaxCode.Length == 0 && document.Customer != null ? document.Customer.TaxCode : line.TaxCode);
            cmd.Parameters.AddWithValue("@strCurrency", line.CurrencyCode);
            cmd.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
            cmd.Parameters.AddWithValue("@decPriceEaExcF", line.UnitPriceExclF);
            cmd.Parameters.AddWithValue("@decLineTotExcF", line.LineTotalExclF);
            cmd.Parameters.AddWithValue("@decLineTaxAmtF", line.LineTaxAmtF);
            cmd.Parameters.AddWithValue("@decEaIncTaxF", line.UnitPriceInclF);
            cmd.Parameters.AddWithValue("@decTotIncTaxF", line.LineTotalInclF);
            cmd.Parameters.AddWithValue("@decLineDiscPerc", line.LineDiscountPerc);
            cmd.Parameters.AddWithValue("@decLineDiscAmt", line.LineDiscountAmt);
            cmd.Parameters.AddWithValue("@decLineDiscAmtF", line.LineDiscountAmtF);
            cmd.Parameters.AddWithValue("@bitDiscountTax", line.IsVATDiscount);
            // The stock quantity and its unit are stored apart from the sold quantity and unit, so
            // a line sold in boxes can hold its quantity in single units.
            cmd.Parameters.AddWithValue("@decStockQty", line.StockQuantity);
            cmd.Parameters.AddWithValue("@strStockUnit", line.StockUnitOfMeasure);
            cmd.Parameters.AddWithValue("@strPartExtendedDesc", line.PartExtendedDesc);
        }

        #endregion

        #region Sales document helpers

        /// <summary>
        /// The customer's name and postal address, one part a line, empty parts left out.
        /// </summary>
        private string CreateSoldTo(Customer customer)
        {
            // No customer gives an empty address rather than an error.
            if (customer == null)
            {
                return string.Empty;
            }
            // Parts are joined in this order, name first and country last; suburb appears here but
            // not in shipping addresses.
            return JoinAddress(customer.Name, customer.Street1, customer.Street2, customer.Suburb, customer.City, customer.Province, customer.Postal, customer.Country);
        }

        /// <summary>
        /// The customer's first shipping location, or its postal address when it has none.
        /// </summary>
        private string CreateShipTo(Customer customer)
        {
            if (customer == null)
            {
                return string.Empty;
            }
            // Only the first shipping location is used, even when there are several.
            if (customer.ShippingLocations.Count > 0)
            {
                CustomerShippingLocation location = customer.ShippingLocations[0];
                return JoinAddress(location.Name, location.Street1, location.Street2, location.City, location.Province, location.Postal, location.Country);
            }
            // A customer without shipping locations ships to its postal address, built the same
            // way.
            return CreateSoldTo(customer);
        }

        private static string JoinAddress(params string[] parts)
        {
            // Blank and whitespace-only parts are dropped and the rest are trimmed before joining
            // with the platform newline; for example "A", "  " and " B " give "A", newline, "B".
            return string.Join(Environment.NewLine, parts.Where(p => !string.IsNullOrWhiteSpace(p)).Select(p => p.Trim()));
        }

        /// <summary>
        /// Adds the document discount as a line of its own after the other lines: the discount
        /// percentage of the subtotal, negative, in home and foreign amounts. It is marked as a
        /// tax discount line, which the readers leave out; its tax is worked out with the others.
        /// </summary>
        private DocumentLine AddDiscountLineAR(ref Document objDoc)
        {
            // NewGeneratedLineAR numbers the line one past the highest number and gives it the
            // journal type and zero quantity.
            DocumentLine discountLine = NewGeneratedLineAR(objDoc);
            // The discount line takes the customer's tax code and is marked as a tax discount, so
            // calculateTax still taxes it while the readers leave it out.
            discountLine.TaxCode = objDoc.Customer.TaxCode;
            discountLine.IsVATDiscount = true;
            discountLine.IsDiscountLine = true;
            // The amounts are the document's discount amounts rounded to two places with banker's
            // rounding, keeping their sign; for example 12.345 becomes 12.34 and 12.355 becomes
            // 12.36.
            SetGeneratedLineAmounts(objDoc, discountLine, Math.Round(objDoc.DiscountAmt, 2), Math.Round(objDoc.DiscountAmtF, 2));
            // Added last, so its line number is the highest on the document.
            objDoc.Lines.Add(discountLine);
            return discountLine;
        }

        /// <summary>
        /// Adds the delivery cost as a service line for the delivery method: the method's code is
        /// the part number, created as a service item when it does not exist. A foreign cost is
        /// taken in the document's currency and converted at its rate. No cost adds no line.
        /// </summary>
        private List<DocumentLine> AddDeliveryCostAR(ref Document objDoc)
        {
            List<DocumentLine> lines = new List<DocumentLine>();
            // Only an exact zero adds nothing; a negative delivery cost still adds a line.
            if (objDoc.DelCost == 0)
            {
                return lines;
            }
            // On a foreign document the sent delivery cost is in the document's currency: it moves
            // to DelCostF and the home cost becomes it times the rate, rounded. For example 20 at
            // a rate of 1.5 gives DelCostF 20 and DelCost 30.00.
            if (objDoc.IsForeign)
            {
                objDoc.DelCostF = objDoc.DelCost;
                objDoc.DelCost = Math.Round(objDoc.DelCostF * objDoc.ExchangeRate, 2);
                objDoc.FormattedDelCost = _currencyFormat.FormatNumberToCurrency(objDoc.DelCostF, objDoc.CurrencyCode);
            }

            DocumentLine deliveryLine = NewGeneratedLineAR(objDoc);
            // The item is looked up by the delivery method's code inside the current transaction;
            // for a missing item only its description and type are set here.
            deliveryLine.Part = InventoryItems.GetDetails(objDoc.DelMethodCode, ref connection, ref transaction);
            if (!deliveryLine.Part.Exists)
            {
                deliveryLine.Part.Description = string.Format("Delivery: {0}", objDoc.DelMethodCode);
                deliveryLine.Part.Type = ItemTypes.SERVICE;
            }
            // A quantity of one keeps the line in the stock entries of PostSalesJournal, which
            // skip only zero-quantity lines.
            deliveryLine.Type = ItemTypes.SERVICE;
            deliveryLine.Quantity = 1;
            deliveryLine.StockQuantity = 1;
            deliveryLine.QuantityRemain = 1;
            deliveryLine.StockQuantityRemaining = 1;
            // The unit is the item's selling unit when it exists, otherwise EACH, and the stock
            // unit is the same.
            deliveryLine.UnitOfMeasure = deliveryLine.StockUnitOfMeasure = deliveryLine.Part.Exists ? deliveryLine.Part.SellUnit : "EACH";
            deliveryLine.TaxCode = objDoc.Customer.TaxCode;
            // The line is marked as the delivery cost but not as a discount, so calculateTax taxes
            // it with the customer's code.
            deliveryLine.IsDelCost = true;
            // With quantity one the unit price equals the line total in home and, when foreign,
            // foreign amounts.
            SetGeneratedLineAmounts(objDoc, deliveryLine, objDoc.DelCost, objDoc.DelCostF);
            objDoc.Lines.Add(deliveryLine);
            // The line is both added to the document and returned in a one-line list; no cost
            // returns an empty list.
            lines.Add(deliveryLine);
            return lines;
        }

        /// <summary>
        /// Adds the difference between the document total and its parts as a line without tax, so
        /// that the lines add up to the total the document was sent with.
        /// </summary>
        private void AddDifferenceLineAR(ref Document objDoc, decimal difference)
        {
            DocumentLine differenceLine = NewGeneratedLineAR(objDoc);
            differenceLine.TaxCode = objDoc.Customer.TaxCode;
            // Marked as a discount line but not as a tax discount, so calculateTax gives it no tax
            // and skips its tax code check, and its zero quantity sends it to the sales discount
            // account when posted.
            differenceLine.IsDiscountLine = true;
            if (objDoc.IsForeign)
            {
                // On a foreign document the difference is in the document's currency; the home
                // amount is it times the rate, rounded. For example 0.03 at 18.5 gives 0.555,
                // which rounds to 0.56.
                SetGeneratedLineAmounts(objDoc, differenceLine, Math.Round(difference * objDoc.ExchangeRate, 2), difference);
            }
            else
            {
                // On a home document the foreign amount passed is 0, which SetGeneratedLineAmounts
                // ignores anyway.
                SetGeneratedLineAmounts(objDoc, differenceLine, difference, 0);
            }
            objDoc.Lines.Add(differenceLine);
        }

        /// <summary>
        /// A journal line after the document's lines, on the last line's part and location, with
        /// no quantity, no bins and no stock.
        /// </summary>
        private DocumentLine NewGeneratedLineAR(Document objDoc)
        {
            DocumentLine line = new DocumentLine();
            // The last line by position supplies the part, location and unit; the number comes
            // from the highest number instead.
            DocumentLine lastLine = objDoc.Lines.Count > 0 ? objDoc.Lines[objDoc.Lines.Count - 1] : null;
            // The number is the highest existing number plus one, not the last line's plus one:
            // lines numbered 1, 5 and 3 give 6, and a document with no lines gives 1.
            line.LineNumber = (lastLine == null ? 0 : objDoc.Lines.Max(l => l.LineNumber)) + 1;
            line.Type = ItemTypes.JOURNAL;
            // With no lines the generated line gets a blank item and the DEFAULT location.
            line.Part = lastLine == null ? new InventoryItem(string.Empty) : lastLine.Part;
            line.Location = lastLine == null ? "DEFAULT" : lastLine.Location;
            line.UnitOfMeasure = lastLine == null ? string.Empty : lastLine.UnitOfMeasure;
            line.StockUnitOfMeasure = line.UnitOfMeasure;
            line.CurrencyCode = objDoc.CurrencyCode;
            line.IsForeign = objDoc.IsForeign;
            // An empty sales person makes the line's sales name store as NULL on quotes and
            // orders.
            line.SalesPerson = new SalesPerson();
            // Zero quantities are what PostSalesJournal uses to send the line to the sales
            // discount account, and what makes SetLineTax set the unit price equal to the line
            // total.
            line.Quantity = 0;
            line.QuantityRemain = 0;
            line.StockQuantity = 0;
            line.StockQuantityRemaining = 0;
            return line;
        }

        private static void SetGeneratedLineAmounts(Document objDoc, DocumentLine line, decimal amount, decimal amountF)
        {
            // Prices including tax start equal to those excluding it; calculateTax later adds the
            // tax. Unit and line amounts are equal because the line has no quantity.
            line.UnitPriceExcl = amount;
            line.LineTotalExcl = amount;
            line.UnitPriceIncl = amount;
            line.LineTotalIncl = amount;
            // A home document leaves the foreign fields as they were.
            if (objDoc.IsForeign)
            {
                line.UnitPriceExclF = amountF;
                line.LineTotalExclF = amountF;
                line.UnitPriceInclF = amountF;
                line.LineTotalInclF = amountF;
            }
        }

        /// <summary>
        /// Works out the tax of every line from its tax code (the customer's when it has none) and
        /// fills the line's amounts including tax. The mapper leaves the lines of a foreign
        /// document in the document's currency; these become the foreign amounts and are converted
        /// at the document's rate. Lines that only adjust the total to the sent total carry no
        /// tax. The lines' tax must match the document's tax within 0.05, and any such rounding
        /// difference is put on the last taxed line; the lines must also add up to the total.
        /// </summary>
        private void calculateTax(ref SqlTransaction transaction, Document document, clTaxCodes taxCodes, decimal total, decimal vat, decimal subTotal)
        {
            // The customer's exemptions are used, or an empty set when there is no customer or it
            // has none.
            clTaxExemptions docExemptions = document.Customer != null && document.Customer.TaxExemptions != null ? document.Customer.TaxExemptions : new clTaxExemptions();
            DocumentLine lastTaxed = null;
            foreach (DocumentLine line in document.Lines)
            {
                // Each line takes the document's currency and foreign flag, whatever it carried
                // before.
                line.CurrencyCode = document.CurrencyCode;
                line.IsForeign = document.IsForeign;
                // The conversion runs only when both foreign amounts are zero, meaning the line's
                // home fields hold amounts in the document's currency: those move to the foreign
                // fields and the home ones become them times the rate. For example 100 at 0.8
                // gives 100 foreign and 80.00 home; the unit price is not rounded. Lines with
                // foreign amounts already set are left alone.
                if (document.IsForeign && line.LineTotalExclF == 0 && line.UnitPriceExclF == 0)
                {
                    line.UnitPriceExclF = line.UnitPriceExcl;
                    line.LineTotalExclF = line.LineTotalExcl;
                    line.UnitPriceExcl = line.UnitPriceExclF * document.ExchangeRate;
                    line.LineTotalExcl = Math.Round(line.LineTotalExclF * document.ExchangeRate, 2);
                }

                decimal taxAmount = 0;
                // Only discount lines not marked as tax discounts, such as the difference line,
                // are untaxed.
                bool untaxed = line.IsDiscountLine && !line.IsVATDiscount;
                // With tax not set up every line gets zero tax and no TaxLine, and SetLineTax
                // still sets the amounts including tax equal to those excluding it.
                if (!taxCodes.TaxNotSetup)
                {
                    // The item's exemptions are used, or an empty set when the line has no part or
                    // the part has none.
                    clTaxExemptions itemExemptions = line.Part != null && line.Part.TaxExemptions != null ? line.Part.TaxExemptions : new clTaxExemptions();
                    clTaxLine taxLine = new clTaxLine(ref taxCodes, ref docExemptions, ref itemExemptions);
                    // The line's tax code, else the customer's, else empty.
                    string taxCode = line.TaxCode.Length > 0 ? line.TaxCode : (document.Customer != null ? document.Customer.TaxCode : string.Empty);
                    taxLine.InputTaxCode = taxCode;
                    // Tax is worked out on the amount in the document's currency, as sent.
                    taxLine.InputLineAmount = untaxed ? 0 : (document.IsForeign ? line.LineTotalExclF : line.LineTotalExcl);
                    // Every tax in the line is marked as not included, so the amount is treated as
                    // excluding tax before any total is read.
                    for (int i = 0; i < taxLine.Count; i++)
                    {
                        taxLine[i].Included = false;
                    }
                    // An invalid tax code throws only for a taxed line; an untaxed line passes
                    // with a zero amount whatever its code.
                    if (taxLine.LineNotValid && !untaxed)
                    {
                        throw new InvalidUserOperationException(string.Format("Tax code {0} on line {1} is not valid.", taxCode, line.LineNumber));
                    }
                    line.TaxLine = taxLine;
                    // The line's tax is rounded to two places; lastTaxed ends as the last line in
                    // list order whose tax is not zero.
                    taxAmount = Math.Round(taxLine.ReturnTotalTax(), 2);
                    if (taxAmount != 0)
                    {
                        lastTaxed = line;
                    }
                }
                SetLineTax(document, line, taxAmount);
            }

            // With tax not set up, or no lines, the document's tax and total are never compared
            // with the lines.
            if (taxCodes.TaxNotSetup || document.Lines.Count == 0)
            {
                return;
            }

            // The check is in home amounts: for example document tax 15.00 over lines totalling
            // 14.97 gives 0.03, within 0.05, while 15.10 gives 0.10 and throws.
            decimal linesTax = document.Lines.Sum(l => l.LineTaxAmt);
            decimal taxDifference = vat - linesTax;
            if (Math.Abs(taxDifference) > 0.05M)
            {
                throw new InvalidUserOperationException(string.Format("Document Tax {0} does not match the tax of its lines {1}.", vat, linesTax));
            }
            // A difference within the limit goes onto the last taxed line; when no line has tax it
            // is left where it is.
            if (taxDifference != 0 && lastTaxed != null)
            {
                // On a foreign document the home difference is divided by the rate and rounded,
                // added to the line's foreign tax, and SetLineTax converts the new foreign tax
                // back to home.
                SetLineTax(document, lastTaxed, (document.IsForeign ? lastTaxed.LineTaxAmtF : lastTaxed.LineTaxAmt) + (document.IsForeign ? Math.Round(taxDifference / document.ExchangeRate, 2) : taxDifference));
            }
            // The total is checked after the tax adjustment, on home totals including tax, with
            // the same 0.05 limit; a difference within it is accepted without any line being
            // changed.
            decimal linesTotal = document.Lines.Sum(l => l.LineTotalIncl);
            if (Math.Abs(total - linesTotal) > 0.05M)
            {
                throw new InvalidUserOperationException(string.Format("Document Total {0} does not match the sum of its lines {1}.", total, linesTotal));
            }
        }

        /// <summary>
        /// Sets a line's tax, given in the document's currency, and its amounts including tax.
        /// </summary>
        private static void SetLineTax(Document document, DocumentLine line, decimal taxAmount)
        {
            // On a foreign document the tax given is in the document's currency: it fills the
            // foreign amounts first and is then converted to home, rounded. For example tax 10 at
            // a rate of 1.2 on a foreign line of 50 gives 60 foreign including tax and 12.00 home
            // tax.
            if (document.IsForeign)
            {
                line.LineTaxAmtF = taxAmount;
                line.LineTotalInclF = line.LineTotalExclF + taxAmount;
                // The unit price including tax is the line total over the quantity, rounded to
                // four places, so 115 over 3 gives 38.3333; a zero quantity takes the line total
                // itself.
                line.UnitPriceInclF = line.Quantity != 0 ? Math.Round(line.LineTotalInclF / line.Quantity, 4) : line.LineTotalInclF;
                taxAmount = Math.Round(taxAmount * document.ExchangeRate, 2);
            }
            line.LineTaxAmt = taxAmount;
            // Home amounts including tax are always recomputed from the home amount excluding tax
            // plus the home tax.
            line.LineTotalIncl = line.LineTotalExcl + taxAmount;
            line.UnitPriceIncl = line.Quantity != 0 ? Math.Round(line.LineTotalIncl / line.Quantity, 4) : line.LineTotalIncl;
        }

        /// <summary>
        /// The stock and ledger postings of the sales invoice or credit note being processed; the
        /// header, tax and subledger rows carry their tracking and journal numbers.
        /// </summary>
        private clInvEntry oInvEntries;
        /// <summary>
        /// The ledger journal PostSalesJournal builds; AddSalesEntry writes to it, so it works only
        /// after PostSalesJournal has created the journal.
        /// </summary>
        private clGLEntry oGLnJ;
        /// <summary>
        /// The ledger journal number, read after the ledger commit and passed to the stock tracking
        /// rows.
        /// </summary>
        private long journalID;

        /// <summary>
        /// Posts a sales invoice or credit note to stock and the ledger: every line with a
        /// quantity goes out of (or, negative, back into) stock with its revenue, cost of sales
        /// and stock value; the lines' tax is credited to each tax's linked account; generated
        /// lines without quantity (discount, difference) go to the sales discount account; and the
        /// total is debited to receivables, or to the tender's account for a cash sale. A cent of
        /// rounding between the total and its parts goes to the sales discount account too.
        /// </summary>
        private void PostSalesJournal(Document document)
        {
            // Stock entries are built first, because the ledger entries below read each entry's
            // accounts and amounts after the stock journal is committed.
            oInvEntries = new clInvEntry(ref transaction, clInvEntry.InvEntryType.Sales, document.DocumentDate, connection);
            clInvExtBinList binList = new clInvExtBinList();
            // Only lines with a quantity go through stock; zero-quantity generated lines are
            // posted to the sales discount account further down.
            foreach (DocumentLine line in document.Lines.Where(l => l.Quantity != 0))
            {
                // Each entry carries the stock quantity, the line total excluding tax as revenue,
                // and the item's standard cost.
                oInvEntries.Add(line.Part.Number, line.Location, line.StockQuantity, line.LineNumber, false, 0, 0, line.LineTotalExcl, line.IsVATDiscount, line.Part.StandardCost);
                // Bins are tracked only for that release from database version 1298; otherwise
                // binList stays empty.
                if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298)
                {
                    for (int i = 0; i < line.BinIds.Count; i++)
                    {
                        clInvExtBin bin = new clInvExtBin();
                        bin.PartNumber = line.Part.Number;
                        bin.Location = line.Location;
                        // A bin's quantity is scaled from sold units to stock units by the line's
                        // stock-to-sold ratio: 2 boxes holding 24 units with 1 box from a bin give
                        // 12. The quantity filter above rules out a division by zero.
                        bin.Quantity = line.StockQuantity / line.Quantity * line.BinIds[i].Quantity;
                        bin.LineNumber = line.LineNumber;
                        bin.BinID = line.BinIds[i].BinID;
                        binList.Add(bin);
                    }
                }
            }
            for (int i = 0; i < binList.Count; i++)
            {
                // Bins with ID 0 are skipped.
                if (binList[i].BinID != 0)
                {
                    oInvEntries.AddBinEntries(binList[i].PartNumber, binList[i].Location, binList[i].Quantity, binList[i].LineNumber, binList[i].BinID, null);
                }
            }
            // The stock journal is committed before the ledger journal is built, so its entries
            // carry their accounts.
            oInvEntries.uCommitJournal();

            // The ledger journal is kept in the document's currency and rate.
            oGLnJ = new clGLEntry(ref transaction, document.DocumentDate, document.CurrencyCode, document.ExchangeRate, false, connection, (int)Common.Edition, Common.Release == Release.Update_2);
            oGLnJ.CallingModule = clGLEntry.JournalModule.aecjm_CustomersAndSales;
            oGLnJ.BankReconTransType = clGLEntry.BankReconTransTransactionTypes.Sales;
            oGLnJ.BankReconType = clGLEntry.BankReconTransModuleTypes.Customer;
            oGLnJ.CustVendGenInvID = document.Customer.Number;
            oGLnJ.EntryType = clGLEntry.JournalEntryType.aecjet_SalesInvoices;
            oGLnJ.PayType = clGLEntry.JournalEntryPayType.Unclassifed;
            oGLnJ.Comment = string.Format("{0} - {1}, {2}", document.Customer.Number, document.Customer.Name, document.Reference);
            oGLnJ.Source = document.DocumentNumber;
            oGLnJ.DBVersion = Common.DatabaseVersion;

            // credits tracks the home amount credited so far: revenue, generated lines and tax.
            // The document total less this goes to sales discount as rounding.
            decimal credits = 0;
            for (int i = 0; i < oInvEntries.EntriesCount; i++)
            {
                clInvEntryLine entry = oInvEntries[i];
                oGLnJ.AddEntry(entry.RevenueAccount, entry.AmountRevenue, entry.AmountRevenueIsCredit, document.DocumentNumber, document.Department);
                oGLnJ.AddEntry(entry.ExpenseAccount, entry.AmountExp, entry.AmountExpIsCredit, document.DocumentNumber, document.Department);
                oGLnJ.AddEntry(entry.VarianceAccount, entry.AmountVariance, entry.AmountVarianceIsCredit, document.DocumentNumber, document.Department);
                // Stock value is posted only when stock is integrated with the ledger.
                if (!mSystemVariables.PL_NonIntegratedStock)
                {
                    oGLnJ.AddEntry(entry.AssetAccount, entry.AmountAsset, entry.AmountAssetIsCredit, document.DocumentNumber, document.Department);
                }
                // Only revenue enters credits; debited revenue counts as negative.
                credits += entry.AmountRevenueIsCredit ? entry.AmountRevenue : entry.AmountRevenue * -1;
            }
            foreach (DocumentLine line in document.Lines)
            {
                // A zero-quantity line is posted whole to sales discount: a positive amount is
                // credited and a negative one, such as a discount of -10, debited as 10.
                if (line.Quantity == 0)
                {
                    AddSalesEntry(oGLnJ.LinkedAccounts.SalesDiscount, line.LineTotalExcl, 0, document);
                    credits += line.LineTotalExcl;
                }
                // Tax is posted only for lines with a TaxLine and a non-zero tax.
                if (line.TaxLine != null && line.LineTaxAmt != 0)
                {
                    // A line's tax goes to its taxes' accounts in their shares, the last taking
                    // what rounding leaves.
                    decimal lineTax = line.LineTaxAmt, posted = 0, totalTax = line.TaxLine.ReturnTotalTax();
                    for (int q = 0; q < line.TaxLine.Count; q++)
                    {
                        // Every tax but the last gets the line's tax times its share, rounded; the
                        // last gets what remains. For example 1.00 over three equal taxes gives
                        // 0.33, 0.33 and 0.34. With a zero tax total the first tax takes all of it
                        // and the others nothing.
                        decimal share = q == line.TaxLine.Count - 1 || totalTax == 0 ? lineTax - posted : Math.Round(lineTax * line.TaxLine[q].ReturnTaxAmount() / totalTax, 2);
                        AddSalesEntry(line.TaxLine[q].LinkedAccount, share, 0, document);
                        posted += share;
                    }
                    credits += lineTax;
                }
            }
            // For example a total of 115.01 over revenue 100 and tax 15 credits 0.01 to sales
            // discount; a remainder of zero posts nothing.
            AddSalesEntry(oGLnJ.LinkedAccounts.SalesDiscount, document.Total - credits, 0, document);

            // An account tender debits receivables; any other tender debits its own account, a
            // cash sale.
            string account = document.TenderType.IsAccount ? oGLnJ.LinkedAccounts.AR : document.TenderType.AccountNumber;
            AddSalesEntry(account, document.Total * -1, document.TotalF * -1, document);

            // The ledger is committed before the stock tracking rows are written, so they can
            // carry its journal number.
            oGLnJ.uCommit(document.UserName, false);
            journalID = oGLnJ.RETURNTransJournalNumber;
            oInvEntries.uCommitInvTrans(journalID, mEnums.PL_InvTrackingModuleTypes.AccountsReceivable, document.DocumentNumber, document.Reference, document.UserName, Common.DatabaseVersion);
        }

        /// <summary>
        /// Credits a positive amount to the account and debits a negative one.
        /// </summary>
        private void AddSalesEntry(string account, decimal amount, decimal amountF, Document document)
        {
            // A zero amount posts nothing; the account receives the absolute amount, the sign only
            // deciding credit or debit.
            if (amount != 0)
            {
                // The foreign amount is posted only on foreign documents, as its absolute value;
                // its own sign is ignored.
                oGLnJ.AddEntry(account, Math.Abs(amount), amount > 0, document.DocumentNumber, document.Department, document.IsForeign ? Math.Abs(amountF) : 0);
            }
        }

        /// <summary>
        /// Writes the buyer of a sales document. The column exists from database version 1319,
        /// and the inserts leave it empty.
        /// </summary>
        private void SaveAROptionalFields(ref Document document, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // An empty buyer writes nothing, so these steps never clear a buyer already stored.
            if (Common.DatabaseVersion < 1319 || string.IsNullOrEmpty(document.BuyerName))
            {
                return;
            }

            string sql = string.Empty;
            // Document types other than SQ, SO, SI and CN return without writing.
            switch (document.DocumentType)
            {
                case DocumentTypes.SQ:
                case DocumentTypes.SO:
                    sql = "update tblOrderDoc set strBuyerName = @strBuyerName where strOrdDocID = @strDocID";
                    break;
                case DocumentTypes.SI:
                case DocumentTypes.CN:
                    sql = "update tblInvoiceDoc set strBuyerName = @strBuyerName where strInvDocID = @strDocID";
                    break;
                default:
                    return;
            }

            // The update matches by number only; when no header has that number no row changes and
            // no error is raised.
            SqlCommand command = new SqlCommand(sql, connection, transaction);
            command.Parameters.AddWithValue("@strBuyerName", document.BuyerName);
            command.Parameters.AddWithValue("@strDocID", document.DocumentNumber);
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Saves the bill-of-materials components of an invoice (SI) or credit note (CN), one row
        /// per component, under the document's number.
        /// </summary>
        private void SaveSalesBOM(List<InvBOM> salesBom, SqlConnection connection, SqlTransaction transaction, string docType)
        {
            // Each row takes the document ID from the BOM item itself; only the document type
            // comes from the caller.
            foreach (InvBOM bomItem in salesBom)
            {
                SqlCommand command = new SqlCommand("insert into tblInvoiceDocDTBOM (strInvDocID, strDocType, intLineNo, intMainLineNo, strPartItemNumber, strLocName, decQty, decBOMQty, decSelling, lngBinID) " +
                                                    "values (@strInvDocID, @strDocType, @intLineNo, @intMainLineNo, @strPartItemNumber, @strLocName, @decQty, @decBOMQty, @decSelling, @lngBinID)", connection, transaction);
                command.Parameters.AddWithValue("@strInvDocID", bomItem.strDocId);
                command.Parameters.AddWithValue("@strDocType", docType);
                command.Parameters.AddWithValue("@intLineNo", bomItem.intLineNo);
                command.Parameters.AddWithValue("@intMainLineNo", bomItem.intMainLineNo);
                command.Parameters.AddWithValue("@strPartItemNumber", bomItem.strItemPartNumber);
                command.Parameters.AddWithValue("@strLocName", bomItem.strLocName);
                // Missing quantities and selling prices are stored as NULL.
                command.Parameters.AddWithValue("@decQty", bomItem.decQty.HasValue ? (object)bomItem.decQty.Value : DBNull.Value);
                command.Parameters.AddWithValue("@decBOMQty", bomItem.decBOMQty.HasValue ? (object)bomItem.decBOMQty.Value : DBNull.Value);
                command.Parameters.AddWithValue("@decSelling", bomItem.decSelling.HasValue ? (object)bomItem.decSelling.Value : DBNull.Value);
                // An empty bin ID is stored as NULL; a value that is not a whole number makes
                // Convert.ToInt64 throw, failing the caller's transaction.
                if (string.IsNullOrEmpty(bomItem.lngBinId))
                {
                    command.Parameters.AddWithValue("@lngBinID", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@lngBinID", Convert.ToInt64(bomItem.lngBinId));
                }
                command.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Applies a credit note to the invoice it names (OriginalDocumentNumber): as much of the
        /// credit as the invoice still owes comes off both, as an allocation row on each, and a
        /// document owing nothing more is settled. A refund through a tender other than account
        /// is not an allocation; bankAccount and the tender only name where the credit was taken.
        /// </summary>
        private void ProcessCreditNote(Document document, long receiptID, long custTransID, bool isForeign, string bankAccount, decimal total, int tenderIndex, string tenderName, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // The invoice's open subledger row is read: the unsettled customer transaction with
            // the invoice's number and this customer, its unreversed detail rows summed in home
            // and foreign amounts. Only the first row returned is used.
            long invoiceTransID = 0;
            decimal owing = 0, owingF = 0;
            SqlCommand cmd = new SqlCommand("select tblCustTrans.lngCustTrID, sum(tblCustTransDT.decAmount), sum(tblCustTransDT.decAmountF) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID " +
                                            "where tblCustTrans.strInvDocID = @strInvDocID and tblCustTrans.strCustName = @strCustName and tblCustTrans.bitSettled = 0 and tblCustTransDT.bitReversed = 0 group by tblCustTrans.lngCustTrID", connection, transaction);
            cmd.Parameters.AddWithValue("@strInvDocID", document.OriginalDocumentNumber);
            cmd.Parameters.AddWithValue("@strCustName", document.Customer.Number);
            using (SqlDataReader reader = cmd.ExecuteReader())
            {
                if (reader.Read())
                {
                    invoiceTransID = Convert.ToInt64(reader[0]);
                    owing = Convert.ToDecimal(reader[1]);
                    owingF = Convert.ToDecimal(reader[2]);
                }
                reader.Close();
            }
            // Nothing is applied when no open transaction is found or it owes nothing in the
            // currency the customer is kept in.
            if (invoiceTransID == 0 || (isForeign ? owingF : owing) <= 0)
            {
                return;
            }

            // The credit note's total is negative; no more than the invoice owes is applied. For
            // example, a credit of -80 on an invoice owing 50 applies 50 and leaves -30 open.
            decimal applied = Math.Min(owing, Math.Abs(total));
            // Foreign amounts are limited separately against the foreign balance, from the credit
            // note's foreign total.
            decimal appliedF = isForeign ? Math.Min(owingF, Math.Abs(document.TotalF)) : 0;
            // A receipt, when there is one, is the allocation the rows point to; otherwise the
            // credit note's own transaction.
            long allocationID = receiptID != 0 ? receiptID : custTransID;

            // The invoice gets a negative row for the amount applied, recording what it owed
            // before; for example owing 50 with 50 applied brings its rows to zero.
            AddCustTransDT(document.DocumentDate, invoiceTransID, allocationID, applied * -1, appliedF * -1, mEnums.PL_CustTransDTType.CreditNote, owing, owingF, isForeign, ref connection, ref transaction);
            // The credit note gets the positive row, recording its own total as owing before.
            AddCustTransDT(document.DocumentDate, custTransID, allocationID, applied, appliedF, mEnums.PL_CustTransDTType.CreditNote, total, document.TotalF, isForeign, ref connection, ref transaction);

            // Each transaction is settled only when its unreversed rows now add up to zero, so an
            // invoice fully covered settles while the credit note settles only if its own rows net
            // out.
            SettleCustTrans(invoiceTransID, isForeign, ref connection, ref transaction);
            SettleCustTrans(custTransID, isForeign, ref connection, ref transaction);
        }

        private void AddCustTransDT(DateTime journalDate, long custTrID, long custPayID, decimal amount, decimal amountF, mEnums.PL_CustTransDTType transType, decimal owing, decimal owingF, bool isForeign, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // New rows start unreversed with no interest date; the owing amounts record the
            // balance before this row.
            SqlCommand command = new SqlCommand("insert into tblCustTransDT (dteJournalDate, lngCustTrID, lngCustPayID, decAmount, intTransType, decAmtOwingAtTime, bitReversed, dteIntDate, decAmountF, decAmtOwingAtTimeF, bitIsForeign) " +
                                                "values (@dteJournalDate, @lngCustTrID, @lngCustPayID, @decAmount, @intTransType, @decAmtOwingAtTime, 0, NULL, @decAmountF, @decAmtOwingAtTimeF, @bitIsForeign)", connection, transaction);
            command.Parameters.AddWithValue("@dteJournalDate", journalDate);
            command.Parameters.AddWithValue("@lngCustTrID", custTrID);
            command.Parameters.AddWithValue("@lngCustPayID", custPayID);
            command.Parameters.AddWithValue("@decAmount", amount);
            command.Parameters.AddWithValue("@intTransType", (int)transType);
            command.Parameters.AddWithValue("@decAmtOwingAtTime", owing);
            command.Parameters.AddWithValue("@decAmountF", amountF);
            command.Parameters.AddWithValue("@decAmtOwingAtTimeF", owingF);
            command.Parameters.AddWithValue("@bitIsForeign", isForeign);
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Settles a customer transaction whose rows add up to nothing, in the currency it is kept
        /// in.
        /// </summary>
        private void SettleCustTrans(long custTrID, bool isForeign, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // The column summed follows the currency the transaction is kept in, so a foreign
            // transaction settles on its foreign rows alone. ISNULL makes a transaction without
            // unreversed rows sum to zero, so it settles too.
            SqlCommand command = new SqlCommand("update tblCustTrans set bitSettled = 1 where lngCustTrID = @lngCustTrID and " +
                                                "(select isnull(sum(" + (isForeign ? "decAmountF" : "decAmount") + "), 0) from tblCustTransDT where lngCustTrID = @lngCustTrID and bitReversed = 0) = 0", connection, transaction);
            command.Parameters.AddWithValue("@lngCustTrID", custTrID);
            command.ExecuteNonQuery();
        }

        #endregion

        #region Bins and serial numbers

        /// <summary>
        /// The ID of the bin with this code at the location, or with no code the part's default
        /// bin there. 0 when there is none.
        /// </summary>
        private long GetBinId(string location, string binCode, string partNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            SqlCommand command;
            // Without a bin code the part's default bin at the location is used; with one, the
            // location's bin with that code, whichever part.
            if (string.IsNullOrEmpty(binCode))
            {
                command = new SqlCommand("select top 1 lngBinID from tblInvExtBin where strPartNumber = @strPartNumber and strLocName = @strLocName and bitDefault = 1", connection);
                command.Parameters.AddWithValue("@strPartNumber", partNumber);
            }
            else
            {
                command = new SqlCommand("select top 1 lngID from tblInvLocBin where strLocName = @strLocName and strBinCode = @strBinCode", connection);
                command.Parameters.AddWithValue("@strBinCode", binCode);
            }
            command.Parameters.AddWithValue("@strLocName", location);
            // The query joins the given transaction; without one it runs on the connection alone.
            if (transaction != null)
            {
                command.Transaction = transaction;
            }
            // The connection is opened only when it is not open, and closed only by this call when
            // this call opened it.
            bool close = connection.State != ConnectionState.Open;
            try
            {
                if (close)
                {
                    connection.Open();
                }
                object binID = command.ExecuteScalar();
                // No row or a NULL ID gives 0.
                return binID == null || binID is DBNull ? 0 : Convert.ToInt64(binID);
            }
            finally
            {
                if (close)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// The serial or lot number ("serial" or "lot") when the part holds it in stock in the bin,
        /// otherwise an empty string.
        /// </summary>
        private string GetSerialLot(string partNumber, string serialNumber, long binID, string serialOrLot, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Only a serial or lot with stock left in that bin, for that part, is found.
            SqlCommand command = new SqlCommand("select top 1 strSerialNumber from tblInvSerialExt where strPartNumber = @strPartNumber and strSerialNumber = @strSerialNumber and lngBinID = @lngBinID and intSerialLotType = @intSerialLotType and decQty > 0", connection);
            command.Parameters.AddWithValue("@strPartNumber", partNumber);
            command.Parameters.AddWithValue("@strSerialNumber", serialNumber);
            command.Parameters.AddWithValue("@lngBinID", binID);
            // Any casing of lot means a lot number; every other value means a serial number.
            command.Parameters.AddWithValue("@intSerialLotType", Convert.ToInt32(serialOrLot.ToLower() == "lot" ? mEntEnums.PL_SerialLotType.UsingLot : mEntEnums.PL_SerialLotType.UsingSerial));
            if (transaction != null)
            {
                command.Transaction = transaction;
            }
            bool close = connection.State != ConnectionState.Open;
            try
            {
                if (close)
                {
                    connection.Open();
                }
                // No row found makes ExecuteScalar return null, which Convert.ToString turns into
                // an empty string.
                return Convert.ToString(command.ExecuteScalar());
            }
            finally
            {
                if (close)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Records the serial and lot numbers of one bin of a document line in the document's
        /// serial table, and moves them in stock: numbers being received are added to the bin,
        /// the others taken out of it. Each number remembers the last document and its type.
        /// </summary>
        private void TrackSerials(string tableName, string documentIDColumn, int lineNumber, string documentNumber, string partNumber, int serialNumberType, string location, long binID, clSerialNumbers serialNumbers, ref SqlTransaction transaction)
        {
            // No serial numbers means nothing to record or move.
            if (serialNumbers == null)
            {
                return;
            }
            for (int i = 0; i < serialNumbers.Count; i++)
            {
                clSerialNumber serial = serialNumbers[i];
                object expiry = DBNull.Value;
                DateTime expiryDate;
                // An expiry date is stored only when the serial has one and it parses; otherwise
                // it is NULL and the expiry flag is false.
                if (serial.ExpiryDateExists && DateTime.TryParse(serial.ExpiryDate, out expiryDate))
                {
                    expiry = expiryDate;
                }

                // The table and document ID column are set into the SQL text by the caller; the
                // values are parameters. The commands run on the transaction's connection, so the
                // transaction must be open.
                SqlCommand command = new SqlCommand(string.Format("insert into {0} ({1}, intLineNo, strSerialNumber, decQty, strUnit, lngID, bitExpiryDate, dteExpiryDate, intSerialLotType, lngBinID) " +
                                                                  "values (@strDocID, @intLineNo, @strSerialNumber, @decQty, @strUnit, @lngID, @bitExpiryDate, @dteExpiry, @intSerialLotType, @lngBinID)", tableName, documentIDColumn), transaction.Connection, transaction);
                command.Parameters.AddWithValue("@strDocID", documentNumber);
                command.Parameters.AddWithValue("@intLineNo", lineNumber);
                command.Parameters.AddWithValue("@strSerialNumber", serial.SerialNumber);
                command.Parameters.AddWithValue("@decQty", serial.Quantity);
                command.Parameters.AddWithValue("@strUnit", serial.Unit ?? string.Empty);
                command.Parameters.AddWithValue("@lngID", serial.ID);
                command.Parameters.AddWithValue("@bitExpiryDate", expiry != DBNull.Value);
                command.Parameters.AddWithValue("@dteExpiry", expiry);
                command.Parameters.AddWithValue("@intSerialLotType", serial.SerialLotType);
                command.Parameters.AddWithValue("@lngBinID", binID);
                command.ExecuteNonQuery();

                // The serial's own sign is ignored: receiving adds its absolute quantity and
                // anything else removes it, so 2 or -2 being issued both give -2.
                decimal quantity = serial.Receiving ? Math.Abs(serial.Quantity) : Math.Abs(serial.Quantity) * -1;
                // The stock row is matched by part and serial number alone, not by bin; the update
                // adds the quantity and moves the row to this location, bin, document and status.
                SqlCommand update = new SqlCommand("update tblInvSerialExt set decQty = decQty + @decQty, intStatus = @intStatus, strDocID = @strDocID, strLocName = @strLocName, lngBinID = @lngBinID where strPartNumber = @strPartNumber and strSerialNumber = @strSerialNumber", transaction.Connection, transaction);
                update.Parameters.AddWithValue("@decQty", quantity);
                update.Parameters.AddWithValue("@intStatus", serialNumberType);
                update.Parameters.AddWithValue("@strDocID", documentNumber);
                update.Parameters.AddWithValue("@strLocName", location);
                update.Parameters.AddWithValue("@lngBinID", binID);
                update.Parameters.AddWithValue("@strPartNumber", partNumber);
                update.Parameters.AddWithValue("@strSerialNumber", serial.SerialNumber);
                // When no stock row exists one is inserted with the signed quantity, so issuing an
                // unknown number leaves a row with a negative quantity.
                if (update.ExecuteNonQuery() == 0)
                {
                    SqlCommand insert = new SqlCommand("insert into tblInvSerialExt (strPartNumber, strSerialNumber, strLocName, lngBinID, decQty, intSerialLotType, intStatus, strDocID, bitExpiryDate, dteExpiryDate, bitDimensionExist, strDimension) " +
                                                       "values (@strPartNumber, @strSerialNumber, @strLocName, @lngBinID, @decQty, @intSerialLotType, @intStatus, @strDocID, @bitExpiryDate, @dteExpiry, 0, '')", transaction.Connection, transaction);
                    insert.Parameters.AddWithValue("@strPartNumber", partNumber);
                    insert.Parameters.AddWithValue("@strSerialNumber", serial.SerialNumber);
                    insert.Parameters.AddWithValue("@strLocName", location);
                    insert.Parameters.AddWithValue("@lngBinID", binID);
                    insert.Parameters.AddWithValue("@decQty", quantity);
                    insert.Parameters.AddWithValue("@intSerialLotType", serial.SerialLotType);
                    insert.Parameters.AddWithValue("@intStatus", serialNumberType);
                    insert.Parameters.AddWithValue("@strDocID", documentNumber);
                    insert.Parameters.AddWithValue("@bitExpiryDate", expiry != DBNull.Value);
                    insert.Parameters.AddWithValue("@dteExpiry", expiry);
                    insert.ExecuteNonQuery();
                }
            }
        }

        #endregion

        #region Receipts

        /// <summary>
        /// Maps the Xml string to AR.Receipt objects, as MapPayments does for payments: the
        /// receipt's customer, date, tender, amounts and a line per invoice paid.
        /// </summary>
        private List<Receipt> MapReceipts(string xmlString, out List<Receipt> invalidReceiptList)
        {
            List<Receipt> validReceiptList = new List<Receipt>();
            List<Receipt> invalidReceipts = new List<Receipt>();

            XmlDocument doc = new XmlDocument();
            // With no resolver, loading the XML fetches no external resources.
            doc.XmlResolver = null;
            doc.LoadXml(xmlString);
            // Receipt elements are found anywhere in the document, by an exact, case-sensitive tag
            // name, unlike the child tags.
            XmlNodeList receiptsNode = doc.GetElementsByTagName("receipt");

            foreach (XmlNode xnReceipt in receiptsNode)
            {
                // Each receipt is mapped on its own: any exception moves it to the invalid list
                // with its message, and the rest go on.
                Receipt receipt = new Receipt();
                receipt.UserName = Common.Username;
                try
                {
                    // A receipt without an exchange rate tag keeps a rate of 1, and missing
                    // amounts stay 0; linesIndex stays -1 when there is no lines element.
                    decimal exchangeRate = 1;
                    decimal deposit = 0;
                    decimal receiptAmount = 0;
                    decimal total = 0;
                    int linesIndex = -1;

                    // Tag names match case-insensitively; custnumber, docdate, tendertype and
                    // currencycode must come before intaccount and exchangerate, which read them.
                    for (int i = 0; i < xnReceipt.ChildNodes.Count; i++)
                    {
                        XmlNode tag = xnReceipt.ChildNodes[i];
                        switch (tag.Name.ToLower())
                        {
                            // The customer number must be 1 to 50 characters; an unknown customer
                            // comes back as an object that does not exist, rejected after the
                            // loop.
                            case "custnumber":
                                if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Customer Number is required."); }
                                if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for customer number is 50."); }
                                receipt.Customer = Customers.GetDetails(tag.InnerText, ref connection, ref transaction);
                                break;
                            case "docno":
                                if (tag.InnerText.Length > 100) { throw new InvalidUserOperationException("The max length for document number is 100."); }
                                receipt.DocumentNumber = tag.InnerText;
                                break;
                            case "docdate":
                                if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Document Date is required."); }
                                DateTime documentDate;
                                if (DateTime.TryParse(tag.InnerText, out documentDate))
                                {
                                    // Only the date part of the parsed value is kept.
                                    receipt.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
                                }
                                else
                                {
                                    throw new InvalidUserOperationException("Document Date is not a valid date.");
                                }
                                break;
                            case "tendertype":
                                if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("The Tender Type is required."); }
                                if (tag.InnerText.Length > 20) { throw new InvalidUserOperationException("The max length for tender type is 20."); }
                                receipt.TenderType = TenderTypes.GetDetails(tag.InnerText, ref connection, ref transaction);
                                // An inactive tender is rejected; PaidBy takes the tender's index.
                                if (receipt.TenderType.InActive) { throw new InvalidUserOperationException("The specified tender type is not active."); }
                                receipt.PaidBy = receipt.TenderType.Index;
                                break;
                            case "intaccount":
                                // An empty account keeps the tender's own account, and so does an
                                // unknown one; an inactive account is rejected even before the
                                // existence check.
                                if (tag.InnerText.Length > 0)
                                {
                                    GL.Account glAccount = GL.Accounts.GetDetails(tag.InnerText, ref connection, ref transaction);
                                    if (glAccount.InActive) { throw new InvalidUserOperationException("The specified account number is not active."); }
                                    if (glAccount.Exists)
                                    {
                                        receipt.TenderType.AccountNumber = glAccount.GLNumber;
                                        // The bank account is foreign when its currency differs
                                        // from the home currency.
                                        receipt.TenderType.IsForeignAccount = glAccount.CurrencyCode != mSystemVariables.PL_HomeCurrencyCode;
                                        receipt.TenderType.AccountCurrencyCode = glAccount.CurrencyCode;
                                    }
                                }
                                break;
                            case "department":
                                if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for department is 50."); }
                                // The department name is turned into its ID.
                                receipt.Department = Departments.GetDepartmentID(tag.InnerText, ref connection, ref transaction);
                                break;
                            case "comment":
                                if (tag.InnerText.Length > 200) { throw new InvalidUserOperationException("The max length for comment is 200."); }
                                receipt.Comment = tag.InnerText;
                                break;
                            case "currencycode":
                                if (tag.InnerText.Length > 3) { throw new InvalidUserOperationException("The max length for currency code is 3."); }
                                // The sent currency is only used by an empty exchange rate's
                                // lookup; it is replaced by the customer's currency after the
                                // loop.
                                receipt.CurrencyCode = Currencies.CheckIfCurrencyExists(tag.InnerText, ref connection, ref transaction);
                                break;
                            case "exchangerate":
                                // A sent rate is parsed; an empty one is looked up from the
                                // receipt's currency to home at the document date, so both tags
                                // must come before it.
                                if (!string.IsNullOrWhiteSpace(tag.InnerText)) exchangeRate = MapDecimal(tag.InnerText, "Exchange Rate");
                                if (string.IsNullOrWhiteSpace(tag.InnerText))
                                {
                                    exchangeRate = Common.GetExchangeRate(receipt.CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, receipt.DocumentDate, ref connection, ref transaction);
                                }
                                // The bank rate is set only when the tender was read earlier and
                                // its account is foreign.
                                if (receipt.TenderType != null && receipt.TenderType.IsForeignAccount)
                                {
                                    receipt.TenderType.BankExchangeRate = exchangeRate;
                                }
                                break;
                            case "receiptamount":
                                if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Receipt Amount is required."); }
                                // A value that does not parse is taken as 0 without an error, here
                                // and for the deposit, total, line amount and discount.
                                decimal.TryParse(tag.InnerText, out receiptAmount);
                                break;
                            case "deposit":
                                decimal.TryParse(tag.InnerText, out deposit);
                                break;
                            case "total":
                                if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Document Total is required."); }
                                decimal.TryParse(tag.InnerText, out total);
                                break;
                            case "lines":
                                // Only the position of the lines element is kept, so the lines are
                                // read after all header tags and the customer is known when
                                // invoices are looked up; with several lines elements the last
                                // wins.
                                linesIndex = i;
                                break;
                        }
                    }

                    // These checks come after the loop because a required tag may be missing
                    // altogether.
                    if (receipt.Customer == null) { throw new InvalidUserOperationException("Customer Number is required."); }
                    if (!receipt.Customer.Exists) { throw new InvalidUserOperationException(string.Format("Customer {0} does not exist.", receipt.Customer.Number)); }
                    if (receipt.TenderType == null) { throw new InvalidUserOperationException("The Tender Type is required."); }
                    // An unset document date still equals the default date.
                    if (receipt.DocumentDate == Common.DefaultDate) { throw new InvalidUserOperationException("Document Date is required."); }

                    // The customer's currency decides whether the receipt is foreign.
                    receipt.CurrencyCode = receipt.Customer.CurrencyCode;
                    // The receipt is foreign when the customer's currency differs from the home
                    // currency.
                    receipt.IsForeign = receipt.CurrencyCode != _currencyFormat.ReturnHomeCurrencyCode();
                    if (!receipt.IsForeign)
                    {
                        // A home receipt uses a rate of 1 whatever was sent.
                        exchangeRate = 1;
                    }
                    // Only a foreign receipt can reach a rate of zero or less here, and it is
                    // rejected.
                    if (exchangeRate <= 0) { throw new InvalidUserOperationException("The exchange rate must be greater than zero."); }
                    receipt.ExchangeRate = exchangeRate;

                    // The total must be the amount received plus the deposit, as sent.
                    if (Math.Round(total, 2) != Math.Round(receiptAmount, 2) + Math.Round(deposit, 2))
                    {
                        // Each amount is rounded to two places first: a total of 150.004 matches
                        // 100 received plus a 50 deposit, while 151 does not.
                        throw new InvalidUserOperationException("Document Total does not match the sum of receipt amounts and the deposit amount");
                    }

                    decimal sumOfAmountLines = 0;
                    decimal sumOfDiscountLines = 0;
                    if (linesIndex >= 0)
                    {
                        // Each child of the lines element is one invoice line, read from its own
                        // child tags.
                        foreach (XmlNode xnLine in xnReceipt.ChildNodes[linesIndex].ChildNodes)
                        {
                            ReceiptLine line = new ReceiptLine();
                            decimal amountForLine = 0;
                            decimal discountForLine = 0;
                            foreach (XmlNode tag in xnLine.ChildNodes)
                            {
                                switch (tag.Name.ToLower())
                                {
                                    case "invoicedocno":
                                        if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Invoice Document Number is required."); }
                                        if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for invoice document number is 50."); }
                                        line.DocumentNumber = tag.InnerText;
                                        // The invoice's transaction ID and what it owed at the
                                        // time are filled into the line for this customer.
                                        Transactions.GetDetails(receipt.Customer, ref line, ref connection, ref transaction);
                                        break;
                                    case "amount":
                                        if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Invoice Document Receipt Amount is required."); }
                                        decimal.TryParse(tag.InnerText, out amountForLine);
                                        break;
                                    case "discounttaken":
                                        decimal.TryParse(tag.InnerText, out discountForLine);
                                        break;
                                }
                            }
                            // A line that named no invoice is rejected.
                            if (line.DocumentNumber.Length == 0) { throw new InvalidUserOperationException("Invoice Document Number is required."); }

                            // No more than the invoice still owes, less the discount, is applied.
                            decimal amountOwing = receipt.IsForeign ? line.AmountOwingAtTimeF : line.AmountOwingAtTime;
                            // The amount plus the discount may not exceed what is owing: owing 100
                            // with 95 received and 10 discount gives 105 and is rejected.
                            if (amountForLine + discountForLine > amountOwing)
                            {
                                throw new InvalidUserOperationException(string.Format("The amount received for document {0} is more than the {1} it owes.", line.DocumentNumber, amountOwing));
                            }
                            sumOfAmountLines += amountForLine;
                            sumOfDiscountLines += discountForLine;

                            if (!receipt.IsForeign)
                            {
                                // Home amounts are stored rounded to two places.
                                line.Amount = Math.Round(amountForLine, 2);
                                line.DiscountTaken = Math.Round(discountForLine, 2);
                            }
                            else
                            {
                                // For example an invoice owing 100 foreign and 182.37 home, paid
                                // 100 with no discount at 1.8, gets 182.37 home rather than
                                // 180.00.
                                line.AmountF = Math.Round(amountForLine, 2);
                                line.DiscountTakenF = Math.Round(discountForLine, 2);
                                // A foreign invoice paid in full clears its home amount too, so
                                // the conversion leaves no cents behind on it.
                                line.Amount = line.AmountF + line.DiscountTakenF == line.AmountOwingAtTimeF ? line.AmountOwingAtTime - Math.Round(discountForLine * exchangeRate, 2) : Math.Round(amountForLine * exchangeRate, 2);
                                // The home discount is the foreign discount converted at the
                                // receipt's rate.
                                line.DiscountTaken = Math.Round(discountForLine * exchangeRate, 2);
                            }
                            line.IsForeign = receipt.IsForeign;
                            receipt.Lines.Add(line);
                        }
                    }

                    // With lines, their amounts must add up to the amount received; the deposit is
                    // not part of them. Without lines the whole amount stays unallocated.
                    if (receipt.Lines.Count > 0 && Math.Round(sumOfAmountLines, 2) != Math.Round(receiptAmount, 2))
                    {
                        throw new InvalidUserOperationException("Document Amounts does not match the sum of the receipt amounts");
                    }

                    if (!receipt.IsForeign)
                    {
                        receipt.Amount = Math.Round(receiptAmount, 2);
                        receipt.Deposit = Math.Round(deposit, 2);
                        receipt.Total = Math.Round(total, 2);
                        receipt.Discounts = Math.Round(sumOfDiscountLines, 2);
                    }
                    else
                    {
                        receipt.AmountF = Math.Round(receiptAmount, 2);
                        receipt.DepositF = Math.Round(deposit, 2);
                        receipt.TotalF = Math.Round(total, 2);
                        receipt.DiscountsF = Math.Round(sumOfDiscountLines, 2);
                        // The home amount is the sum of the lines' home amounts, so paid-in-full
                        // adjustments carry through; without lines it is converted at the rate.
                        receipt.Amount = receipt.Lines.Count > 0 ? receipt.Lines.Sum(l => l.Amount) : Math.Round(receiptAmount * exchangeRate, 2);
                        receipt.Deposit = Math.Round(deposit * exchangeRate, 2);
                        // The home total is the home amount plus the home deposit, not the foreign
                        // total converted.
                        receipt.Total = receipt.Amount + receipt.Deposit;
                        receipt.Discounts = receipt.Lines.Sum(l => l.DiscountTaken);
                    }

                    validReceiptList.Add(receipt);
                }
                catch (Exception err)
                {
                    receipt.ErrorMessage = err.Message;
                    invalidReceipts.Add(receipt);
                }
            }

            invalidReceiptList = invalidReceipts;
            return validReceiptList;
        }

        /// <summary>
        /// Posts one customer receipt: the ledger journal (the bank and the sales discounts
        /// debited, receivables and deposits credited), a receipt row in the customer subledger
        /// with the deposit left open on it, the receipt and discount rows against each invoice
        /// paid, and the customer balance. Returns true once the transaction commits.
        /// </summary>
        private bool ProcessReceipt(Receipt receipt, out string errorMessage)
        {
            bool success = false;
            string errorMsg = string.Empty;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                Common.GetLastIDs(connection);
                long lastID;
                // A receipt always takes the next receipt number; any number sent in the XML is
                // replaced.
                receipt.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.RC, out lastID);

                transaction = connection.BeginTransaction();

                #region Create General Ledger Entries
                // The journal is kept in the receipt's currency and rate.
                clGLEntry clGL = new clGLEntry(ref transaction, receipt.DocumentDate, receipt.CurrencyCode, receipt.ExchangeRate, false, connection, (int)Common.Edition, Common.Release == Release.Update_2);
                clGL.CallingModule = clGLEntry.JournalModule.aecjm_CustomersAndSales;
                clGL.BankReconTransType = clGLEntry.BankReconTransTransactionTypes.Receipts;
                clGL.BankReconType = clGLEntry.BankReconTransModuleTypes.Customer;
                clGL.CustVendGenInvID = receipt.Customer.Number;
                clGL.EntryType = clGLEntry.JournalEntryType.aecjet_Receipts;
                clGL.PayType = clGLEntry.JournalEntryPayType.InvoicePayment;
                clGL.Comment = string.Format("{0} - {1}, {2}", receipt.Customer.Number, receipt.Customer.Name, receipt.Comment);
                clGL.Source = receipt.DocumentNumber;
                clGL.DBVersion = Common.DatabaseVersion;

                // The tender's account is the bank received into; a tender without one uses the
                // default bank.
                string bankAccount = receipt.TenderType.AccountNumber;
                if (string.IsNullOrWhiteSpace(bankAccount))
                {
                    bankAccount = clGL.LinkedAccounts.DefaultBank;
                }

                // Invoices are cleared at the amount received plus the discount given.
                clGL.AddEntry(bankAccount, receipt.Total, false, receipt.DocumentNumber, receipt.Department, receipt.TotalF, string.Empty, receipt.TenderType.IsForeignAccount);
                clGL.AddEntry(clGL.LinkedAccounts.SalesDiscount, receipt.Discounts, false, receipt.DocumentNumber, receipt.Department, receipt.DiscountsF);
                // Receivables are credited what the invoices clear: 90 received with 10 discount
                // credits 100, balancing the bank's 90 and the discount's 10. A 20 deposit adds 20
                // to the bank and 20 to deposits.
                clGL.AddEntry(clGL.LinkedAccounts.AR, receipt.Amount + receipt.Discounts, true, receipt.DocumentNumber, receipt.Department, receipt.AmountF + receipt.DiscountsF);
                clGL.AddEntry(clGL.LinkedAccounts.Deposits, receipt.Deposit, true, receipt.DocumentNumber, receipt.Department, receipt.DepositF);

                // The ledger is committed before the subledger rows; both fall within the same
                // transaction.
                clGL.uCommit(receipt.UserName, false);
                #endregion

                #region Process Subledger
                // The receipt is a subledger row of its own; its deposit stays open on it as a
                // credit until it is applied.
                long receiptTrID = Convert.ToInt64(new SqlCommand("select isnull(max(lngCustTrID), 0) + 1 from tblCustTrans", connection, transaction).ExecuteScalar());
                // The receipt row takes its number as the document number and its comment as the
                // deposit number; its due date and discount expiry are the journal date and no
                // discount is available.
                SqlCommand cmdTrans = new SqlCommand("insert into tblCustTrans (lngCustTrID, strCustName, dteSystemDate, dteJournalDate, strUserName, strInvDocID, strInvDepNumber, strSoNumber, intTransType, decInvAmount, decInvAmountF, strCurrency, bitIsForeign, decExchange, bitDocReRated, dteReRated, decReRateCumltveValue, bitSettled, decDiscAvail, decDiscAvailF, dteDiscExpires, dteDueDate) " +
                                                     "values (@lngCustTrID, @strCustName, @dteSystemDate, @dteJournalDate, @strUserName, @strInvDocID, @strInvDepNumber, '', @intTransType, @decInvAmount, @decInvAmountF, @strCurrency, @bitIsForeign, @decExchange, 0, NULL, 0, @bitSettled, 0, 0, @dteJournalDate, @dteJournalDate)", connection, transaction);
                cmdTrans.Parameters.AddWithValue("@lngCustTrID", receiptTrID);
                cmdTrans.Parameters.AddWithValue("@strCustName", receipt.Customer.Number);
                cmdTrans.Parameters.AddWithValue("@dteSystemDate", receipt.SystemDate);
                cmdTrans.Parameters.AddWithValue("@dteJournalDate", receipt.DocumentDate);
                cmdTrans.Parameters.AddWithValue("@strUserName", receipt.UserName);
                cmdTrans.Parameters.AddWithValue("@strInvDocID", receipt.DocumentNumber);
                cmdTrans.Parameters.AddWithValue("@strInvDepNumber", receipt.Comment);
                cmdTrans.Parameters.AddWithValue("@intTransType", (int)mEnums.PL_CustTransType.Receipt);
                // The receipt is stored as a negative amount, a credit to the customer.
                cmdTrans.Parameters.AddWithValue("@decInvAmount", receipt.Total * -1);
                cmdTrans.Parameters.AddWithValue("@decInvAmountF", receipt.TotalF * -1);
                cmdTrans.Parameters.AddWithValue("@strCurrency", receipt.CurrencyCode);
                cmdTrans.Parameters.AddWithValue("@bitIsForeign", receipt.IsForeign);
                cmdTrans.Parameters.AddWithValue("@decExchange", receipt.ExchangeRate);
                // A receipt without a deposit is settled at once; one with a deposit stays open.
                cmdTrans.Parameters.AddWithValue("@bitSettled", receipt.Deposit == 0);
                cmdTrans.ExecuteNonQuery();

                if (receipt.Deposit != 0)
                {
                    // The deposit row points at the receipt itself, with nothing owing before it.
                    AddCustTransDT(receipt.DocumentDate, receiptTrID, receiptTrID, receipt.Deposit * -1, receipt.DepositF * -1, mEnums.PL_CustTransDTType.Deposit, 0, 0, receipt.IsForeign, ref connection, ref transaction);
                }

                foreach (ReceiptLine line in receipt.Lines)
                {
                    // Each invoice gets a negative row for the amount received, with what it owed
                    // before.
                    AddCustTransDT(receipt.DocumentDate, line.TransactionID, receiptTrID, line.Amount * -1, line.AmountF * -1, mEnums.PL_CustTransDTType.Receipt, line.AmountOwingAtTime, line.AmountOwingAtTimeF, receipt.IsForeign, ref connection, ref transaction);
                    if (line.DiscountTaken != 0)
                    {
                        // The discount row follows the receipt row and records what was left after
                        // it: owing 100 with 90 received gives 10 owing before the discount.
                        AddCustTransDT(receipt.DocumentDate, line.TransactionID, receiptTrID, line.DiscountTaken * -1, line.DiscountTakenF * -1, mEnums.PL_CustTransDTType.Discount, line.AmountOwingAtTime - line.Amount, line.AmountOwingAtTimeF - line.AmountF, receipt.IsForeign, ref connection, ref transaction);
                    }
                    // An invoice settles only when its rows now add up to zero.
                    SettleCustTrans(line.TransactionID, receipt.IsForeign, ref connection, ref transaction);
                }
                #endregion

                #region Update Customer
                // The balance is recalculated from all unreversed rows of every transaction of the
                // customer, home and foreign.
                SqlCommand cmdUpdateCust = new SqlCommand("update tblCustomers set decBalDue = (select isnull(sum(tblCustTransDT.decAmount), 0) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0), " +
                                                          "decBalDueF = (select isnull(sum(tblCustTransDT.decAmountF), 0) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0) where strCustName = @Customer", connection, transaction);
                cmdUpdateCust.Parameters.AddWithValue("@Customer", receipt.Customer.Number);
                cmdUpdateCust.ExecuteNonQuery();
                #endregion

                // The receipt counter is saved only when it would give this receipt's number.
                long lastIDReceipt;
                string lastDocNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.RC, out lastIDReceipt);
                if (lastDocNumber == receipt.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDReceipt, ref connection, ref transaction, DocumentTypes.RC);
                }

                transaction.Commit();
                success = true;
            }
            catch (Exception ex)
            {
                if (transaction != null)
                {
                    try { transaction.Rollback(); } catch { }
                }
                success = false;
                errorMsg = ex.Message;
                // The error is also kept on the receipt so the caller can report it with the
                // receipt.
                receipt.ErrorMessage = errorMsg;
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
                catch
                {
                }
            }
            errorMessage = errorMsg;
            return success;
        }

        #endregion

        #region GET Functions

        /// <summary>
        /// Reads the sales quotes (SQ) or orders (SO) dated within the range, with their lines.
        /// </summary>
        internal List<Document> GetSalesQuotesOrOrders(SqlConnection sqlConnection, DocumentTypes documentType, DateTime from, DateTime to)
        {
            // The command has no connection yet; ReadSalesDocuments attaches the one passed in.
            SqlCommand theCommand = new SqlCommand("select * from tblOrderDoc where intDocType = @intDocType and dteJournalDate between @DateStart and @DateEnd order by strOrdDocID");
            // SQ reads quotes; every other type reads sales orders.
            theCommand.Parameters.AddWithValue("@intDocType", (int)(documentType == DocumentTypes.SQ ? mEnums.PL_OrderDocType.Quote : mEnums.PL_OrderDocType.Sales));
            theCommand.Parameters.AddWithValue("@DateStart", from.Date);
            // The end is the last second of the to day, whatever time it carries.
            theCommand.Parameters.AddWithValue("@DateEnd", to.Date.AddDays(1).AddSeconds(-1));
            return ReadSalesDocuments(sqlConnection, theCommand, "tblOrderDocDT", "strOrdDocID");
        }

        /// <summary>
        /// Reads the listed sales quotes or orders by number. Unknown numbers are left out.
        /// </summary>
        internal List<Document> GetSalesQuotesOrOrders(SqlConnection sqlConnection, List<Document> documents)
        {
            // One query runs per number, each opening and closing the connection; results keep the
            // order of the list, and a number listed twice is read twice.
            List<Document> list = new List<Document>();
            foreach (Document document in documents)
            {
                // The number is matched without a type filter, so a quote or an order with that
                // number is read.
                SqlCommand theCommand = new SqlCommand("select * from tblOrderDoc where strOrdDocID = @strOrdDocID");
                theCommand.Parameters.AddWithValue("@strOrdDocID", document.DocumentNumber);
                list.AddRange(ReadSalesDocuments(sqlConnection, theCommand, "tblOrderDocDT", "strOrdDocID"));
            }
            return list;
        }

        /// <summary>
        /// Reads the sales invoices (SI) or credit notes (CN) dated within the range, of one
        /// customer or, with an empty customer, of all. As for purchase invoices, a document is a
        /// credit note when its first line's quantity is negative.
        /// </summary>
        internal List<Document> GetSalesInvoicesOrCreditNotes(SqlConnection sqlConnection, DocumentTypes documentType, DateTime from, DateTime to, string customer)
        {
            // Only documents with a line numbered 1 are read, and that line's quantity decides the
            // type: below zero for CN, zero or more otherwise.
            SqlCommand theCommand = new SqlCommand("select tblInvoiceDoc.* from tblInvoiceDoc inner join tblInvoiceDocDT on tblInvoiceDoc.strInvDocID = tblInvoiceDocDT.strInvDocID and tblInvoiceDocDT.intLineNo = 1 " +
                                                   "where " + (documentType == DocumentTypes.CN ? "tblInvoiceDocDT.decQty < 0" : "tblInvoiceDocDT.decQty >= 0") + " and dteJournalDate between @DateStart and @DateEnd and (@strCustName = '' or strCustName = @strCustName) order by tblInvoiceDoc.strInvDocID");
            theCommand.Parameters.AddWithValue("@DateStart", from.Date);
            theCommand.Parameters.AddWithValue("@DateEnd", to.Date.AddDays(1).AddSeconds(-1));
            // A null or empty customer reads all customers.
            theCommand.Parameters.AddWithValue("@strCustName", customer ?? string.Empty);
            return ReadSalesDocuments(sqlConnection, theCommand, "tblInvoiceDocDT", "strInvDocID");
        }

        /// <summary>
        /// Reads the listed sales invoices or credit notes by number. Unknown numbers are left
        /// out.
        /// </summary>
        internal List<Document> GetSalesInvoicesOrCreditNotes(SqlConnection sqlConnection, List<Document> documents)
        {
            List<Document> list = new List<Document>();
            foreach (Document document in documents)
            {
                // Each number is read from the invoice table whatever its sign.
                SqlCommand theCommand = new SqlCommand("select * from tblInvoiceDoc where strInvDocID = @strInvDocID");
                theCommand.Parameters.AddWithValue("@strInvDocID", document.DocumentNumber);
                list.AddRange(ReadSalesDocuments(sqlConnection, theCommand, "tblInvoiceDocDT", "strInvDocID"));
            }
            return list;
        }

        /// <summary>
        /// Reads sales document headers by the given command and their lines from the line table,
        /// leaving out the tax discount lines. Invoices and orders share their column names;
        /// columns one of them lacks are left at their defaults.
        /// </summary>
        private List<Document> ReadSalesDocuments(SqlConnection sqlConnection, SqlCommand theCommand, string lineTable, string idColumn)
        {
            // The given connection replaces the class's shared connection field, so later calls on
            // this object use it too; it is closed in the finally block.
            connection = sqlConnection;
            List<Document> list = new List<Document>();
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                theCommand.Connection = connection;
                using (SqlDataReader reader = theCommand.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        Document d = new Document();
                        d.DocumentNumber = Convert.ToString(reader[idColumn]);
                        // The order table has a document type column and the invoice table does
                        // not, so the columns present decide which fields are read.
                        if (HasColumn(reader, "intDocType"))
                        {
                            // The quote type reads as SQ; any other value reads as SO.
                            d.DocumentType = Convert.ToInt32(reader["intDocType"]) == (int)mEnums.PL_OrderDocType.Quote ? DocumentTypes.SQ : DocumentTypes.SO;
                            d.IsCleared = Convert.ToBoolean(reader["bitCleared"]);
                        }
                        else
                        {
                            // Here a number starting with CN- in any casing is a credit note;
                            // every other number is an invoice.
                            d.DocumentType = Convert.ToString(reader[idColumn]).ToUpper().StartsWith("CN-") ? DocumentTypes.CN : DocumentTypes.SI;
                            d.IsHistoryTrans = Convert.ToBoolean(reader["bitHistoryTrans"]);
                            d.IsReserved = Convert.ToBoolean(reader["bitReserved"]);
                            d.ConvertingDocNumber = Convert.ToString(reader["strOrdDocID"]);
                            d.CreditNoteReason = Convert.ToString(reader["strCNReasonCode"]);
                            // The tender is rebuilt from its stored name and index; its details
                            // are loaded after the reader closes.
                            d.TenderType = new TenderType(Convert.ToString(reader["strPaidBy"]));
                            d.TenderType.Index = Convert.ToInt32(reader["intPaidBy"]);
                            if (!(reader["intAccount"] is DBNull))
                            {
                                d.AccountNumber = Convert.ToInt32(reader["intAccount"]);
                            }
                            if (!(reader["dteSystemDateTime"] is DBNull))
                            {
                                d.SystemDateTime = Convert.ToDateTime(reader["dteSystemDateTime"]);
                            }
                        }
                        // The columns from here on are read from either table without a check.
                        d.SystemDate = Convert.ToDateTime(reader["dteSystemDate"]);
                        d.DocumentDate = Convert.ToDateTime(reader["dteJournalDate"]);
                        d.RequiredDate = Convert.ToDateTime(reader["dteRequired"]);
                        d.UserName = Convert.ToString(reader["strUserName"]);
                        d.Customer = new Customer(Convert.ToString(reader["strCustName"]));
                        d.SoldTo = Convert.ToString(reader["strSoldTo"]);
                        d.ShipTo = Convert.ToString(reader["strShipTo"]);
                        d.Reference = Convert.ToString(reader["strReference"]);
                        d.SubTotal = Convert.ToDecimal(reader["decSubTotal"]);
                        d.VAT = Convert.ToDecimal(reader["decVAT"]);
                        d.Total = Convert.ToDecimal(reader["decTotal"]);
                        d.Notes = Convert.ToString(reader["strNotes"]);
                        d.IsPrinted = Convert.ToBoolean(reader["bitPrinted"]);
                        d.IsEmailed = Convert.ToBoolean(reader["bitEmailed"]);
                        d.SalesPerson = new SalesPerson(Convert.ToString(reader["strSalesName"]));
                        d.AdditionalInfo = Convert.ToString(reader["strAddInfo"]);
                        d.CurrencyCode = Convert.ToString(reader["strCurrency"]);
                        d.IsForeign = Convert.ToBoolean(reader["bitIsForeign"]);
                        d.SubTotalF = Convert.ToDecimal(reader["decSubTotalF"]);
                        d.VATF = Convert.ToDecimal(reader["decVATF"]);
                        d.TotalF = Convert.ToDecimal(reader["decTotalF"]);
                        d.ExchangeRate = Convert.ToDecimal(reader["decExchange"]);
                        d.Term = new Term(Convert.ToString(reader["strTerm"]));
                        if (!(reader["intDept"] is DBNull))
                        {
                            d.Department = Convert.ToInt32(reader["intDept"]);
                        }
                        d.Field01 = Convert.ToString(reader["strField1"]);
                        d.Field02 = Convert.ToString(reader["strField2"]);
                        d.Field03 = Convert.ToString(reader["strField3"]);
                        d.Field04 = Convert.ToString(reader["strField4"]);
                        d.Field05 = Convert.ToString(reader["strField5"]);
                        d.Field06 = Convert.ToString(reader["strField6"]);
                        d.Field07 = Convert.ToString(reader["strField7"]);
                        d.Field08 = Convert.ToString(reader["strField8"]);
                        d.Field09 = Convert.ToString(reader["strField9"]);
                        d.Field10 = Convert.ToString(reader["strField10"]);
                        d.Field11 = Convert.ToString(reader["strField11"]);
                        d.Field12 = Convert.ToString(reader["strField12"]);
                        if (!(reader["dteField13"] is DBNull))
                        {
                            d.Field13 = Convert.ToDateTime(reader["dteField13"]);
                        }
                        if (!(reader["dteField14"] is DBNull))
                        {
                            d.Field14 = Convert.ToDateTime(reader["dteField14"]);
                        }
                        d.FormattedSubtotal = Convert.ToString(reader["strSubFormated"]);
                        d.FormattedVAT = Convert.ToString(reader["strVATFormatted"]);
                        d.FormattedTotal = Convert.ToString(reader["strTotFormatted"]);
                        d.DiscountPerc = Convert.ToDecimal(reader["decDiscPerc"]);
                        d.FormattedDiscountAmt = Convert.ToString(reader["strDiscFormatted"]);
                        d.FQDocumentNumber = Convert.ToString(reader["strOrdFQDocID"]);
                        d.Status = Convert.ToString(reader["strStatusTypeCode"]);
                        d.IsBookmark = Convert.ToBoolean(reader["bitBookmark"]);
                        // Quotes and orders get an empty tender, so the name check after the
                        // reader closes can run.
                        if (d.TenderType == null)
                        {
                            d.TenderType = new TenderType();
                        }
                        list.Add(d);
                    }
                    reader.Close();
                }

                // Details are loaded only after the header reader closes, because the connection
                // can hold one open reader at a time.
                foreach (Document d in list)
                {
                    // The customer and term are replaced by their full details, the term looked up
                    // for receivables.
                    d.Customer = Customers.GetDetails(d.Customer.Number, ref connection, ref transaction);
                    d.Term = Terms.GetDetails(Module.AR, d.Term.Name, ref connection, ref transaction);
                    if (d.SalesPerson.SalesName.Length > 0)
                    {
                        // A sales person is loaded only when the row named one.
                        d.SalesPerson = SalesPersons.GetDetails(d.SalesPerson.SalesName, ref connection, ref transaction, true);
                    }
                    if (d.TenderType.Name.Length > 0)
                    {
                        TenderType theTendertype = TenderTypes.GetDetails(d.TenderType.Name, ref connection, ref transaction);
                        // The stored tender index is kept on the loaded tender.
                        theTendertype.Index = d.TenderType.Index;
                        d.TenderType = theTendertype;
                    }

                    // Tax discount lines are left out; the line table and ID column come from the
                    // caller, and lines come in line number order.
                    SqlCommand theCommandLines = new SqlCommand(string.Format("select * from {0} where bitDiscountTax = 0 and {1} = @strDocID order by intLineNo", lineTable, idColumn), connection);
                    theCommandLines.Parameters.AddWithValue("@strDocID", d.DocumentNumber);
                    using (SqlDataReader reader = theCommandLines.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            DocumentLine dl = new DocumentLine();
                            dl.LineNumber = Convert.ToInt32(reader["intLineNo"]);
                            dl.Part = new InventoryItem(Convert.ToString(reader["strPartNumber"]));
                            dl.Part.Description = Convert.ToString(reader["strPartDesc"]);
                            dl.Location = Convert.ToString(reader["strLocation"]);
                            dl.Quantity = Convert.ToDecimal(reader["decQty"]);
                            // Invoice lines have no remaining column, so the remaining quantity
                            // equals the quantity.
                            dl.QuantityRemain = HasColumn(reader, "decQtyRemaining") ? Convert.ToDecimal(reader["decQtyRemaining"]) : dl.Quantity;
                            dl.UnitOfMeasure = Convert.ToString(reader["strUnit"]);
                            dl.StockQuantity = Convert.ToDecimal(reader["decStockQty"]);
                            dl.StockUnitOfMeasure = Convert.ToString(reader["strStockUnit"]);
                            dl.Type = (ItemTypes)Convert.ToInt32(reader["intType"]);
                            dl.UnitPriceExcl = Convert.ToDecimal(reader["decPriceEaExc"]);
                            dl.LineTotalExcl = Convert.ToDecimal(reader["decLineTotExc"]);
                            dl.LineTaxAmt = Convert.ToDecimal(reader["decLineTaxAmt"]);
                            dl.UnitPriceIncl = Convert.ToDecimal(reader["decPriceEaInc"]);
                            dl.LineTotalIncl = Convert.ToDecimal(reader["decLineTotInc"]);
                            dl.TaxCode = Convert.ToString(reader["strTaxCode"]);
                            dl.CurrencyCode = Convert.ToString(reader["strCurrency"]);
                            dl.IsForeign = Convert.ToBoolean(reader["bitIsForeign"]);
                            dl.UnitPriceExclF = Convert.ToDecimal(reader["decPriceEaExcF"]);
                            dl.LineTotalExclF = Convert.ToDecimal(reader["decLineTotExcF"]);
                            dl.LineTaxAmtF = Convert.ToDecimal(reader["decLineTaxAmtF"]);
                            dl.UnitPriceInclF = Convert.ToDecimal(reader["decEaIncTaxF"]);
                            dl.LineTotalInclF = Convert.ToDecimal(reader["decTotIncTaxF"]);
                            dl.InvField01 = Convert.ToString(reader["strInvField1"]);
                            dl.InvField02 = Convert.ToString(reader["strInvField2"]);
                            dl.InvField03 = Convert.ToString(reader["strInvField3"]);
                            dl.InvField04 = Convert.ToString(reader["strInvField4"]);
                            dl.InvField05 = Convert.ToString(reader["strInvField5"]);
                            dl.InvField06 = Convert.ToString(reader["strInvField6"]);
                            dl.LineField01 = Convert.ToString(reader["strLineField1"]);
                            dl.LineField02 = Convert.ToString(reader["strLineField2"]);
                            dl.LineField03 = Convert.ToString(reader["strLineField3"]);
                            dl.LineField04 = Convert.ToString(reader["strLineField4"]);
                            dl.LineField05 = Convert.ToString(reader["strLineField5"]);
                            dl.LineField06 = Convert.ToString(reader["strLineField6"]);
                            dl.LineField07 = Convert.ToString(reader["strLineField7"]);
                            dl.LineField08 = Convert.ToString(reader["strLineField8"]);
                            dl.LineField09 = Convert.ToString(reader["strLineField9"]);
                            dl.LineField10 = Convert.ToString(reader["strLineField10"]);
                            dl.LineField11 = Convert.ToString(reader["strLineField11"]);
                            dl.LineField12 = Convert.ToString(reader["strLineField12"]);
                            dl.LineDiscountPerc = Convert.ToDecimal(reader["decLineDiscPerc"]);
                            // The query above keeps only lines whose flag is off.
                            dl.IsVATDiscount = Convert.ToBoolean(reader["bitDiscountTax"]);
                            dl.PartExtendedDesc = Convert.ToString(reader["strPartExtendedDesc"]);
                            d.Lines.Add(dl);
                        }
                        reader.Close();
                    }

                    foreach (DocumentLine dl in d.Lines)
                    {
                        // The full item replaces the part but keeps the description stored on the
                        // line.
                        InventoryItem item = InventoryItems.GetDetails(dl.Part.Number, ref connection, ref transaction);
                        item.Description = dl.Part.Description;
                        dl.Part = item;
                    }
                }
            }
            finally
            {
                // There is no catch here, so read errors reach the caller after the connection is
                // closed.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            return list;
        }

        private static bool HasColumn(IDataRecord record, string name)
        {
            // Names are compared without case, so INTDOCTYPE matches intDocType; no match returns
            // false.
            for (int i = 0; i < record.FieldCount; i++)
            {
                if (string.Equals(record.GetName(i), name, StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        #endregion
    }
}
