/*
 * Integration tests that drive the private mapping and processing methods of Documents through
 * reflection against a TestCompany database, then read the ledger tables back to check what was
 * stored. DocumentJob holds the shared loop: map an XML request into records, process each one,
 * and count successes and errors. It also holds the assertion helpers and the sum queries that
 * every posting test uses. Tests build their requests by string concatenation. Enquiry tests read
 * the reply that the method writes into its argument array, then repeat the same request
 * concurrently through AtOnce. Each test works in its own TestCompany, so nothing posted in one
 * test is seen by another.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using NorreLio.Classes;
using Xunit;

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// What a document job does after the licence gate: map the XML, process each record, count
    /// the successes (the reply's success and total).
    /// </summary>
    internal static class DocumentJob
    {
        /// <summary>
        /// Returns the number of records that processed successfully. The mapper is invoked with
        /// mapArgs, and its last slot is read back afterwards as the list of records it rejected.
        /// So that slot must be the mapper's output list, and callers pass null there. Rejected
        /// records become "Invalid XML: " errors, and failed processing adds the processor's own
        /// message. For example, two entries where one has a bad exchange rate give a return of 1,
        /// a total of 2 and one error.
        /// </summary>
        public static int Run(Documents documents, string mapper, object[] mapArgs, string processor, out int total, out List<string> errors)
        {
            // Only the records the mapper accepted come back here. Rejected ones are not in this
            // list and are never processed.
            IList valid = (IList)Private.Call(documents, mapper, mapArgs);
            // This is read after the mapper has run, because the mapper fills this slot during the
            // call.
            IList invalid = (IList)mapArgs[mapArgs.Length - 1];
            errors = invalid.Cast<Base>().Select(d => "Invalid XML: " + d.ErrorMessage).ToList();
            int success = 0;
            foreach (object record in valid)
            {
                // Second slot is the processor's error message. It is read back below only when
                // the processor returns false.
                object[] call = { record, null };
                if ((bool)Private.Call(documents, processor, call))
                {
                    success++;
                }
                else
                {
                    errors.Add((string)call[1]);
                }
            }

            // The total counts rejected and processed records together, so it matches the number
            // of documents in the request rather than the number of attempts.
            total = valid.Count + invalid.Count;
            return success;
        }

        /// <summary>
        /// Fails unless every record in the request mapped and processed. The joined errors become
        /// the assertion message, so a failure shows why each record was refused.
        /// </summary>
        public static void RunAll(Documents documents, string mapper, object[] mapArgs, string processor, int count)
        {
            int total;
            List<string> errors;
            int success = Run(documents, mapper, mapArgs, processor, out total, out errors);
            // Both checks are needed. Success alone would pass if the mapper silently dropped a
            // record, since the record would not count toward either success or total.
            Assert.True(success == count && total == count, string.Join(" | ", errors));
        }

        /// <summary>
        /// For requests holding exactly one bad document. Asserts that nothing succeeded and that
        /// one document was seen, then returns that document's single error, from either the mapper
        /// or the processor.
        /// </summary>
        public static string Error(Documents documents, string mapper, object[] mapArgs, string processor)
        {
            int total;
            List<string> errors;
            Assert.Equal(0, Run(documents, mapper, mapArgs, processor, out total, out errors));
            Assert.Equal(1, total);
            return errors.Single();
        }

        /// <summary>
        /// A Documents object on the company, with the currency format its public methods load.
        /// </summary>
        public static Documents Open(TestCompany company)
        {
            Documents documents = company.Attach(new Documents());
            // The currency format is set into the private field before any mapping, because the
            // mapping methods are called directly here rather than through the public methods that
            // would load it.
            Private.SetField(documents, "_currencyFormat", new clCurrencyFormat(company.Connection));
            return documents;
        }

        public static decimal Decimal(TestCompany company, string sql, params object[] values)
        {
            object value = company.Scalar(sql, values);
            // A sum over no rows comes back as DBNull, so an account with no matching entries
            // reads as 0 rather than failing the conversion.
            return value == null || value is DBNull ? 0m : Convert.ToDecimal(value);
        }

        /// <summary>
        /// Debits less credits posted to an account by the journals whose source matches.
        /// </summary>
        public static decimal Net(TestCompany company, string source, int account)
        {
            // The source is matched with LIKE, so "JE-%" covers every JE- document while a plain
            // document number matches only that journal.
            return Decimal(company, "select sum(E.decDebits) - sum(E.decCredits) from tblJournalEnt E inner join tblJournal J on E.lngJourID = J.lngJourID where J.strSource like @p0 and E.intGLNumber = @p1", source, account);
        }
    }

    public class GLDocumentsTests
    {
        /// <summary>
        /// Computed once when the type loads, in the yyyy-MM-dd form the document dates use, so
        /// every default docdate in a run is the same day.
        /// </summary>
        private static readonly string Today = DateTime.Today.ToString("yyyy-MM-dd");

        /// <summary>
        /// Builds one two-line entry, with the debit on the first account and the credit on the
        /// second. Both header totals carry the debit amount. So when debit and credit differ, as
        /// in JE-U with 100 and 90, the totals agree while the lines are out of balance.
        /// </summary>
        private static string JournalEntry(string docNo, string debitAccount, string creditAccount, string debit, string credit, string date = null)
        {
            return "<journalEntry><docno>" + docNo + "</docno><docdate>" + (date ?? Today) + "</docdate><comment>Entry " + docNo + "</comment><currencycode>USD</currencycode><exchangerate>1</exchangerate>" +
                   "<totaldebits>" + debit + "</totaldebits><totalcredits>" + debit + "</totalcredits><lines>" +
                   "<line><module>GL</module><lineno>1</lineno><accountnumber>" + debitAccount + "</accountnumber><debit>" + debit + "</debit><credit>0</credit></line>" +
                   "<line><module>GL</module><lineno>2</lineno><accountnumber>" + creditAccount + "</accountnumber><debit>0</debit><credit>" + credit + "</credit></line></lines></journalEntry>";
        }

        private static object[] JournalArgs(string xml)
        {
            // Wraps the entries in their root element. The null third slot is where the mapper
            // returns its rejected records.
            return new object[] { Common.ReplaceUnwantedCharacters("<journalEntries>" + xml + "</journalEntries>"), DocumentTypes.JE, null };
        }

        private static void PostJournals(TestCompany company, string xml, int count)
        {
            // Opens a fresh Documents each time, so each call maps with a newly loaded currency
            // format.
            DocumentJob.RunAll(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(xml), "ProcessJournalEntry", count);
        }

        /// <summary>
        /// A 0% tax code, the default for cash book payments and receipts, and the 15% code 01.
        /// </summary>
        private static void AddTaxCodes(TestCompany company)
        {
            // Both VAT codes below post to account 2300 for purchases and sales alike.
            company.Execute("insert into tblTaxDef (strTaxName, intPurchAcct, intSalesAcct) values ('VAT', 2300, 2300)");
            company.Execute("insert into tblTaxCodes (strTaxCode, intAllowedJournals, bitDefCBPayments, bitDefCBReceipts, bitDefVendors, strDescription, bitDefCustomers) values ('00', 0, 1, 1, 0, 'Zero rated', 0)");
            company.Execute("insert into tblTaxCodeExt (strTaxCode, strTaxName, intStatus, bitIncluded, decRate, bitRefundable) values ('00', 'VAT', 0, 0, 0, 1)");
            company.Execute("insert into tblTaxCodes (strTaxCode, intAllowedJournals, bitDefCBPayments, bitDefCBReceipts, bitDefVendors, strDescription, bitDefCustomers) values ('01', 0, 0, 0, 1, 'Standard', 1)");
            company.Execute("insert into tblTaxCodeExt (strTaxCode, strTaxName, intStatus, bitIncluded, decRate, bitRefundable) values ('01', 'VAT', 0, 0, 15, 1)");
        }

        /// <summary>
        /// Two entries, 100 and 50, both debit 5000 and credit 1000. The stored document lines
        /// total 150 on 5000, and the journals net +150 on 5000 and −150 on the bank.
        /// </summary>
        [Fact]
        public void JournalEntriesArePostedAndStored()
        {
            using (TestCompany company = new TestCompany())
            {
                PostJournals(company, JournalEntry("JE-A", "5000", "1000", "100", "100") + JournalEntry("JE-B", "5000", "1000", "50", "50"), 2);

                Assert.Equal(2m, DocumentJob.Decimal(company, "select count(*) from tblJournalEntryDoc where strJEDocID in ('JE-A', 'JE-B')"));
                Assert.Equal(150m, DocumentJob.Decimal(company, "select sum(decDebits) from tblJournalEntryDocDT where intGLNumber = 5000"));
                Assert.Equal(150m, DocumentJob.Net(company, "JE-%", 5000));
                Assert.Equal(-150m, DocumentJob.Net(company, "JE-%", 1000));
            }
        }

        [Fact]
        public void JournalEntryRules()
        {
            using (TestCompany company = new TestCompany())
            {
                // Unbalanced lines, and an unknown account, are rejected by the mapper.
                Assert.Contains("unbalanced", DocumentJob.Error(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(JournalEntry("JE-U", "5000", "1000", "100", "90")), "ProcessJournalEntry"));
                // Account 9999 is used here as an account number that does not exist in the
                // ledger.
                Assert.Contains("does not exist", DocumentJob.Error(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(JournalEntry("JE-X", "9999", "1000", "100", "100")), "ProcessJournalEntry"));

                // So is an allocation to a profit centre that does not exist.
                string allocated = JournalEntry("JE-P", "5000", "1000", "5", "5").Replace("<credit>0</credit></line>", "<credit>0</credit><profitcenters><center><name>NOPE</name><amount>5</amount><percentage>100</percentage></center></profitcenters></line>");
                // Only the debit line carries the allocation, because the Replace matches the text
                // that ends the first line, where the credit is 0.
                Assert.Contains("Profit Center Name", DocumentJob.Error(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(allocated), "ProcessJournalEntry"));

                // A date outside the current and the last financial year is refused at posting.
                Assert.Contains("out of range", DocumentJob.Error(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(JournalEntry("JE-C", "5000", "1000", "100", "100", "2020-06-30")), "ProcessJournalEntry"));
                // A date that is not a date is refused by the mapper.
                Assert.Contains("Document Date", DocumentJob.Error(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(JournalEntry("JE-D", "5000", "1000", "100", "100", "soon")), "ProcessJournalEntry"));
                // None of the five refused entries above left a stored document, whether it was
                // refused by the mapper or at posting.
                Assert.Equal(0m, DocumentJob.Decimal(company, "select count(*) from tblJournalEntryDoc"));

                // An exchange rate that is not a number is refused, and the entries after it are still posted.
                int total;
                List<string> errors;
                // JE-R fails in the mapper but JE-S still posts. The result is 1 success out of 2,
                // with the single error being JE-R's.
                Assert.Equal(1, DocumentJob.Run(DocumentJob.Open(company), "MapJournalEntriesNew", JournalArgs(JournalEntry("JE-R", "5000", "1000", "5", "5").Replace("<exchangerate>1<", "<exchangerate>one<") + JournalEntry("JE-S", "5000", "1000", "5", "5")), "ProcessJournalEntry", out total, out errors));
                Assert.Equal(2, total);
                Assert.Contains("Exchange Rate", errors.Single());
                // Exactly 5 on 5000 shows JE-S posted once and that nothing from JE-R reached the
                // journals.
                Assert.Equal(5m, DocumentJob.Net(company, "JE-S", 5000));

                // A document number in use gets the next generated number, and the counter moves on.
                PostJournals(company, JournalEntry("JE-A", "5000", "1000", "10", "10"), 1);
                // The second JE-A clashes with the first and is stored as JE-000000001, the first
                // generated number. Its 20 debit is what the next assertion finds.
                PostJournals(company, JournalEntry("JE-A", "5000", "1000", "20", "20"), 1);
                Assert.Equal(20m, DocumentJob.Decimal(company, "select sum(decDebits) from tblJournalEntryDocDT where strJEDocID = 'JE-000000001'"));
                // The last-ID counter reads 1 after one generated number was used.
                Assert.Equal(1m, DocumentJob.Decimal(company, "select lngJENumber from tblLastIDs"));

                // A line on the output tax account, with the sales tax its contra takes on 200 excluding tax.
                AddTaxCodes(company);
                // The purchase account is cleared and 2300 is given class 1 before posting the tax
                // line below.
                company.Execute("update tblTaxDef set intPurchAcct = 0");
                company.Execute("update tblAccounts set intAccClass = 1 where intGLNumber = 2300");
                // A single line credits 30 to 2300 with code 01 on 200 excluding tax; 15% of 200
                // is 30. The line names 4000 as its GL account, so the assertion that follows
                // expects 4000 to be debited the same 30.
                PostJournals(company, "<journalEntry><docno>JE-T</docno><docdate>" + Today + "</docdate><comment>Tax on sales</comment><currencycode>USD</currencycode><exchangerate>1</exchangerate><lines>" +
                                      "<line><module>GL</module><lineno>1</lineno><accountnumber>2300</accountnumber><debit>0</debit><credit>30</credit><glaccountnumber>4000</glaccountnumber><taxcode>01</taxcode><amountexcl>200</amountexcl></line></lines></journalEntry>", 1);
                Assert.Equal(30m, DocumentJob.Net(company, "JE-T", 4000));

                // The lines of an entry in euro at 2 are 2 to 1 at home, as its totals are.
                Documents documents = DocumentJob.Open(company);
                // The euro currency is added after the Documents object is opened. This case only
                // maps the entry and never processes it.
                company.Execute("insert into tblCurrency (strCurrency, strCurrencyName, strSymbol, strThousandsSep, strDecimalSymbol, intDecimals, strCentsName) values ('EUR', 'Euro', 'E', ',', '.', 2, 'Cent')");
                object[] euro = JournalArgs(JournalEntry("JE-E", "5000", "1000", "5", "5").Replace("USD</currencycode><exchangerate>1<", "EUR</currencycode><exchangerate>2<"));
                // Calling the mapper directly returns the mapped entries without posting them, so
                // the home amounts can be read from the lines.
                GL.JournalEntry entry = ((List<GL.JournalEntry>)Private.Call(documents, "MapJournalEntriesNew", euro)).Single();
                // Each line's 5 in euro at rate 2 becomes 10 at home, the same conversion the
                // totals get.
                Assert.Equal(new[] { 10m, 10m }, new[] { entry.Lines[0].Debit, entry.Lines[1].Credit });
            }
        }

        [Fact]
        public void ReceiptAndPaymentJournalsPostAgainstTheBank()
        {
            using (TestCompany company = new TestCompany())
            {
                // Tax codes must exist before the clTaxCodes objects below are built on this
                // connection.
                AddTaxCodes(company);
                company.Open();
                // RP-A pays 100 plus 15 tax at code 01, so 115 in total, updated in detail. RP-B
                // receives 50 and 30 without tax, so 80 in total, updated to the bank in summary.
                string xml = "<receiptAndPaymentJournals>" +
                    "<receiptAndPaymentJournal><docno>RP-A</docno><docdate>" + Today + "</docdate><accountnumber>1000</accountnumber><comment>Rent paid</comment><currencycode>USD</currencycode><exchangerate>1</exchangerate>" +
                    "<paymentstotal>115</paymentstotal><receiptstotal>0</receiptstotal><updatemethod>DETAIL</updatemethod>" +
                    "<paymentlines><line><lineno>1</lineno><accountnumber>5000</accountnumber><taxcode>01</taxcode><amount>100</amount><tax>15</tax><total>115</total></line></paymentlines><receiptlines></receiptlines></receiptAndPaymentJournal>" +
                    "<receiptAndPaymentJournal><docno>RP-B</docno><docdate>" + Today + "</docdate><accountnumber>1000</accountnumber><comment>Cash sales</comment><currencycode>USD</currencycode><exchangerate>1</exchangerate>" +
                    "<paymentstotal>0</paymentstotal><receiptstotal>80</receiptstotal><updatemethod>Update Bank in Summary</updatemethod>" +
                    "<paymentlines></paymentlines><receiptlines><line><lineno>1</lineno><accountnumber>4000</accountnumber><amount>50</amount><tax>0</tax><total>50</total></line>" +
                    "<line><lineno>2</lineno><accountnumber>4000</accountnumber><amount>30</amount><tax>0</tax><total>30</total></line></receiptlines></receiptAndPaymentJournal></receiptAndPaymentJournals>";

                Documents documents = DocumentJob.Open(company);
                SqlConnection connection = company.Connection;
                // Input and output tax codes are set into the private fields before mapping, since
                // the receipt and payment mapper is called directly rather than through a public
                // method.
                Private.SetField(documents, "_taxCodesAP", new clTaxCodes(modTxFunctions.PL_TaxType.INPUTTYPE, ref connection));
                Private.SetField(documents, "_taxCodesAR", new clTaxCodes(modTxFunctions.PL_TaxType.OUTPUTTYPE, ref connection));
                DocumentJob.RunAll(documents, "MapReceiptAndPaymentJournals", new object[] { Common.ReplaceUnwantedCharacters(xml), DocumentTypes.JE, null }, "ProcessReceiptAndPaymentJournal", 2);

                // The payment's tax goes to the tax code's account, the total out of the bank.
                Assert.Equal(100m, DocumentJob.Net(company, "RP-A", 5000));
                // The 15 lands on 2300, the VAT definition's purchase account, because code 01
                // belongs to that definition.
                Assert.Equal(15m, DocumentJob.Net(company, "RP-A", 2300));
                Assert.Equal(-115m, DocumentJob.Net(company, "RP-A", 1000));
                Assert.Equal(-80m, DocumentJob.Net(company, "RP-B", 4000));
                // Both receipt lines together reach the bank as 80, one amount credited to 4000
                // against one debit to the bank.
                Assert.Equal(80m, DocumentJob.Net(company, "RP-B", 1000));
            }
        }

        [Fact]
        public void DepartmentsAreAddedAndUpdated()
        {
            using (TestCompany company = new TestCompany())
            {
                // The department mapper takes the XML and a null slot for its rejected records,
                // and no currency format is set for it.
                Documents documents = company.Attach(new Documents());
                DocumentJob.RunAll(documents, "MapDepartments", new object[] { "<departments><department><dpt>1000</dpt><description>Sales</description></department><department><dpt>2000</dpt><description>Admin</description></department></departments>", null }, "ProcessDepartment", 2);
                Assert.Equal("Sales", company.Scalar("select strDesc from tblDepartments where intDept = 1000"));
                Assert.Equal("Admin", company.Scalar("select strDesc from tblDepartments where intDept = 2000"));

                // An existing number is renamed; a number the ledger refuses, or a description in
                // use by another department, is rejected.
                DocumentJob.RunAll(documents, "MapDepartments", new object[] { "<departments><department><dpt>2000</dpt><description>Office</description></department></departments>", null }, "ProcessDepartment", 1);
                Assert.Equal("Office", company.Scalar("select strDesc from tblDepartments where intDept = 2000"));
                // Number 999 is below the range the ledger accepts, so the department is refused.
                Assert.Contains("between 1000 and 9999", DocumentJob.Error(documents, "MapDepartments", new object[] { "<departments><department><dpt>999</dpt><description>X</description></department></departments>", null }, "ProcessDepartment"));
                // Number 3000 is new, but its description "Sales" already belongs to department
                // 1000.
                Assert.Contains("already has the description", DocumentJob.Error(documents, "MapDepartments", new object[] { "<departments><department><dpt>3000</dpt><description>Sales</description></department></departments>", null }, "ProcessDepartment"));
            }
        }

        [Fact]
        public void GeneralLedgerBalanceEnquiryListsTheDaysEntries()
        {
            using (TestCompany company = new TestCompany())
            {
                // Opening balances of 1000 go on both the bank and account 3000. A balance forward
                // therefore exists before JE-A moves 100 out of the bank.
                company.Execute("update tblAccounts set decOpenBalance = 1000, decBalance = 1000 where intGLNumber in (1000, 3000)");
                PostJournals(company, JournalEntry("JE-A", "5000", "1000", "100", "100"), 1);

                // The middle slot is null on entry and receives the XML reply.
                object[] args = { "<generalLedger><options>Current Year</options><sortedby>Date</sortedby><asat>" + Today + "</asat><accountlines>" +
                                  "<line><lineno>1</lineno><accountnumber>5000</accountnumber><accountname>Cost of Sales</accountname></line>" +
                                  "<line><lineno>2</lineno><accountnumber>1000</accountnumber><accountname>Bank</accountname></line></accountlines></generalLedger>", null, DocumentTypes.JE };
                Assert.True(Private.Call<bool>(company.Attach(new Documents()), "MapGeneralLedgerBalance", args));
                string reply = (string)args[1];
                Assert.True(reply.Contains("Balance Forward"), reply);
                // JE-A should appear once under each requested account, 5000 and 1000. Splitting
                // on the tag gives one more piece than the number of times it occurs.
                Assert.Equal(2, reply.Split(new[] { "<Source>JE-A</Source>" }, StringSplitOptions.None).Length - 1);

                // The running amount starts from the balance forward: the bank's last row is its balance.
                string lastAmount = reply.Substring(reply.LastIndexOf("<Amount>") + 8).Split('<')[0];
                // The bank is the last requested account, so the final running amount must equal
                // its stored balance: balance forward plus the day's entries.
                Assert.Equal(DocumentJob.Decimal(company, "select decBalance from tblAccounts where intGLNumber = 1000"), decimal.Parse(lastAmount));

                // Enquiries made at once, in the same second, each write their own file.
                AtOnce(company, "MapGeneralLedgerBalance", args[0]);
            }
        }

        [Fact]
        public void GeneralLedgerAccountEnquiryGivesTheBankBalance()
        {
            using (TestCompany company = new TestCompany())
            {
                PostJournals(company, JournalEntry("JE-A", "5000", "1000", "100", "100"), 1);

                object[] args = { "<generalAccountmaster><accountnumber>1000</accountnumber><description>Bank</description></generalAccountmaster>", null, DocumentTypes.JE };
                Assert.True(Private.Call<bool>(company.Attach(new Documents()), "MapGeneralLedgerAccount", args));
                // A non-zero bank balance keeps the following balance check from passing on an
                // empty value.
                decimal balance = DocumentJob.Decimal(company, "select decBalance from tblAccounts where intGLNumber = 1000");
                Assert.NotEqual(0m, balance);
                Assert.Contains("<AccountNo>1000</AccountNo>", (string)args[1]);
                // The expected text is the stored balance in its default string form, as the reply
                // is checked to contain it exactly.
                Assert.Contains("<Balance>" + company.Scalar("select decBalance from tblAccounts where intGLNumber = 1000") + "</Balance>", (string)args[1]);
                AtOnce(company, "MapGeneralLedgerAccount", args[0]);

                // An account that is not a reconciled bank account gives no report.
                args = new object[] { "<generalAccountmaster><accountnumber>5000</accountnumber><description>Cost of Sales</description></generalAccountmaster>", null, DocumentTypes.JE };
                // Account 5000 is a cost account, so the enquiry returns false.
                Assert.False(Private.Call<bool>(company.Attach(new Documents()), "MapGeneralLedgerAccount", args));
            }
        }

        [Fact]
        public void SalesTaxEnquiryDescribesTheTaxCode()
        {
            using (TestCompany company = new TestCompany())
            {
                AddTaxCodes(company);
                // Each salesTax element is read on the same connection.
                object[] args = { "<salesTaxes><salesTax><taxcode>01</taxcode><description>Standard</description></salesTax><salesTax><taxcode>00</taxcode><description>Zero rated</description></salesTax></salesTaxes>", null, DocumentTypes.JE };
                Assert.True(Private.Call<bool>(company.Attach(new Documents()), "MapSalesTax", args));
                // Both tax codes name VAT, so this tag is present whichever code the reply lists
                // first.
                Assert.Contains("<TaxName>VAT</TaxName>", (string)args[1]);
                Assert.Contains("<TaxCode>01</TaxCode>", (string)args[1]);
                Assert.Contains("<Refundable>Yes</Refundable>", (string)args[1]);
                AtOnce(company, "MapSalesTax", args[0]);
            }
        }

        /// <summary>
        /// Runs the enquiry four times at once, each on its own connection as each public call has,
        /// in rounds: each call in the same second must still find its own reply.
        /// </summary>
        private static void AtOnce(TestCompany company, string enquiry, object request)
        {
            // Each call builds its own connection and its own Documents object and sets the
            // connection into the private field. No state is shared between concurrent calls
            // except the database.
            Func<bool> enquire = () =>
            {
                using (SqlConnection connection = new SqlConnection(company.Connection.ConnectionString))
                {
                    Documents documents = new Documents();
                    Private.SetField(documents, "connection", connection);
                    // The arguments are passed in the same order as the enquiry tests above:
                    // request, null reply slot, then document type.
                    return Private.Call<bool>(documents, enquiry, request, null, DocumentTypes.JE);
                }
            };
            // Thirty rounds of four simultaneous calls make it likely that several calls fall
            // within the same second.
            for (int i = 0; i < 30; i++)
            {
                // A degree of parallelism of 4 asks for all four calls to run together. Every one
                // of them must return true, so a call that lost its reply to another fails the
                // round.
                Assert.Equal(new[] { true, true, true, true }, Enumerable.Range(0, 4).AsParallel().WithDegreeOfParallelism(4).Select(n => enquire()).ToArray());
            }
        }
    }
}
