using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;
using NorreLio.Integration.Inv;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region GET Functions

        internal List<NorreLio.Integration.AP.Document> GetPurchaseInvoicesOrDebitNotes(SqlConnection sqlConnection, DocumentTypes documentType, DateTime from, DateTime to)
        {
            connection = sqlConnection;
            List<NorreLio.Integration.AP.Document> list = new List<NorreLio.Integration.AP.Document>();
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                SqlCommand theCommand = new SqlCommand("select tblInvoiceDocP.* from tblInvoiceDocP inner join tblInvoiceDocPDT on tblInvoiceDocP.strInvPDocID = tblInvoiceDocPDT.strInvPDocID and tblInvoiceDocPDT.intLineNo = 1 where tblInvoiceDocPDT.decBuyQty >= 0 and dteJournalDate between @DateStart and @DateEnd", connection);
                theCommand.Parameters.AddWithValue("@DateStart", from.ToString("yyyy/MM/dd 00:00:00"));
                theCommand.Parameters.AddWithValue("@DateEnd", to.ToString("yyyy/MM/dd 23:59:59"));

                using (SqlDataReader reader = theCommand.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        NorreLio.Integration.AP.Document d = new NorreLio.Integration.AP.Document();

                        d.DocumentNumber = Convert.ToString(reader[0]);
                        d.DocumentType = documentType;
                        d.SystemDate = Convert.ToDateTime(reader[3]);
                        d.DocumentDate = Convert.ToDateTime(reader[4]);
                        d.RequiredDate = Convert.ToDateTime(reader[5]);
                        d.UserName = Convert.ToString(reader[6]);
                        d.Vendor = new NorreLio.Integration.AP.Vendor(Convert.ToString(reader[7]));
                        d.ShipTo = Convert.ToString(reader[8]);
                        d.VendInvNumber = Convert.ToString(reader[9]);
                        d.Reference = Convert.ToString(reader[56]);
                        d.SubTotal = Convert.ToDecimal(reader[10]);
                        d.VAT = Convert.ToDecimal(reader[11]);
                        d.Total = Convert.ToDecimal(reader[12]);
                        d.IsFromOrder = Convert.ToBoolean(reader[13]);
                        d.ConvertingDocNumber = Convert.ToString(reader[14]);
                        d.IsHistoryTrans = Convert.ToBoolean(reader[16]);
                        d.Notes = Convert.ToString(reader[17]);
                        d.IsPrinted = Convert.ToBoolean(reader[18]);
                        d.IsEmailed = Convert.ToBoolean(reader[19]);
                        d.TenderType = new TenderType();
                        d.TenderType.Index = Convert.ToInt32(reader[20]);
                        if (!reader.IsDBNull(21))
                        {
                            d.TenderType.AccountNumber = Convert.ToString(reader[21]);
                        }
                        d.AdditionalInfo = Convert.ToString(reader[55]);
                        d.CurrencyCode = Convert.ToString(reader[22]);
                        d.IsForeign = Convert.ToBoolean(reader[23]);
                        d.SubTotalF = Convert.ToDecimal(reader[24]);
                        d.VATF = Convert.ToDecimal(reader[25]);
                        d.TotalF = Convert.ToDecimal(reader[26]);
                        d.ExchangeRate = Convert.ToDecimal(reader[27]);
                        d.Term = new Term(Convert.ToString(reader[28]));
                        if (!reader.IsDBNull(29))
                        {
                            d.Department = Convert.ToInt32(reader[29]);
                        }
                        d.Field01 = Convert.ToString(reader[30]);
                        d.Field02 = Convert.ToString(reader[31]);
                        d.Field03 = Convert.ToString(reader[32]);
                        d.Field04 = Convert.ToString(reader[33]);
                        d.Field05 = Convert.ToString(reader[34]);
                        d.Field06 = Convert.ToString(reader[35]);
                        d.Field07 = Convert.ToString(reader[36]);
                        d.Field08 = Convert.ToString(reader[37]);
                        d.Field09 = Convert.ToString(reader[38]);
                        d.Field10 = Convert.ToString(reader[39]);
                        d.Field11 = Convert.ToString(reader[40]);
                        d.Field12 = Convert.ToString(reader[41]);
                        d.FormattedSubtotal = Convert.ToString(reader[42]);
                        d.FormattedVAT = Convert.ToString(reader[43]);
                        d.FormattedTotal = Convert.ToString(reader[44]);
                        d.DiscountPerc = Convert.ToDecimal(reader[45]);
                        d.FormattedDiscountAmt = Convert.ToString(reader[48]);
                        if (!reader.IsDBNull(49))
                        {
                            d.ConvertingDocNumber = Convert.ToString(reader[49]);
                        }
                        if (!reader.IsDBNull(53))
                        {
                            d.Status = Convert.ToString(reader[53]);
                        }
                        d.IsBookmark = Convert.ToBoolean(reader[54]);
                        d.TenderType.Name = Convert.ToString(reader[57]);

                        list.Add(d);
                    }
                    reader.Close();
                }

                foreach (NorreLio.Integration.AP.Document d in list)
                {
                    NorreLio.Integration.AP.Vendor theVendor = NorreLio.Integration.AP.Vendors.GetDetails(d.Vendor.Number, ref connection, ref transaction);
                    d.Vendor = theVendor;
                    NorreLio.Integration.Term theTerm = NorreLio.Integration.Terms.GetDetails(NorreLio.Integration.Module.AR, d.Term.Name, ref connection, ref transaction);
                    d.Term = theTerm;
                    NorreLio.Integration.TenderType theTendertype = NorreLio.Integration.TenderTypes.GetDetails(d.TenderType.Name, ref connection, ref transaction);
                    theTendertype.Index = d.TenderType.Index;
                    if (!theTendertype.IsAccount)
                    {
                        theTendertype.AccountNumber = d.TenderType.AccountNumber;
                    }
                    d.TenderType = theTendertype;

                    SqlCommand theCommandLines = new SqlCommand("select * from tblInvoiceDocPDT where bitDiscountTax = 0 and strInvPDocID = @strInvDocID order by intLineNo", connection);
                    theCommandLines.Parameters.AddWithValue("@strInvDocID", d.DocumentNumber);

                    using (SqlDataReader reader = theCommandLines.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            NorreLio.Integration.AR.DocumentLine dl = new NorreLio.Integration.AR.DocumentLine();

                            dl.LineNumber = Convert.ToInt32(reader[1]);
                            dl.Part = new NorreLio.Integration.InventoryItem(Convert.ToString(reader[2]));
                            dl.Location = Convert.ToString(reader[3]);
                            dl.Part.Description = Convert.ToString(reader[4]);
                            dl.Quantity = Convert.ToDecimal(reader[5]);
                            dl.UnitOfMeasure = Convert.ToString(reader[6]);
                            dl.StockQuantity = Convert.ToDecimal(reader[7]);
                            dl.StockUnitOfMeasure = Convert.ToString(reader[8]);
                            dl.Type = (NorreLio.Integration.ItemTypes)(Convert.ToInt32(reader[9]));
                            dl.UnitPriceExcl = Convert.ToDecimal(reader[10]);
                            dl.LineTotalExcl = Convert.ToDecimal(reader[11]);
                            dl.LineTaxAmt = Convert.ToDecimal(reader[12]);
                            dl.UnitPriceIncl = Convert.ToDecimal(reader[14]);
                            dl.LineTotalIncl = Convert.ToDecimal(reader[15]);
                            dl.TaxCode = Convert.ToString(reader[13]);
                            dl.CurrencyCode = Convert.ToString(reader[17]);
                            dl.IsForeign = Convert.ToBoolean(reader[18]);
                            dl.UnitPriceExclF = Convert.ToDecimal(reader[19]);
                            dl.LineTotalExclF = Convert.ToDecimal(reader[20]);
                            dl.LineTaxAmtF = Convert.ToDecimal(reader[21]);
                            dl.UnitPriceInclF = Convert.ToDecimal(reader[22]);
                            dl.LineTotalInclF = Convert.ToDecimal(reader[23]);
                            dl.InvField01 = Convert.ToString(reader[24]);
                            dl.InvField02 = Convert.ToString(reader[25]);
                            dl.InvField03 = Convert.ToString(reader[26]);
                            dl.InvField04 = Convert.ToString(reader[27]);
                            dl.InvField05 = Convert.ToString(reader[28]);
                            dl.InvField06 = Convert.ToString(reader[29]);
                            dl.LineField01 = Convert.ToString(reader[30]);
                            dl.LineField02 = Convert.ToString(reader[31]);
                            dl.LineField03 = Convert.ToString(reader[32]);
                            dl.LineField04 = Convert.ToString(reader[33]);
                            dl.LineField05 = Convert.ToString(reader[34]);
                            dl.LineField06 = Convert.ToString(reader[35]);
                            dl.LineField07 = Convert.ToString(reader[36]);
                            dl.LineField08 = Convert.ToString(reader[37]);
                            dl.LineField09 = Convert.ToString(reader[38]);
                            dl.LineField10 = Convert.ToString(reader[39]);
                            dl.LineField11 = Convert.ToString(reader[40]);
                            dl.LineField12 = Convert.ToString(reader[41]);
                            dl.LineDiscountPerc = Convert.ToDecimal(reader[42]);
                            dl.IsVATDiscount = Convert.ToBoolean(reader[45]);

                            d.Lines.Add(dl);
                        }
                        reader.Close();
                    }

                    foreach (NorreLio.Integration.AR.DocumentLine dl in d.Lines)
                    {
                        NorreLio.Integration.InventoryItem item = NorreLio.Integration.InventoryItems.GetDetails(dl.Part.Number, ref connection, ref transaction);
                        item.Description = dl.Part.Description;
                        dl.Part = item;

                        SqlCommand theCommandSerialNumbers = new SqlCommand("SELECT * FROM tblInvoiceDocPDTSerial where intLineNo = @intLineNo and strInvPDocID = @strInvDocID order by lngID", connection);

                        if (NorreLio.Integration.Common.DatabaseVersion >= 1298)
                        {
                            theCommandSerialNumbers = new SqlCommand(Environment.NewLine
                            + "SELECT tblInvoiceDocPDTSerial.*,"
                            + "CASE WHEN tblInvoiceDocPDTSerial.intSerialLotType = 0 THEN ISNULL(CAST(tblInvSerialExt.intStatus AS CHAR(1)) + tblInvSerialExt.strDocID,'') ELSE '' END,"
                            + "CASE WHEN tblInvoiceDocPDTSerial.intSerialLotType = 0 THEN ISNULL(tblInvSerialExt.bitDimensionExist,0) ELSE 0 END,"
                            + "CASE WHEN tblInvoiceDocPDTSerial.intSerialLotType = 0 THEN ISNULL(tblInvSerialExt.strDimension,'') ELSE '' END,"
                            + "ISNULL((SELECT strBinCode FROM tblInvLocBin WHERE lngID = tblInvoiceDocPDTSerial.lngBinId),'') AS strBinCode "
                            + "FROM tblInvoiceDocPDT "
                            + "INNER JOIN tblInvoiceDocPDTSerial "
                            + "ON tblInvoiceDocPDT.strInvPDocID = tblInvoiceDocPDTSerial.strInvPDocID "
                            + "AND tblInvoiceDocPDT.intLineNo = tblInvoiceDocPDTSerial.intLineNo "
                            + "LEFT JOIN tblInvSerialExt ON tblInvoiceDocPDT.strPartNumber = tblInvSerialExt.strPartNumber "
                            + "AND tblInvoiceDocPDTSerial.strSerialNumber = tblInvSerialExt.strSerialNumber "
                           + "WHERE tblInvoiceDocPDT.strInvPDocID = @strInvDocID AND tblInvoiceDocPDT.intLineNo = @intLineNo "
                           + "ORDER BY lngBinID ", connection);
                        }
                        theCommandSerialNumbers.Parameters.AddWithValue("@strInvDocID", d.DocumentNumber);
                        theCommandSerialNumbers.Parameters.AddWithValue("@intLineNo", dl.LineNumber);

                        using (SqlDataReader reader = theCommandSerialNumbers.ExecuteReader())
                        {
                            NorreLio.Classes.clInvExtBin oBin = new NorreLio.Classes.clInvExtBin();
                            while (reader.Read())
                            {
                                long previousid = oBin.BinID;
                                if (NorreLio.Integration.Common.DatabaseVersion >= 1298)
                                {
                                    if (oBin.BinID != Convert.ToInt32(reader[9]))
                                    {
                                        oBin = new NorreLio.Classes.clInvExtBin();
                                        oBin.BinID = Convert.ToInt32(reader[9]);
                                        oBin.BinCode = Convert.ToString(reader[13]);
                                    }
                                }
                                NorreLio.Classes.clSerialNumber sn = new NorreLio.Classes.clSerialNumber();
                                sn.SerialNumber = Convert.ToString(reader[2]);
                                sn.Quantity = Convert.ToDecimal(reader[3]);
                                sn.Unit = Convert.ToString(reader[4]);
                                sn.ID = Convert.ToInt32(reader[5]);
                                sn.ExpiryDateExists = Convert.ToBoolean(reader[6]);
                                sn.ExpiryDate = reader.IsDBNull(7) ? "" : Convert.ToString(reader[7]);
                                sn.SerialLotType = Convert.ToInt32(reader[8]);
                                oBin.SerialNumbers.Add(sn);
                                if (NorreLio.Integration.Common.DatabaseVersion >= 1298)
                                {
                                    if (previousid != Convert.ToInt32(reader[9]))
                                    {
                                        dl.BinIds.Add(oBin);
                                    }
                                }
                            }
                            if (NorreLio.Integration.Common.DatabaseVersion < 1298)
                            {
                                dl.BinIds.Add(oBin);
                            }
                            reader.Close();
                        }
                    }
                }
            }
            catch (Exception)
            {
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

        public string ProcessSalesFHQuotes(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Freehand Quotes cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Freehand Quotes cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AR.Document> invalidDocs;
                List<NorreLio.Integration.AR.Document> docs = MapSalesDocuments(xmlString, DocumentTypes.SFHQ, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Document d in docs)
                {
                    success = ProcessSalesFHQuote(d, out errorMessage);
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
                foreach (NorreLio.Integration.AR.Document d in invalidDocs)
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

        public string ProcessSalesQuotes(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                if (connection == null)
                {
                    connection = NorreLio.Integration.Common.GetSqlConnection();
                }

                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Quotes cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Quotes cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AR.Document> invalidDocs;
                List<NorreLio.Integration.AR.Document> docs = MapSalesDocuments(xmlString, DocumentTypes.SQ, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Document d in docs)
                {
                    success = ProcessSalesQuoteOrOrder(d, out errorMessage);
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
                foreach (NorreLio.Integration.AR.Document d in invalidDocs)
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

        public string ProcessSalesOrders(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Orders cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Orders cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<NorreLio.Integration.AR.Document> invalidDocs;
                List<NorreLio.Integration.AR.Document> docs = MapSalesDocuments(xmlString, DocumentTypes.SO, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Document d in docs)
                {
                    success = ProcessSalesQuoteOrOrder(d, out errorMessage);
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
                foreach (NorreLio.Integration.AR.Document d in invalidDocs)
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

        public string ProcessSalesInvoices(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Invoices cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Sales Invoices cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                _taxCodes = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.eAR, ref connection);
                List<NorreLio.Integration.AR.Document> invalidDocs;
                List<NorreLio.Integration.AR.Document> docs = MapSalesDocuments(xmlString, DocumentTypes.SI, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Document d in docs)
                {
                    success = ProcessSalesInvoiceOrCreditNote(d, out errorMessage);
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
                foreach (NorreLio.Integration.AR.Document d in invalidDocs)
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

        public string ProcessCreditNotes(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Credit Notes cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Credit Notes cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);

                if (NorreLio.Integration.Common.CompanyOptions.CNApprovalsEnable)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("When Credit Request Approvals is Enabled, Credit Note Creations are not allowed.");
                }

                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                _taxCodes = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.eAR, ref connection);
                List<NorreLio.Integration.AR.Document> invalidDocs;
                List<NorreLio.Integration.AR.Document> docs = MapSalesDocuments(xmlString, DocumentTypes.CN, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><documents success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Document d in docs)
                {
                    success = ProcessSalesInvoiceOrCreditNote(d, out errorMessage);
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
                foreach (NorreLio.Integration.AR.Document d in invalidDocs)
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

        public string ProcessReceipts(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Receipts cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Receipts cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                _taxCodes = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.eAR, ref connection);
                List<NorreLio.Integration.AR.Receipt> invalidDocs;
                List<NorreLio.Integration.AR.Receipt> docs = MapReceipts(xmlString, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><receipts success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.AR.Receipt d in docs)
                {
                    success = ProcessReceipt(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<receipt>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</receipt>";
                }
                foreach (NorreLio.Integration.AR.Receipt d in invalidDocs)
                {
                    returnString += "<receipt>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</receipt>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</receipts>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessInventoryTransfers(string settingName, string xmlString)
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
                    throw new NorreLio.Classes.InvalidUserOperationException("Inventory Transfers cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Inventory Transfers cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);

                if ((NorreLio.Integration.Common.Edition == DatabaseEdition.ENT) || (NorreLio.Integration.Common.Edition == DatabaseEdition.PRE))
                {
                    _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                }

                List<NorreLio.Integration.Inv.Transfer> invalidDocs;
                List<NorreLio.Integration.Inv.Transfer> docs = MapInventoryTransfers(xmlString, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><inventoryTransfers success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (NorreLio.Integration.Inv.Transfer d in docs)
                {
                    success = ProcessInventoryTransfer(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<journalEntry>" +
                                            "<docNo>" + d.DocNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</journalEntry>";
                }
                foreach (NorreLio.Integration.Inv.Transfer d in invalidDocs)
                {
                    returnString += "<journalEntry>" +
                                            "<docNo>" + d.DocNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</journalEntry>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</inventoryTransfers>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        #endregion
    }
}
