using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region AP ( Accounts Payable )

        public string ProcessPurchaseQuotes(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Quotes cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Quotes cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AP.Document> invalidDocs;
                List<NorreLio.Integration.AP.Document> docs = MapPurchaseDocuments(xmlString, DocumentTypes.PQ, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Document d in docs)
                {
                    success = ProcessPurchaseQuoteOrOrder(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</document>";
                }
                foreach (NorreLio.Integration.AP.Document d in invalidDocs)
                {
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</document>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</documents>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessPurchaseOrders(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Orders cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Orders cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AP.Document> invalidDocs;
                List<NorreLio.Integration.AP.Document> docs = MapPurchaseDocuments(xmlString, DocumentTypes.PO, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Document d in docs)
                {
                    success = ProcessPurchaseQuoteOrOrder(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</document>";
                }
                foreach (NorreLio.Integration.AP.Document d in invalidDocs)
                {
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</document>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</documents>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessGRV(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Goods Received Vouchers cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Goods Received Vouchers cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AP.Document> invalidDocs;
                List<NorreLio.Integration.AP.Document> docs = MapPurchaseDocuments(xmlString, DocumentTypes.GV, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Document d in docs)
                {
                    success = ProcessGRV(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</document>";
                }
                foreach (NorreLio.Integration.AP.Document d in invalidDocs)
                {
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</document>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</documents>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessPurchaseInvoices(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Invoices cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Purchase Invoices cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                _taxCodes = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.Input, ref connection);
                List<NorreLio.Integration.AP.Document> invalidDocs;
                List<NorreLio.Integration.AP.Document> docs = MapPurchaseDocuments(xmlString, DocumentTypes.PI, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Document d in docs)
                {
                    success = ProcessPurchaseInvoiceOrDebitNote(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</document>";
                }
                foreach (NorreLio.Integration.AP.Document d in invalidDocs)
                {
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</document>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</documents>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessDebitNotes(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Debit Notes cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Debit Notes cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                _taxCodes = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.Input, ref connection);
                List<NorreLio.Integration.AP.Document> invalidDocs;
                List<NorreLio.Integration.AP.Document> docs = MapPurchaseDocuments(xmlString, DocumentTypes.DN, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Document d in docs)
                {
                    success = ProcessPurchaseInvoiceOrDebitNote(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</document>";
                }
                foreach (NorreLio.Integration.AP.Document d in invalidDocs)
                {
                    returnString += "<document>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</document>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</documents>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessPayments(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Payments cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Payments cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                // The mapper numbers each payment from the last IDs, so they are loaded first.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                NorreLio.Integration.Common.GetLastIDs(connection);
                connection.Close();
                List<NorreLio.Integration.AP.Payment> invalidDocs;
                List<NorreLio.Integration.AP.Payment> docs = MapPayments(xmlString, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><payments success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AP.Payment d in docs)
                {
                    success = ProcessPayment(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<payment>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</payment>";
                }
                foreach (NorreLio.Integration.AP.Payment d in invalidDocs)
                {
                    returnString += "<payment>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</payment>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</payments>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        /// <summary>
        /// Saves a purchase quote (PQ) or order (PO) in tblOrderDocP and tblOrderDocPDT. Nothing is
        /// posted to stock or the ledger; an order adds to the on-order quantities and to the
        /// supplier's open orders. Returns true once the transaction commits, otherwise false with
        /// the exception message.
        /// </summary>
        private bool ProcessPurchaseQuoteOrOrder(AP.Document document, out string errorMessage)
        {
            bool complete = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                Common.GetLastIDs(connection);

                if (document.DocumentNumber.Length == 0)
                {
                    long lastID = 0;
                    document.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastID);
                }

                // Only documents that do not convert another document get the company's standard
                // notes for their type.
                if (document.ConvertingDocNumber.Length == 0)
                {
                    string notes = document.DocumentType == DocumentTypes.PQ ? Common.CompanyOptions.Notes_PQ : Common.CompanyOptions.Notes_PO;
                    document.Notes = notes + Environment.NewLine + document.Notes;
                }

                transaction = connection.BeginTransaction();

                #region Save Unknown Vendor
                if (!document.Vendor.Exists)
                {
                    AP.Vendor v = null;
                    if (AP.Vendors.Save(Action.Insert, document.Vendor, ref connection, ref transaction, out v))
                    {
                        document.Vendor = v;
                    }
                }
                #endregion

                #region Check Items
                foreach (AR.DocumentLine line in document.Lines)
                {
                    if (!line.Part.Exists)
                    {
                        // A new item takes the line's unit of measure for all buy, stock and sell
                        // units, as on invoices.
                        line.Part.BuyUnit = line.UnitOfMeasure;
                        line.Part.BuyStockUnit = line.UnitOfMeasure;
                        line.Part.SellUnit = line.UnitOfMeasure;
                        line.Part.SellStockUnit = line.UnitOfMeasure;
                        line.Part.Type = line.Type;

                        InventoryItem item = null;
                        if (InventoryItems.Save(Action.Insert, line.Part, ref connection, ref transaction, out item))
                        {
                            line.Part = item;
                        }
                    }
                }
                #endregion

                #region Save Document
                bool isOrder = document.DocumentType == DocumentTypes.PO;

                SqlCommand command = new SqlCommand("insert into tblOrderDocP (strOrdPDocID, intDocType, dteSystemDate, dteJournalDate, dteRequired, strUserName, strVendName, strBoughtFrom, strShipTo, decSubTotal, decVAT, decTotal, strNotes, bitPrinted, bitEmailed, bitCleared, strCurrency, bitIsForeign, decSubTotalF, decVATF, decTotalF, decExchange, strTerm, intDept, " +
                                                    "strField1, strField2, strField3, strField4, strField5, strField6, strField7, strField8, strField9, strField10, strField11, strField12, strSubFormated, strVATFormatted, strTotFormatted, decDiscPerc, decDiscAmt, decDiscAmtF, strDiscFormatted, strOrdFQDocID, bitFQConvert, strStatusTypeCode, bitBookmark, strAddInfo, strReference, decTotalWeight, decTotalVolWeight) values " +
                                                    "(@strOrdPDocID, @intDocType, @dteSystemDate, @dteJournalDate, @dteRequired, @strUserName, @strVendName, @strBoughtFrom, @strShipTo, @decSubTotal, @decVAT, @decTotal, @strNotes, 0, 0, 0, @strCurrency, @bitIsForeign, @decSubTotalF, @decVATF, @decTotalF, @decExchange, @strTerm, @intDept, " +
                                                    "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strSubFormated, @strVATFormatted, @strTotFormatted, @decDiscPerc, @decDiscAmt, @decDiscAmtF, @strDiscFormatted, @strOrdFQDocID, @bitFQConvert, @strStatusTypeCode, @bitBookmark, @strAddInfo, @strReference, @decTotalWeight, @decTotalVolWeight)", connection, transaction);

                command.Parameters.AddWithValue("@strOrdPDocID", document.DocumentNumber);
                command.Parameters.AddWithValue("@intDocType", (int)(isOrder ? mEnums.PL_PurchaseDocType.Order : mEnums.PL_PurchaseDocType.Quote));
                command.Parameters.AddWithValue("@dteSystemDate", document.SystemDate);
                command.Parameters.AddWithValue("@dteJournalDate", document.DocumentDate);
                command.Parameters.AddWithValue("@dteRequired", document.RequiredDate);
                command.Parameters.AddWithValue("@strUserName", document.UserName);
                // As on the other purchase documents, strVendName holds the supplier number.
                command.Parameters.AddWithValue("@strVendName", document.Vendor.Number);
                command.Parameters.AddWithValue("@strBoughtFrom", document.BoughtFrom);
                command.Parameters.AddWithValue("@strShipTo", document.ShipTo);
                command.Parameters.AddWithValue("@decSubTotal", Math.Round(document.SubTotal, 2));
                command.Parameters.AddWithValue("@decVAT", document.VAT);
                command.Parameters.AddWithValue("@decTotal", Math.Round(document.Total, 2));
                command.Parameters.AddWithValue("@strNotes", document.Notes);
                command.Parameters.AddWithValue("@strCurrency", document.CurrencyCode);
                command.Parameters.AddWithValue("@bitIsForeign", document.IsForeign);
                command.Parameters.AddWithValue("@decSubTotalF", Math.Round(document.SubTotalF, 2));
                command.Parameters.AddWithValue("@decVATF", document.VATF);
                command.Parameters.AddWithValue("@decTotalF", Math.Round(document.TotalF, 2));
                command.Parameters.AddWithValue("@decExchange", document.ExchangeRate);
                command.Parameters.AddWithValue("@strTerm", document.Term.Name);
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
                // The quote an order is converted from is kept in the quote columns.
                if (document.ConvertingDocNumber.Length == 0)
                {
                    command.Parameters.AddWithValue("@strOrdFQDocID", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strOrdFQDocID", document.ConvertingDocNumber);
                }
                command.Parameters.AddWithValue("@bitFQConvert", document.ConvertingDocNumber.Length > 0);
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
                command.Parameters.AddWithValue("@decTotalWeight", document.NetItemWeight);
                command.Parameters.AddWithValue("@decTotalVolWeight", document.NetVolumetricWeight);
                command.ExecuteNonQuery();

                SaveAPOptionalFields(ref document, ref connection, ref transaction);

                foreach (AR.DocumentLine line in document.Lines)
                {
                    SqlCommand commandLine = new SqlCommand("insert into tblOrderDocPDT (strOrdPDocID, intLineNo, strPartNumber, strLocation, strPartDesc, decBuyQty, decBuyQtyRemain, strBuyUnit, decStockQty, decStockQtyRemain, strStockUnit, intType, decPriceEaExc, decLineTotExc, decLineTaxAmt, strTaxCode, decEaIncTax, decTotIncTax, strCurrency, bitIsForeign, decPriceEaExcF, decLineTotExcF, decLineTaxAmtF, decEaIncTaxF, decTotIncTaxF, " +
                                                            "strInvField1, strInvField2, strInvField3, strInvField4, strInvField5, strInvField6, strLineField1, strLineField2, strLineField3, strLineField4, strLineField5, strLineField6, strLineField7, strLineField8, strLineField9, strLineField10, strLineField11, strLineField12, decLineDiscPerc, decLineDiscAmt, decLineDiscAmtF, bitDiscountTax, decItemWeight, decVolumetricWeight, strPartExtendedDesc) values " +
                                                            "(@strOrdPDocID, @intLineNo, @strPartNumber, @strLocation, @strPartDesc, @decBuyQty, @decBuyQty, @strBuyUnit, @decStockQty, @decStockQty, @strStockUnit, @intType, @decPriceEaExc, @decLineTotExc, @decLineTaxAmt, @strTaxCode, @decEaIncTax, @decTotIncTax, @strCurrency, @bitIsForeign, @decPriceEaExcF, @decLineTotExcF, @decLineTaxAmtF, @decEaIncTaxF, @decTotIncTaxF, " +
                                                            "@strInvField1, @strInvField2, @strInvField3, @strInvField4, @strInvField5, @strInvField6, @strLineField1, @strLineField2, @strLineField3, @strLineField4, @strLineField5, @strLineField6, @strLineField7, @strLineField8, @strLineField9, @strLineField10, @strLineField11, @strLineField12, @decLineDiscPerc, @decLineDiscAmt, @decLineDiscAmtF, @bitDiscountTax, @decItemWeight, @decVolumetricWeight, @strPartExtendedDesc)", connection, transaction);

                    commandLine.Parameters.AddWithValue("@strOrdPDocID", document.DocumentNumber);
                    commandLine.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                    commandLine.Parameters.AddWithValue("@strPartNumber", line.Part.Number);
                    commandLine.Parameters.AddWithValue("@strLocation", line.Location);
                    commandLine.Parameters.AddWithValue("@strPartDesc", line.Part.Description);
                    // The remaining quantities start at the full quantities; receipts and invoices
                    // against the order bring them down.
                    commandLine.Parameters.AddWithValue("@decBuyQty", line.Quantity);
                    commandLine.Parameters.AddWithValue("@strBuyUnit", line.UnitOfMeasure);
                    commandLine.Parameters.AddWithValue("@decStockQty", line.StockQuantity);
                    commandLine.Parameters.AddWithValue("@strStockUnit", line.StockUnitOfMeasure);
                    commandLine.Parameters.AddWithValue("@intType", (int)line.Type);
                    commandLine.Parameters.AddWithValue("@decPriceEaExc", line.UnitPriceExcl);
                    commandLine.Parameters.AddWithValue("@decLineTotExc", line.LineTotalExcl);
                    commandLine.Parameters.AddWithValue("@decLineTaxAmt", line.LineTaxAmt);
                    commandLine.Parameters.AddWithValue("@strTaxCode", line.TaxCode.Length == 0 ? document.Vendor.TaxCode : line.TaxCode);
                    commandLine.Parameters.AddWithValue("@decEaIncTax", line.UnitPriceIncl);
                    commandLine.Parameters.AddWithValue("@decTotIncTax", line.LineTotalIncl);
                    commandLine.Parameters.AddWithValue("@strCurrency", line.CurrencyCode);
                    commandLine.Parameters.AddWithValue("@bitIsForeign", line.IsForeign);
                    commandLine.Parameters.AddWithValue("@decPriceEaExcF", line.UnitPriceExclF);
                    commandLine.Parameters.AddWithValue("@decLineTotExcF", line.LineTotalExclF);
                    commandLine.Parameters.AddWithValue("@decLineTaxAmtF", line.LineTaxAmtF);
                    commandLine.Parameters.AddWithValue("@decEaIncTaxF", line.UnitPriceInclF);
                    commandLine.Parameters.AddWithValue("@decTotIncTaxF", line.LineTotalInclF);
                    commandLine.Parameters.AddWithValue("@strInvField1", line.InvField01);
                    commandLine.Parameters.AddWithValue("@strInvField2", line.InvField02);
                    commandLine.Parameters.AddWithValue("@strInvField3", line.InvField03);
                    commandLine.Parameters.AddWithValue("@strInvField4", line.InvField04);
                    commandLine.Parameters.AddWithValue("@strInvField5", line.InvField05);
                    commandLine.Parameters.AddWithValue("@strInvField6", line.InvField06);
                    commandLine.Parameters.AddWithValue("@strLineField1", line.LineField01);
                    commandLine.Parameters.AddWithValue("@strLineField2", line.LineField02);
                    commandLine.Parameters.AddWithValue("@strLineField3", line.LineField03);
                    commandLine.Parameters.AddWithValue("@strLineField4", line.LineField04);
                    commandLine.Parameters.AddWithValue("@strLineField5", line.LineField05);
                    commandLine.Parameters.AddWithValue("@strLineField6", line.LineField06);
                    commandLine.Parameters.AddWithValue("@strLineField7", line.LineField07);
                    commandLine.Parameters.AddWithValue("@strLineField8", line.LineField08);
                    commandLine.Parameters.AddWithValue("@strLineField9", line.LineField09);
                    commandLine.Parameters.AddWithValue("@strLineField10", line.LineField10);
                    commandLine.Parameters.AddWithValue("@strLineField11", line.LineField11);
                    commandLine.Parameters.AddWithValue("@strLineField12", line.LineField12);
                    commandLine.Parameters.AddWithValue("@decLineDiscPerc", line.LineDiscountPerc);
                    commandLine.Parameters.AddWithValue("@decLineDiscAmt", line.LineDiscountAmt);
                    commandLine.Parameters.AddWithValue("@decLineDiscAmtF", line.LineDiscountAmtF);
                    commandLine.Parameters.AddWithValue("@bitDiscountTax", line.IsVATDiscount);
                    commandLine.Parameters.AddWithValue("@decItemWeight", line.ItemWeight);
                    commandLine.Parameters.AddWithValue("@decVolumetricWeight", line.VolumetricWeight);
                    commandLine.Parameters.AddWithValue("@strPartExtendedDesc", line.PartExtendedDesc);
                    commandLine.ExecuteNonQuery();
                }
                #endregion

                #region Process Convert
                // The quote an order is made from is closed, as an invoice closes the quote it
                // converts.
                if (document.ConvertingDocNumber.Length > 0)
                {
                    SqlCommand commandClear = new SqlCommand("update tblOrderDocP set strUserName = @strUserName, dteSystemDate = @dteSystemDate, bitCleared = 1 where strOrdPDocID = @strOrdPDocID and intDocType = @intDocType", connection, transaction);
                    commandClear.Parameters.AddWithValue("@strUserName", document.UserName);
                    commandClear.Parameters.AddWithValue("@dteSystemDate", DateTime.Today);
                    commandClear.Parameters.AddWithValue("@strOrdPDocID", document.ConvertingDocNumber);
                    commandClear.Parameters.AddWithValue("@intDocType", (int)mEnums.PL_PurchaseDocType.Quote);
                    commandClear.ExecuteNonQuery();
                }
                #endregion

                #region Update On Order
                // Only orders count as stock on order and as the supplier's open orders.
                if (isOrder)
                {
                    clInvOnOrder clOnOrder = new clInvOnOrder();
                    clOnOrder.SyncOnorder(ref connection, ref transaction, false, document.DocumentNumber, null, false, Common.DatabaseVersion);

                    SqlCommand commandOpen = new SqlCommand("UPDATE tblVendors SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @VendNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @VendNumber1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strVendName = @VendNumber2", connection, transaction);
                    commandOpen.Parameters.AddWithValue("@VendNumber1", document.Vendor.Number);
                    commandOpen.Parameters.AddWithValue("@VendNumber2", document.Vendor.Number);
                    commandOpen.ExecuteNonQuery();
                }
                #endregion

                #region Update Last IDs
                long lastIDDoc = 0;
                string lastDocNumber = Common.LastIDs.GenerateDocumentNumber(document.DocumentType, out lastIDDoc);
                if (lastDocNumber == document.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDDoc, ref connection, ref transaction, document.DocumentType);
                }
                #endregion

                transaction.Commit();
                complete = true;
                msg = string.Empty;
            }
            catch (Exception E)
            {
                if (transaction != null)
                {
                    try { transaction.Rollback(); } catch { }
                }

                CreateAPILog("Exception: " + E.Message);
                complete = false;
                msg = E.Message;
                document.ErrorMessage = msg;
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

            errorMessage = msg;
            return complete;
        }

        /// <summary>
        /// Posts one supplier payment: the ledger journal (payables and prepayments debited, the
        /// bank and the purchase discounts credited), a payment row in the supplier subledger with
        /// the prepayment left open on it, the payment and discount rows against each paid
        /// invoice, and the supplier balance. Returns true once the transaction commits.
        /// </summary>
        private bool ProcessPayment(AP.Payment payment, out string errorMessage)
        {
            bool complete = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                Common.GetLastIDs(connection);

                // The mapper gives every payment of a batch the same next number, so each one takes
                // the next number again here, after the payments before it were saved.
                long lastID = 0;
                payment.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.PY, out lastID);

                transaction = connection.BeginTransaction();

                if (!payment.Vendor.Exists)
                {
                    AP.Vendor v = null;
                    if (AP.Vendors.Save(Action.Insert, payment.Vendor, ref connection, ref transaction, out v))
                    {
                        payment.Vendor = v;
                    }
                }

                #region Create General Ledger Entries
                clGLEntry clGL = new clGLEntry(ref transaction, payment.DocumentDate, payment.CurrencyCode, payment.ExchangeRate, false, connection, (Int32)Common.Edition, Common.Release == Release.Update_2);
                clGL.CallingModule = clGLEntry.JournalModule.AccountsPayable;
                clGL.BankReconTransType = clGLEntry.BankReconTransTransactionTypes.Payments;
                clGL.BankReconType = clGLEntry.BankReconTransModuleTypes.AccountsPayable;
                clGL.CustVendGenInvID = payment.Vendor.Number;
                clGL.EntryType = clGLEntry.JournalEntryType.aecjet_Payments;
                clGL.PayType = clGLEntry.JournalEntryPayType.InvoicePayment;
                clGL.Comment = string.Format("{0} - {1}, {2}", payment.Vendor.Number, payment.Vendor.Name, payment.Comment);
                clGL.Source = payment.DocumentNumber;
                clGL.DBVersion = Common.DatabaseVersion;

                // The tender's account is the bank paid from; a tender without one pays from the
                // default bank.
                string bankAccount = payment.TenderType.AccountNumber;
                if (string.IsNullOrWhiteSpace(bankAccount))
                {
                    bankAccount = clGL.LinkedAccounts.DefaultBank;
                }

                // Invoices are cleared at the amount paid plus the discount taken.
                clGL.AddEntry(clGL.LinkedAccounts.AP, payment.Amount + payment.Discounts, false, payment.DocumentNumber, payment.Department, payment.AmountF + payment.DiscountsF);
                clGL.AddEntry(clGL.LinkedAccounts.Prepayments, payment.Prepayment, false, payment.DocumentNumber, payment.Department, payment.PrepaymentF);
                clGL.AddEntry(bankAccount, payment.Total, true, payment.DocumentNumber, payment.Department, payment.TotalF, string.Empty, payment.TenderType.IsForeignAccount);
                clGL.AddEntry(clGL.LinkedAccounts.PurchaseDiscount, payment.Discounts, true, payment.DocumentNumber, payment.Department, payment.DiscountsF);

                clGL.uCommit(payment.UserName, false);
                #endregion

                #region Process Subledger
                // The payment is a subledger row of its own; its prepayment stays open on it as a
                // credit until it is applied.
                long payTrID = Convert.ToInt64(new SqlCommand("select isnull(max(lngVendTrID), 0) + 1 from tblVendTrans", connection, transaction).ExecuteScalar());

                SqlCommand commandsl = new SqlCommand("insert into tblVendTrans (lngVendTrID, strVendName, dteSystemDate, dteJournalDate, strUserName, strInvPDocID, strInvDepNumber, strPoNumber, intTransType, decInvAmount, decInvAmountF, strCurrency, bitIsForeign, decExchange, bitDocReRated, dteReRated, decReRateCumltveValue, bitSettled, decDiscAvail, decDiscAvailF, dteDiscExpires, dteDueDate) " +
                                                      "values (@lngVendTrID, @strVendName, @dteSystemDate, @dteJournalDate, @strUserName, @strInvPDocID, @strInvDepNumber, @strPoNumber, @intTransType, @decInvAmount, @decInvAmountF, @strCurrency, @bitIsForeign, @decExchange, 0, NULL, 0, @bitSettled, 0, 0, @dteJournalDate, @dteJournalDate)", connection, transaction);
                commandsl.Parameters.AddWithValue("@lngVendTrID", payTrID);
                commandsl.Parameters.AddWithValue("@strVendName", payment.Vendor.Number);
                commandsl.Parameters.AddWithValue("@dteSystemDate", payment.SystemDate);
                commandsl.Parameters.AddWithValue("@dteJournalDate", payment.DocumentDate);
                commandsl.Parameters.AddWithValue("@strUserName", payment.UserName);
                commandsl.Parameters.AddWithValue("@strInvPDocID", payment.DocumentNumber);
                commandsl.Parameters.AddWithValue("@strInvDepNumber", payment.Comment);
                commandsl.Parameters.AddWithValue("@strPoNumber", string.Empty);
                commandsl.Parameters.AddWithValue("@intTransType", (int)mEnums.PL_VendTransType.Payment);
                commandsl.Parameters.AddWithValue("@decInvAmount", payment.Total * -1);
                commandsl.Parameters.AddWithValue("@decInvAmountF", payment.TotalF * -1);
                commandsl.Parameters.AddWithValue("@strCurrency", payment.CurrencyCode);
                commandsl.Parameters.AddWithValue("@bitIsForeign", payment.IsForeign);
                commandsl.Parameters.AddWithValue("@decExchange", payment.ExchangeRate);
                commandsl.Parameters.AddWithValue("@bitSettled", payment.Prepayment == 0);
                commandsl.ExecuteNonQuery();

                if (payment.Prepayment != 0)
                {
                    AddVendTransDT(payment.DocumentDate, payTrID, payTrID, payment.Prepayment * -1, payment.PrepaymentF * -1, mEnums.PL_VendTransDTType.Prepayment, 0, 0, payment.IsForeign);
                }

                foreach (AP.PaymentLine line in payment.Lines)
                {
                    AddVendTransDT(payment.DocumentDate, line.TransactionID, payTrID, line.Amount * -1, line.AmountF * -1, mEnums.PL_VendTransDTType.Payment, line.AmountOwingAtTime, line.AmountOwingAtTimeF, payment.IsForeign);
                    if (line.DiscountTaken != 0)
                    {
                        AddVendTransDT(payment.DocumentDate, line.TransactionID, payTrID, line.DiscountTaken * -1, line.DiscountTakenF * -1, mEnums.PL_VendTransDTType.Discount, line.AmountOwingAtTime - line.Amount, line.AmountOwingAtTimeF - line.AmountF, payment.IsForeign);
                    }

                    // A document paid down to nothing, in the currency it is kept in, is settled.
                    decimal owing = payment.IsForeign ? line.AmountOwingAtTimeF - line.AmountF - line.DiscountTakenF : line.AmountOwingAtTime - line.Amount - line.DiscountTaken;
                    if (owing == 0)
                    {
                        SqlCommand commandSettle = new SqlCommand("update tblVendTrans set bitSettled = 1 where lngVendTrID = @lngVendTrID", connection, transaction);
                        commandSettle.Parameters.AddWithValue("@lngVendTrID", line.TransactionID);
                        commandSettle.ExecuteNonQuery();
                    }
                }
                #endregion

                #region Update Vendor
                SqlCommand commandup = new SqlCommand("update tblVendors set decBalDue = (select isnull(sum(tblVendTransDT.decAmount), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decBalDueF = (select isnull(sum(tblVendTransDT.decAmountF), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0) where strVendName = @Vendor", connection, transaction);
                commandup.Parameters.AddWithValue("@Vendor", payment.Vendor.Number);
                commandup.ExecuteNonQuery();
                #endregion

                #region Update Last IDs
                long lastIDPay = 0;
                string lastDocNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.PY, out lastIDPay);
                if (lastDocNumber == payment.DocumentNumber)
                {
                    Common.LastIDs.Save(lastIDPay, ref connection, ref transaction, DocumentTypes.PY);
                }
                #endregion

                transaction.Commit();
                complete = true;
                msg = string.Empty;
            }
            catch (Exception E)
            {
                if (transaction != null)
                {
                    try { transaction.Rollback(); } catch { }
                }

                CreateAPILog("Exception: " + E.Message);
                complete = false;
                msg = E.Message;
                payment.ErrorMessage = msg;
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

            errorMessage = msg;
            return complete;
        }

        /// <summary>
        /// Adds one movement to a supplier subledger row, in the current transaction.
        /// </summary>
        private void AddVendTransDT(DateTime journalDate, long vendTrID, long vendPayID, decimal amount, decimal amountF, mEnums.PL_VendTransDTType transType, decimal owing, decimal owingF, bool isForeign)
        {
            SqlCommand command = new SqlCommand("insert into tblVendTransDT (dteJournalDate, lngVendTrID, lngVendPayID, decAmount, intTransType, decAmtOwingAtTime, bitReversed, decAmountF, decAmtOwingAtTimeF, bitIsForeign) values (@dteJournalDate, @lngVendTrID, @lngVendPayID, @decAmount, @intTransType, @decAmtOwingAtTime, 0, @decAmountF, @decAmtOwingAtTimeF, @bitIsForeign)", connection, transaction);
            command.Parameters.AddWithValue("@dteJournalDate", journalDate);
            command.Parameters.AddWithValue("@lngVendTrID", vendTrID);
            command.Parameters.AddWithValue("@lngVendPayID", vendPayID);
            command.Parameters.AddWithValue("@decAmount", amount);
            command.Parameters.AddWithValue("@intTransType", (int)transType);
            command.Parameters.AddWithValue("@decAmtOwingAtTime", owing);
            command.Parameters.AddWithValue("@decAmountF", amountF);
            command.Parameters.AddWithValue("@decAmtOwingAtTimeF", owingF);
            command.Parameters.AddWithValue("@bitIsForeign", isForeign);
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Writes the buyer of a purchase document. The column exists from database version 1319,
        /// and the inserts leave it empty.
        /// </summary>
        private void SaveAPOptionalFields(ref AP.Document document, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            if (Common.DatabaseVersion < 1319 || string.IsNullOrEmpty(document.BuyerName))
            {
                return;
            }

            string sql = string.Empty;
            switch (document.DocumentType)
            {
                case DocumentTypes.PQ:
                case DocumentTypes.PO:
                    sql = "update tblOrderDocP set strBuyerName = @strBuyerName where strOrdPDocID = @strDocID";
                    break;
                case DocumentTypes.PI:
                case DocumentTypes.DN:
                    sql = "update tblInvoiceDocP set strBuyerName = @strBuyerName where strInvPDocID = @strDocID";
                    break;
                default:
                    return;
            }

            SqlCommand command = new SqlCommand(sql, connection, transaction);
            command.Parameters.AddWithValue("@strBuyerName", document.BuyerName);
            command.Parameters.AddWithValue("@strDocID", document.DocumentNumber);
            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Adds the document discount as a line of its own after the other lines, at the discount
        /// amount (negative) and without tax, as the sales discount line. It is marked as a tax
        /// discount line, which the readers leave out.
        /// </summary>
        private AR.DocumentLine AddDiscountLineAP(ref AP.Document document)
        {
            AR.DocumentLine discountLine = new AR.DocumentLine();
            AR.DocumentLine lastLine = document.Lines.Count > 0 ? document.Lines[document.Lines.Count - 1] : null;

            discountLine.LineNumber = (lastLine == null ? 0 : document.Lines.Max(l => l.LineNumber)) + 1;
            discountLine.Type = ItemTypes.JOURNAL;
            discountLine.Part = lastLine == null ? new InventoryItem(string.Empty) : lastLine.Part;
            discountLine.Location = lastLine == null ? string.Empty : lastLine.Location;
            discountLine.UnitOfMeasure = lastLine == null ? string.Empty : lastLine.UnitOfMeasure;
            discountLine.StockUnitOfMeasure = discountLine.UnitOfMeasure;
            discountLine.CurrencyCode = document.CurrencyCode;
            discountLine.IsForeign = document.IsForeign;
            discountLine.TaxCode = document.Vendor.TaxCode;
            discountLine.IsVATDiscount = true;
            discountLine.IsDiscountLine = true;
            discountLine.Quantity = 0;
            discountLine.StockQuantity = 0;

            discountLine.UnitPriceExcl = Math.Round(document.DiscountAmt, 2);
            discountLine.LineTotalExcl = discountLine.UnitPriceExcl;
            discountLine.UnitPriceIncl = discountLine.UnitPriceExcl;
            discountLine.LineTotalIncl = discountLine.UnitPriceExcl;
            if (document.IsForeign)
            {
                discountLine.UnitPriceExclF = Math.Round(document.DiscountAmtF, 2);
                discountLine.LineTotalExclF = discountLine.UnitPriceExclF;
                discountLine.UnitPriceInclF = discountLine.UnitPriceExclF;
                discountLine.LineTotalInclF = discountLine.UnitPriceExclF;
            }

            document.Lines.Add(discountLine);
            return discountLine;
        }

        #endregion

        #region GET Functions

        /// <summary>
        /// Reads the purchase quotes (PQ) or orders (PO) dated within the range, with their lines.
        /// </summary>
        internal List<NorreLio.Integration.AP.Document> GetPurchaseQuotesOrOrders(SqlConnection sqlConnection, DocumentTypes documentType, DateTime from, DateTime to)
        {
            SqlCommand theCommand = new SqlCommand("select * from tblOrderDocP where intDocType = @intDocType and dteJournalDate between @DateStart and @DateEnd order by strOrdPDocID");
            theCommand.Parameters.AddWithValue("@intDocType", (int)(documentType == DocumentTypes.PQ ? mEnums.PL_PurchaseDocType.Quote : mEnums.PL_PurchaseDocType.Order));
            theCommand.Parameters.AddWithValue("@DateStart", from.Date);
            theCommand.Parameters.AddWithValue("@DateEnd", to.Date.AddDays(1).AddSeconds(-1));
            return ReadPurchaseQuotesOrOrders(sqlConnection, theCommand);
        }

        /// <summary>
        /// Reads the listed purchase quotes or orders by number. Unknown numbers are left out.
        /// </summary>
        internal List<NorreLio.Integration.AP.Document> GetPurchaseQuotesOrOrders(SqlConnection sqlConnection, List<NorreLio.Integration.AP.Document> documents)
        {
            List<NorreLio.Integration.AP.Document> list = new List<NorreLio.Integration.AP.Document>();
            foreach (NorreLio.Integration.AP.Document document in documents)
            {
                SqlCommand theCommand = new SqlCommand("select * from tblOrderDocP where strOrdPDocID = @strOrdPDocID");
                theCommand.Parameters.AddWithValue("@strOrdPDocID", document.DocumentNumber);
                list.AddRange(ReadPurchaseQuotesOrOrders(sqlConnection, theCommand));
            }
            return list;
        }

        private List<NorreLio.Integration.AP.Document> ReadPurchaseQuotesOrOrders(SqlConnection sqlConnection, SqlCommand theCommand)
        {
            connection = sqlConnection;
            List<NorreLio.Integration.AP.Document> list = new List<NorreLio.Integration.AP.Document>();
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
                        NorreLio.Integration.AP.Document d = new NorreLio.Integration.AP.Document();

                        d.DocumentNumber = Convert.ToString(reader["strOrdPDocID"]);
                        d.DocumentType = Convert.ToInt32(reader["intDocType"]) == (int)mEnums.PL_PurchaseDocType.Order ? DocumentTypes.PO : DocumentTypes.PQ;
                        d.SystemDate = Convert.ToDateTime(reader["dteSystemDate"]);
                        d.DocumentDate = Convert.ToDateTime(reader["dteJournalDate"]);
                        d.RequiredDate = Convert.ToDateTime(reader["dteRequired"]);
                        d.UserName = Convert.ToString(reader["strUserName"]);
                        d.Vendor = new NorreLio.Integration.AP.Vendor(Convert.ToString(reader["strVendName"]));
                        d.BoughtFrom = Convert.ToString(reader["strBoughtFrom"]);
                        d.ShipTo = Convert.ToString(reader["strShipTo"]);
                        d.Reference = Convert.ToString(reader["strReference"]);
                        d.AdditionalInfo = Convert.ToString(reader["strAddInfo"]);
                        d.SubTotal = Convert.ToDecimal(reader["decSubTotal"]);
                        d.VAT = Convert.ToDecimal(reader["decVAT"]);
                        d.Total = Convert.ToDecimal(reader["decTotal"]);
                        d.Notes = Convert.ToString(reader["strNotes"]);
                        d.IsPrinted = Convert.ToBoolean(reader["bitPrinted"]);
                        d.IsEmailed = Convert.ToBoolean(reader["bitEmailed"]);
                        d.IsCleared = Convert.ToBoolean(reader["bitCleared"]);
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
                        d.FormattedSubtotal = Convert.ToString(reader["strSubFormated"]);
                        d.FormattedVAT = Convert.ToString(reader["strVATFormatted"]);
                        d.FormattedTotal = Convert.ToString(reader["strTotFormatted"]);
                        d.DiscountPerc = Convert.ToDecimal(reader["decDiscPerc"]);
                        d.FormattedDiscountAmt = Convert.ToString(reader["strDiscFormatted"]);
                        d.ConvertingDocNumber = Convert.ToString(reader["strOrdFQDocID"]);
                        d.Status = Convert.ToString(reader["strStatusTypeCode"]);
                        d.IsBookmark = Convert.ToBoolean(reader["bitBookmark"]);
                        d.TenderType = new TenderType();

                        list.Add(d);
                    }
                    reader.Close();
                }

                foreach (NorreLio.Integration.AP.Document d in list)
                {
                    d.Vendor = NorreLio.Integration.AP.Vendors.GetDetails(d.Vendor.Number, ref connection, ref transaction);
                    d.Term = NorreLio.Integration.Terms.GetDetails(NorreLio.Integration.Module.AP, d.Term.Name, ref connection, ref transaction);

                    SqlCommand theCommandLines = new SqlCommand("select * from tblOrderDocPDT where bitDiscountTax = 0 and strOrdPDocID = @strOrdPDocID order by intLineNo", connection);
                    theCommandLines.Parameters.AddWithValue("@strOrdPDocID", d.DocumentNumber);

                    using (SqlDataReader reader = theCommandLines.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            NorreLio.Integration.AR.DocumentLine dl = new NorreLio.Integration.AR.DocumentLine();

                            dl.LineNumber = Convert.ToInt32(reader["intLineNo"]);
                            dl.Part = new NorreLio.Integration.InventoryItem(Convert.ToString(reader["strPartNumber"]));
                            dl.Location = Convert.ToString(reader["strLocation"]);
                            dl.Part.Description = Convert.ToString(reader["strPartDesc"]);
                            dl.Quantity = Convert.ToDecimal(reader["decBuyQty"]);
                            dl.QuantityRemain = Convert.ToDecimal(reader["decBuyQtyRemain"]);
                            dl.UnitOfMeasure = Convert.ToString(reader["strBuyUnit"]);
                            dl.StockQuantity = Convert.ToDecimal(reader["decStockQty"]);
                            dl.StockQuantityRemaining = Convert.ToDecimal(reader["decStockQtyRemain"]);
                            dl.StockUnitOfMeasure = Convert.ToString(reader["strStockUnit"]);
                            dl.Type = (NorreLio.Integration.ItemTypes)Convert.ToInt32(reader["intType"]);
                            dl.UnitPriceExcl = Convert.ToDecimal(reader["decPriceEaExc"]);
                            dl.LineTotalExcl = Convert.ToDecimal(reader["decLineTotExc"]);
                            dl.LineTaxAmt = Convert.ToDecimal(reader["decLineTaxAmt"]);
                            dl.TaxCode = Convert.ToString(reader["strTaxCode"]);
                            dl.UnitPriceIncl = Convert.ToDecimal(reader["decEaIncTax"]);
                            dl.LineTotalIncl = Convert.ToDecimal(reader["decTotIncTax"]);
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
                            dl.IsVATDiscount = Convert.ToBoolean(reader["bitDiscountTax"]);

                            d.Lines.Add(dl);
                        }
                        reader.Close();
                    }

                    foreach (NorreLio.Integration.AR.DocumentLine dl in d.Lines)
                    {
                        NorreLio.Integration.InventoryItem item = NorreLio.Integration.InventoryItems.GetDetails(dl.Part.Number, ref connection, ref transaction);
                        item.Description = dl.Part.Description;
                        dl.Part = item;
                    }
                }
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

            return list;
        }

        /// <summary>
        /// Reads the listed purchase invoices by number, through the date-range reader on each
        /// invoice's own date. Unknown numbers are left out.
        /// </summary>
        internal List<NorreLio.Integration.AP.Document> GetPurchaseInvoicesOrDebitNotes(SqlConnection sqlConnection, List<NorreLio.Integration.AP.Document> documents)
        {
            List<NorreLio.Integration.AP.Document> list = new List<NorreLio.Integration.AP.Document>();
            foreach (NorreLio.Integration.AP.Document document in documents)
            {
                object journalDate = null;
                try
                {
                    if (sqlConnection.State != ConnectionState.Open)
                    {
                        sqlConnection.Open();
                    }
                    SqlCommand theCommand = new SqlCommand("select dteJournalDate from tblInvoiceDocP where strInvPDocID = @strInvPDocID", sqlConnection);
                    theCommand.Parameters.AddWithValue("@strInvPDocID", document.DocumentNumber);
                    journalDate = theCommand.ExecuteScalar();
                }
                finally
                {
                    if (sqlConnection.State != ConnectionState.Closed)
                    {
                        sqlConnection.Close();
                    }
                }

                if (journalDate == null || journalDate is DBNull)
                {
                    continue;
                }

                DateTime date = Convert.ToDateTime(journalDate);
                list.AddRange(GetPurchaseInvoicesOrDebitNotes(sqlConnection, document.DocumentType, date, date).Where(d => d.DocumentNumber == document.DocumentNumber));
            }
            return list;
        }

        #endregion
    }
}
