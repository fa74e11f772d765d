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
    /// The sales jobs, run behind the licence gate as their public methods run them: map the XML,
    /// process each document, count the successes; then the rows they wrote are read back, through
    /// the matching enquiry where there is one.
    /// </summary>
    public class SalesDocumentsTests
    {
        private static readonly string Today = DateTime.Today.ToString("yyyy-MM-dd");

        /// <summary>
        /// One sales document of two lines: 2 x P1 at 50.00 and 1 x P2 at 20.00, tax 15%, for a
        /// customer that the first document creates. A negative sign makes a credit note.
        /// </summary>
        private static string Document(string docNo, string extra = "", int sign = 1, string tax = null)
        {
            Func<decimal, string> s = d => (d * sign).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture);
            return "<document><docno>" + docNo + "</docno><docdate>" + Today + "</docdate><custnumber>C100</custnumber><term>30 Days</term><currencycode>USD</currencycode>" + extra +
                   "<subtotal>" + s(120m) + "</subtotal><tax>" + (tax ?? s(18m)) + "</tax><total>" + s(138m) + "</total><lines>" +
                   Line(1, "P1", 2 * sign, "50.00") + Line(2, "P2", sign, "20.00") + "</lines></document>";
        }

        private static string Line(int lineNo, string part, int qty, string price)
        {
            return "<line><lineno>" + lineNo + "</lineno><partnumber>" + part + "</partnumber><type>ITEM</type><location>MAIN</location><qty>" + qty +
                   "</qty><unitofmeasure>EA</unitofmeasure><unitprice>" + price + "</unitprice><taxcode>01</taxcode></line>";
        }

        /// <summary>
        /// What a sales document job does after the gate, for the given type: the reply's success
        /// count and total, and each document's error.
        /// </summary>
        private static int Post(TestCompany company, DocumentTypes type, string xml, out int total, out List<string> errors)
        {
            Documents documents = company.Attach(new Documents());
            SqlConnection connection = company.Connection;
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
            }
            Private.SetField(documents, "_currencyFormat", new clCurrencyFormat(connection));
            Private.SetField(documents, "_taxCodes", new clTaxCodes(modTxFunctions.PL_TaxType.eAR, ref connection));
            Common.GetLastIDs(connection);

            object[] args = { Common.ReplaceUnwantedCharacters("<documents>" + xml + "</documents>"), type, null };
            string processor = type == DocumentTypes.SFHQ ? "ProcessSalesFHQuote" : (type == DocumentTypes.SI || type == DocumentTypes.CN) ? "ProcessSalesInvoiceOrCreditNote" : "ProcessSalesQuoteOrOrder";
            return DocumentJob.Run(documents, "MapSalesDocuments", args, processor, out total, out errors);
        }

        private static void PostAll(TestCompany company, DocumentTypes type, string xml, int count)
        {
            int total;
            List<string> errors;
            int success = Post(company, type, xml, out total, out errors);
            Assert.True(success == count && total == count, string.Join(" | ", errors));
        }

        /// <summary>
        /// What the receipts job does after the gate: the receipts processed and each error.
        /// </summary>
        private static int PostReceipts(TestCompany company, string xml, out List<string> errors)
        {
            Documents documents = company.Attach(new Documents());
            if (company.Connection.State != ConnectionState.Open)
            {
                company.Connection.Open();
            }
            Private.SetField(documents, "_currencyFormat", new clCurrencyFormat(company.Connection));
            Common.GetLastIDs(company.Connection);
            object[] args = { Common.ReplaceUnwantedCharacters("<receipts>" + xml + "</receipts>"), null };
            int total;
            return DocumentJob.Run(documents, "MapReceipts", args, "ProcessReceipt", out total, out errors);
        }

        private static string Receipt(string invoice, string amount, string deposit = "0.00", string customer = "C100")
        {
            decimal total = decimal.Parse(amount, System.Globalization.CultureInfo.InvariantCulture) + decimal.Parse(deposit, System.Globalization.CultureInfo.InvariantCulture);
            return "<receipt><custnumber>" + customer + "</custnumber><docdate>" + Today + "</docdate><tendertype>Cash</tendertype><comment>Receipt</comment><receiptamount>" + amount +
                   "</receiptamount><deposit>" + deposit + "</deposit><total>" + total.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) + "</total><lines>" +
                   (invoice.Length > 0 ? "<line><invoicedocno>" + invoice + "</invoicedocno><amount>" + amount + "</amount></line>" : "") + "</lines></receipt>";
        }

        /// <summary>
        /// What a company sets up before selling: a 15% output tax code, the default for
        /// customers, an account tender and a cash tender into the bank, a 30 day term, the customer C100, and the
        /// items P1 (10 in stock worth 300.00) and P2 (10 worth 100.00) in the default bin of MAIN.
        /// </summary>
        private static TestCompany NewCompany()
        {
            TestCompany company = new TestCompany();
            // Nothing loads the current year's start yet (issue for Common); invoices and new
            // customers read it.
            mSysVariables.dteCurrentYearBegan = Convert.ToDateTime(company.Scalar("select dteYearStarts from tblCompany"));
            company.Execute("insert into tblTaxDef (strTaxName, intPurchAcct, intSalesAcct) values ('VAT', 2300, 2300)");
            company.Execute("insert into tblTaxCodes (strTaxCode, intAllowedJournals, bitDefCBPayments, bitDefCBReceipts, bitDefVendors, strDescription, bitDefCustomers) values ('01', 0, 0, 0, 1, 'Standard', 1)");
            company.Execute("insert into tblTaxCodeExt (strTaxCode, strTaxName, intStatus, bitIncluded, decRate, bitRefundable) values ('01', 'VAT', 0, 0, 15, 1)");
            company.Execute("insert into tblTenderTypes (strName, strDesc, intGLNumber, bitInactive, bitAccount, intDisplayOrder, bitCashbook, strIPAddress, intPort) values ('Account', 'On account', NULL, 0, 1, 1, 0, '', 0)");
            company.Execute("insert into tblTenderTypes (strName, strDesc, intGLNumber, bitInactive, bitAccount, intDisplayOrder, bitCashbook, strIPAddress, intPort) values ('Cash', 'Cash', 1000, 0, 0, 2, 1, '', 0)");
            company.Execute("insert into tblTerms (strTerm, intAllowedIn, intNetDays, intNetCalcFrom, decSettleDisc, intSettleDays, intSettleCalcFrom, intStatementDateIs, bitCOD, bitDefCustomers, bitDefVendors, intTermType, intCalNetCalcBy) values ('30 Days', 0, 30, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0)");
            company.Execute("insert into tblInvLocBin (lngID, strLocName, strBinCode) values (1, 'MAIN', '')");
            company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, intMinMarginAction) values ('GEN', 'General', 0, 0)");
            company.Open();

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
            AR.Customer customer = AR.Customers.GetDetails("C100", ref connection, ref transaction);
            customer.Name = "Customer One";
            customer.Updated = customer.Since = customer.CreditLimitExpiryDate = DateTime.Today;
            AR.Customer savedCustomer;
            AR.Customers.Save(Action.Insert, customer, ref connection, ref transaction, out savedCustomer);
            transaction.Commit();

            // SQL Server stores the empty expense account as 0; the stand-in keeps the text.
            company.Execute("update tblInv set intExpAcct = NULL");
            company.Execute("update tblInvExt set decOnHand = 10, decAvail = 10, decValue = case strPartNumber when 'P1' then 300 else 100 end where strLocName = 'MAIN'");
            company.Execute("insert into tblInvExtBin (strPartNumber, strLocName, lngBinID, decAvail, decOnHand, bitAllowed, bitDefault) values ('P1', 'MAIN', 1, 10, 10, 1, 1), ('P2', 'MAIN', 1, 10, 10, 1, 1)");
            return company;
        }

        private static decimal Decimal(TestCompany company, string sql, params object[] values)
        {
            object value = company.Scalar(sql, values);
            return value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
        }

        /// <summary>
        /// The ledger debits less credits of an account from the journals of the given sources.
        /// </summary>
        private static decimal Net(TestCompany company, string source, int account)
        {
            return Decimal(company, "select sum(E.decDebits) - sum(E.decCredits) from tblJournalEnt E inner join tblJournal J on E.lngJourID = J.lngJourID where J.strSource like @p0 and E.intGLNumber = @p1", source, account);
        }

        [Fact]
        public void SalesFreehandQuotesAreSavedWithoutCreatingTheCustomer()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.SFHQ, Document("1").Replace("C100", "C900") + Document("2"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocFQ")));
                Assert.Equal(4, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDocFQDT where strOrdFQDocID in ('QS-1', 'QS-2')")));
                Assert.Equal(138m, Decimal(company, "select decTotal from tblOrderDocFQ where strOrdFQDocID = 'QS-1'"));
                // The line tax is worked out from the tax code: 15% of 100.00.
                Assert.Equal(15m, Decimal(company, "select decLineTaxAmt from tblOrderDocFQDT where strOrdFQDocID = 'QS-1' and intLineNo = 1"));
                Assert.Equal(0, Convert.ToInt32(company.Scalar("select count(*) from tblCustomers where strCustName = 'C900'")));
            }
        }

        [Fact]
        public void SalesQuotesAreSavedAndReadBack()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.SQ, Document("1") + Document("2"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDoc where intDocType = 0 and strCustName = 'C100'")));
                Assert.Equal(115m, Decimal(company, "select decLineTotInc from tblOrderDocDT where strOrdDocID = 'QU-1' and intLineNo = 1"));
                // A quote is not on order.
                Assert.Equal(0m, Decimal(company, "select decOpenOrders from tblCustomers where strCustName = 'C100'"));

                List<AR.Document> quotes = new Documents().GetSalesQuotesOrOrders(company.Connection, DocumentTypes.SQ, DateTime.Today, DateTime.Today);
                Assert.Equal(new[] { "QU-1", "QU-2" }, quotes.Select(q => q.DocumentNumber));
                Assert.Equal(2m, quotes[0].Lines[0].Quantity);
            }
        }

        [Fact]
        public void SalesOrdersAllocateStockAndAreAnsweredByTheEnquiry()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.SQ, Document("5"), 1);
                PostAll(company, DocumentTypes.SO, Document("1", "<orderorquotedocnumber>QU-5</orderorquotedocnumber>") + Document("2"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblOrderDoc where intDocType = 1 and bitCleared = 0")));
                // The quote the first order was made from is cleared.
                Assert.True(Convert.ToBoolean(company.Scalar("select bitCleared from tblOrderDoc where strOrdDocID = 'QU-5'")));
                Assert.Equal(240m, Decimal(company, "select decOpenOrders from tblCustomers where strCustName = 'C100'"));
                Assert.Equal(4m, Decimal(company, "select decAlloc from tblInvExt where strPartNumber = 'P1' and strLocName = 'MAIN'"));

                // Sales Order Enquiries, by list and by date range.
                Enquiries enquiries = company.Attach(new Enquiries());
                object[] args = { "<documents><document><docno>2</docno></document></documents>", DocumentTypes.SO, null };
                List<AR.Document> listed = new Documents().GetSalesQuotesOrOrders(company.Connection, (List<AR.Document>)Private.Call(enquiries, "MapSalesDocuments", args));
                Assert.Equal("SO-2", listed.Single().DocumentNumber);
                Assert.Equal(120m, listed[0].SubTotal);
                // A document that fails a field check fails the enquiry with its message.
                args[0] = "<documents><document><docno>1</docno><reference>" + new string('x', 51) + "</reference></document><document><docno>2</docno></document></documents>";
                Assert.Equal("The max length for reference is 50.", Assert.Throws<InvalidUserOperationException>(() => Private.Call(enquiries, "MapSalesDocuments", args)).Message);

                List<AR.Document> ranged = new Documents().GetSalesQuotesOrOrders(company.Connection, DocumentTypes.SO, DateTime.Today, DateTime.Today);
                object[] build = { ranged, DocumentTypes.SO, null };
                Assert.True((bool)Private.Call(enquiries, "BuildSalesDocumentsXML", build));
                XmlDocument reply = new XmlDocument();
                reply.LoadXml("<documentEnquiries>" + (string)build[2] + "</documentEnquiries>");
                Assert.Equal(new[] { "SO-1", "SO-2" }, reply.SelectNodes("//document/docNo").Cast<XmlNode>().Select(n => n.InnerText));

                // Older schemas: the part total counts what the location total counts, an open
                // requisition of 3 but not a workshop job of 5 that is not yet in status 2.
                company.Execute("insert into tblInvIntReqDoc (strLocName, strInvIntReqDocID, bitCleared) values ('MAIN', 'RQ-1', 0)");
                company.Execute("insert into tblInvIntReqDocDT (strPartNumber, decQty, strInvIntReqDocID) values ('P1', 3, 'RQ-1')");
                company.Execute("insert into tblWSProcessDoc (ProcessDocID, Cleared, JobStatusType) values ('WS-1', 0, 1)");
                company.Execute("insert into tblWSProcessDocDT (PartNumber, Location, QtyRemaining, ProcessDocID) values ('P1', 'MAIN', 5, 'WS-1')");
                SqlConnection connection = company.Connection;
                connection.Open();
                SqlTransaction transaction;
                foreach (int version in new[] { 1324, 1325 })
                {
                    transaction = connection.BeginTransaction();
                    new clInvAllocated().SyncAllocated(ref connection, ref transaction, false, "SO-1", null, version);
                    transaction.Commit();
                    Assert.Equal(7m, Decimal(company, "select decAlloc from tblInvExt where strPartNumber = 'P1' and strLocName = 'MAIN'"));
                    Assert.Equal(7m, Decimal(company, "select decSumAlloc from tblInv where strPartNumber = 'P1'"));
                }
                // A part set: auto-build P2 is left out, and a component of 2 on SO-1 counts.
                company.Execute("update tblInv set bitAutoBuild = 1 where strPartNumber = 'P2'");
                company.Execute("insert into tblOrderDocDTBOM (strPartItemNumber, strLocName, decQty, strOrdDocID, intMainLineNo) values ('P1', 'MAIN', 2, 'SO-1', 2)");
                DataSet parts = new DataSet();
                parts.Tables.Add().Columns.AddRange(new[] { new DataColumn(), new DataColumn() });
                parts.Tables[0].Rows.Add("P1", "MAIN");
                parts.Tables[0].Rows.Add("P2", "MAIN");
                transaction = connection.BeginTransaction();
                new clInvAllocated().SyncAllocated(ref connection, ref transaction, true, "SO-1", parts, 1325);
                transaction.Commit();
                Assert.Equal(9m, Decimal(company, "select decSumAlloc from tblInv where strPartNumber = 'P1'"));
                Assert.Equal(0m, Decimal(company, "select decSumAlloc from tblInv where strPartNumber = 'P2'"));
            }
        }

        [Fact]
        public void SalesInvoicesPostAndAreAnsweredByTheEnquiry()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.SI, Document("1") + Document("2"), 2);

                Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDoc where strCustName = 'C100'")));
                Assert.Equal(4, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDocDT")));
                Assert.Equal(276m, Decimal(company, "select decBalDue from tblCustomers where strCustName = 'C100'"));
                // Stock out: 4 of P1 at 30.00, and the ledger: receivables, sales, tax, cost.
                Assert.Equal(6m, Decimal(company, "select decOnHand from tblInvExt where strPartNumber = 'P1' and strLocName = 'MAIN'"));
                Assert.Equal(276m, Net(company, "IN-%", 1100));
                Assert.Equal(-240m, Net(company, "IN-%", 4000));
                Assert.Equal(-36m, Net(company, "IN-%", 2300));
                Assert.Equal(140m, Net(company, "IN-%", 5000));

                // Sales Invoice Enquiries: by date range and customer, and by list.
                Assert.Equal(new[] { "IN-1", "IN-2" }, new Documents().GetSalesInvoicesOrCreditNotes(company.Connection, DocumentTypes.SI, DateTime.Today, DateTime.Today, "C100").Select(d => d.DocumentNumber));
                Assert.Empty(new Documents().GetSalesInvoicesOrCreditNotes(company.Connection, DocumentTypes.SI, DateTime.Today, DateTime.Today, "C999"));
                Enquiries enquiries = company.Attach(new Enquiries());
                object[] args = { "<documents><document><docno>2</docno></document></documents>", DocumentTypes.SI, null };
                List<AR.Document> listed = new Documents().GetSalesInvoicesOrCreditNotes(company.Connection, (List<AR.Document>)Private.Call(enquiries, "MapSalesDocuments", args));
                Assert.Equal(18m, listed.Single().VAT);
                Assert.Equal(2, listed[0].Lines.Count);

                // An invoice made from an order releases what the order allocated.
                PostAll(company, DocumentTypes.SO, Document("9"), 1);
                PostAll(company, DocumentTypes.SI, Document("3", "<orderorquotedocnumber>SO-9</orderorquotedocnumber>"), 1);
                Assert.Equal(0m, Decimal(company, "select decAlloc from tblInvExt where strPartNumber = 'P1' and strLocName = 'MAIN'"));
                Assert.Equal(0m, Decimal(company, "select decSumAlloc from tblInv where strPartNumber = 'P1'"));
            }
        }

        [Fact]
        public void CreditNotesReturnStockAndApplyToTheirInvoice()
        {
            bool autoApply = mSystemVariables.PL_AutoApplyCreditNotes;
            try
            {
                using (TestCompany company = NewCompany())
                {
                    mSystemVariables.PL_AutoApplyCreditNotes = true;
                    PostAll(company, DocumentTypes.SI, Document("1") + Document("2"), 2);
                    PostAll(company, DocumentTypes.CN, Document("11", "<originaldocnumber>IN-1</originaldocnumber>", -1) + Document("12", "", -1), 2);

                    Assert.Equal(2, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDoc where strInvDocID like 'CN-%'")));
                    Assert.Equal(10m, Decimal(company, "select decOnHand from tblInvExt where strPartNumber = 'P1' and strLocName = 'MAIN'"));
                    Assert.Equal(0m, Decimal(company, "select decBalDue from tblCustomers where strCustName = 'C100'"));
                    // CN-11 settles IN-1 and itself; IN-2 and CN-12 stay open against each other.
                    Assert.True(Convert.ToBoolean(company.Scalar("select bitSettled from tblCustTrans where strInvDocID = 'IN-1'")));
                    Assert.True(Convert.ToBoolean(company.Scalar("select bitSettled from tblCustTrans where strInvDocID = 'CN-11'")));
                    Assert.False(Convert.ToBoolean(company.Scalar("select bitSettled from tblCustTrans where strInvDocID = 'IN-2'")));
                    Assert.Equal(0m, Net(company, "%", 1100));

                    List<AR.Document> notes = new Documents().GetSalesInvoicesOrCreditNotes(company.Connection, DocumentTypes.CN, DateTime.Today, DateTime.Today, "");
                    Assert.Equal(new[] { "CN-11", "CN-12" }, notes.Select(d => d.DocumentNumber));
                    Assert.Equal(-138m, notes[0].Total);
                }
            }
            finally
            {
                mSystemVariables.PL_AutoApplyCreditNotes = autoApply;
            }
        }

        [Fact]
        public void ReceiptsSettleInvoicesAndPostToTheBank()
        {
            using (TestCompany company = NewCompany())
            {
                PostAll(company, DocumentTypes.SI, Document("1") + Document("2"), 2);

                List<string> errors;
                Assert.True(PostReceipts(company, Receipt("IN-1", "138.00") + Receipt("IN-2", "38.00", "10.00"), out errors) == 2, string.Join(" | ", errors));

                // IN-1 is settled, IN-2 owes 100.00, and the deposit of 10.00 stays open.
                Assert.Equal(90m, Decimal(company, "select decBalDue from tblCustomers where strCustName = 'C100'"));
                Assert.True(Convert.ToBoolean(company.Scalar("select bitSettled from tblCustTrans where strInvDocID = 'IN-1'")));
                Assert.False(Convert.ToBoolean(company.Scalar("select bitSettled from tblCustTrans where strInvDocID = 'IN-2'")));
                Assert.Equal(186m, Net(company, "RC%", 1000));
                Assert.Equal(-176m, Net(company, "RC%", 1100));
                Assert.Equal(-10m, Net(company, "RC%", 2100));
            }
        }

        [Fact]
        public void DocumentsBreakingTheRulesAreRefused()
        {
            using (TestCompany company = NewCompany())
            {
                int total;
                List<string> errors;

                // A total above its parts, tax that is not the lines' tax, a positive credit note,
                // a new customer without a term, a journal code that does not exist.
                Assert.Equal(0, Post(company, DocumentTypes.SO, Document("1").Replace("<total>138.00</total>", "<total>139.00</total>"), out total, out errors));
                Assert.Contains("Document Total does not match", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.SI, Document("2", tax: "20.00").Replace("<total>138.00</total>", "<total>140.00</total>"), out total, out errors));
                Assert.Contains("does not match the tax of its lines", errors.Single());
                Assert.Equal(0, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDoc")));

                Assert.Equal(0, Post(company, DocumentTypes.CN, Document("3"), out total, out errors));
                Assert.Contains("cannot be greater than zero", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.SI, Document("4").Replace("<term>30 Days</term>", ""), out total, out errors));
                Assert.Contains("Term is Blank", errors.Single());

                Assert.Equal(0, Post(company, DocumentTypes.SI, Document("5").Replace("<partnumber>P2</partnumber><type>ITEM</type>", "<partnumber>J9</partnumber><type>JOURNAL</type>"), out total, out errors));
                Assert.Contains("Journal Codes need to exist", errors.Single());

                // A total a few cents off is booked as a difference line without tax.
                PostAll(company, DocumentTypes.SI, Document("6").Replace("<total>138.00</total>", "<total>138.03</total>"), 1);
                Assert.Equal(3, Convert.ToInt32(company.Scalar("select count(*) from tblInvoiceDocDT where strInvDocID = 'IN-6'")));
                Assert.Equal(138.03m, Decimal(company, "select sum(decLineTotInc) from tblInvoiceDocDT where strInvDocID = 'IN-6'"));

                // An invoice 50.00 overdue blocks a new invoice only with the company option on.
                company.Execute("insert into tblCustTrans (lngCustTrID, strCustName, decInvAmount, bitIsForeign, bitSettled, dteDueDate) values (900, 'C100', 50, 0, 0, '2026-01-01')");
                company.Execute("insert into tblCustTransDT (lngCustTrID, decAmount, bitIsForeign) values (900, 50, 0)");
                PostAll(company, DocumentTypes.SI, Document("7", "<dooverduecheck>True</dooverduecheck>"), 1);
                company.Execute("update tblCoOpts set intBlockOnOverdueINV = 1");
                Assert.Equal(0, Post(company, DocumentTypes.SI, Document("8", "<dooverduecheck>True</dooverduecheck>"), out total, out errors));
                Assert.Contains("has Overdue Invoices", errors.Single());

                // Receipts: an unknown customer, more than the invoice owes, a total that is not
                // the amount plus the deposit.
                Assert.Equal(0, PostReceipts(company, Receipt("", "10.00", customer: "C999"), out errors));
                Assert.Contains("does not exist", errors.Single());
                Assert.Equal(0, PostReceipts(company, Receipt("IN-6", "200.00"), out errors));
                Assert.Contains("more than", errors.Single());
                Assert.Equal(0, PostReceipts(company, Receipt("IN-6", "10.00").Replace("<total>10.00</total>", "<total>12.00</total>"), out errors));
                Assert.Contains("does not match the sum of receipt amounts", errors.Single());
            }
        }
    }
}
