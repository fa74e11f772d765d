using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;
using Xunit;

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// The maintenance jobs, run behind the licence gate as ProcessVendors, ProcessCustomers,
    /// ProcessSalesPersons and ProcessInventoryItems run them: map the XML, save each record in
    /// its own transaction, count the successes; then the rows are read back, also through the
    /// matching enquiry.
    /// </summary>
    public class MaintenanceTests
    {
        /// <summary>
        /// What a maintenance job does after the gate for records of the given kind (Vendor,
        /// Customer, SalesPerson, InventoryItem): the reply's success count, its total, and the
        /// error of each record that failed.
        /// </summary>
        internal static int Maintain<T>(TestCompany company, string xml, out int total, out List<string> errors) where T : Base
        {
            Maintenance maintenance = company.Attach(new Maintenance());
            string kind = typeof(T).Name;
            object[] args = { Common.ReplaceUnwantedCharacters(xml), null };
            List<T> valid = Private.Call<List<T>>(maintenance, "Map" + kind + "s", args);
            List<T> invalid = (List<T>)args[1];
            errors = invalid.Select(r => "Invalid XML: " + r.ErrorMessage).ToList();
            int success = 0;
            foreach (T record in valid)
            {
                object[] call = { record, null };
                if ((bool)Private.Call(maintenance, "Process" + kind, call))
                {
                    success++;
                }
                else
                {
                    errors.Add((string)call[1]);
                }
            }

            total = valid.Count + invalid.Count;
            return success;
        }

        internal static void MaintainAll<T>(TestCompany company, string xml, int count) where T : Base
        {
            int total;
            List<string> errors;
            int success = Maintain<T>(company, xml, out total, out errors);
            Assert.True(success == count && total == count, string.Join(" | ", errors));
        }

        /// <summary>
        /// The error of the single record that the job refused.
        /// </summary>
        private static string Refused<T>(TestCompany company, string xml) where T : Base
        {
            int total;
            List<string> errors;
            Assert.Equal(0, Maintain<T>(company, xml, out total, out errors));
            return Assert.Single(errors);
        }

        /// <summary>
        /// What a company sets up before its first records: a tax code and a term that are the
        /// defaults for vendors and customers, an account tender, vendor, customer and inventory
        /// categories, and an account set for services.
        /// </summary>
        internal static TestCompany NewCompany()
        {
            TestCompany company = new TestCompany();
            company.Execute("insert into tblTaxCodes (strTaxCode, intAllowedJournals, bitDefCBPayments, bitDefCBReceipts, bitDefVendors, strDescription, bitDefCustomers) values ('01', 0, 0, 0, 1, 'Standard', 1)");
            company.Execute("insert into tblTerms values ('N30', 0, 30, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0)");
            company.Execute("insert into tblTenderTypes values ('Account', 'On account', NULL, 0, 1, 1, 0, '', 0)");
            company.Execute("insert into tblVendorCat values ('GEN', 'General', 0)");
            company.Execute("insert into tblCustomerCat (strCustCategory, strDesc, bitInactive) values ('RET', 'Retail', 0)");
            company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, intMinMarginAction) values ('HW', 'Hardware', 0, 0)");
            company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, intMinMarginAction) values ('SW', 'Software', 0, 0)");
            company.Execute("insert into tblAccountSets (strAcctSet, intGLAsset, intGLRevenue, intGLExpCOGS, intGLVariance, blnService, blnInactive) values ('SERVICES', 1200, 4000, 5000, 5300, 1, 0)");
            company.Open();
            return company;
        }

        private static string Vendor(string number, string name, string extra = "")
        {
            return "<vendor><number>" + number + "</number><name>" + name + "</name>" + extra + "</vendor>";
        }

        private static string Customer(string number, string name, string extra = "")
        {
            return "<customer><number>" + number + "</number><name>" + name + "</name>" + extra + "</customer>";
        }

        internal static string Item(string part, string description, string type, string extra = "")
        {
            return "<inventoryItem><partNumber>" + part + "</partNumber><description>" + description + "</description><type>" + type + "</type>" + extra + "</inventoryItem>";
        }

        private static XmlDocument Enquiry(Enquiries enquiries, string builder, object list)
        {
            object[] args = { list, null };
            Assert.True((bool)Private.Call(enquiries, builder, args));
            XmlDocument reply = new XmlDocument();
            string body = (string)args[1];
            reply.LoadXml(body.StartsWith("<?xml") ? body : "<reply>" + body + "</reply>");
            return reply;
        }

        [Fact]
        public void VendorsAreAddedAndUpdated()
        {
            using (TestCompany company = NewCompany())
            {
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("V1", "Blue Sky", "<city>Cape Town</city><currencycode>USD</currencycode><term>N30</term><category>GEN</category><tendertype>Account</tendertype><field01>One</field01>") +
                                             Vendor("V2", "Green Leaf", "<contactname>Ann</contactname><accountglnumberap>2000</accountglnumberap>") + "</vendors>", 2);
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("V1", "Blue Sky Trading", "<city>Durban</city>") + "</vendors>", 1);

                DataTable rows = company.Query("select strVendName, strVendDesc, strCity, strTerm, strVendCategory, strTaxCode, strField1, intGLNumberAP from tblVendors order by strVendName");
                Assert.Equal(2, rows.Rows.Count);
                Assert.Equal(new object[] { "V1", "Blue Sky Trading", "Durban", "N30", "GEN", "01", "One" }, rows.Rows[0].ItemArray.Take(7).ToArray());
                Assert.Equal("Green Leaf", rows.Rows[1]["strVendDesc"]);
                Assert.Equal(2000, Convert.ToInt32(rows.Rows[1]["intGLNumberAP"]));

                // An update that names no GL account keeps the stored one.
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("V2", "Green Leaf") + "</vendors>", 1);
                Assert.Equal(2000, Convert.ToInt32(company.Scalar("select intGLNumberAP from tblVendors where strVendName = 'V2'")));

                Enquiries enquiries = company.Attach(new Enquiries());
                System.Data.SqlClient.SqlConnection connection = company.Connection;
                System.Data.SqlClient.SqlTransaction transaction = null;
                XmlDocument reply = Enquiry(enquiries, "BuildVendorsXML", Vendors.GetAllVendors(ref connection, ref transaction));
                Assert.Equal(new[] { "Blue Sky Trading", "Green Leaf" }, reply.SelectNodes("//vendor/name").Cast<XmlNode>().Select(n => n.InnerText).OrderBy(n => n).ToArray());
            }
        }

        [Fact]
        public void CustomersAreAddedAndUpdated()
        {
            using (TestCompany company = NewCompany())
            {
                MaintainAll<Customer>(company, "<customers>" + Customer("C1", "Red Rock", "<city>Pretoria</city><category>RET</category><email>red@example.com</email><creditlimit>500</creditlimit>") +
                                               Customer("C2", "Yellow Sun", "<contactname>Bob</contactname><field12>Twelve</field12>") + "</customers>", 2);
                // What the update leaves out is kept as stored.
                company.Execute("update tblCustomers set bitInvWorkflowSO = 1, intNAPrintMethod = 2, strDelMethodCode = 'ROAD', intGLNumberAR = 1100 where strCustName = 'C2'");
                MaintainAll<Customer>(company, "<customers>" + Customer("C2", "Yellow Sun Holdings", "<city>Polokwane</city>") + "</customers>", 1);
                Assert.Equal(new object[] { true, 2, "ROAD", 1100 }, company.Query("select bitInvWorkflowSO, intNAPrintMethod, strDelMethodCode, intGLNumberAR from tblCustomers where strCustName = 'C2'").Rows[0].ItemArray);

                DataTable rows = company.Query("select strCustName, strCustDesc, strCity, strTerm, strCustCategory, strTaxCode, strEmail from tblCustomers order by strCustName");
                Assert.Equal(2, rows.Rows.Count);
                Assert.Equal(new object[] { "C1", "Red Rock", "Pretoria", "N30", "RET", "01", "red@example.com" }, rows.Rows[0].ItemArray);
                Assert.Equal("Yellow Sun Holdings", rows.Rows[1]["strCustDesc"]);
                Assert.Equal("Polokwane", rows.Rows[1]["strCity"]);

                Enquiries enquiries = company.Attach(new Enquiries());
                System.Data.SqlClient.SqlConnection connection = company.Connection;
                System.Data.SqlClient.SqlTransaction transaction = null;
                XmlDocument reply = Enquiry(enquiries, "BuildCustomersXML", Customers.GetAllCustomers(ref connection, ref transaction));
                Assert.Equal(new[] { "Red Rock", "Yellow Sun Holdings" }, reply.SelectNodes("//customer/name").Cast<XmlNode>().Select(n => n.InnerText).OrderBy(n => n).ToArray());
            }
        }

        [Fact]
        public void SalesPersonsAreAddedAndUpdated()
        {
            using (TestCompany company = NewCompany())
            {
                MaintainAll<SalesPerson>(company, "<salesPersons><salesPerson><salesName>Ann</salesName><city>Cape Town</city><email>ann@example.com</email></salesPerson>" +
                                                  "<salesPerson><salesName>Ben</salesName><phone>555</phone></salesPerson></salesPersons>", 2);
                MaintainAll<SalesPerson>(company, "<salesPersons><salesPerson><salesName>Ann</salesName><city>George</city></salesPerson></salesPersons>", 1);

                DataTable rows = company.Query("select strSalesName, strCity, strPhone from tblSalesPersons order by strSalesName");
                Assert.Equal(2, rows.Rows.Count);
                Assert.Equal("George", rows.Rows[0]["strCity"]);
                Assert.Equal("555", rows.Rows[1]["strPhone"]);

                // A customer's sales person is looked up by name, and the customer enquiry shows it.
                MaintainAll<Customer>(company, "<customers>" + Customer("C1", "Red Rock", "<salesname>Ben</salesname>") + "</customers>", 1);
                Enquiries enquiries = company.Attach(new Enquiries());
                System.Data.SqlClient.SqlConnection connection = company.Connection;
                System.Data.SqlClient.SqlTransaction transaction = null;
                XmlDocument reply = Enquiry(enquiries, "BuildCustomersXML", Customers.GetAllCustomers(ref connection, ref transaction));
                Assert.Contains("Ben", reply.SelectSingleNode("//customer").InnerXml);
            }
        }

        [Fact]
        public void InventoryItemsAreAddedAndUpdated()
        {
            using (TestCompany company = NewCompany())
            {
                MaintainAll<InventoryItem>(company, "<inventoryItems>" + Item("P1", "Widget", "ITEM", "<standardcost>5.50</standardcost><reorderqty>3</reorderqty><buyunit>BOX</buyunit>") +
                                                    Item("S1", "Fitting", "SERVICE", "<field1>On site</field1>") + "</inventoryItems>", 2);
                MaintainAll<InventoryItem>(company, "<inventoryItems>" + Item("P1", "Blue Widget", "ITEM", "<category>SW</category>") + "</inventoryItems>", 1);

                DataTable rows = company.Query("select strPartNumber, strDesc, intType, strCategory, strBuyUnit from tblInv order by strPartNumber");
                Assert.Equal(2, rows.Rows.Count);
                Assert.Equal(new object[] { "P1", "Blue Widget", 1, "SW", "BOX" }, rows.Rows[0].ItemArray);
                Assert.Equal(4, rows.Rows[1]["intType"]);
                // Only stock items get a row for each location, with the account set of their type.
                Assert.Equal(new object[] { "P1", "MAIN", "DEFAULT" }, company.Query("select strPartNumber, strLocName, strAcctSet from tblInvExt").Rows.Cast<DataRow>().Single().ItemArray);

                Enquiries enquiries = company.Attach(new Enquiries());
                System.Data.SqlClient.SqlConnection connection = company.Connection;
                System.Data.SqlClient.SqlTransaction transaction = null;
                XmlDocument reply = Enquiry(enquiries, "BuildInventoryItemsXML", InventoryItems.GetAllItems(ref connection, ref transaction));
                Assert.Equal(new[] { "Blue Widget", "Fitting" }, reply.SelectNodes("//inventoryItem/description").Cast<XmlNode>().Select(n => n.InnerText).OrderBy(n => n).ToArray());
                Assert.Equal("MAIN", reply.SelectSingleNode("//inventoryItem[partNumber='P1']/locations/location/name").InnerText);
            }
        }

        [Fact]
        public void TooLongFieldsAreRefusedWithTheirMessage()
        {
            using (TestCompany company = NewCompany())
            {
                Assert.Equal("Invalid XML: The max length for vendor Name is 200.", Refused<Vendor>(company, "<vendors>" + Vendor("V1", new string('n', 201)) + "</vendors>"));
                Assert.Equal("Invalid XML: The max length for customer number is 50.", Refused<Customer>(company, "<customers>" + Customer(new string('c', 51), "Red Rock") + "</customers>"));
                Assert.Equal("Invalid XML: The max length for email is 250.", Refused<Customer>(company, "<customers>" + Customer("C1", "Red Rock", "<email>" + new string('e', 251) + "</email>") + "</customers>"));
                Assert.Equal("Invalid XML: The max length for sales name is 50.", Refused<SalesPerson>(company, "<salesPersons><salesPerson><salesName>" + new string('s', 51) + "</salesName></salesPerson></salesPersons>"));
                Assert.Equal("Invalid XML: The max length for description is 500.", Refused<InventoryItem>(company, "<inventoryItems>" + Item("P1", new string('d', 501), "ITEM") + "</inventoryItems>"));
                Assert.Equal("Invalid XML: Item Part Number is required.", Refused<InventoryItem>(company, "<inventoryItems>" + Item("", "Widget", "ITEM") + "</inventoryItems>"));
                Assert.Equal(0, Convert.ToInt32(company.Scalar("select (select count(*) from tblVendors) + (select count(*) from tblCustomers) + (select count(*) from tblSalesPersons) + (select count(*) from tblInv)")));
            }
        }

        [Fact]
        public void ARefusedRecordLeavesTheRestOfItsBatch()
        {
            using (TestCompany company = NewCompany())
            {
                int total;
                List<string> errors;
                Assert.Equal(1, Maintain<Vendor>(company, "<vendors>" + Vendor("V1", new string('n', 201)) + Vendor("V2", "Green Leaf") + "</vendors>", out total, out errors));
                Assert.Equal(2, total);
                Assert.Equal(1, Maintain<Customer>(company, "<customers>" + Customer("C1", "Red Rock", "<email>" + new string('e', 251) + "</email>") + Customer("C2", "Yellow Sun") + "</customers>", out total, out errors));
                Assert.Equal(2, total);
                Assert.Equal(1, Maintain<SalesPerson>(company, "<salesPersons><salesPerson><salesName>" + new string('s', 51) + "</salesName></salesPerson><salesPerson><salesName>Ben</salesName></salesPerson></salesPersons>", out total, out errors));
                Assert.Equal(2, total);
                Assert.Equal(1, Maintain<InventoryItem>(company, "<inventoryItems>" + Item("P1", new string('d', 501), "ITEM") + Item("P2", "Widget", "ITEM") + "</inventoryItems>", out total, out errors));
                Assert.Equal(2, total);
            }
        }

        [Fact]
        public void UnknownCodesFallBackOrAreRefused()
        {
            using (TestCompany company = NewCompany())
            {
                // An unknown currency, category or term becomes the company's default.
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("V1", "Blue Sky", "<currencycode>XYZ</currencycode><category>NONE</category><term>N99</term>") + "</vendors>", 1);
                Assert.Equal(new object[] { "USD", "GEN", "N30" }, company.Query("select strCurrency, strVendCategory, strTerm from tblVendors").Rows[0].ItemArray);

                // An unknown department or account is refused.
                Assert.Equal("Invalid XML: Invalid Department Description. Please enter valid Department Description", Refused<Vendor>(company, "<vendors>" + Vendor("V2", "Green Leaf", "<department>Nowhere</department>") + "</vendors>"));
                Assert.Equal("Invalid XML: Please enter valid Account Number!", Refused<Customer>(company, "<customers>" + Customer("C1", "Red Rock", "<accountglnumberar>9999</accountglnumberar>") + "</customers>"));

                // Without a default term a customer can't be added.
                company.Execute("update tblTerms set bitDefCustomers = 0");
                Assert.Contains("the Term is Blank", Refused<Customer>(company, "<customers>" + Customer("C1", "Red Rock") + "</customers>"));
            }
        }

        [Fact]
        public void NewNumbersFollowTheCodeConvention()
        {
            using (TestCompany company = NewCompany())
            {
                // First characters of the name (3): the prefix of the name and a running number.
                company.Execute("update tblCoOpts set intAPCodeConvention = 3, intAPCodeConSeg1CharCount = 3, strAPCodeConSeg1CharType = 'A', intAPCodeConSeg2CharCount = 3, strAPCodeConSeg2CharType = 'N'");
                company.Execute("update tblCoOpts set intARCodeConvention = 3, intARCodeConSeg1CharCount = 2, strARCodeConSeg1CharType = 'A', intARCodeConSeg2CharCount = 4, strARCodeConSeg2CharType = 'N'");
                company.Open();
                // A vendor without a number gets no defaults: the request names its term, tender and category.
                const string terms = "<term>N30</term><tendertype>Account</tendertype><category>GEN</category>";
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("", "Blue Sky", terms) + "</vendors>", 1);
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("", "blue water", terms) + "</vendors>", 1);
                MaintainAll<Customer>(company, "<customers>" + Customer("", "Red Rock") + "</customers>", 1);
                Assert.Equal(new object[] { "BLU001", "BLU002" }, company.Query("select strVendName from tblVendors order by strVendName").Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
                Assert.Equal("RE0001", company.Scalar("select strCustName from tblCustomers"));

                // Manual (1): the number is required, and each segment holds its kind of character.
                company.Execute("update tblCoOpts set intAPCodeConvention = 1");
                company.Open();
                MaintainAll<Vendor>(company, "<vendors>" + Vendor("ABC123", "Alpha") + "</vendors>", 1);
                Assert.Equal("Invalid XML: Vendor Number is required.", Refused<Vendor>(company, "<vendors>" + Vendor("", "Beta") + "</vendors>"));
                Assert.Contains("Manual - Format: Alpha Character Places: 3; Format: Numeric Character Places: 3 - Vendor Number  segment 1 doesn't comply", Refused<Vendor>(company, "<vendors>" + Vendor("AB1234", "Gamma") + "</vendors>"));

                // System generated (2): the number is required too.
                company.Execute("update tblCoOpts set intARCodeConvention = 2");
                company.Open();
                Assert.Equal("Invalid XML: Customer Number is required.", Refused<Customer>(company, "<customers>" + Customer("", "Blue Sky") + "</customers>"));
            }
        }
    }
}
