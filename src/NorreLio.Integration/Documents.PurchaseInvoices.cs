/*
 * Posts a purchase invoice or debit note from an `AP.Document` as one database transaction. The
 * method opens the shared connection and fixes the document number and notes. It then begins
 * `transaction`, inserts any unknown vendor or parts, and builds an inventory journal whose
 * entries give the accounts and amounts for the general-ledger journal, together with the tax and
 * accounts-payable lines. The journal number returned by the GL commit is then stamped on the
 * inventory tracking, the document header, the tax rows and, indirectly, the subledger. Next come
 * the line, bin, serial and pricelist writes, the vendor balances, any order being converted and
 * the document counter. Column lists and optional steps are chosen from `Common.DatabaseVersion`
 * and `Common.Release`. On an exception the transaction is rolled back and the error is recorded
 * on the document; the connection is closed on every exit.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Data.SqlClient;
using NorreLio.Classes;

#endregion

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region AP ( Accounts Payable )
        #region API
        /// <summary>
        /// Returns true only when the final commit is reached. On that path `errorMessage` is
        /// empty; otherwise it holds the exception message. The method changes `document` in place:
        /// number, notes, vendor, parts, line list, `ErrorMessage` and `StackTrace`. It relies on
        /// the class fields `connection`, `transaction` and `_taxCodes`, so calls that share an
        /// instance must not overlap.
        /// </summary>
        private bool ProcessPurchaseInvoiceOrDebitNote(AP.Document document, out string errorMessage)
        {
            String _GlobalDirPath = GlobalLogFilePath;
            // Writes entry and exit markers to the API log, so a failing call can be followed from
            // start to the exception entries written in the catch block.
            CreateAPILog("Initialize Method Execution - ProcessPurchaseInvoiceOrDebitNote: ");

            // `complete` becomes true only right after `transaction.Commit()`. `msg` carries the
            // message that is copied into `errorMessage` after the finally block.
            bool complete = false;
            string msg = string.Empty;
            string msgInner = string.Empty;
            try
            {               
                // Opens the connection only when it is not already open. The finally block closes
                // it on every way out of the try, including the early `return false` paths inside
                // the vendor and part sections.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // Reloads the document counters before `GenerateDocumentNumber` is called, both
                // here and again near the end where it decides whether to save the counter.
                Common.GetLastIDs(connection);

                // Only an empty document number is generated. `lastID` is thrown away here; the
                // counter is written only at the end, inside the transaction, after every insert
                // has run.
                if (document.DocumentNumber.Length == 0)
                {
                    long lastID = 0;
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastID);
                }
                
                // Only a document that is not converted from another one gets the company's
                // purchase-invoice notes prepended, followed by a newline, ahead of its own notes.
                // The same `Notes_PI` text is used for debit notes too.
                if (document.ConvertingDocNumber.Length == 0)
                {
                    document.Notes = Common.CompanyOptions.Notes_PI + Environment.NewLine + document.Notes;
                }

                // The prefix test uses the upper-cased number, so "pi-7" is left alone while
                // "00012" becomes "PI-00012". Debit notes get "DN-" the same way, and any other
                // document type is left unchanged.
                if (document.DocumentType == DocumentTypes.PI && !document.DocumentNumber.ToUpper().StartsWith("PI-"))
                {
                    document.DocumentNumber = string.Format("PI-{0}", document.DocumentNumber);
                }
                else if (document.DocumentType == DocumentTypes.DN && !document.DocumentNumber.ToUpper().StartsWith("DN-"))
                {
                    document.DocumentNumber = string.Format("DN-{0}", document.DocumentNumber);                    
                }
                
                // The transaction starts only after numbering and notes are settled. Every command
                // from here on is created with this transaction, so the commit near the end
                // publishes them together.
                transaction = connection.BeginTransaction();
                CreateAPILog("Begin Transaction: ");

                #region Save Unknown Vendor
                // A vendor flagged as not existing is inserted first, because the GL comment, the
                // header, the subledger and the balance update all use `document.Vendor.Number`.
                // When `Save` reports success, the saved vendor replaces the one passed in. When
                // it returns false without throwing, the original object is kept and processing
                // goes on.
                if (document.Vendor.Exists == false)
                {
                    msg = string.Empty;
                    msgInner = string.Empty;
                    try
                    {
                        AP.Vendor v = null;
                        if (AP.Vendors.Save(Action.Insert, document.Vendor, ref connection, ref transaction, out v))
                        {
                            document.Vendor = v;
                        }
                    }
                    catch (Exception E)
                    {
                        msg = E.Message;
                        msgInner = E.StackTrace;
                    }

                    // An exception from the vendor insert stops the method at once. It returns
                    // false with the message in `errorMessage` and `document.ErrorMessage`, and
                    // the stack trace in `document.StackTrace`; the finally block still closes the
                    // connection.
                    if (msg.Length > 0)
                    {
                        errorMessage = msg;
                        document.ErrorMessage = errorMessage;
                        document.StackTrace = msgInner;                        
                        return false;
                    }
                }
                #endregion

                #region Check Items
                CreateAPILog("Document Line Count: " + document.Lines.Count);

                // Collects every line whose part already exists, plus each line whose part was
                // inserted below. The rebuilt list keeps the original line order.
                List<AR.DocumentLine> docLines = new List<AR.DocumentLine>();
                foreach (AR.DocumentLine line in document.Lines)
                {
                    if (line.Part.Exists == true)
                    {
                        docLines.Add(line);
                    }
                    else
                    {
                        if (line.Part.Exists == false)
                        {
                            msg = string.Empty;
                            msgInner = string.Empty;
                            try
                            {
                                // A new part takes the line's unit of measure for all four buy,
                                // buy-stock, sell and sell-stock units, and takes the line's type.
                                // The unit conversions of the new item therefore start out as one
                                // to one with what was bought.
                                line.Part.BuyUnit = line.UnitOfMeasure;
                                line.Part.BuyStockUnit = line.UnitOfMeasure;
                                line.Part.SellUnit = line.UnitOfMeasure;
                                line.Part.SellStockUnit = line.UnitOfMeasure;
                                line.Part.Type = line.Type;

                                InventoryItem item = null;
                                // When `Save` succeeds, the saved item replaces `line.Part`, so
                                // later steps use its number and tax exemptions. The line is added
                                // to `docLines` even if `Save` returns false without throwing.
                                if (InventoryItems.Save(Action.Insert, line.Part, ref connection, ref transaction, out item))
                                {
                                    line.Part = item;
                                }

                                docLines.Add(line);
                            }
                            catch (Exception E)
                            {
                                msg = E.Message;
                                msgInner = E.StackTrace;
                            }

                            // Any exception while inserting a part ends the method just as a
                            // vendor failure does. The message and stack trace go to
                            // `errorMessage` and the document, and false is returned.
                            if (msg.Length > 0)
                            {
                                errorMessage = msg;
                                document.ErrorMessage = errorMessage;
                                document.StackTrace = msgInner;
                                return false;
                            }
                        }
                    }
                }

                // The line list is only replaced when at least one line was kept. A document with
                // no lines keeps its original, empty list, and every loop below simply does
                // nothing.
                if (docLines.Count > 0)
                {
                    document.Lines = docLines;
                }
                #endregion

                #region Create Inventory Journal
                // The inventory journal is built inside the same transaction and dated with the
                // document date. Its entries are later read back through `clInv[i]` to post the GL
                // lines.
                clInvEntry clInv = new clInvEntry(ref transaction, clInvEntry.InvEntryType.TwoEntry, document.DocumentDate, connection);
                clInvExtBinList _clInvExtBinList = new clInvExtBinList();

                foreach (AR.DocumentLine line in document.Lines)
                {                    
                    // Adds one inventory entry per line. It passes the part number, location,
                    // stock quantity, line number, the exclusive line total and unit price, and
                    // the VAT-discount flag; all the remaining arguments are fixed zeros, false,
                    // or null.
                    clInv.Add(line.Part.Number, line.Location, line.StockQuantity, line.LineNumber, true, line.LineTotalExcl, line.UnitPriceExcl, decimal.Zero, line.IsVATDiscount, decimal.Zero, decimal.Zero, false, decimal.Zero, false, false, false, null, false);

                    // Bin detail is gathered only when all three hold: the `Update_2` release,
                    // database version 1298 or later, and a non-null `BinIds` list on the line.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298 && line.BinIds != null)
                    {
                        for (int i = 0; i < line.BinIds.Count; i++)
                        {
                            clInvExtBin _clInvExtBin = new clInvExtBin();
                            _clInvExtBin.PartNumber = line.Part.Number;
                            _clInvExtBin.Location = line.Location;
                            // Converts a bin's quantity into stock units with the line's own
                            // ratio. For example, a line of 2 boxes (`Quantity` 2) holding 24
                            // units (`StockQuantity` 24) with 1 box in a bin gives 24 / 2 × 1 = 12
                            // stock units. `Quantity` must be non-zero for this ratio.
                            _clInvExtBin.Quantity = line.StockQuantity / line.Quantity * line.BinIds[i].Quantity;
                            _clInvExtBin.LineNumber = line.LineNumber;
                            _clInvExtBin.BinID = line.BinIds[i].BinID;

                            _clInvExtBinList.Add(_clInvExtBin);
                        }
                    }
                }

                // Bin entries are added only after every line's main entry has been added, one
                // `AddBinEntries` call per collected bin. This uses the same release and version
                // test as above.
                if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298 && _clInvExtBinList != null && _clInvExtBinList.Count > 0)
                {
                    for (int i = 0; i < _clInvExtBinList.Count; i++)
                    {
                        clInv.AddBinEntries(_clInvExtBinList[i].PartNumber, _clInvExtBinList[i].Location, _clInvExtBinList[i].Quantity, _clInvExtBinList[i].LineNumber, _clInvExtBinList[i].BinID, null);
                    }
                }
                
                // The inventory journal is committed here, before the GL section reads each
                // entry's accounts, amounts and credit flags through `clInv[i]`.
                clInv.uCommitJournal();
                #endregion

                #region Create General Ledger Entries
                // The GL journal uses the document's currency and exchange rate and the shared
                // transaction. It also receives the edition and whether the release is `Update_2`.
                clGLEntry clGL = new clGLEntry(ref transaction, document.DocumentDate, document.CurrencyCode, document.ExchangeRate, false, connection, (Int32)Common.Edition, Common.Release == Release.Update_2);
                clGL.CallingModule = clGLEntry.JournalModule.AccountsPayable;
                clGL.BankReconTransType = clGLEntry.BankReconTransTransactionTypes.Invoice;
                clGL.BankReconType = clGLEntry.BankReconTransModuleTypes.AccountsPayable;
                clGL.CustVendGenInvID = document.Vendor.Number;
                clGL.EntryType = clGLEntry.JournalEntryType.DoubleEntry;
                clGL.PayType = clGLEntry.JournalEntryPayType.Amount;
                // Gives the journal a readable comment built from vendor number, vendor name and
                // the vendor's invoice number, for example "V100 - Supplier, 4411".
                clGL.Comment = string.Format("{0} - {1}, {2}", document.Vendor.Number, document.Vendor.Name, document.VendInvNumber);
                // Stores the document number as the journal source, which links the journal back
                // to this document.
                clGL.Source = document.DocumentNumber;
                clGL.DBVersion = Common.DatabaseVersion;

                // For a debit note, each inventory entry posts its revenue, expense and variance
                // lines. Each line takes the entry's own amount and credit flag, so the debit or
                // credit side comes from the inventory journal rather than from this branch.
                if (document.DocumentType == DocumentTypes.DN)
                {
                    for (int i = 0; i < clInv.EntriesCount; i++)
                    {
                        clGL.AddEntry(clInv[i].RevenueAccount, clInv[i].AmountRevenue, clInv[i].AmountRevenueIsCredit,
                            document.DocumentNumber, document.Department, 0, 
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        clGL.AddEntry(clInv[i].ExpenseAccount, clInv[i].AmountExp, clInv[i].AmountExpIsCredit,
                            document.DocumentNumber, document.Department, 0,
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        clGL.AddEntry(clInv[i].VarianceAccount, clInv[i].AmountVariance, clInv[i].AmountVarianceIsCredit,
                            document.DocumentNumber, document.Department, 0,
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);

                        // The stock asset line is posted only when stock is integrated with the
                        // ledger. With non-integrated stock, asset amounts from the inventory
                        // journal are left out of the GL.
                        if (mSystemVariables.PL_NonIntegratedStock == false)
                        {
                            clGL.AddEntry(clInv[i].AssetAccount, clInv[i].AmountAsset, clInv[i].AmountAssetIsCredit,
                                document.DocumentNumber, document.Department, 0,
                                string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        }
                    }
                }
                else
                {
                    // For an invoice, the same four lines per inventory entry are posted, again
                    // taking each amount and credit flag from the inventory entry.
                    for (int i = 0; i < clInv.EntriesCount; i++)
                    {
                        clGL.AddEntry(clInv[i].RevenueAccount, clInv[i].AmountRevenue, clInv[i].AmountRevenueIsCredit,
                            document.DocumentNumber, document.Department, 0,
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        clGL.AddEntry(clInv[i].ExpenseAccount, clInv[i].AmountExp, clInv[i].AmountExpIsCredit,
                            document.DocumentNumber, document.Department, 0,
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        clGL.AddEntry(clInv[i].VarianceAccount, clInv[i].AmountVariance, clInv[i].AmountVarianceIsCredit,
                            document.DocumentNumber, document.Department, 0,
                            string.Empty, false, string.Empty, 0, false, false, string.Empty, false);

                        if (mSystemVariables.PL_NonIntegratedStock == false)
                        {
                            clGL.AddEntry(clInv[i].AssetAccount, clInv[i].AmountAsset, clInv[i].AmountAssetIsCredit,
                                document.DocumentNumber, document.Department, 0,
                                string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                        }
                    }
                }
                #endregion

                #region Create Tax - Expense Entries

                // Remembers the linked account of the first tax component met across all lines.
                string strRevAccount = "";
                // When tax is not set up, no tax GL lines are posted, the `tblTax` rows are
                // skipped, and each detail row stores a typed NULL in place of a tax object.
                if (_taxCodes.TaxNotSetup == false)
                {
                    // Vendor exemptions are shared by every line, while item exemptions come from
                    // each line's part. Both are passed by ref into the `clTaxLine` constructor.
                    clTaxExemptions docTaxExemptions = document.Vendor.TaxExemptions;
                    foreach (AR.DocumentLine line in document.Lines)
                    {
                        clTaxExemptions itemTaxExmptions = line.Part.TaxExemptions;
                        clTaxLine taxLine = new clTaxLine(ref _taxCodes, ref docTaxExemptions, ref itemTaxExmptions);

                        // A line's own tax code wins when it is non-null and non-empty; otherwise
                        // the vendor's default code is used. The detail and tax-detail inserts
                        // apply the same fallback, so the stored code matches the one taxed here.
                        taxLine.InputTaxCode = (line.TaxCode != null && line.TaxCode != string.Empty ? line.TaxCode : document.Vendor.TaxCode);
                        // The taxable amount is unit price times quantity, exclusive of tax, so 3
                        // × 10.00 gives 30.00. Setting `Included` to false on the first component
                        // marks that amount as tax-exclusive.
                        taxLine.InputLineAmount = line.UnitPriceExcl * line.Quantity;
                        taxLine[0].Included = false;
                        // The built tax line is kept on the line so that it can be serialised into
                        // the detail row and broken into `tblTaxDT` rows later on.
                        line.TaxLine = taxLine;

                        // Loops over every component of the line's tax. Each component posts the
                        // whole `line.LineTaxAmt` to its own linked account, and the foreign
                        // amount is passed alongside.
                        for (int q = 0; q < taxLine.Count; q++)
                        {
                            if (strRevAccount == string.Empty)
                            {
                                strRevAccount = taxLine[q].LinkedAccount;
                            }

                            // A positive tax amount is posted as a debit. A zero or negative
                            // amount is negated and posted as a credit, so -15.00 becomes a credit
                            // of 15.00, with its foreign amount negated in the same way.
                            if (line.LineTaxAmt > 0)
                            {
                                clGL.AddEntry(taxLine[q].LinkedAccount, line.LineTaxAmt, false, document.DocumentNumber, document.Department, line.LineTaxAmtF, string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                            }
                            else
                            {
                                clGL.AddEntry(taxLine[q].LinkedAccount, line.LineTaxAmt * -1, true, document.DocumentNumber, document.Department, line.LineTaxAmtF * -1, string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                            }
                        }
                    }
                }
                #endregion

                #region Add tendering account if exists
                // The payable side is posted only when the tender type is an account. The document
                // total goes to the AP linked account that `clGL` resolves.
                if (document.TenderType.IsAccount == true)
                {
                    // A positive total is credited to AP, so 115.00 becomes a credit of 115.00. A
                    // zero or negative total is negated and debited instead, so -115.00 becomes a
                    // debit of 115.00. The foreign total follows the same sign rule.
                    if (document.Total > 0)
                    {
                        clGL.AddEntry(clGL.LinkedAccounts.AP, document.Total, true, document.DocumentNumber, document.Department, document.TotalF, string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                    }
                    else
                    {
                        clGL.AddEntry(clGL.LinkedAccounts.AP, document.Total * -1, false, document.DocumentNumber, document.Department, document.TotalF * -1, string.Empty, false, string.Empty, 0, false, false, string.Empty, false);
                    }
                }
                #endregion

                #region Process General Ledger Journal
                // Commits the GL journal under the document's user. The journal number can only be
                // read after this call and is then used by inventory tracking, the header row and
                // the tax row.
                clGL.uCommit(document.UserName, false, false, false, 0, 0);
                Int64 journalNumber = clGL.RETURNTransJournalNumber;

                #region Inventory Tracking
                // Writes the inventory tracking records tagged with the GL journal number, the AP
                // module, the document number and the vendor's invoice number. This must follow
                // `uCommit` because it needs `journalNumber`, and it must precede the header
                // insert, which stores `clInv.InvTrackingID`.
                clInv.uCommitInvTrans(journalNumber, Classes.mEnums.PL_InvTrackingModuleTypes.AccountsPayable, document.DocumentNumber, document.VendInvNumber, document.UserName, Common.DatabaseVersion);
                #endregion
                #endregion

                #region Save Document
                // The insert names no columns, so the number and order of values must match the
                // live `tblInvoiceDocP` layout exactly. The base list of values is for databases
                // older than 1212, and the version checks below swap in longer lists.
                SqlCommand command = new SqlCommand("insert into tblInvoiceDocP values (@strInvPDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strShipTo, @strVendInvNo, @decSubTotal, @decVAT, @decTotal, @bitFromPO, @strOrdPDocID, @strSourceMOP, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @bitSOCopy, @bitSOCopyMulti, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @strPaidBy)", connection, transaction);
                // Version 1212 up to 1272 adds the two net weight values. Version 1273 up to 1286
                // also appends a literal 1. Version 1287 up to 1318 appends 1, 1. Version 1319 and
                // later adds `@strBuyerName` as well.
                if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1273)
                {
                    command = new SqlCommand("insert into tblInvoiceDocP values (@strInvPDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strShipTo, @strVendInvNo, @decSubTotal, @decVAT, @decTotal, @bitFromPO, @strOrdPDocID, @strSourceMOP, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @bitSOCopy, @bitSOCopyMulti, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @strPaidBy,@decNetItemWeight,@decNetVolumetricWeight)", connection, transaction);
                }
                else if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1287)
                {
                    command = new SqlCommand("insert into tblInvoiceDocP values (@strInvPDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strShipTo, @strVendInvNo, @decSubTotal, @decVAT, @decTotal, @bitFromPO, @strOrdPDocID, @strSourceMOP, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @bitSOCopy, @bitSOCopyMulti, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @strPaidBy,@decNetItemWeight,@decNetVolumetricWeight, 1)", connection, transaction);
                }
                else if (Common.DatabaseVersion >= 1287 && Common.DatabaseVersion < 1319)
                {
                    command = new SqlCommand("insert into tblInvoiceDocP values (@strInvPDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strShipTo, @strVendInvNo, @decSubTotal, @decVAT, @decTotal, @bitFromPO, @strOrdPDocID, @strSourceMOP, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @bitSOCopy, @bitSOCopyMulti, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @strPaidBy,@decNetItemWeight,@decNetVolumetricWeight, 1, 1)", connection, transaction);
                }
                else if (Common.DatabaseVersion >= 1319)
                {
                    command = new SqlCommand("insert into tblInvoiceDocP values (@strInvPDocID, @lngInvTrackID, @lngJourID, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strShipTo, @strVendInvNo, @decSubTotal, @decVAT, @decTotal, @bitFromPO, @strOrdPDocID, @strSourceMOP, @bitHistoryTrans, @strNotes, @bitPrinted, @bitEmailed, @intPaidBy, @intAccount, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @bitSOCopy, @bitSOCopyMulti, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @strPaidBy,@decNetItemWeight,@decNetVolumetricWeight, 1, 1, @strBuyerName)", connection, transaction);
                }

                command.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                // Stores the inventory tracking ID produced by `uCommitInvTrans`, so the header
                // links to its stock movements.
                command.Parameters.AddWithValue("@lngInvTrackID", clInv.InvTrackingID);
                command.Parameters.AddWithValue("@lngJourID", journalNumber);
                command.Parameters.AddWithValue("@dteSystemDate", document.SystemDate);
                command.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                command.Parameters.AddWithValue("@dteRequired", document.RequiredDate);
                command.Parameters.AddWithValue("@strUserName", document.UserName);
                // The vendor number, not the vendor name, goes into `strVendName`. The vendor
                // balance and open-order updates below match on this same column.
                command.Parameters.AddWithValue("@strVendName", document.Vendor.Number);
                command.Parameters.AddWithValue("@strShipTo", document.ShipTo);
                command.Parameters.AddWithValue("@strVendInvNo", document.VendInvNumber);
                command.Parameters.AddWithValue("@decSubTotal", document.SubTotal);
                command.Parameters.AddWithValue("@decVAT", document.VAT);
                command.Parameters.AddWithValue("@decTotal", document.Total);
                // Direct invoices are written as not raised from a purchase order, with a NULL
                // order ID, even when `ConvertingDocNumber` is set; the conversion is handled
                // separately further down.
                command.Parameters.AddWithValue("@bitFromPO", false);
                command.Parameters.AddWithValue("@strOrdPDocID", DBNull.Value);
                command.Parameters.AddWithValue("@strSourceMOP", document.SourceMOP);
                command.Parameters.AddWithValue("@bitHistoryTrans", document.IsHistoryTrans);
                command.Parameters.AddWithValue("@strNotes", document.Notes);
                command.Parameters.AddWithValue("@bitPrinted", document.IsPrinted);
                command.Parameters.AddWithValue("@bitEmailed", document.IsEmailed);
                // Stores the tender type's index here; its display name is stored separately in
                // `@strPaidBy`.
                command.Parameters.AddWithValue("@intPaidBy", document.TenderType.Index);

                // A null account number is sent as a database NULL. SqlClient treats a parameter
                // whose value is null as not supplied, so `DBNull.Value` is needed here.
                if (document.AccountNumber == null)
                {
                    command.Parameters.AddWithValue("@intAccount", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@intAccount", document.AccountNumber);
                }

                command.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                command.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                command.Parameters.AddWithValue("@decSubTotalF", document.SubTotalF);
                command.Parameters.AddWithValue("@decVATF", document.VATF);
                command.Parameters.AddWithValue("@decTotalF", document.TotalF);
                command.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                // Stores only the term's name. The full `Term` object is used later to work out
                // the discount and due dates.
                command.Parameters.AddWithValue("@strTerm", document.Term.Name);

                // Department 0 means no department and is stored as NULL. The `tblTax` row follows
                // the same rule.
                if (document.Department == 0)
                {
                    command.Parameters.AddWithValue("@intDept", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@intDept", document.Department);
                }

                command.Parameters.AddWithValue("@strField1", document.Field01);
                command.Parameters.AddWithValue("@strField2", document.Field02);
                command.Parameters.AddWithValue("@strField3", document.Field03);
                command.Parameters.AddWithValue("@strField4", document.Field04);
                command.Parameters.AddWithValue("@strField5", document.Field05);
                command.Parameters.AddWithValue("@strField6", document.Field06);
                command.Parameters.AddWithValue("@strField7", document.Field07);
                command.Parameters.AddWithValue("@strField8", document.Field08);
                command.Parameters.AddWithValue("@strField9", document.Field09);
                command.Parameters.AddWithValue("@strField10", document.Field10);
                command.Parameters.AddWithValue("@strField11", document.Field11);
                command.Parameters.AddWithValue("@strField12", document.Field12);
                command.Parameters.AddWithValue("@strSubFormated", document.FormattedSubtotal);
                command.Parameters.AddWithValue("@strVATFormatted", document.FormattedVAT);
                command.Parameters.AddWithValue("@strTotFormatted", document.FormattedTotal);
                command.Parameters.AddWithValue("@decDiscPerc", document.DiscountPerc);
                command.Parameters.AddWithValue("@decDiscAmt", document.DiscountAmt);
                command.Parameters.AddWithValue("@decDiscAmtF", document.DiscountAmtF);
                command.Parameters.AddWithValue("@strDiscFormatted", document.FormattedDiscountAmt);
                // No quote is linked, so the quote document ID is NULL.
                command.Parameters.AddWithValue("@strOrdFQDocID", DBNull.Value);
                command.Parameters.AddWithValue("@bitFQConvert", document.IsFQConvert);
                command.Parameters.AddWithValue("@bitSOCopy", document.IsSOCopy);
                command.Parameters.AddWithValue("@bitSOCopyMulti", document.IsSOCopyMulti);

                // An empty status is stored as NULL rather than as an empty string.
                if (document.Status.Length == 0)
                {
                    command.Parameters.AddWithValue("@strStatusTypeCode", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strStatusTypeCode", document.Status);
                }
                command.Parameters.AddWithValue("@bitBookmark", document.IsBookmark);
                command.Parameters.AddWithValue("@strAddInfo", document.AdditionalInfo);
                command.Parameters.AddWithValue("@strReference", document.Reference);
                command.Parameters.AddWithValue("@strPaidBy", document.TenderType.Name);

                // The weight parameters are added for every version from 1212 on, matching the
                // command texts that list `@decNetItemWeight` and `@decNetVolumetricWeight`.
                if (Common.DatabaseVersion >= 1212)
                {
                    command.Parameters.AddWithValue("@decNetItemWeight", document.NetItemWeight);
                    command.Parameters.AddWithValue("@decNetVolumetricWeight", document.NetVolumetricWeight);
                }

                // The buyer column exists only from version 1319 on, and it is always written as
                // NULL.
                if (Common.DatabaseVersion >= 1319)
                {
                    command.Parameters.AddWithValue("@strBuyerName", DBNull.Value);
                }

                command.ExecuteNonQuery();

                // Optional AP fields are saved after the header row exists and within the same
                // transaction. `document`, `connection` and `transaction` are all passed by ref.
                SaveAPOptionalFields(ref document, ref connection, ref transaction);

                // Each kept line gets a detail row, its bin and serial records, and a pricelist
                // pass, one line after another.
                foreach (AR.DocumentLine line in document.Lines)
                {
                    // A part with no description takes the one stored for its part number in
                    // inventory. The lookup runs inside the transaction, so a part inserted
                    // earlier in this call is visible to it.
                    line.Part.Description = !string.IsNullOrEmpty(line.Part.Description) ? line.Part.Description : InventoryItems.GetDescriptionforInvParts(line.Part.Number,ref connection,ref transaction);
                    // The detail insert is also positional. The base list is for versions older
                    // than 1165. The checks below are separate `if` statements, but their ranges
                    // do not overlap, so at most one replaces the base text.
                    SqlCommand commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID)", connection, transaction);
                    if (Common.DatabaseVersion >= 1165 && Common.DatabaseVersion < 1212)
                    {
                        // Version 1165 up to 1211 adds the extended description, and version 1212
                        // up to 1272 adds the item and volumetric weights after it.
                        commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID, @strPartExtendedDesc)", connection, transaction);
                    }
                    if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1273)
                    {
                        commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID, @strPartExtendedDesc,@decItemWeight,@decVolumetricWeight)", connection, transaction);
                    }
                    if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1287)
                    {
                        // Version 1273 up to 1286 adds the transaction field ID.
                        commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID, @strPartExtendedDesc,@decItemWeight,@decVolumetricWeight, @uidTransactionFieldID)", connection, transaction);
                    }
                    if (Common.DatabaseVersion >= 1287 && Common.DatabaseVersion < 1424)
                    {
                        // Version 1287 up to 1423 appends the literals 0 and NULL after the
                        // transaction field ID, and version 1424 and later appends one more NULL.
                        commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID, @strPartExtendedDesc,@decItemWeight,@decVolumetricWeight, @uidTransactionFieldID,0, NULL)", connection, transaction);
                    }
                    if (Common.DatabaseVersion >= 1424)
                    {
                        commandpdt = new SqlCommand("insert into tblInvoiceDocPDT values (@strInvPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @strBuyUnit, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @imgTaxObj, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, @strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @strOrdSODocID, @strPartExtendedDesc,@decItemWeight,@decVolumetricWeight, @uidTransactionFieldID,0, NULL, NULL)", connection, transaction);
                    }

                    commandpdt.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                    commandpdt.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                    commandpdt.Parameters.AddWithValue("@strPartNumber", line.Part.Number);
                    commandpdt.Parameters.AddWithValue("@strLocation", line.Location);
                    commandpdt.Parameters.AddWithValue("@strPartDesc", line.Part.Description);
                    commandpdt.Parameters.AddWithValue("@decBuyQty", line.Quantity);
                    commandpdt.Parameters.AddWithValue("@strBuyUnit", line.UnitOfMeasure);
                    commandpdt.Parameters.AddWithValue("@decStockQty", line.StockQuantity);
                    commandpdt.Parameters.AddWithValue("@strStockUnit", line.StockUnitOfMeasure);
                    commandpdt.Parameters.AddWithValue("@intType", (int)line.Type);
                    commandpdt.Parameters.AddWithValue("@decPriceEaExc", line.UnitPriceExcl);
                    commandpdt.Parameters.AddWithValue("@decLineTotExc", line.LineTotalExcl);
                    commandpdt.Parameters.AddWithValue("@decLineTaxAmt", line.LineTaxAmt);

                    // An empty line tax code falls back to the vendor's code, the same choice that
                    // was made when the tax line was built.
                    if (line.TaxCode.Length == 0)
                    {
                        commandpdt.Parameters.AddWithValue("@strTaxCode", document.Vendor.TaxCode);
                    }
                    else
                    {
                        commandpdt.Parameters.AddWithValue("@strTaxCode", line.TaxCode);
                    }

                    commandpdt.Parameters.AddWithValue("@decEaIncTax", line.UnitPriceIncl);
                    commandpdt.Parameters.AddWithValue("@decTotIncTax", line.LineTotalIncl);

                    // With no tax setup, a NULL is stored. Its type is set to `Image` because
                    // `DBNull.Value` alone gives `AddWithValue` no column type to infer.
                    if (_taxCodes.TaxNotSetup == true)
                    {
                        commandpdt.Parameters.AddWithValue("@imgTaxObj", DBNull.Value).SqlDbType = SqlDbType.Image;
                    }
                    else
                    {
                        // Stores the serialised `clTaxLine` that was built for this line in the
                        // tax section. That section runs whenever tax is set up, so `line.TaxLine`
                        // is set by the time this branch runs.
                        commandpdt.Parameters.AddWithValue("@imgTaxObj", modTxFunctions.TaxObjectSerialize(line.TaxLine)).SqlDbType = SqlDbType.Image;
                    }

                    commandpdt.Parameters.AddWithValue("@strCurrency", line.CurrencyCode);
                    commandpdt.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
                    commandpdt.Parameters.AddWithValue("@decPriceEaExcF", line.UnitPriceExclF);
                    commandpdt.Parameters.AddWithValue("@decLineTotExcF", line.LineTotalExclF);
                    commandpdt.Parameters.AddWithValue("@decLineTaxAmtF", line.LineTaxAmtF);
                    commandpdt.Parameters.AddWithValue("@decEaIncTaxF", line.UnitPriceInclF);
                    commandpdt.Parameters.AddWithValue("@decTotIncTaxF", line.LineTotalInclF);
                    commandpdt.Parameters.AddWithValue("@strInvField1", line.InvField01);
                    commandpdt.Parameters.AddWithValue("@strInvField2", line.InvField02);
                    commandpdt.Parameters.AddWithValue("@strInvField3", line.InvField03);
                    commandpdt.Parameters.AddWithValue("@strInvField4", line.InvField04);
                    commandpdt.Parameters.AddWithValue("@strInvField5", line.InvField05);
                    commandpdt.Parameters.AddWithValue("@strInvField6", line.InvField06);
                    commandpdt.Parameters.AddWithValue("@strLineField1", line.LineField01);
                    commandpdt.Parameters.AddWithValue("@strLineField2", line.LineField02);
                    commandpdt.Parameters.AddWithValue("@strLineField3", line.LineField03);
                    commandpdt.Parameters.AddWithValue("@strLineField4", line.LineField04);
                    commandpdt.Parameters.AddWithValue("@strLineField5", line.LineField05);
                    commandpdt.Parameters.AddWithValue("@strLineField6", line.LineField06);
                    commandpdt.Parameters.AddWithValue("@strLineField7", line.LineField07);
                    commandpdt.Parameters.AddWithValue("@strLineField8", line.LineField08);
                    commandpdt.Parameters.AddWithValue("@strLineField9", line.LineField09);
                    commandpdt.Parameters.AddWithValue("@strLineField10", line.LineField10);
                    commandpdt.Parameters.AddWithValue("@strLineField11", line.LineField11);
                    commandpdt.Parameters.AddWithValue("@strLineField12", line.LineField12);
                    commandpdt.Parameters.AddWithValue("@decLineDiscPerc", line.LineDiscountPerc);
                    commandpdt.Parameters.AddWithValue("@decLineDiscAmt", line.LineDiscountAmt);
                    commandpdt.Parameters.AddWithValue("@decLineDiscAmtF", line.LineDiscountAmtF);
                    commandpdt.Parameters.AddWithValue("@bitDiscountTax", line.IsVATDiscount);
                    commandpdt.Parameters.AddWithValue("@strOrdSODocID", DBNull.Value);

                    // Each optional parameter is added from the first version whose command text
                    // uses it: extended description from 1165, weights from 1212, and the
                    // transaction field ID from 1273.
                    if (Common.DatabaseVersion >= 1165)
                    {
                        commandpdt.Parameters.AddWithValue("@strPartExtendedDesc", line.Part.ExtendedDesc);
                    }

                    if (Common.DatabaseVersion >= 1212)
                    {
                        commandpdt.Parameters.AddWithValue("@decItemWeight", line.ItemWeight);
                        commandpdt.Parameters.AddWithValue("@decVolumetricWeight", line.VolumetricWeight);
                    }

                    if (Common.DatabaseVersion >= 1273)
                    {
                        // Every line gets `Guid.Empty` as its transaction field ID.
                        commandpdt.Parameters.AddWithValue("@uidTransactionFieldID", Guid.Empty);
                    }

                    commandpdt.ExecuteNonQuery();                    

                    #region 'Process Inventory Items
                    // Bin rows and serial tracking are written only under the `Update_2` release.
                    if (Common.Release == Release.Update_2)
                    {
                        #region Save Bin Items
                        // One `tblInvoiceDocPDTBin` row is written per bin. It holds the bin's own
                        // `Quantity`, not the stock-unit figure computed for the inventory
                        // journal.
                        if (Common.DatabaseVersion >= 1298)
                        {
                            for (int i = 0; i < line.BinIds.Count; i++)
                            {
                                SqlCommand commandpdtbin = new SqlCommand("insert into tblInvoiceDocPDTBin values (@strInvPDocID, @intLineNo, @lngBinID, @decQty)", connection, transaction);

                                commandpdtbin.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                                commandpdtbin.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                                commandpdtbin.Parameters.AddWithValue("@lngBinID", line.BinIds[i].BinID);
                                commandpdtbin.Parameters.AddWithValue("@decQty", line.BinIds[i].Quantity);

                                commandpdtbin.ExecuteNonQuery();
                            }
                        }
                        #endregion

                        #region Track Inventory Individually
                        // Serial numbers are recorded per bin as purchasing serials in
                        // `tblInvoiceDocPDTSerial`, keyed by document number and line number. This
                        // step is not limited by database version.
                        for (int i = 0; i < line.BinIds.Count; i++)
                        {
                            TrackSerials("tblInvoiceDocPDTSerial", "strInvPDocID", line.LineNumber, document.DocumentNumber, line.Part.Number, Convert.ToInt32(Classes.mEntEnums.PL_SerialNumberTypes.Purchasing), line.Location, line.BinIds[i].BinID, line.BinIds[i].SerialNumbers, ref transaction);
                        }
                        #endregion
                    }
                    #endregion

                    #region 'Update Pricelists
                    // Collects the price changes for this line's part, so they can be applied once
                    // the reader is closed.
                    clPricelistTracking _clPLTrack = new clPricelistTracking();

                    String strPricelist = string.Empty;
                    decimal currentSellingPrice = 0;
                    decimal newSellingPrice = 0;

                    // Reads every pricelist that holds this part. Columns by index: 0 is the
                    // pricelist, 1 its type, 2 the current selling price, 3 the category markup (0
                    // when the part's category has none), 4 the rounding mode, 5 whether selling
                    // prices update automatically, and 6 whether they may only go up.
                    SqlCommand commandprice = new SqlCommand("select tblInvPrice.strPricelist, tblPricelists.intPricelistType, tblInvPrice.decSelling, isnull((select distinct decMarkup from tblPricelistsCat where strPricelist = tblPricelists.strPricelist and strCategory = tblInv.strCategory), 0), tblPricelists.intRoundPrices, tblPricelists.bitUpdateSellingPrice, tblPricelists.bitOnlySellingPriceIncrease from tblInvPrice inner join tblPricelists on tblInvPrice.strPricelist = tblPricelists.strPricelist inner join tblInv on tblInvPrice.strPartNumber = tblInv.strPartNumber where tblInvPrice.strPartNumber = @strPartNumber", connection, transaction);
                    commandprice.Parameters.AddWithValue("@strPartNumber", line.Part.Number);

                    using (SqlDataReader reader = commandprice.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // Only selling pricelists with automatic updating switched on are
                            // repriced; all others are skipped.
                            if (Convert.ToInt32(reader[1]) == Convert.ToInt32(Classes.mEnums.PL_InvPricelistTypes.Selling) && Convert.ToBoolean(reader[5]) == true)
                            {
                                strPricelist = Convert.ToString(reader[0]);
                                // The markup is stored as a percent. For example, 25 gives markup
                                // 0.25, so a cost of 9.90 gives a new price of 12.375 before
                                // rounding.
                                decimal markup = Convert.ToDecimal(reader[3]) / 100;
                                currentSellingPrice = Convert.ToDecimal(reader[2]);
                                decimal unitCost = 0;

                                // Prices are worked out from the local unit cost on a local
                                // document and from the foreign unit cost on a foreign one.
                                if (document.IsForeign == false)
                                {
                                    unitCost = line.UnitPriceExcl;
                                }
                                else
                                {
                                    unitCost = line.UnitPriceExclF;
                                }

                                // With markup 0, the new price equals the unit cost before
                                // rounding.
                                newSellingPrice = (1 + markup) * unitCost;

                                // `Math.Round` on a decimal uses banker's rounding by default, so
                                // a midpoint goes to the even digit; each case below depends on
                                // that.
                                switch ((Classes.mEnums.PL_InvPricelistRoundPrices)Convert.ToInt32(reader[4]))
                                {
                                    // Rounds to 2 places, then to the nearest multiple of 0.05.
                                    // For example, 12.375 becomes 12.38, then 12.38 / 0.05 =
                                    // 247.6, which rounds to 248 and gives 12.40. Likewise, 12.32
                                    // gives 246.4, which rounds to 246 and gives 12.30.
                                    case Classes.mEnums.PL_InvPricelistRoundPrices.RoundUp:
                                        newSellingPrice = Math.Round(newSellingPrice, 2);
                                        newSellingPrice = (Math.Round(newSellingPrice / 0.05m, 0)) * 0.05m;
                                        break;
                                    // Rounds to 2 places, then to a multiple of 0.005. For 12.38,
                                    // 12.38 / 0.005 = 2476, so the value stays 12.38.
                                    case Classes.mEnums.PL_InvPricelistRoundPrices.RoundTo2DecimalPlaces:
                                        newSellingPrice = Math.Round(newSellingPrice, 2);
                                        newSellingPrice = (Math.Round(newSellingPrice / 0.005m, 0)) * 0.005m;
                                        break;
                                    case Classes.mEnums.PL_InvPricelistRoundPrices.To2DecimalPlaces:
                                        newSellingPrice = Math.Round(newSellingPrice, 2);
                                        break;
                                    // With banker's rounding, 12.5 becomes 12 and 13.5 becomes 14.
                                    case Classes.mEnums.PL_InvPricelistRoundPrices.ToNoDecimalPlaces:
                                        newSellingPrice = Math.Round(newSellingPrice, 0);
                                        break;
                                    case Classes.mEnums.PL_InvPricelistRoundPrices.To4DecimalPlaces:
                                        newSellingPrice = Math.Round(newSellingPrice, 4);
                                        break;
                                    // Any other rounding mode value falls back to 2 decimal
                                    // places.
                                    default:
                                        newSellingPrice = Math.Round(newSellingPrice, 2);
                                        break;
                                }

                                // A higher price is always recorded. A lower price is recorded
                                // only when the pricelist is not limited to increases, and an
                                // equal price is never recorded. For example, a current 12.00 and
                                // a new 11.50 on an increase-only list leaves the price unchanged.
                                if ((newSellingPrice < currentSellingPrice && Convert.ToBoolean(reader[6]) == false) || newSellingPrice > currentSellingPrice)
                                {
                                    clPLTrack _track = new clPLTrack();
                                    _track.Pricelist = strPricelist;
                                    _track.PriceFrom = currentSellingPrice;
                                    _track.PriceTo = newSellingPrice;
                                    _clPLTrack.Add(_track);
                                }
                            }
                        }
                        // The reader is closed before any update runs, because the updates use the
                        // same connection that the reader holds open.
                        reader.Close();

                        // Each recorded change updates that pricelist's selling price for this
                        // part. It then writes a history entry marked "Automatic" with the old
                        // price, the new price and the current user.
                        foreach (clPLTrack i in _clPLTrack)
                        {
                            SqlCommand commandupdate = new SqlCommand("update tblInvPrice set decSelling = @decSelling where strPricelist = @strPricelist and strPartNumber = @strPartNumber", connection, transaction);
                            commandupdate.Parameters.AddWithValue("@strPricelist", i.Pricelist);
                            commandupdate.Parameters.AddWithValue("@strPartNumber", line.Part.Number);
                            commandupdate.Parameters.AddWithValue("@decSelling", i.PriceTo);
                            commandupdate.ExecuteNonQuery();

                            // From version 1220 on, each change is saved with its own new batch
                            // GUID, so two pricelists changed for one line get two batch IDs.
                            if (Common.DatabaseVersion >= 1220)
                            {
                                string batchId = Guid.NewGuid().ToString();
                                _clPLTrack.SaveForUpdatedTable(connection, transaction, line.Part.Number, "Automatic", i.Pricelist, i.PriceFrom, i.PriceTo, Common.Username, batchId);
                            }
                            else
                            {
                                _clPLTrack.Save(connection, transaction, line.Part.Number, "Automatic", i.Pricelist, i.PriceFrom, i.PriceTo, Common.Username);
                            }
                        }
                    }
                    #endregion
                }
                #endregion

                #region Process Tax
                if (_taxCodes.TaxNotSetup == false)
                {
                    // The next tax ID is the highest existing ID plus one, or 1 when `tblTax` is
                    // empty. It is read inside the transaction just before the insert that uses
                    // it.
                    Int64 taxID = Convert.ToInt64(new SqlCommand("select isnull(max(lngTaxID), 0) + 1 from tblTax", connection, transaction).ExecuteScalar());

                    SqlCommand commandtax = new SqlCommand("insert into tblTax values (@lngTaxID, @dteSystemDate, @dteJournalDate, @strUserName, @strInvOrPayID, @lngJournalID, @strVendCustName, @strDocNumber, @decAmount, @decVAT, @decTotal, @intModule, @intType, @strCurrency, @bitIsForeign, @decAmountF, @decVATF, @decTotalF, @decExchange, @intDept)", connection, transaction);
                    commandtax.Parameters.AddWithValue("@lngTaxID", taxID);
                    commandtax.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                    commandtax.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                    commandtax.Parameters.AddWithValue("@strUserName", document.UserName);
                    commandtax.Parameters.AddWithValue("@strInvOrPayID", document.DocumentNumber);
                    commandtax.Parameters.AddWithValue("@lngJournalID", journalNumber);
                    commandtax.Parameters.AddWithValue("@strVendCustName", document.Vendor.Number);
                    commandtax.Parameters.AddWithValue("@strDocNumber", document.DocumentNumber);
                    // The taxable amount is the subtotal plus the discount, so a subtotal of 90.00
                    // with a 10.00 discount gives 100.00. The foreign amount is built the same
                    // way.
                    commandtax.Parameters.AddWithValue("@decAmount", (document.SubTotal + document.DiscountAmt));
                    commandtax.Parameters.AddWithValue("@decVAT", document.VAT);
                    commandtax.Parameters.AddWithValue("@decTotal", document.Total);
                    commandtax.Parameters.AddWithValue("@intModule", Classes.modTxFunctions.PL_TaxModule.PL_AP);
                    commandtax.Parameters.AddWithValue("@intType", Classes.modTxFunctions.PL_TaxType.PL_TRANSACTION);
                    // The tax row takes its currency from the vendor, whereas the header and
                    // `tblTaxDT` rows use the document's currency code.
                    commandtax.Parameters.AddWithValue("@strCurrency", document.Vendor.CurrencyCode);
                    commandtax.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                    commandtax.Parameters.AddWithValue("@decAmountF", (document.SubTotalF + document.DiscountAmtF));
                    commandtax.Parameters.AddWithValue("@decVATF", document.VATF);
                    commandtax.Parameters.AddWithValue("@decTotalF", document.TotalF);
                    commandtax.Parameters.AddWithValue("@decExchange", document.ExchangeRate);

                    if (document.Department == 0)
                    {
                        commandtax.Parameters.AddWithValue("@intDept", DBNull.Value);
                    }
                    else
                    {
                        commandtax.Parameters.AddWithValue("@intDept", document.Department);
                    }

                    commandtax.ExecuteNonQuery();

                    // One `tblTaxDT` row is written per tax component per line, each keyed by the
                    // shared tax ID and the line number.
                    foreach (AR.DocumentLine line in document.Lines)
                    {
                        for (int i = 0; i < line.TaxLine.Count; i++)
                        {
                            SqlCommand commandtaxdt = new SqlCommand("insert into tblTaxDT (lngTaxID, intLine, strTaxCode, strTaxName, intStatus, decRate, bitRefundable, intType, decAmtSubTax, decTaxAmt, decTotOthTax, strCurrency, bitIsForeign, decAmtSubTaxF, decTaxAmtF, decTotOthTaxF) values (@lngTaxID, @intLine, @strTaxCode, @strTaxName, @intStatus, @decRate, @bitRefundable, @intType, @decAmtSubTax, @decTaxAmt, @decTotOthTax, @strCurrency, @bitIsForeign, @decAmtSubTaxF, @decTaxAmtF, @decTotOthTaxF)", connection, transaction);
                            commandtaxdt.Parameters.AddWithValue("@lngTaxID", taxID);
                            commandtaxdt.Parameters.AddWithValue("@intLine", line.LineNumber);

                            if (line.TaxCode.Length == 0)
                            {
                                commandtaxdt.Parameters.AddWithValue("@strTaxCode", document.Vendor.TaxCode);
                            }
                            else
                            {
                                commandtaxdt.Parameters.AddWithValue("@strTaxCode", line.TaxCode);
                            }

                            commandtaxdt.Parameters.AddWithValue("@strTaxName", line.TaxLine[i].DefinitionName);
                            commandtaxdt.Parameters.AddWithValue("@intStatus", line.TaxLine[i].Status);
                            commandtaxdt.Parameters.AddWithValue("@decRate", line.TaxLine[i].Rate);
                            commandtaxdt.Parameters.AddWithValue("@bitRefundable", line.TaxLine[i].Refundable);
                            commandtaxdt.Parameters.AddWithValue("@intType", Classes.modTxFunctions.PL_TaxType.PL_TRANSACTION);
                            commandtaxdt.Parameters.AddWithValue("@decAmtSubTax", line.TaxLine[i].ReturnAmountSubjectToTax());
                            commandtaxdt.Parameters.AddWithValue("@decTaxAmt", line.TaxLine[i].ReturnTaxAmount());
                            // The other-tax figure is the line's total tax minus this component's
                            // tax. For example, a total of 20.00 with this component at 15.00
                            // gives 5.00.
                            commandtaxdt.Parameters.AddWithValue("@decTotOthTax", line.TaxLine.ReturnTotalTax() - line.TaxLine[i].ReturnTaxAmount());
                            commandtaxdt.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                            commandtaxdt.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
                            // The three foreign amounts in each tax detail row are always written
                            // as zero.
                            commandtaxdt.Parameters.AddWithValue("@decAmtSubTaxF", 0d);
                            commandtaxdt.Parameters.AddWithValue("@decTaxAmtF", 0d);
                            commandtaxdt.Parameters.AddWithValue("@decTotOthTaxF", 0d);

                            commandtaxdt.ExecuteNonQuery();
                        }
                    }
                }
                #endregion

                #region Process Subledger
                // The vendor's term decides both the discount-expiry date and the due date of the
                // subledger entry.
                Term t = document.Term;
                // The next vendor transaction ID is the current maximum plus one, or 1 for an
                // empty table. Both the header and the detail row below use it.
                Int64 vendTrID = Convert.ToInt64(new SqlCommand("select isnull(max(lngVendTrID), 0) + 1 from tblVendTrans", connection, transaction).ExecuteScalar());

                // The insert is positional. The journal-entry document column is added to the SQL
                // text and to the parameters only from version 1220 on, so both must change
                // together.
                String SQLCommandText = "insert into tblVendTrans values (@lngVendTrID, @strVendName, @dteSystemDate, @dteJournalDate, @strUserName, @strInvPDocID, @strInvDepNumber, @strPoNumber, @intTransType, @decInvAmount, @decInvAmountF, @strCurrency, @bitIsForeign, @decExchange, @bitDocReRated, @dteReRated, @decReRateCumltveValue, @bitSettled, @decDiscAvail, @decDiscAvailF, @dteDiscExpires, @dteDueDate";
                if (Common.DatabaseVersion >= 1220)
                {
                    SQLCommandText += ",@strJEDocID";
                }
                SQLCommandText += ")";

                SqlCommand commandsl = new SqlCommand(SQLCommandText, connection, transaction);

                commandsl.Parameters.AddWithValue("@lngVendTrID", vendTrID);
                commandsl.Parameters.AddWithValue("@strVendName", document.Vendor.Number);
                commandsl.Parameters.AddWithValue("@dteSystemDate", document.SystemDate);
                commandsl.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                commandsl.Parameters.AddWithValue("@strUserName", document.UserName);
                commandsl.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                // The document's reference is stored as the deposit number, and the number of the
                // document being converted is stored as the PO number.
                commandsl.Parameters.AddWithValue("@strInvDepNumber", document.Reference);
                commandsl.Parameters.AddWithValue("@strPoNumber", document.ConvertingDocNumber);
                commandsl.Parameters.AddWithValue("@intTransType", Classes.mEnums.PL_VendTransType.Invoice);
                commandsl.Parameters.AddWithValue("@decInvAmount", document.Total);
                commandsl.Parameters.AddWithValue("@decInvAmountF", document.TotalF);
                commandsl.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                commandsl.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                commandsl.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                // A new entry is not re-rated, not settled, and carries no available discount.
                commandsl.Parameters.AddWithValue("@bitDocReRated", false);
                commandsl.Parameters.AddWithValue("@dteReRated", DBNull.Value);
                commandsl.Parameters.AddWithValue("@decReRateCumltveValue", 0d);
                commandsl.Parameters.AddWithValue("@bitSettled", false);
                commandsl.Parameters.AddWithValue("@decDiscAvail", 0d);
                commandsl.Parameters.AddWithValue("@decDiscAvailF", 0d);

                if (Common.DatabaseVersion >= 1220)
                {
                    commandsl.Parameters.AddWithValue("@strJEDocID", DBNull.Value);
                }

                // The discount expires a set number of days after either the document date or a
                // statement date. Statement terms start from `GetStatementDate` for the document
                // date and then add `SettleDays`. Document-date terms add the days directly, so 30
                // settle days give the document date plus 30 days.
                if (t.SettleCalcBy == Classes.mEntEnums.PL_TermsSettleCalculatedFrom.DocMonthFromCurrentDocDate)
                {
                    DateTime myDateSD = document.DocumentDate.AddDays(Convert.ToDouble(t.SettleDays));
                    commandsl.Parameters.AddWithValue("@dteDiscExpires", myDateSD);
                }
                else
                {
                    DateTime stDateSD = mSysFunctions.GetStatementDate(document.DocumentDate, t.StatementCalcBy);
                    stDateSD = stDateSD.AddDays(Convert.ToDouble(t.SettleDays));

                    commandsl.Parameters.AddWithValue("@dteDiscExpires", stDateSD);
                }

                // Net terms find the due date the same way as the discount date, using `NetCalcBy`
                // and `NetDays` in place of the settle values.
                if (t.TermType == Classes.mEntEnums.PL_TermType.Net)
                {
                    if (t.NetCalcBy == Classes.mEntEnums.PL_TermsNetCalculatedFrom.DocMonthFromCurrentDocDate)
                    {
                        DateTime myDateNC = document.DocumentDate.AddDays(Convert.ToDouble(t.NetDays));
                        commandsl.Parameters.AddWithValue("@dteDueDate", myDateNC);
                    }
                    else
                    {
                        DateTime stDateNC = mSysFunctions.GetStatementDate(document.DocumentDate, t.StatementCalcBy);
                        stDateNC = stDateNC.AddDays(Convert.ToDouble(t.NetDays));

                        commandsl.Parameters.AddWithValue("@dteDueDate", stDateNC);
                    }
                }
                else
                {
                    // Calendar terms put the due date on a month end. `GoForward1Month` and
                    // `GoForward2Months` move ahead with `AddMonths`, which clamps to the target
                    // month's last valid day, and then the day is set to that month's last day.
                    // `SameMonth` uses the last day of the document's own month.
                    DateTime endDate = document.DocumentDate;
                    DateTime newDate = document.DocumentDate;

                    // For any other `CalNetCalcBy` value, no case matches and the due date stays
                    // equal to the document date.
                    switch (t.CalNetCalcBy)
                    {
                        case mEntEnums.PL_TermsCalNetCalculatedBy.GoForward2Months:
                            endDate = document.DocumentDate.AddMonths(2);
                            newDate = new DateTime(endDate.Year, endDate.Month, DateTime.DaysInMonth(endDate.Year, endDate.Month));
                            break;
                        case mEntEnums.PL_TermsCalNetCalculatedBy.GoForward1Month:
                            endDate = document.DocumentDate.AddMonths(1);
                            newDate = new DateTime(endDate.Year, endDate.Month, DateTime.DaysInMonth(endDate.Year, endDate.Month));
                            break;
                        case mEntEnums.PL_TermsCalNetCalculatedBy.SameMonth:
                            newDate = new DateTime(document.DocumentDate.Year, document.DocumentDate.Month, DateTime.DaysInMonth(document.DocumentDate.Year, document.DocumentDate.Month));
                            break;
                    }

                    commandsl.Parameters.AddWithValue("@dteDueDate", newDate);
                }

                commandsl.ExecuteNonQuery();

                // A single detail row records the invoice. Both its amount and its amount owing
                // are the document total, in local and foreign currency.
                SqlCommand commandsldt = new SqlCommand("insert into tblVendTransDT (dteJournalDate, lngVendTrID, lngVendPayID, decAmount, intTransType, decAmtOwingAtTime, bitReversed, decAmountF, decAmtOwingAtTimeF, bitIsForeign) values (@dteJournalDate, @lngVendTrID, @lngVendPayID, @decAmount, @intTransType, @decAmtOwingAtTime, @bitReversed, @decAmountF, @decAmtOwingAtTimeF, @bitIsForeign)", connection, transaction);
                commandsldt.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                commandsldt.Parameters.AddWithValue("@lngVendTrID", vendTrID);
                commandsldt.Parameters.AddWithValue("@lngVendPayID", DBNull.Value);
                commandsldt.Parameters.AddWithValue("@decAmount", document.Total);
                commandsldt.Parameters.AddWithValue("@intTransType", Classes.mEnums.PL_VendTransDTType.Invoice);
                commandsldt.Parameters.AddWithValue("@decAmtOwingAtTime", document.Total);
                // A new invoice is not reversed. The balance recalculation below counts only rows
                // where bitReversed = 0.
                commandsldt.Parameters.AddWithValue("@bitReversed", false);
                commandsldt.Parameters.AddWithValue("@decAmountF", document.TotalF);
                commandsldt.Parameters.AddWithValue("@decAmtOwingAtTimeF", document.TotalF);
                commandsldt.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                commandsldt.ExecuteNonQuery();
                #endregion

                #region Update Vendor
                // Recomputes the vendor's balance from all unreversed subledger detail rows, and
                // its year-to-date purchases from non-history invoice headers dated on or after
                // the current year's start. It runs after both inserts, so the new document is
                // counted: existing unreversed rows of 500.00 plus this 115.00 give a balance of
                // 615.00.
                SqlCommand commandup = new SqlCommand();
                commandup.CommandText = "update tblVendors set decBalDue = (select isnull(sum(tblVendTransDT.decAmount), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurch = (select isnull(sum(decTotal), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), decBalDueF = (select isnull(sum(tblVendTransDT.decAmountF), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurchF = (select isnull(sum(decTotalF), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts) where strVendName = @Vendor";
                commandup.Connection = connection;
                commandup.Transaction = transaction;
                // From version 1335 on, the same update also stamps `dteLastUpdated` with the
                // server's current time.
                if (Common.DatabaseVersion >= 1335)
                {
                    commandup.CommandText = "update tblVendors set decBalDue = (select isnull(sum(tblVendTransDT.decAmount), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurch = (select isnull(sum(decTotal), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), decBalDueF = (select isnull(sum(tblVendTransDT.decAmountF), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurchF = (select isnull(sum(decTotalF), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), dteLastUpdated = GetDate() where strVendName = @Vendor";
                }                

                commandup.Parameters.AddWithValue("@Vendor", document.Vendor.Number);
                // The year-to-date sums count only headers whose journal date is on or after this
                // system start-of-year value.
                commandup.Parameters.AddWithValue("@CurrentYrStarts", Classes.mSysVariables.dteCurrentYearBegan);

                commandup.ExecuteNonQuery();
                #endregion

                #region Process Convert
                // Conversion runs only when the document names the number it was converted from,
                // and not when that document is a GRV.
                if (document.ConvertingDocNumber.Length > 0)
                {
                    if (document.ConvertingFromGRV == false)
                    {
                        // If no order header matches the number, the document is treated as an
                        // order.
                        Classes.mEnums.PL_PurchaseDocType purchaseDocType = Classes.mEnums.PL_PurchaseDocType.Order;

                        SqlCommand command2 = new SqlCommand("select intDocType from tblOrderDocP where strOrdPDocID = @strOrdPDocID", connection, transaction);
                        command2.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);
                        Object obj = command2.ExecuteScalar();
                        if (obj != null)
                        {
                            purchaseDocType = (Classes.mEnums.PL_PurchaseDocType)Convert.ToInt32(obj);
                        }

                        if (purchaseDocType == Classes.mEnums.PL_PurchaseDocType.Order)
                        {
                            // Loads only the order lines with a non-zero remaining quantity in
                            // both buy and stock units; fully received lines are not touched.
                            SqlCommand command3 = new SqlCommand("select strPartNumber, strLocation, intLineNo, decBuyQty, decBuyQtyRemain, decStockQty, decStockQtyRemain, strPartExtendedDesc from tblOrderDocPDT where strOrdPDocID = @strOrdPDocID and decStockQtyRemain <> 0 and decBuyQtyRemain <> 0", connection, transaction);
                            command3.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);

                            OrderConvert oc = new OrderConvert();
                            using (SqlDataReader reader = command3.ExecuteReader())
                            {
                                while (reader.Read())
                                {
                                    OrderLine line = new OrderLine();
                                    line.PartNumber = Convert.ToString(reader[0]);
                                    line.Location = Convert.ToString(reader[1]);
                                    line.LineNo = Convert.ToInt32(reader[2]);
                                    line.QuantityOriginal = Convert.ToDecimal(reader[3]);
                                    line.QuantityOriginalRemaining = Convert.ToDecimal(reader[4]);
                                    line.QuantityOriginalStock = Convert.ToDecimal(reader[5]);
                                    line.QuantityOriginalStockRemaining = Convert.ToDecimal(reader[6]);
                                    oc.Add(line);
                                }
                                reader.Close();
                            }

                            foreach (AR.DocumentLine line in document.Lines)
                            {
                                // Invoice lines are matched to order lines by line number alone,
                                // so an invoice line whose number differs from its order line
                                // reduces nothing.
                                if (oc.LineExists(line.LineNumber))
                                {
                                    oc.LineByLineNo(line.LineNumber).QuantityOnInvoice = line.Quantity;
                                    oc.LineByLineNo(line.LineNumber).QuantityOnInvoiceStock = line.StockQuantity;
                                }
                            }

                            // Every loaded order line is written back with its remaining
                            // quantities as worked out by `OrderLine`, including lines that had no
                            // match on this invoice.
                            foreach (KeyValuePair<int, OrderLine> item in oc.Lines)
                            {
                                SqlCommand command4 = new SqlCommand("update tblOrderDocPDT set decBuyQtyRemain = @decBuyQtyRemain, decStockQtyRemain = @decStockQtyRemain where strOrdPDocID = @strOrdPDocID and intLineNo = @intLineNo", connection, transaction);
                                command4.Parameters.AddWithValue("@decBuyQtyRemain", item.Value.QuantityRemaining());
                                command4.Parameters.AddWithValue("@decStockQtyRemain", item.Value.QuantityRemainingStock());
                                command4.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);
                                command4.Parameters.AddWithValue("@intLineNo", item.Value.LineNo);
                                command4.ExecuteNonQuery();
                            }

                            // When the converter reports the order complete, the order header is
                            // marked cleared under the current user and today's date.
                            if (oc.IsCompleted())
                            {
                                SqlCommand command5 = new SqlCommand("update tblOrderDocP set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdPDocID = @strOrdPDocID", connection, transaction);
                                command5.Parameters.AddWithValue("@strUserName", Common.Username);
                                command5.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                                command5.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);
                                command5.ExecuteNonQuery();
                            }

                            // Re-syncs the on-order quantities for the converted order within the
                            // transaction.
                            clInvOnOrder clOnOrder = new clInvOnOrder();
                            clOnOrder.SyncOnorder(ref connection, ref transaction, false, document.ConvertingDocNumber, null, false, Common.DatabaseVersion);

                            // Recomputes the vendor's open-order value from uncleared headers of
                            // type 1, summing each line's unit price times its remaining quantity,
                            // rounded to 2 places. For example, a line total of 100.00 over 4
                            // units with 1 remaining adds 25.00.
                            SqlCommand command6 = new SqlCommand("UPDATE tblVendors SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @VendNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @VendNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strVendName = @VendNumber2", connection, transaction);
                            command6.Parameters.AddWithValue("@VendNumber1", document.Vendor.Number);
                            command6.Parameters.AddWithValue("@VendNumber2", document.Vendor.Number);
                            command6.ExecuteNonQuery();
                        }
                        else
                        {
                            // Any other purchase document type is cleared outright, with no line
                            // quantities changed.
                            SqlCommand command4 = new SqlCommand("update tblOrderDocP set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdPDocID = @strOrdPDocID", connection, transaction);
                            command4.Parameters.AddWithValue("@strUserName", Common.Username);
                            command4.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                            command4.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);
                            command4.ExecuteNonQuery();
                        }
                    }
                }
                #endregion

                #region Update Last IDs
                long lastIDInv = 0;
                // Regenerates the next number and saves the counter only when that number equals
                // this document's number. A number supplied by the caller, or one whose prefix was
                // added above, therefore leaves the counter unchanged.
                String lastDocNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastIDInv);
                if (lastDocNumber == document.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDInv, ref connection, ref transaction, document.DocumentType);
                }                
                #endregion

                CreateAPILog("End Transaction: ");

                // Commits every insert and update made inside the transaction in one step.
                // `complete` is set only after the commit succeeds.
                transaction.Commit();
                complete = true;
                msg = string.Empty;
            }
            catch (Exception E)
            {
                // Any exception within the try rolls back the open transaction. The check guards
                // against `transaction` being null.
                if (transaction != null)
                {
                    transaction.Rollback();
                }

                CreateAPILog("Exception: " + E.Message);
                CreateAPILog("Exception - Stack Trace: " + E.StackTrace);

                complete = false;
                msg = E.Message;

                // The exception's message and stack trace are appended to the document's existing
                // error text rather than replacing it, and the inner exception, when there is one,
                // is appended too.
                document.ErrorMessage += Environment.NewLine + "Exception: " + E.Message;
                document.StackTrace += Environment.NewLine + "StackTrace: " + E.StackTrace;

                if (E != null && E.InnerException != null)
                {
                    CreateAPILog("Inner Exception: " + E.InnerException);
                    CreateAPILog("Inner Exception - Stack Trace: " + E.InnerException.StackTrace);

                    document.ErrorMessage += Environment.NewLine + "Inner Exception: " + E.InnerException.Message;
                    document.StackTrace += Environment.NewLine + "Inner StackTrace: " + E.InnerException.StackTrace;
                }
            }
            finally
            {
                // Closes the connection on every exit, and ignores any error raised while closing
                // so it cannot replace the method's result.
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

            // `errorMessage` is empty after a successful commit and holds the exception message
            // after a rollback.
            errorMessage = msg;
            CreateAPILog("Finish Method Execution");
            return complete;
        }
        #endregion
        #endregion
    }
}
