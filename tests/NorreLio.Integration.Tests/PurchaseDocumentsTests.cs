using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Xml;
using NorreLio.Classes;
using Xunit;

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// The purchase jobs, run behind the licence gate as their public methods run them: map the
    /// XML, process each document, count the successes; then the rows they wrote are read back.
    /// </summary>
    public class PurchaseDocumentsTests
    {
        private static readonly string Today = DateTime.Today.ToString("yyyy-MM-dd");

        /// <summary>
        /// One purchase document of two lines: 2 x P1 at 50.00 and 1 x P2 at 20.00, tax 15%.
        /// </summary>
        private static string Document(string docNo, string extra = "", string qty1 = "2", string qty2 = "1", string vendor = "V100")
        {
            decimal q1 = decimal.Parse(qty1, System.Globalization.CultureInfo.InvariantCulture), q2 = decimal.Parse(qty2, System.Globalization.CultureInfo.InvariantCulture);
            decimal t1 = q1 * 50m, t2 = q2 * 20m, x1 = t1 * 0.15m, x2 = t2 * 0.15m;
            Func<decimal, string> s = d => d.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);
            return "<document><docno>" + docNo + "</docno><docdate>" + Today + "</docdate><vendnumber>" + vendor + "</vendnumber><term></term>" + extra +
                   "<boughtfrom>1 Main Road</boughtfrom><shipto>2 Depot Street</shipto><subtotal>" + s(t1 + t2) + "</subtotal><tax>" + s(x1 + x2) + "</tax><total>" + s(t1 + t2 + x1 + x2) + "</total><lines>" +
                   Line(1, "P1", qty1, "50.00", s(x1), s(t1)) + Line(2, "P2", qty2, "20.00", s(x2), s(t2)) + "</lines></document>";
        }

        private static string Line(int lineNo, string part, string qty, string price, string tax, string total)
        {
            return "<line><lineno>" + lineNo + "</lineno><type>ITEM</type><partnumber>" + part + "</partnumber><partdesc>Part " + part + "</partdesc><location>" + Location + "</location><qty>" + qty +
                   "</qty><unitofmeasure>EA</unitofmeasure><unitprice>" + price + "</unitprice><taxcode>" + TaxCode + "</taxcode><linetax>" + tax + "</linetax><linetotal>" + total + "</linetotal></line>";
        }

        private const string Location = "MAIN";
        private const string TaxCode = "01";

        /// <summary>
        /// What a purchase document job does after the gate, for the given type: the reply's
        /// success count and total, and each document's error.
        /// </summary>
        private static int Post(TestCompany company, DocumentTypes type, string xml, out int total, out List<string> errors)
        {
            Documents documents = company.Attach(new Documents());
            SqlConnection connection = company.Connection;
            Private.SetField(documents, "_currencyFormat", new clCurrencyFormat(connection));
            if (type == DocumentTypes.PI || type == DocumentTypes.DN)
            {
                Private.SetField(documents, "_taxCodes", new clTaxCodes(modTxFunctions.PL_TaxType.Input, ref connection));
            }

            object[] args = { Common.ReplaceUnwantedCharacters("<documents>" + xml + "</documents>"), type, null };
            string processor = type == DocumentTypes.GV ? "ProcessGRV" : (type == DocumentTypes.PI || type == DocumentTypes.DN) ? "ProcessPurchaseInvoiceOrDebitNote" : "ProcessPurchaseQuoteOrOrder";
            return DocumentJob.Run(documents, "MapPurchaseDocuments", args, processor, out total, out errors);
        }

        private static void PostAll(TestCompany company, DocumentTypes type, string xml, int count)
        {
            int total;
            List<string> errors;
            int success = Post(company, type, xml, out total, out errors);
            Assert.True(success == count && total == count, string.Join(" | ", errors));
        }

        /// <summary>
        /// The ledger credits to an account from the journals of the given sources.
        /// </summary>
        private static decimal Credits(TestCompany company, string source, int account)
        {
            return Decimal(company, "select sum(E.decCredits) from tblJournalEnt E inner join tblJournal J on E.lngJourID = J.lngJourID where J.strSource like @p0 and E.intGLNumber = @p1", source, account);
        }

        /// <summary>
        /// What a company sets up before buying: a 15% input tax code, the default for vendors, vendor V100, an item category, an
        /// account tender and a cheque tender paid from the bank, and the parts P1 and P2, with bin A1 of MAIN their default.
        /// </summary>
        private static TestCompany NewCompany()
        {
            TestCompany company = new TestCompany();
            company.Execute("insert into tblTaxDef (strTaxName, intPurchAcct, intSalesAcct) values ('VAT', 2300, 2300)");
            company.Execute("insert into tblTaxCodes (strTaxCode, intAllowedJournals, bitDefCBPayments, bitDefCBReceipts, bitDefVendors, strDescription, bitDefCustomers) values ('01', 0, 0, 0, 1, 'Standard', 1)");
            company.Execute("insert into tblTaxCodeExt (strTaxCode, strTaxName, intStatus, bitIncluded, decRate, bitRefundable) values ('01', 'VAT', 0, 0, 15, 1)");
            company.Execute("insert into tblTenderTypes (strName, strDesc, intGLNumber, bitInactive, bitAccount, intDisplayOrder, bitCashbook, strIPAddress, intPort) values ('Account', 'On account', NULL, 0, 1, 1, 0, '', 0)");
            company.Execute("insert into tblTenderTypes (strName, strDesc, intGLNumber, bitInactive, bitAccount, intDisplayOrder, bitCashbook, strIPAddress, intPort) values ('Cheque', 'Cheque', 1000, 0, 0, 2, 1, '', 0)");
            // Every column of the vendor row is filled (text empty, numbers 0, dates today), as the
            // vendor is read by position.
            DataTable vendor = company.Query("select * from tblVendors where 1 = 0");
            object[] values = vendor.Columns.Cast<DataColumn>().Select(c => c.ColumnName == "strVendName" ? "V100" : c.ColumnName == "strTaxCode" ? "01" : c.ColumnName == "strCurrency" ? "USD" : c.ColumnName == "strTenderType" ? "Account"
                : c.DataType == typeof(string) ? "" : c.DataType == typeof(DateTime) ? (object)DateTime.Today : c.DataType == typeof(Guid) ? (object)Guid.NewGuid() : c.DataType == typeof(bool) ? (object)false : Convert.ChangeType(0, c.DataType)).ToArray();
            company.Execute("insert into tblVendors (" + string.Join(", ", vendor.Columns.Cast<DataColumn>().Select(c => c.ColumnName)) + ") values (" + string.Join(", ", values.Select((v, i) => "@p" + i)) + ")", values);
            company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, decMinMarginPerc, bitUseMinMarginPerc, intMinMarginAction) values ('GENERAL', 'General', 0, 0, 0, 0)");
            company.Execute("insert into tblInvLocBin (lngID, strLocName, strBinCode) values (1, 'MAIN', 'A1')");
            company.Execute("insert into tblInvExtBin (strPartNumber, strLocName, lngBinID, bitAllowed, bitDefault) values ('P1', 'MAIN', 1, 1, 1)");
            company.Execute("insert into tblInvExtBin (strPartNumber, strLocName, lngBinID, bitAllowed, bitDefault) values ('P2', 'MAIN', 1, 1, 1)");
            company.Open();

            // The parts are set up before they are bought: the documents of a batch are all mapped
            // before any is saved, so two naming the same new part would each add it.
            SqlConnection connection = company.Connection;
            SqlTransaction transaction = connection.BeginTransaction();
            foreach (string part in new[] { "P1", "P2" })
            {
                InventoryItem item = InventoryItems.GetDetails(part, ref connection, ref transaction);
                item.Description = "Part " + part;
                item.Type = ItemTypes.ITEM;
                item.BuyUnit = item.BuyStockUnit = item.SellUnit = item.SellStockUnit = "EA";
                item.Locations = new List<InvLoc>();
                InventoryItem saved;
                InventoryItems.Save(Action.Insert, item, ref connection, ref transaction, out saved);
            }
            transaction.Commit();

            // SQL Server stores the empty expense account as 0; the stand-in keeps the text.
            company.Execute("update tblInv set intExpAcct = NULL");
            return company;
        }

        private static decimal Decimal(TestCompany company, string sql, params object[] values)
        {
            object value = company.Scalar(sql, values);
            return value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
        }

        [Fact]
        public void PurchaseQuotesAreSavedAsQuotes()
        {
            using (TestCompany company = NewCompany())
            {
                int total;
                List<string> errors;
                Assert.Equal(2, Post(company, DocumentTypes.PQ, Document("PQ-1") + Document("PQ-2"), out total, out errors));
                Assert.Equal(2, total);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocP where intDocType = 0 and strVendName = 'V100'")));
                Assert.Equal(4, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocPDT where strOrdPDocID in ('PQ-1', 'PQ-2')")));
                Assert.Equal(138m, Decimal(company, "select decTotal from tblOrderDocP where strOrdPDocID = 'PQ-1'"));
                // A quote is not on order.
                Assert.Equal(0m, Decimal(company, "select decOpenOrders from tblVendors where strVendName = 'V100'"));

                List<AP.Document> quotes = new Documents().GetPurchaseQuotesOrOrders(company.Connection, DocumentTypes.PQ, DateTime.Today, DateTime.Today);
                Assert.Equal(new[] { "PQ-1", "PQ-2" }, quotes.Select(q => q.DocumentNumber));
                Assert.Equal(2m, quotes[0].Lines[0].Quantity);
            }
        }

        [Fact]
        public void PurchaseOrdersAreOnOrderAndAnsweredByTheEnquiry()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.PO, Document("1") + Document("2", qty1: "4"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocP where intDocType = 1 and bitCleared = 0")));
                Assert.Equal(4m, Decimal(company, "select decBuyQtyRemain from tblOrderDocPDT where strOrdPDocID = 'PO-2' and intLineNo = 1"));
                // Open orders: 120.00 + 220.00.
                Assert.Equal(340m, Decimal(company, "select decOpenOrders from tblVendors where strVendName = 'V100'"));

                // Purchase Order Enquiries, by list and by date range.
                Enquiries enquiries = company.Attach(new Enquiries());
                object[] args = { "<documents><document><docno>2</docno></document></documents>", DocumentTypes.PO, null };
                List<AP.Document> listed = new Documents().GetPurchaseQuotesOrOrders(company.Connection, (List<AP.Document>)Private.Call(enquiries, "MapPurchaseDocuments", args));
                Assert.Equal("PO-2", listed.Single().DocumentNumber);
                Assert.Equal(220m, listed[0].SubTotal);
                // A document that fails a field check fails the enquiry with its message.
                args[0] = "<documents><document><docno>1</docno><reference>" + new string('x', 51) + "</reference></document><document><docno>2</docno></document></documents>";
                Assert.Equal("The max length for reference is 50.", Assert.Throws<InvalidUserOperationException>(() => Private.Call(enquiries, "MapPurchaseDocuments", args)).Message);

                List<AP.Document> ranged = new Documents().GetPurchaseQuotesOrOrders(company.Connection, DocumentTypes.PO, DateTime.Today, DateTime.Today);
                object[] build = { ranged, DocumentTypes.PO, null };
                Assert.True((bool)Private.Call(enquiries, "BuildPurchaseDocumentsXML", build));
                XmlDocument reply = new XmlDocument();
                reply.LoadXml("<documentEnquiries>" + (string)build[2] + "</documentEnquiries>");
                Assert.Equal(new[] { "PO-1", "PO-2" }, reply.SelectNodes("//document/docNo").Cast<XmlNode>().Select(n => n.InnerText));
            }
        }

        [Fact]
        public void GoodsReceivedAgainstAnOrderClearIt()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.PO, Document("7"), 1);
                string receipt = "<document><docdate>" + Today + "</docdate><purchasedocnumber>PO-7</purchasedocnumber><deliverynotenumber>DN77</deliverynotenumber><subtotal>0</subtotal><tax>0</tax><total>0</total><lines>{0}</lines></document>";
                string line = "<line><lineno>{0}</lineno><type>ITEM</type><partnumber>{1}</partnumber><location>" + Location + "</location><qty>{2}</qty><taxcode>" + TaxCode + "</taxcode></line>";
                PostAll(company, DocumentTypes.GV,
                    string.Format(receipt, string.Format(line, 1, "P1", 1)) +
                    string.Format(receipt, string.Format(line, 1, "P1", 1) + string.Format(line, 2, "P2", 1)), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocPG where strOrdPDocID = 'PO-7'")));
                Assert.Equal(0m, Decimal(company, "select sum(decBuyQtyRemain) from tblOrderDocPDT where strOrdPDocID = 'PO-7'"));
                Assert.True(Convert.ToBoolean(company.Scalar("select bitCleared from tblOrderDocP where strOrdPDocID = 'PO-7'")));
                Assert.Equal(0m, Decimal(company, "select decOpenOrders from tblVendors where strVendName = 'V100'"));
                // The stock is in, and the goods-received account carries the cost: 2 x 50 + 20.
                Assert.Equal(2m, Decimal(company, "select sum(decOnHand) from tblInvExt where strPartNumber = 'P1'"));
                Assert.Equal(120m, Credits(company, "GR-%", 2200));

                // P2 by the dozen: 1 received is 12 in stock, and clears the order line in stock units too.
                company.Execute("update tblInv set decSellFromStock = 12 where strPartNumber = 'P2'");
                PostAll(company, DocumentTypes.PO, Document("8"), 1);
                PostAll(company, DocumentTypes.GV, string.Format(receipt.Replace("PO-7", "PO-8"), string.Format(line, 2, "P2", 1)), 1);
                Assert.Equal(0m, Decimal(company, "select decStockQtyRemain from tblOrderDocPDT where strOrdPDocID = 'PO-8' and intLineNo = 2"));

                // A receipt in euro posts: the goods-received account balances the stock at its home value.
                company.Execute("insert into tblCurrency (strCurrency, strCurrencyName, strSymbol, strThousandsSep, strDecimalSymbol, intDecimals, strCentsName) values ('EUR', 'Euro', 'E', ',', '.', 2, 'Cent')");
                company.Execute("update tblVendors set strCurrency = 'EUR'");
                string euro = "<currencycode>EUR</currencycode><exchangerate>2</exchangerate>";
                PostAll(company, DocumentTypes.PO, Document("9", euro), 1);
                PostAll(company, DocumentTypes.GV, string.Format(receipt.Replace("PO-7", "PO-9").Replace("<lines>", euro + "<lines>"), string.Format(line, 2, "P2", 1)), 1);
            }
        }

        [Fact]
        public void PurchaseInvoicesPostAndAreAnsweredByTheEnquiry()
        {
            using (TestCompany company = NewCompany())
            {
                // A selling pricelist that follows the purchase cost: P1 sells at 40.00 before it is bought at 50.00.
                company.Execute("insert into tblPricelists (strPricelist, intPricelistType, intRoundPrices, bitUpdateSellingPrice, bitOnlySellingPriceIncrease) values ('Retail', 0, 0, 1, 0)");
                company.Execute("insert into tblInvPrice (strPartNumber, strPricelist, decSelling) values ('P1', 'Retail', 40)");
                PostAll(company, DocumentTypes.PI, Document("11", "<vendinvoicenbr>INV-A</vendinvoicenbr>") + Document("12", "<vendinvoicenbr>INV-B</vendinvoicenbr>", qty1: "1"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDocP where strVendName = 'V100'")));
                // Owing 138.00 + 80.50, and in stock 2 + 1 of P1.
                Assert.Equal(218.5m, Decimal(company, "select decBalDue from tblVendors where strVendName = 'V100'"));
                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblVendTrans where strVendName = 'V100' and bitSettled = 0")));
                Assert.Equal(3m, Decimal(company, "select sum(decOnHand) from tblInvExt where strPartNumber = 'P1'"));
                Assert.Equal(218.5m, Credits(company, "PI-%", 2000));
                // The first invoice raised the price; the second, at the same cost, left it.
                Assert.Equal(50m, Decimal(company, "select decSelling from tblInvPrice where strPartNumber = 'P1'"));
                Assert.Equal(1, Convert.ToInt32(company.Scalar("select count(*) from tblInvPriceTracking where decPriceFrom = 40 and decPriceTo = 50")));

                // Purchase Invoice Enquiries, by date range and by list.
                List<AP.Document> ranged = new Documents().GetPurchaseInvoicesOrDebitNotes(company.Connection, DocumentTypes.PI, DateTime.Today, DateTime.Today);
                Assert.Equal(new[] { "PI-11", "PI-12" }, ranged.Select(d => d.DocumentNumber).OrderBy(n => n));
                Enquiries enquiries = company.Attach(new Enquiries());
                object[] args = { "<documents><document><docno>12</docno></document></documents>", DocumentTypes.PI, null };
                List<AP.Document> listed = new Documents().GetPurchaseInvoicesOrDebitNotes(company.Connection, (List<AP.Document>)Private.Call(enquiries, "MapPurchaseDocuments", args));
                Assert.Equal("INV-B", listed.Single().VendInvNumber);
                Assert.Equal(2, listed[0].Lines.Count);
            }
        }

        [Fact]
        public void DebitNotesReturnStockAndReduceTheBalance()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.PI, Document("21", "<vendinvoicenbr>INV-C</vendinvoicenbr>", qty1: "3", qty2: "2"), 1);
                PostAll(company, DocumentTypes.DN, Document("", "<vendinvoicenbr>RET-1</vendinvoicenbr>", qty1: "-1", qty2: "-1") + Document("", "<vendinvoicenbr>RET-2</vendinvoicenbr>", qty1: "-1", qty2: "-1"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDocP where strInvPDocID like 'DN-%'")));
                // 218.50 owing less two returns of 80.50.
                Assert.Equal(57.5m, Decimal(company, "select decBalDue from tblVendors where strVendName = 'V100'"));
                Assert.Equal(1m, Decimal(company, "select sum(decOnHand) from tblInvExt where strPartNumber = 'P1'"));
            }
        }

        [Fact]
        public void PaymentsSettleInvoicesAndPostToTheBank()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.PI, Document("31", "<vendinvoicenbr>INV-D</vendinvoicenbr>") + Document("32", "<vendinvoicenbr>INV-E</vendinvoicenbr>"), 2);

                // The first payment's date cannot be read: it is refused, and the payments after it are still read.
                string payment = "<payments>" +
                    "<payment><vendnumber>V100</vendnumber><docno>0</docno><docdate>not a date</docdate><tendertype>" + Tender(company) + "</tendertype><comment>Undated</comment><paymentamount>138.00</paymentamount><prepayment>0</prepayment><total>138.00</total>" +
                    "<lines><line><invoicedocno>PI-31</invoicedocno><amount>138.00</amount></line></lines></payment>" +
                    "<payment><vendnumber>V100</vendnumber><docno>1</docno><docdate>" + Today + "</docdate><tendertype>" + Tender(company) + "</tendertype><comment>Full</comment><paymentamount>138.00</paymentamount><prepayment>0</prepayment><total>138.00</total>" +
                    "<lines><line><invoicedocno>PI-31</invoicedocno><amount>138.00</amount></line></lines></payment>" +
                    "<payment><vendnumber>V100</vendnumber><docno>2</docno><docdate>" + Today + "</docdate><tendertype>" + Tender(company) + "</tendertype><comment>Part</comment><paymentamount>38.00</paymentamount><prepayment>10.00</prepayment><total>48.00</total>" +
                    "<lines><line><invoicedocno>PI-32</invoicedocno><discounttaken>0</discounttaken><amount>38.00</amount></line></lines></payment></payments>";

                Documents documents = company.Attach(new Documents());
                Private.SetField(documents, "_currencyFormat", new clCurrencyFormat(company.Connection));
                company.Connection.Open();
                Common.GetLastIDs(company.Connection);
                company.Connection.Close();
                object[] args = { Common.ReplaceUnwantedCharacters(payment), null };
                IList valid = (IList)Private.Call(documents, "MapPayments", args);
                Assert.Contains("not a valid date", ((IList)args[1]).Cast<Base>().Single().ErrorMessage);
                foreach (object p in valid)
                {
                    object[] call = { p, null };
                    Assert.True((bool)Private.Call(documents, "ProcessPayment", call), (string)call[1]);
                }

                // PI-31 is settled, PI-32 owes 100.00, and the prepayment of 10.00 stays open.
                Assert.Equal(90m, Decimal(company, "select decBalDue from tblVendors where strVendName = 'V100'"));
                Assert.True(Convert.ToBoolean(company.Scalar("select bitSettled from tblVendTrans where strInvPDocID = 'PI-31'")));
                Assert.False(Convert.ToBoolean(company.Scalar("select bitSettled from tblVendTrans where strInvPDocID = 'PI-32'")));
                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(distinct strInvPDocID) from tblVendTrans where strInvPDocID like 'PY%'")));
                Assert.Equal(186m, Credits(company, "PY%", 1000));
            }
        }

        private static string Tender(TestCompany company)
        {
            return Convert.ToString(company.Scalar("select strName from tblTenderTypes where bitAccount = 0"));
        }

        [Fact]
        public void DocumentsBreakingTheRulesAreRefused()
        {
            using (TestCompany company = NewCompany())
            {
                int total;
                List<string> errors;

                // Totals that do not add up, a positive debit note, an invoice without the
                // vendor's invoice number, a receipt against an order that does not exist.
                string wrongTotal = Document("41").Replace("<total>138.00</total>", "<total>139.00</total>");
                Assert.Equal(0, Post(company, DocumentTypes.PO, wrongTotal, out total, out errors));
                Assert.Contains("Document Total does not match", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.DN, Document("", "<vendinvoicenbr>X</vendinvoicenbr>"), out total, out errors));
                Assert.Contains("Quantity cannot be greater than zero", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.PI, Document("42", "<vendinvoicenbr></vendinvoicenbr>"), out total, out errors));
                Assert.Contains("Vendor Invoice Number is required", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.GV, "<document><docdate>" + Today + "</docdate><purchasedocnumber>PO-404</purchasedocnumber><subtotal>0</subtotal><tax>0</tax><total>0</total><lines></lines></document>", out total, out errors));
                Assert.Contains("does not exist", errors.Single());

                // The same vendor invoice number twice.
                PostAll(company, DocumentTypes.PI, Document("43", "<vendinvoicenbr>INV-F</vendinvoicenbr>"), 1);
                Assert.Equal(0, Post(company, DocumentTypes.PI, Document("44", "<vendinvoicenbr>INV-F</vendinvoicenbr>"), out total, out errors));
                Assert.Contains("cannot be used twice", errors.Single());

                // A date outside the open years is refused when posting, and nothing stays written.
                string old = Document("45", "<vendinvoicenbr>INV-G</vendinvoicenbr>").Replace(Today, DateTime.Today.AddYears(-5).ToString("yyyy-MM-dd"));
                Assert.Equal(0, Post(company, DocumentTypes.PI, old, out total, out errors));
                Assert.Contains("out of range", errors.Single());
                Assert.Equal(0, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDocP where strInvPDocID = 'PI-45'")));
                Assert.Equal(138m, Decimal(company, "select decBalDue from tblVendors where strVendName = 'V100'"));
            }
        }
    }
}
