/*
 * Posts a goods received voucher against a purchase order inside one SQL transaction. It fills in
 * a missing document number, creates the vendor and any parts that do not yet exist, then posts
 * inventory and general ledger entries. The committed journal's number links the inventory
 * tracking records and the tblOrderDocPG header row, and each line goes to tblOrderDocPGDT with
 * its tax object, bins and serials. Each line then recalculates the remaining quantities on its
 * order line, after which the order may be cleared and the on-order and vendor open-order totals
 * are refreshed. The header and line column lists depend on Common.Release and
 * Common.DatabaseVersion, and the finally block closes the shared connection on every exit.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml.Serialization;
using NorreLio.Integration.AP;
using DocumentLine = NorreLio.Integration.AR.DocumentLine;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        /// <summary>
        /// Returns true when the whole receipt commits, with errorMessage empty; otherwise returns
        /// false with the exception's message. Uses the class's shared connection, transaction and
        /// _taxCodes fields, and reassigns document.Vendor, line parts, document.Lines,
        /// document.Notes and, when it is empty, document.DocumentNumber.
        /// </summary>
        private bool ProcessGRV(Document document, out string errorMessage)
        {
            // success stays false unless the commit is reached; msg carries the text handed back
            // through errorMessage at the end.
            bool success = false;
            string msg = string.Empty;

            try
            {
                // The shared connection is opened only when it isn't already open; the finally
                // block closes it again, so each call opens it afresh.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // Loads the numbering counters into Common.LastIDs; both the number generated just
                // below and the counter save near the end read them.
                Common.GetLastIDs(connection);

                // An empty document number is replaced with the next generated one. The counter is
                // not stored here; it is saved inside the transaction only when the number
                // regenerated before the commit matches this one.
                if (document.DocumentNumber.Length == 0)
                {
                    long newNo = 0;
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out newNo);
                }

                // A receipt with no converting order number gets the company notes text placed
                // before its own notes. For example, notes "Late delivery" become the company
                // text, a newline, then "Late delivery".
                if (document.ConvertingDocNumber.Length == 0)
                {
                    string notes = document.DocumentType == DocumentTypes.GV ? Common.CompanyOptions.Notes_PO : Common.CompanyOptions.Notes_PO;

                    document.Notes = notes + Environment.NewLine + document.Notes;
                }

                // Loads the input tax codes into the shared _taxCodes field while no transaction
                // is open yet; every line's clTaxLine is built from it later on.
                _taxCodes = new Classes.clTaxCodes(Classes.modTxFunctions.PL_TaxType.Input, ref connection);
                Classes.clTaxExemptions tLineExm = new Classes.clTaxExemptions();

                // From here on, every command, including vendor and part creation, runs in this
                // one transaction.
                transaction = connection.BeginTransaction();

                // A vendor that doesn't exist is inserted first so the ledger and header rows can
                // refer to its number.
                if (!document.Vendor.Exists)
                {
                    msg = string.Empty;

                    try
                    {
                        AP.Vendor newVend = null;
                        // When Save returns true, document.Vendor is swapped for the stored
                        // vendor. A false result without an exception leaves the original vendor
                        // object in place and processing carries on.
                        if (AP.Vendors.Save(Action.Insert, document.Vendor, ref connection, ref transaction, out newVend))
                        {
                            document.Vendor = newVend;
                        }
                    }
                    catch (Exception e)
                    {
                        msg = e.Message;
                    }

                    // A failed vendor insert ends the method at once with the exception's message;
                    // the finally block still closes the connection.
                    if (msg.Length > 0)
                    {
                        errorMessage = msg;
                        return false;
                    }
                } // new vendor check

                // The line list is rebuilt so that lines whose part was just created carry the
                // saved inventory item instead of the incoming one.
                List<DocumentLine> newLines = new List<DocumentLine>();

                foreach (DocumentLine l in document.Lines)
                {
                    if (l.Part.Exists)
                    {
                        newLines.Add(l);
                    }
                    else
                    {
                        if (!l.Part.Exists)
                        {
                            msg = string.Empty;

                            try
                            {
                                // A new part takes the line's unit of measure for all four buy and
                                // sell units, and the line's item type.
                                l.Part.BuyUnit = l.UnitOfMeasure;
                                l.Part.BuyStockUnit = l.UnitOfMeasure;
                                l.Part.SellUnit = l.UnitOfMeasure;
                                l.Part.SellStockUnit = l.UnitOfMeasure;
                                l.Part.Type = l.Type;

                                InventoryItem newItem = null;
                                // As with the vendor, the saved item replaces l.Part only when
                                // Save returns true; the line is added to newLines whether or not
                                // that happened.
                                if (InventoryItems.Save(Action.Insert, l.Part, ref connection, ref transaction, out newItem))
                                {
                                    l.Part = newItem;
                                }

                                newLines.Add(l);
                            }
                            catch (Exception e)
                            {
                                msg = e.Message;
                            }

                            // Any exception while creating a part ends the method with its
                            // message, before any inventory or ledger posting.
                            if (msg.Length > 0)
                            {
                                errorMessage = msg;
                                return false;
                            }
                        } // new item check
                    }
                }

                // Every line either lands in newLines or ends the method, so newLines is empty
                // only when the document had no lines, and then Lines is left as it was.
                if (newLines.Count > 0)
                {
                    document.Lines = newLines;
                }

                // The inventory entry is created as a GRV dated on the document date and bound to
                // the current transaction.
                Classes.clInvEntry invEnt = new Classes.clInvEntry(ref transaction, Classes.clInvEntry.InvEntryType.GRV, document.DocumentDate, connection);
                Classes.clInvExtBinList binList = new Classes.clInvExtBinList();

                foreach (DocumentLine l in document.Lines)
                {
                    // Each line is added with its stock quantity, excluding-tax line total and
                    // including-tax unit price, keyed by the incoming line number rather than the
                    // receipt's own sequence.
                    invEnt.Add(l.Part.Number, l.Location, l.StockQuantity, l.LineNumber, true, l.LineTotalExcl, l.UnitPriceIncl, 0, l.IsVATDiscount, 0, 0, false, 0, false, false, false, null);

                    // Bin splits are collected only for Update_2 databases at version 1298 or
                    // later. A line without bins skips only this part, because its inventory entry
                    // has already been added above.
                    if (NorreLio.Integration.Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298)
                    {
                        if(l.BinIds == null) continue;
                   
                        for (int index = 0; index < l.BinIds.Count; index++)
                        {
                            Classes.clInvExtBin binEntry = new Classes.clInvExtBin();
                            
                            binEntry.PartNumber = l.Part.Number;
                            binEntry.Location = l.Location;
                            // Converts the bin's buy-unit quantity to stock units. For example,
                            // StockQuantity 24, Quantity 2 and a bin quantity of 1 give 24 / 2 * 1
                            // = 12 stock units in that bin.
                            binEntry.Quantity = l.StockQuantity / l.Quantity * l.BinIds[index].Quantity;
                            binEntry.LineNumber = l.LineNumber;
                            binEntry.BinID = l.BinIds[index].BinID;
                            binList.Add(binEntry);
                        }
                    }
                }

                // The collected bin entries are passed to the inventory entry only after every
                // line has been added, under the same release and version condition as the
                // collection step.
                if (NorreLio.Integration.Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1298)
                {
                    if (binList != null && binList.Count > 0)
                    {
                        for (int index = 0; index < binList.Count; index++)
                        {
                            invEnt.AddBinEntries(binList[index].PartNumber, binList[index].Location, binList[index].Quantity, binList[index].LineNumber, binList[index].BinID, null);
                        }
                    }
                }

                // Commits the inventory journal before the ledger entry is built; the loop below
                // reads invEnt's entries afterwards to create the ledger legs.
                invEnt.uCommitJournal();

                // The ledger entry uses the document's date, currency code and exchange rate, and
                // is told whether the release is Update_2.
                Classes.clGLEntry GLEnt = new Classes.clGLEntry(ref transaction, document.DocumentDate, document.CurrencyCode, document.ExchangeRate, false, connection, (int)Common.Edition, Common.Release == Release.Update_2);

                GLEnt.CallingModule = Classes.clGLEntry.JournalModule.Purchasing;
                GLEnt.BankReconTransType = Classes.clGLEntry.BankReconTransTransactionTypes.APAccountsPayable;
                GLEnt.BankReconType = Classes.clGLEntry.BankReconTransModuleTypes.MCAP;
                GLEnt.CustVendGenInvID = document.Vendor.Number;
                GLEnt.EntryType = Classes.clGLEntry.JournalEntryType.cjet_APGeneralInvoice;
                GLEnt.PayType = Classes.clGLEntry.JournalEntryPayType.PayNow;
                // The journal comment joins the vendor number, vendor name and delivery note. For
                // example, "V001", "Vendor Name" and "DN42" give "V001 - Vendor Name, DN42".
                GLEnt.Comment = string.Format("{0} - {1}, {2}", document.Vendor.Number, document.Vendor.Name, document.DeliveryNoteNumber);
                GLEnt.Source = document.DocumentNumber;
                GLEnt.DBVersion = Common.DatabaseVersion;

                // Each inventory entry contributes a revenue, expense and variance leg; the asset
                // leg is added only when stock is integrated with the ledger.
                for (int i = 0; i < invEnt.EntriesCount; i++)
                {
                    GLEnt.AddEntry(invEnt[i].RevenueAccount, invEnt[i].AmountRevenue, invEnt[i].AmountRevenueIsCredit, document.DocumentNumber, document.Department);
                    GLEnt.AddEntry(invEnt[i].ExpenseAccount, invEnt[i].AmountExp, invEnt[i].AmountExpIsCredit, document.DocumentNumber, document.Department);
                    GLEnt.AddEntry(invEnt[i].VarianceAccount, invEnt[i].AmountVariance, invEnt[i].AmountVarianceIsCredit, document.DocumentNumber, document.Department);

                    if (!Classes.mSystemVariables.PL_NonIntegratedStock)
                        GLEnt.AddEntry(invEnt[i].AssetAccount, invEnt[i].AmountAsset, invEnt[i].AmountAssetIsCredit, document.DocumentNumber, document.Department);
                }

                if (!document.IsForeign)
                {
                    // The subtotal goes to the GRV linked account as a credit when positive. A
                    // negative subtotal is posted as a debit of its absolute value, so -50 becomes
                    // AddEntry(GRV, 50, false). A zero subtotal posts nothing.
                    if (document.SubTotal > 0)
                        GLEnt.AddEntry(GLEnt.LinkedAccounts.GRV, document.SubTotal, true, document.DocumentNumber, document.Department);
                    else if (document.SubTotal < 0)
                        GLEnt.AddEntry(GLEnt.LinkedAccounts.GRV, document.SubTotal * -1, false, document.DocumentNumber, document.Department);
                }
                else
                {
                    // Foreign documents pass the foreign subtotal as the last argument, with the
                    // same sign handling as the local branch. The mapper leaves a foreign
                    // receipt's home totals at zero, so the home amount is the foreign subtotal
                    // at the document's rate.
                    if (document.SubTotalF > 0)
                    {
                        // For example, SubTotalF 100 at rate 15 posts a credit of 1500 in the home
                        // currency with 100 as the foreign amount.
                        GLEnt.AddEntry(GLEnt.LinkedAccounts.GRV, document.SubTotalF * document.ExchangeRate, true, document.DocumentNumber, document.Department, document.SubTotalF);
                    }
                    else if (document.SubTotalF < 0)
                    {
                        // For example, SubTotalF -100 at rate 15 posts a debit of 1500 with a
                        // foreign amount of 100.
                        GLEnt.AddEntry(GLEnt.LinkedAccounts.GRV, document.SubTotalF * document.ExchangeRate * -1, false, document.DocumentNumber, document.Department, document.SubTotalF * -1);
                    }
                }

                // The ledger entry must be committed first, because its journal number is read
                // next and used by both the inventory tracking commit and the header row.
                GLEnt.uCommit(document.UserName, false);
                
                long journalNumber = GLEnt.RETURNTransJournalNumber;

                // Records the inventory tracking rows under the journal number, with the document
                // number and the vendor's invoice number.
                invEnt.uCommitInvTrans(journalNumber, Classes.mEnums.PL_InvTrackingModuleTypes.GRV,
                                       document.DocumentNumber, document.VendInvNumber, document.UserName, Common.DatabaseVersion);

                // The insert has no column list, so the parameter order must match the table's
                // column order exactly. This form is used for every release other than Update_2,
                // and for Update_2 databases below version 1212.
                string SQLcmd = "INSERT INTO tblOrderDocPG VALUES (@SQstrOrdPGDocID,@SQlngInvTrackID,@SQlngJourID,@SQdteSystemDate,@SQdteJournalDate,@SQdteRequired,@SQstrUserName,@SQstrVendName,@SQstrShipTo,@SQstrDelNoteNo,@SQdecSubTotal," +
                                            "@SQdecVAT,@SQdecTotal,@SQbitFromPO,@SQstrOrdPDocID,@SQstrNotes," +
                                            "@SQbitPrinted,@SQbitEmailed,@SQbitCleared,@SQstrCurrency,@SQbitIsForeign,@SQdecSubTotalF,@SQdecVATF,@SQdecTotalF,@SQdecExchange,@SQstrTerm,@SQintDept,@SQstrField1," +
                                            "@SQstrField2,@SQstrField3,@SQstrField4,@SQstrField5,@SQstrField6,@SQstrField7,@SQstrField8,@SQstrField9,@SQstrField10,@SQstrField11,@SQstrField12,@SQstrSubFormated," +
                                            "@SQstrVATFormatted,@SQstrTotFormatted,@SQstrBoughtFrom,@SQdecDiscPerc,@SQdecDiscAmt,@SQdecDiscAmtF,@SQstrDiscFormatted,@SQstrOrdFQDocID,@SQbitFQConvert,@SQbitSOCopy,@SQbitSOCopyMulti,@SQstrStatusTypeCode,@SQbitBookmark,@SQstrAddInfo,@SQstrReference)";

                if (Common.Release == Release.Update_2)
                {
                    // Versions 1212 to 1272 add the two weight columns.
                    if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1273)
                    {
                        SQLcmd = "INSERT INTO tblOrderDocPG VALUES (@SQstrOrdPGDocID,@SQlngInvTrackID,@SQlngJourID,@SQdteSystemDate,@SQdteJournalDate,@SQdteRequired,@SQstrUserName,@SQstrVendName,@SQstrShipTo,@SQstrDelNoteNo,@SQdecSubTotal," +
                                            "@SQdecVAT,@SQdecTotal,@SQbitFromPO,@SQstrOrdPDocID,@SQstrNotes," +
                                            "@SQbitPrinted,@SQbitEmailed,@SQbitCleared,@SQstrCurrency,@SQbitIsForeign,@SQdecSubTotalF,@SQdecVATF,@SQdecTotalF,@SQdecExchange,@SQstrTerm,@SQintDept,@SQstrField1," +
                                            "@SQstrField2,@SQstrField3,@SQstrField4,@SQstrField5,@SQstrField6,@SQstrField7,@SQstrField8,@SQstrField9,@SQstrField10,@SQstrField11,@SQstrField12,@SQstrSubFormated," +
                                            "@SQstrVATFormatted,@SQstrTotFormatted,@SQstrBoughtFrom,@SQdecDiscPerc,@SQdecDiscAmt,@SQdecDiscAmtF,@SQstrDiscFormatted,@SQstrOrdFQDocID,@SQbitFQConvert,@SQbitSOCopy,@SQbitSOCopyMulti,@SQstrStatusTypeCode,@SQbitBookmark,@SQstrAddInfo,@SQstrReference,@SQdecTotalWeight,@SQdecTotalVolWeight)";
                    }
                    // Versions 1273 to 1319 add the weight columns and then a literal 1 in the
                    // next column.
                    if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1320)
                    {
                        SQLcmd = "INSERT INTO tblOrderDocPG VALUES (@SQstrOrdPGDocID,@SQlngInvTrackID,@SQlngJourID,@SQdteSystemDate,@SQdteJournalDate,@SQdteRequired,@SQstrUserName,@SQstrVendName,@SQstrShipTo,@SQstrDelNoteNo,@SQdecSubTotal," +
                                            "@SQdecVAT,@SQdecTotal,@SQbitFromPO,@SQstrOrdPDocID,@SQstrNotes," +
                                            "@SQbitPrinted,@SQbitEmailed,@SQbitCleared,@SQstrCurrency,@SQbitIsForeign,@SQdecSubTotalF,@SQdecVATF,@SQdecTotalF,@SQdecExchange,@SQstrTerm,@SQintDept,@SQstrField1," +
                                            "@SQstrField2,@SQstrField3,@SQstrField4,@SQstrField5,@SQstrField6,@SQstrField7,@SQstrField8,@SQstrField9,@SQstrField10,@SQstrField11,@SQstrField12,@SQstrSubFormated," +
                                            "@SQstrVATFormatted,@SQstrTotFormatted,@SQstrBoughtFrom,@SQdecDiscPerc,@SQdecDiscAmt,@SQdecDiscAmtF,@SQstrDiscFormatted,@SQstrOrdFQDocID,@SQbitFQConvert,@SQbitSOCopy,@SQbitSOCopyMulti,@SQstrStatusTypeCode,@SQbitBookmark,@SQstrAddInfo,@SQstrReference,@SQdecTotalWeight,@SQdecTotalVolWeight, 1)";
                    }
                    // Version 1320 and later also append the put-away completed flag.
                    if (Common.DatabaseVersion >= 1320)
                    {
                        SQLcmd = "INSERT INTO tblOrderDocPG VALUES (@SQstrOrdPGDocID,@SQlngInvTrackID,@SQlngJourID,@SQdteSystemDate,@SQdteJournalDate,@SQdteRequired,@SQstrUserName,@SQstrVendName,@SQstrShipTo,@SQstrDelNoteNo,@SQdecSubTotal," +
                                            "@SQdecVAT,@SQdecTotal,@SQbitFromPO,@SQstrOrdPDocID,@SQstrNotes," +
                                            "@SQbitPrinted,@SQbitEmailed,@SQbitCleared,@SQstrCurrency,@SQbitIsForeign,@SQdecSubTotalF,@SQdecVATF,@SQdecTotalF,@SQdecExchange,@SQstrTerm,@SQintDept,@SQstrField1," +
                                            "@SQstrField2,@SQstrField3,@SQstrField4,@SQstrField5,@SQstrField6,@SQstrField7,@SQstrField8,@SQstrField9,@SQstrField10,@SQstrField11,@SQstrField12,@SQstrSubFormated," +
                                            "@SQstrVATFormatted,@SQstrTotFormatted,@SQstrBoughtFrom,@SQdecDiscPerc,@SQdecDiscAmt,@SQdecDiscAmtF,@SQstrDiscFormatted,@SQstrOrdFQDocID,@SQbitFQConvert,@SQbitSOCopy,@SQbitSOCopyMulti,@SQstrStatusTypeCode,@SQbitBookmark,@SQstrAddInfo,@SQstrReference,@SQdecTotalWeight,@SQdecTotalVolWeight, 1, @bitPutAwayCompleted)";
                    }
                }

                SqlCommand cmd = new SqlCommand(SQLcmd, connection, transaction);

                cmd.Parameters.AddWithValue("@SQstrOrdPGDocID", document.DocumentNumber);
                // InvTrackingID is read after uCommitInvTrans, so it holds the tracking record
                // just written.
                cmd.Parameters.AddWithValue("@SQlngInvTrackID", invEnt.InvTrackingID);
                cmd.Parameters.AddWithValue("@SQlngJourID", journalNumber);
                cmd.Parameters.AddWithValue("@SQdteSystemDate", DateTime.Today);
                cmd.Parameters.AddWithValue("@SQdteJournalDate", document.DocumentDate);
                cmd.Parameters.AddWithValue("@SQdteRequired", document.RequiredDate);
                cmd.Parameters.AddWithValue("@SQstrUserName", document.UserName);
                cmd.Parameters.AddWithValue("@SQstrVendName", document.Vendor.Number);
                cmd.Parameters.AddWithValue("@SQstrShipTo", document.ShipTo);
                cmd.Parameters.AddWithValue("@SQstrDelNoteNo", document.DeliveryNoteNumber);
                cmd.Parameters.AddWithValue("@SQdecDiscPerc", document.DiscountPerc);
                // Home and foreign subtotals and totals are rounded to two decimals; discount and
                // VAT amounts are passed as they stand.
                cmd.Parameters.AddWithValue("@SQdecSubTotal", Math.Round(document.SubTotal, 2));
                cmd.Parameters.AddWithValue("@SQdecDiscAmt", document.DiscountAmt);
                cmd.Parameters.AddWithValue("@SQdecVAT", document.VAT);
                cmd.Parameters.AddWithValue("@SQdecTotal", Math.Round(document.Total, 2));
                cmd.Parameters.AddWithValue("@SQbitIsForeign", document.IsForeign);
                cmd.Parameters.AddWithValue("@SQdecSubTotalF", Math.Round(document.SubTotalF, 2));
                cmd.Parameters.AddWithValue("@SQdecDiscAmtF", document.DiscountAmtF);
                cmd.Parameters.AddWithValue("@SQdecVATF", document.VATF);
                cmd.Parameters.AddWithValue("@SQdecTotalF", Math.Round(document.TotalF, 2));
                cmd.Parameters.AddWithValue("@SQdecExchange", document.ExchangeRate);
                cmd.Parameters.AddWithValue("@SQstrSubFormated", document.FormattedSubtotal);
                cmd.Parameters.AddWithValue("@SQstrDiscFormatted", document.FormattedDiscountAmt);
                cmd.Parameters.AddWithValue("@SQstrVATFormatted", document.FormattedVAT);
                cmd.Parameters.AddWithValue("@SQstrTotFormatted", document.FormattedTotal);
                // The receipt is always flagged as coming from an order. The remaining-quantity
                // update below counts only receipts with bitFromPO = 1, so this flag is what makes
                // the receipt reduce the order's outstanding quantities.
                cmd.Parameters.AddWithValue("@SQbitFromPO", true);
                cmd.Parameters.AddWithValue("@SQstrOrdPDocID", document.ConvertingDocNumber);
                cmd.Parameters.AddWithValue("@SQstrNotes", document.Notes);
                cmd.Parameters.AddWithValue("@SQbitPrinted", false);
                cmd.Parameters.AddWithValue("@SQbitEmailed", false);
                cmd.Parameters.AddWithValue("@SQbitCleared", false);
                cmd.Parameters.AddWithValue("@SQstrCurrency", document.CurrencyCode);
                cmd.Parameters.AddWithValue("@SQstrTerm", document.Term.Name);

                // A department of 0, or departments being disabled, stores NULL. The single |
                // evaluates both operands, which is harmless here since neither has side effects.
                if (document.Department == 0 | !Classes.mSystemVariables.PL_DepartmentsEnabled)
                {
                    cmd.Parameters.AddWithValue("@SQintDept", DBNull.Value);
                }
                else
                {
                    cmd.Parameters.AddWithValue("@SQintDept", document.Department);
                }

                cmd.Parameters.AddWithValue("@SQstrField1", document.Field01);
                cmd.Parameters.AddWithValue("@SQstrField2", document.Field02);
                cmd.Parameters.AddWithValue("@SQstrField3", document.Field03);
                cmd.Parameters.AddWithValue("@SQstrField4", document.Field04);
                cmd.Parameters.AddWithValue("@SQstrField5", document.Field05);
                cmd.Parameters.AddWithValue("@SQstrField6", document.Field06);
                cmd.Parameters.AddWithValue("@SQstrField7", document.Field07);
                cmd.Parameters.AddWithValue("@SQstrField8", document.Field08);
                cmd.Parameters.AddWithValue("@SQstrField9", document.Field09);
                cmd.Parameters.AddWithValue("@SQstrField10", document.Field10);
                cmd.Parameters.AddWithValue("@SQstrField11", document.Field11);
                cmd.Parameters.AddWithValue("@SQstrField12", document.Field12);
                cmd.Parameters.AddWithValue("@SQstrBoughtFrom", document.BoughtFrom);
                cmd.Parameters.AddWithValue("@SQstrOrdFQDocID", DBNull.Value);
                cmd.Parameters.AddWithValue("@SQbitFQConvert", false);
                cmd.Parameters.AddWithValue("@SQbitSOCopy", false);
                cmd.Parameters.AddWithValue("@SQbitSOCopyMulti", false);
                cmd.Parameters.AddWithValue("@SQstrStatusTypeCode", DBNull.Value);
                cmd.Parameters.AddWithValue("@SQbitBookmark", document.IsBookmark);
                cmd.Parameters.AddWithValue("@SQstrAddInfo", document.AdditionalInfo);
                cmd.Parameters.AddWithValue("@SQstrReference", document.Reference);

                // The weight and put-away parameters are bound only when the chosen insert text
                // refers to them.
                if (Common.Release == Release.Update_2)
                {
                    if (Common.DatabaseVersion >= 1212)
                    {
                        cmd.Parameters.AddWithValue("@SQdecTotalWeight", document.NetItemWeight);
                        cmd.Parameters.AddWithValue("@SQdecTotalVolWeight", document.NetVolumetricWeight);
                    }

                    if (Common.DatabaseVersion >= 1320)
                    {
                        cmd.Parameters.AddWithValue("@bitPutAwayCompleted", 0);
                    }

                }

                // The header row is written before the line rows that refer to its document
                // number.
                cmd.ExecuteNonQuery();

                // Optional fields are saved with the same connection and transaction, so a later
                // failure rolls them back too.
                SaveAPOptionalFields(ref document, ref connection, ref transaction);

                Classes.clTaxExemptions docEx = new Classes.clTaxExemptions();
                // The vendor's tax exemptions are read once and shared by every line's tax
                // calculation, together with each item's own exemptions.
                SqlCommand taxEx = new SqlCommand("SELECT strTaxName FROM tblVendorEx WHERE strVendName = @SQVendName", connection, transaction);
                taxEx.Parameters.AddWithValue("@SQVendName", document.Vendor.Number);

                using (SqlDataReader drTax = taxEx.ExecuteReader())
                {
                    while (drTax.Read())
                    {
                        docEx.Add(Convert.ToString(drTax[0]));
                    }
                    drTax.Close();
                }

                // lineNo numbers the receipt's rows 1, 2, 3… in list order, independent of
                // l.LineNumber, which still identifies the order line being received.
                int lineNo = 1;
                foreach (DocumentLine l in document.Lines)
                {
                    // As with the header, this insert has no column list, so the parameter order
                    // must follow the table's columns. The default form applies outside Update_2
                    // and to Update_2 databases below version 1212.
                    string SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                     "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID)";
                    
                    if (Common.Release == Release.Update_2)
                    {
                        // Each higher version range appends further columns: weights from 1212, a
                        // transaction field id from 1273, extended description from 1283, repeated
                        // buy quantities from 1287, put-away quantity from 1320 and the order line
                        // number from 1333.
                        if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1273)
                        {
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight)";
                        }
                        if (Common.DatabaseVersion >= 1273 && Common.DatabaseVersion < 1283)
                        {
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight,@uidTransactionFieldID)";
                        }
                        if (Common.DatabaseVersion >= 1283 && Common.DatabaseVersion < 1287)
                        {
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight,@uidTransactionFieldID,@strPartExtendedDesc)";
                        }
                        if (Common.DatabaseVersion >= 1287 && Common.DatabaseVersion < 1320)
                        {
                            // From 1287 on, @SQdecBuyQty and @SQdecBuyQtyRemain are used a second
                            // time for two trailing columns, so those columns receive the same
                            // values as the earlier buy quantities.
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight,@uidTransactionFieldID,@strPartExtendedDesc,@SQdecBuyQty,@SQdecBuyQtyRemain)";
                        }
                        if (Common.DatabaseVersion >= 1320 && Common.DatabaseVersion < 1333)
                        {
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight,@uidTransactionFieldID,@strPartExtendedDesc,@SQdecBuyQty,@SQdecBuyQtyRemain, @decPutAwayQty)";
                        }
                        if (Common.DatabaseVersion >= 1333)
                        {
                            SQLline = "INSERT INTO tblOrderDocPGDT VALUES (@SQstrOrdPGDocID,@SQintLineNo,@SQstrPartNumber,@SQstrLocation,@SQstrPartDesc,@SQdecBuyQty,@SQdecBuyQtyRemain," +
                                      "@SQstrBuyUnit,@SQdecStockQty,@SQdecStockQtyRemain,@SQstrStockUnit,@SQintType,@SQdecPriceEaExc,@SQdecLineTotExc,@SQdecLineTaxAmt,@SQstrTaxCode,@SQdecEaIncTax,@SQdecTotIncTax,@SQimgTaxObj,@SQstrCurrency,@SQbitIsForeign,@SQdecPriceEaExcF,@SQdecLineTotExcF,@SQdecLineTaxAmtF,@SQdecEaIncTaxF,@SQdecTotIncTaxF,@SQstrInvField1,@SQstrInvField2,@SQstrInvField3,@SQstrInvField4,@SQstrInvField5,@SQstrInvField6,@SQstrLineField1,@SQstrLineField2,@SQstrLineField3,@SQstrLineField4,@SQstrLineField5,@SQstrLineField6,@SQstrLineField7,@SQstrLineField8,@SQstrLineField9,@SQstrLineField10,@SQstrLineField11,@SQstrLineField12,@SQdecLineDiscPerc,@SQdecLineDiscAmt,@SQdecLineDiscAmtF,@SQbitDiscountTax,@SQstrOrdSODocID,@SQdecItemWeight,@SQdecVolumetricWeight,@uidTransactionFieldID,@strPartExtendedDesc,@SQdecBuyQty,@SQdecBuyQtyRemain, @decPutAwayQty, @intSODocItemLineNo)";
                        }
                    }

                    SqlCommand cmdLine = new SqlCommand(SQLline, connection, transaction);

                    cmdLine.Parameters.AddWithValue("@SQstrOrdPGDocID", document.DocumentNumber);
                    cmdLine.Parameters.AddWithValue("@SQintLineNo", lineNo);
                    cmdLine.Parameters.AddWithValue("@SQstrPartNumber", l.Part.Number);
                    cmdLine.Parameters.AddWithValue("@SQstrLocation", l.Location);
                    cmdLine.Parameters.AddWithValue("@SQstrPartDesc", l.Part.Description);
                    // On a new receipt line the remaining quantities equal the received
                    // quantities.
                    cmdLine.Parameters.AddWithValue("@SQdecBuyQty", l.Quantity);
                    cmdLine.Parameters.AddWithValue("@SQdecBuyQtyRemain", l.Quantity);
                    cmdLine.Parameters.AddWithValue("@SQstrBuyUnit", l.UnitOfMeasure);
                    cmdLine.Parameters.AddWithValue("@SQdecStockQty", l.StockQuantity);
                    cmdLine.Parameters.AddWithValue("@SQdecStockQtyRemain", l.StockQuantity);
                    // The stock unit is stored as the line's unit of measure, matching the way new
                    // parts are given the same unit for buying and stock.
                    cmdLine.Parameters.AddWithValue("@SQstrStockUnit", l.UnitOfMeasure);
                    cmdLine.Parameters.AddWithValue("@SQintType", l.Part.Type);
                    // Rounding to two decimals is applied to most price and total columns; the tax
                    // amount in foreign currency, the discount amounts and the including-tax unit
                    // price are passed unrounded.
                    cmdLine.Parameters.AddWithValue("@SQdecPriceEaExc", Math.Round(l.UnitPriceExcl, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecLineTotExc", Math.Round(l.LineTotalExcl, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecLineTaxAmt", Math.Round(l.LineTaxAmt, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecPriceEaExcF", Math.Round(l.UnitPriceExclF, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecLineTotExcF", Math.Round(l.LineTotalExclF, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecLineTaxAmtF", l.LineTaxAmtF);
                    cmdLine.Parameters.AddWithValue("@SQdecLineDiscAmt", l.LineDiscountAmt);
                    cmdLine.Parameters.AddWithValue("@SQdecEaIncTax", l.UnitPriceIncl);
                    cmdLine.Parameters.AddWithValue("@SQdecTotIncTax", Math.Round(l.LineTotalIncl, 2));
                    cmdLine.Parameters.AddWithValue("@SQstrCurrency", l.CurrencyCode);
                    cmdLine.Parameters.AddWithValue("@SQbitIsForeign", l.IsForeign);
                    cmdLine.Parameters.AddWithValue("@SQdecLineDiscAmtF", l.LineDiscountAmtF);
                    cmdLine.Parameters.AddWithValue("@SQdecEaIncTaxF", Math.Round(l.UnitPriceInclF, 2));
                    cmdLine.Parameters.AddWithValue("@SQdecTotIncTaxF", Math.Round(l.LineTotalInclF, 2));
                    cmdLine.Parameters.AddWithValue("@SQstrTaxCode", l.TaxCode);
                    cmdLine.Parameters.AddWithValue("@SQdecLineDiscPerc", l.LineDiscountPerc);

                    // A fresh exemption list is built for each line from that item's exemptions,
                    // so one item's exemptions never carry over to the next line.
                    tLineExm = new Classes.clTaxExemptions();
                    SqlCommand taxItemEx = new SqlCommand("SELECT strTaxName FROM tblInvEx WHERE strPartNumber = @SQPart", connection, transaction);
                    taxItemEx.Parameters.AddWithValue("@SQPart", l.Part.Number);

                    using (SqlDataReader drItemTax = taxItemEx.ExecuteReader())
                    {
                        while (drItemTax.Read())
                        {
                            tLineExm.Add(Convert.ToString(drItemTax[0]));
                        }
                        drItemTax.Close();
                    }

                    Classes.clTaxLine taxLine = new Classes.clTaxLine(ref _taxCodes, ref docEx, ref tLineExm);

                    // The line's own tax code is used when it is non-empty; a null or empty code
                    // falls back to the vendor's tax code.
                    taxLine.InputTaxCode = l.TaxCode != null && l.TaxCode != string.Empty ? l.TaxCode : document.Vendor.TaxCode;
                    // The tax line is computed on the foreign-currency line total excluding tax.
                    taxLine.InputLineAmount = l.LineTotalExclF;
                    l.TaxLine = taxLine;

                    try
                    {
                        // The tax object is serialized into an image column. If serialization
                        // throws, NULL is stored instead and the receipt carries on. The type is
                        // set explicitly so the NULL is still sent as an image.
                        cmdLine.Parameters.AddWithValue("@SQimgTaxObj", Classes.modTxFunctions.TaxObjectSerialize(l.TaxLine)).SqlDbType = SqlDbType.Image;
                    }
                    catch (Exception)
                    {
                        cmdLine.Parameters.AddWithValue("@SQimgTaxObj", DBNull.Value).SqlDbType = SqlDbType.Image;
                    }

                    cmdLine.Parameters.AddWithValue("@SQstrInvField1", l.InvField01);
                    cmdLine.Parameters.AddWithValue("@SQstrInvField2", l.InvField02);
                    cmdLine.Parameters.AddWithValue("@SQstrInvField3", l.InvField03);
                    cmdLine.Parameters.AddWithValue("@SQstrInvField4", l.InvField04);
                    cmdLine.Parameters.AddWithValue("@SQstrInvField5", l.InvField05);
                    cmdLine.Parameters.AddWithValue("@SQstrInvField6", l.InvField06);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField1", l.LineField01);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField2", l.LineField02);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField3", l.LineField03);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField4", l.LineField04);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField5", l.LineField05);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField6", l.LineField06);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField7", l.LineField07);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField8", l.LineField08);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField9", l.LineField09);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField10", l.LineField10);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField11", l.LineField11);
                    cmdLine.Parameters.AddWithValue("@SQstrLineField12", l.LineField12);
                    cmdLine.Parameters.AddWithValue("@SQbitDiscountTax", l.IsVATDiscount);
                    cmdLine.Parameters.AddWithValue("@SQstrOrdSODocID", DBNull.Value);

                    // These extra parameters are bound only for the versions whose insert text
                    // names them; earlier versions never add them.
                    if (Common.Release == Release.Update_2)
                    {
                        if (Common.DatabaseVersion >= 1212)
                        {
                            cmdLine.Parameters.AddWithValue("@SQdecItemWeight", l.ItemWeight);
                            cmdLine.Parameters.AddWithValue("@SQdecVolumetricWeight", l.VolumetricWeight);
                        }

                        if (Common.DatabaseVersion >= 1273)
                        {
                            // The transaction field id is stored as an empty GUID.
                            cmdLine.Parameters.AddWithValue("@uidTransactionFieldID", Guid.Empty);
                        }

                        if (Common.DatabaseVersion >= 1283)
                        {
                            cmdLine.Parameters.AddWithValue("@strPartExtendedDesc", l.PartExtendedDesc);
                        }

                        if (Common.DatabaseVersion >= 1320)
                        {
                            // Put-away quantity starts at zero on a new receipt line.
                            cmdLine.Parameters.AddWithValue("@decPutAwayQty", 0);
                        }

                        if (Common.DatabaseVersion >= 1333)
                        {
                            // The incoming line number is stored as the order document item line
                            // number.
                            cmdLine.Parameters.AddWithValue("@intSODocItemLineNo", l.LineNumber);
                        }

                    }

                    cmdLine.ExecuteNonQuery();

                    // Bins and serials apply only to Update_2 lines that carry bin data. Bin rows
                    // need version 1298 or later, but serial tracking runs for every bin
                    // regardless of version.
                    if (Common.Release == Release.Update_2 && l.BinIds != null)
                    {
                        if (Common.DatabaseVersion >= 1298)
                        {
                            for (int index = 0; index < l.BinIds.Count; index++)
                            {
                                // Bin rows are keyed by the receipt's own lineNo, so they line up
                                // with the tblOrderDocPGDT row just inserted.
                                SqlCommand binCmd = new SqlCommand("insert into tblOrderDocPGDTBin values (@strOrdPGDocID, @intLineNo, @lngBinID, @decQty)", connection, transaction);
                                binCmd.Parameters.AddWithValue("@strOrdPGDocID", document.DocumentNumber);
                                binCmd.Parameters.AddWithValue("@intLineNo", lineNo);
                                binCmd.Parameters.AddWithValue("@lngBinID", l.BinIds[index].BinID);
                                binCmd.Parameters.AddWithValue("@decQty", l.BinIds[index].Quantity);

                                binCmd.ExecuteNonQuery();
                            }
                        }

                        for (int index = 0; index < l.BinIds.Count; index++)
                        {
                            // Serial numbers are recorded per bin under the receipt's document
                            // number and line, tagged with the GRV serial type.
                            TrackSerials("tblOrderDocPGDTSerial", "strOrdPGDocID", lineNo, document.DocumentNumber, l.Part.Number, Convert.ToInt32(Classes.mEntEnums.PL_SerialNumberTypes.GRV), l.Location, l.BinIds[index].BinID, l.BinIds[index].SerialNumbers, ref transaction);
                        }
                    }

                    // Recomputes the order line's remaining quantities as ordered minus the sum of
                    // every from-order receipt line with the same part and location. Because it
                    // runs in the same transaction after the insert, this receipt is counted. For
                    // example, 10 ordered, 4 received earlier and 3 now leaves 3. HAVING limits
                    // the update to rows whose stored remainder differs.
                    SqlCommand cmdDoc = new SqlCommand("UPDATE tblOrderDocPDT SET decBuyQtyRemain = Z.decBuyQtyRemain, decStockQtyRemain = Z.decStockQtyRemain FROM " +
                                                       "(SELECT tblOrderDocPDT.intLineNo, tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, tblOrderDocPDT.decBuyQty - ISNULL(SUM(tblOrderDocPGDT.decBuyQty),0) AS decBuyQtyRemain, " +
                                                       "tblOrderDocPDT.decStockQty - ISNULL(SUM(tblOrderDocPGDT.decStockQty),0) AS decStockQtyRemain FROM tblOrderDocPDT INNER JOIN tblOrderDocPG ON " +
                                                       "tblOrderDocPDT.strOrdPDocID = tblOrderDocPG.strOrdPDocID LEFT JOIN tblOrderDocPGDT ON tblOrderDocPG.strOrdPGDocID = tblOrderDocPGDT.strOrdPGDocID " +
                                                       "AND tblOrderDocPDT.strPartNumber = tblOrderDocPGDT.strPartNumber AND tblOrderDocPDT.strLocation = tblOrderDocPGDT.strLocation " +
                                                       "WHERE tblOrderDocPG.bitFromPO = 1 AND tblOrderDocPDT.strOrdPDocID = @SQDocNumber AND tblOrderDocPDT.intLineNo = @SQLineNumber " +
                                                       "GROUP BY tblOrderDocPDT.intLineNo, tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, tblOrderDocPDT.decBuyQty, tblOrderDocPDT.decStockQty, tblOrderDocPDT.decBuyQtyRemain, " +
                                                       "tblOrderDocPDT.decStockQtyRemain HAVING (tblOrderDocPDT.decBuyQtyRemain <> (tblOrderDocPDT.decBuyQty - ISNULL(SUM(tblOrderDocPGDT.decBuyQty),0)) OR " +
                                                       "tblOrderDocPDT.decStockQtyRemain <> (tblOrderDocPDT.decStockQty - ISNULL(SUM(tblOrderDocPGDT.decStockQty),0)))) Z " +
                                                       "WHERE tblOrderDocPDT.strOrdPDocID = @SQDocNumber AND tblOrderDocPDT.strPartNumber = Z.strPartNumber AND tblOrderDocPDT.strLocation = Z.strLocation " +
                                                       "AND Z.intLineNo = tblOrderDocPDT.intLineNo AND tblOrderDocPDT.intLineNo = @SQLineNumber", connection, transaction);

                    // The order is identified by the converting document number, and the order
                    // line by the incoming line number, not lineNo.
                    cmdDoc.Parameters.AddWithValue("@SQDocNumber", document.ConvertingDocNumber);
                    cmdDoc.Parameters.AddWithValue("@SQLineNumber", l.LineNumber);

                    cmdDoc.ExecuteNonQuery();

                    lineNo++;
                } // for each

                Classes.clPOConvert outstandingOrderLines = new Classes.clPOConvert();

                // Loads the order lines that are still open, meaning lines where both the buy and
                // stock remainders are non-zero.
                SqlCommand cmdInQ = new SqlCommand("SELECT strPartNumber, intLineNo, decBuyQty, decBuyQtyRemain, decStockQty, decStockQtyRemain, strLocation FROM tblOrderDocPDT " +
                                                   "WHERE strOrdPDocID = @SQDocNumber AND decStockQtyRemain <> 0 AND decBuyQtyRemain <> 0", connection, transaction);
                cmdInQ.Parameters.AddWithValue("@SQDocNumber", document.ConvertingDocNumber);

                using (SqlDataReader drInQ = cmdInQ.ExecuteReader())
                {
                    while (drInQ.Read())
                    {
                        Classes.clPOLines l = new Classes.clPOLines();

                        l.PartNumber = Convert.ToString(drInQ[0]);
                        l.LineNo = Convert.ToInt32(drInQ[1]);
                        l.QtyOriginalBuy = Convert.ToDecimal(drInQ[2]);
                        l.QtyOriginalBuyRemain = Convert.ToDecimal(drInQ[3]);
                        l.QtyOriginal = Convert.ToDecimal(drInQ[4]);
                        l.QtyRemaining = Convert.ToDecimal(drInQ[5]);
                        l.Location = Convert.ToString(drInQ[6]);

                        outstandingOrderLines.Add(l);
                    }
                    drInQ.Close();
                }

                // complete is set when part deliveries are not allowed and some order line still
                // has quantity left. It then clears the order even though it was not fully
                // received.
                bool complete = false;
                // When tblCoOpts returns no rows, the default of AllPartDeliveriesRequired holds.
                // Of the columns selected, only the first is read.
                Classes.mEnums.PL_APPartDeliveriesReq APOptions = Classes.mEnums.PL_APPartDeliveriesReq.AllPartDeliveriesRequired;
                SqlCommand cmdOpts = new SqlCommand("SELECT intAPPartDeliveries, intAPOverReceiving, bitGRVBlindReceive, bitAPClearDocs, bitWHAutoPrintInv, bitProjGRV, " +
                                                    "bitActivateProcessingDocument FROM tblCoOpts", connection, transaction);

                using (SqlDataReader drOpt = cmdOpts.ExecuteReader())
                {
                    if (drOpt.HasRows)
                    {
                        drOpt.Read();
                        APOptions = (Classes.mEnums.PL_APPartDeliveriesReq)Convert.ToInt32(drOpt[0]);
                    }
                    drOpt.Close();
                }

                foreach (Classes.clPOLines l in outstandingOrderLines)
                {
                    SqlCommand invLinUpd = new SqlCommand("UPDATE tblOrderDocPDT SET decBuyQtyRemain = @SQBuyRem, decStockQtyRemain = @SQStockRem WHERE strOrdPDocID = @SQPONumber AND intLineNo = @SQPOline", connection, transaction);

                    // Each open line's remainders are written back from the values that clPOLines
                    // returns for it.
                    invLinUpd.Parameters.AddWithValue("@SQBuyRem", l.ReturnQtyRemainingBuy());
                    invLinUpd.Parameters.AddWithValue("@SQStockRem", l.ReturnQtyRemainingStock());
                    invLinUpd.Parameters.AddWithValue("@SQPONumber", document.ConvertingDocNumber);
                    invLinUpd.Parameters.AddWithValue("@SQPOline", l.LineNo);

                    invLinUpd.ExecuteNonQuery();

                    // The & operators evaluate every operand. Once complete is true it stays true
                    // for the rest of the loop.
                    if (l.ReturnQtyRemainingBuy() > 0 & APOptions == Classes.mEnums.PL_APPartDeliveriesReq.NoPartDeliveriesAllowed & complete == false)
                    {
                        complete = true;
                    }
                }

                // A fully received order is cleared without changing its date or user. An order
                // closed only because part deliveries are disallowed also gets today's date and
                // the receiving user.
                if (outstandingOrderLines.POCompleted() == true)
                {
                    SqlCommand clrHeader = new SqlCommand("UPDATE tblOrderDocP SET bitCleared = 1 WHERE strOrdPDocID = @SQDocNumber", connection, transaction);

                    clrHeader.Parameters.AddWithValue("@SQDocNumber", document.ConvertingDocNumber);

                    clrHeader.ExecuteNonQuery();
                }
                else
                {
                    if (complete == true)
                    {
                        SqlCommand updHeader = new SqlCommand("UPDATE tblOrderDocP SET dteSystemDate = @SQDate, strUserName = @SQUser, bitCleared = 1 WHERE strOrdPDocID = @SQDocNumber", connection, transaction);

                        updHeader.Parameters.AddWithValue("@SQDate", DateTime.Today);
                        updHeader.Parameters.AddWithValue("@SQUser", document.UserName);
                        updHeader.Parameters.AddWithValue("@SQDocNumber", document.ConvertingDocNumber);

                        updHeader.ExecuteNonQuery();
                    }
                }

                Classes.clInvOnOrder invOnOrder = new Classes.clInvOnOrder();

                // Resynchronises the on-order figures for the converted order inside the same
                // transaction.
                invOnOrder.SyncOnorder(ref connection, ref transaction, false, document.ConvertingDocNumber, null, false, Common.DatabaseVersion);

                // Sets the vendor's open-order values to the sum, over uncleared headers of type
                // 1, of each line's unit price times its remaining buy quantity, each rounded to
                // two decimals. For example, a line total of 100 over 4 units with 1 remaining
                // adds 25. ISNULL makes the value 0 when nothing is open.
                SqlCommand cmdPrOp = new SqlCommand("UPDATE tblVendors SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON " +
                                                     "HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @SQVend1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON " +
                                                     "HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @SQVend1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strVendName = @SQVend2", connection, transaction);

                // The same vendor number is bound twice, once for both subqueries and once for the
                // outer WHERE.
                cmdPrOp.Parameters.AddWithValue("@SQVend1", document.Vendor.Number);
                cmdPrOp.Parameters.AddWithValue("@SQVend2", document.Vendor.Number);

                cmdPrOp.ExecuteNonQuery();

                long newNoGV = 0;
                // The number is regenerated and the counter saved only when it matches this
                // document's number. A caller-supplied number that differs from the next one in
                // sequence leaves the counter untouched.
                string newDocNoGV = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out newNoGV);

                if (newDocNoGV == document.DocumentNumber)
                {
                    Common.LastIDs.Save(newNoGV, ref connection, ref transaction, document.DocumentType);
                }

                // Nothing above is permanent until this commit; it is the only point where success
                // becomes true.
                transaction.Commit();

                success = true;
                msg = string.Empty;
            }
            catch (Exception e)
            {
                // Any exception reaching here rolls back the open transaction, and its message
                // becomes the error returned.
                if (transaction != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
            }
            finally
            {
                // Errors while closing are swallowed so they cannot replace the result or message
                // already determined.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            // On success msg has been reset to empty, so callers receive an empty errorMessage.
            errorMessage = msg;
            return success;
        }
    }
}
