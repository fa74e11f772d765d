/*
 * Integration tests that drive the private builders and mappers of Enquiries through Private.Call,
 * against a TestCompany database. Each test seeds rows with company.Execute, attaches a new
 * Enquiries to the company, and loads lists through the static getters, passing the company
 * connection by ref with a null transaction. Reply turns a list into the reply document, and
 * Values reads it back by XPath. Map cleans a request with Common.ReplaceUnwantedCharacters before
 * the private mapper turns it into the list a builder takes, so a mapping failure surfaces before
 * any build. CompanyWithItems supplies the shared inventory fixture for both inventory tests.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Xml;
using NorreLio.Classes;
using NorreLio.Integration.Inv;
using Xunit;

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// The enquiries, run behind the licence gate as their public methods run them: the list of
    /// everything, or of what the request's XML names, built into the reply's XML.
    /// </summary>
    public class EnquiriesTests
    {
        /// <summary>
        /// Read once when the class loads, so every row seeded in a run carries the same midnight
        /// date, even if the run crosses midnight.
        /// </summary>
        private static readonly DateTime Today = DateTime.Today;

        /// <summary>
        /// The enquiry reply: the root with the list's count as its total around what the builder
        /// writes (the inventory item builder writes the whole reply, counts filled in as the
        /// public methods do).
        /// </summary>
        private static XmlDocument Reply(Enquiries enquiries, string root, string builder, IList list)
        {
            // The builder's second parameter returns the body, so after the call the result is
            // read from slot 1 of this array rather than from the return value.
            object[] args = { list, null };
            Private.Call(enquiries, builder, args);
            string body = (string)args[1];
            // The inventory builder writes a complete document holding the literal placeholders
            // itemCount and serviceCount, so only their values are filled in. Every other builder
            // writes a bare fragment that needs the wrapping root.
            if (builder == "BuildInventoryItemsXML")
            {
                // Elements whose Type is ItemTypes.ITEM count as items, and the remainder of
                // list.Count counts as services. For P1 and P2 as ITEM and S1 as SERVICE, this
                // gives items 2 and services 1.
                int items = list.Cast<InventoryItem>().Count(i => i.Type == ItemTypes.ITEM);
                body = body.Replace("itemCount", items.ToString()).Replace("serviceCount", (list.Count - items).ToString());
            }
            else
            {
                // The total is the size of the list that was passed in. For example, two vendors
                // give total="2", and an empty list gives total="0" around an empty body.
                body = string.Format("<?xml version=\"1.0\" encoding=\"utf-8\" ?><{0} total=\"{1}\">{2}</{0}>", root, list.Count, body);
            }

            XmlDocument reply = new XmlDocument();
            // Throws XmlException if the filled-in text is not well formed, which fails the
            // calling test.
            reply.LoadXml(body);
            return reply;
        }

        /// <summary>
        /// Returns the inner text of every matching node in document order. Tests sort the result
        /// wherever the getter's order is not part of the expectation.
        /// </summary>
        private static string[] Values(XmlDocument reply, string path)
        {
            return reply.SelectNodes(path).Cast<XmlNode>().Select(n => n.InnerText).ToArray();
        }

        /// <summary>
        /// Calls a private mapper of Enquiries on the request's XML, cleaned as the public methods
        /// clean it.
        /// </summary>
        private static IList Map(Enquiries enquiries, string mapper, string xml)
        {
            // The mapper's object result is cast to IList, so a mapper that returns anything else
            // throws InvalidCastException here.
            return (IList)Private.Call(enquiries, mapper, Common.ReplaceUnwantedCharacters(xml));
        }

        [Fact]
        public void VendorEnquiryReturnsAllOrTheListed()
        {
            using (TestCompany company = new TestCompany())
            {
                // Both vendors share the city Durban, so the city search below has to return both
                // of them.
                company.Execute("insert into tblVendors (strVendName, strVendDesc, strCity, intDelMethod, dteLastUpdated, dteSince, strCurrency) values ('V1', 'Blue Sky', 'Durban', 0, @p0, @p0, 'USD')", Today);
                company.Execute("insert into tblVendors (strVendName, strVendDesc, strCity, intDelMethod, dteLastUpdated, dteSince, strCurrency) values ('V2', 'Green Leaf', 'Durban', 2, @p0, @p0, 'USD')", Today);
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                // The getters take the connection and the transaction by ref, so both must be
                // locals. The null transaction lets the getter run without one.
                XmlDocument all = Reply(enquiries, "vendorEnquiries", "BuildVendorsXML", AP.Vendors.GetAllVendors(ref connection, ref transaction));
                Assert.Equal("2", all.DocumentElement.GetAttribute("total"));
                // Sorted before comparing, because the getter's row order is not asserted.
                Assert.Equal(new[] { "Blue Sky", "Green Leaf" }, Values(all, "//vendor/name").OrderBy(n => n).ToArray());

                // The request's fields are search criteria; an unknown number finds nothing.
                XmlDocument listed = Reply(enquiries, "vendorEnquiries", "BuildVendorsXML", Map(enquiries, "MapVendors", "<vendors><vendor><number>V2</number></vendor><vendor><number>V9</number></vendor></vendors>"));
                // V9 matches no row, so only V2 comes back, and the missing number raises no
                // error.
                Assert.Equal(new[] { "V2" }, Values(listed, "//vendor/number"));
                listed = Reply(enquiries, "vendorEnquiries", "BuildVendorsXML", Map(enquiries, "MapVendors", "<vendors><vendor><city>Durban</city></vendor></vendors>"));
                // The single city criterion matches both seeded vendors, giving total 2.
                Assert.Equal("2", listed.DocumentElement.GetAttribute("total"));

                // A vendor without its term fails the build with its error, and the writer's file is closed.
                int openFiles = Directory.GetFiles("/proc/self/fd").Length;
                // A default-constructed vendor has no term, and the builder throws
                // NullReferenceException on it. The null is passed as the out slot.
                Assert.Throws<NullReferenceException>(() => Private.Call(enquiries, "BuildVendorsXML", new List<AP.Vendor> { new AP.Vendor() }, null));
                // An unchanged descriptor count after the throw shows that the writer's file was
                // closed on the failing path.
                Assert.Equal(openFiles, Directory.GetFiles("/proc/self/fd").Length);

                // Builds made at once, within the same second, each read back their own file.
                IList vendors = AP.Vendors.GetAllVendors(ref connection, ref transaction);
                // Forty builds run four at a time over one shared list and one Enquiries instance.
                // Each build's text is kept for comparison.
                string[] replies = Enumerable.Range(0, 40).AsParallel().WithDegreeOfParallelism(4).Select(i => Reply(enquiries, "vendorEnquiries", "BuildVendorsXML", vendors).OuterXml).ToArray();
                // Distinct must leave exactly one value, and it must equal the single-threaded
                // reply, so no build read another build's file.
                Assert.Equal(new[] { all.OuterXml }, replies.Distinct());

                // An unknown term searches by the vendors' default term, not the customers'.
                company.Execute("insert into tblTerms values ('N30', 0, 30, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0)");
                company.Execute("insert into tblTerms values ('N60', 0, 60, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0)");
                // V1 gets N60 and V2 gets N30.
                company.Execute("update tblVendors set strTerm = case strVendName when 'V1' then 'N60' else 'N30' end");
                // N90 matches no term row, yet the search returns V1, the vendor holding N60, and
                // not V2.
                Assert.Equal(new[] { "V1" }, Values(Reply(enquiries, "vendorEnquiries", "BuildVendorsXML", Map(enquiries, "MapVendors", "<vendors><vendor><term>N90</term></vendor></vendors>")), "//vendor/number"));

                // A vendor that fails a field check fails the enquiry with its message.
                Assert.Equal("The max length for city is 50.", Assert.Throws<InvalidUserOperationException>(() => Map(enquiries, "MapVendors", "<vendors><vendor><city>" + new string('x', 51) + "</city></vendor><vendor><number>V1</number></vendor></vendors>")).Message);
            }
        }

        [Fact]
        public void CustomerEnquiryReturnsAllOrTheListed()
        {
            using (TestCompany company = new TestCompany())
            {
                // The parameters bind in order as number, description, city and date. The one date
                // fills the updated, since and credit-limit-expiry columns.
                const string insert = "insert into tblCustomers (strCustName, strCustDesc, strCity, intDelMethod, dteUpdated, dteSince, dteCreditLimitExpiryDate, intPartialBackorders, strCurrency) values (@p0, @p1, @p2, 0, @p3, @p3, @p3, 0, 'USD')";
                company.Execute(insert, "C1", "Red Rock", "Pretoria", Today);
                company.Execute(insert, "C2", "Yellow Sun", "Polokwane", Today);
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "customerEnquiries", "BuildCustomersXML", AR.Customers.GetAllCustomers(ref connection, ref transaction));
                Assert.Equal(new[] { "Red Rock", "Yellow Sun" }, Values(all, "//customer/name").OrderBy(n => n).ToArray());

                // The unknown C9 is dropped, and only C1 comes back.
                XmlDocument listed = Reply(enquiries, "customerEnquiries", "BuildCustomersXML", Map(enquiries, "MapCustomers", "<customers><customer><number>C1</number></customer><customer><number>C9</number></customer></customers>"));
                Assert.Equal(new[] { "C1" }, Values(listed, "//customer/number"));
                // Only C2 is in Polokwane, so the city criterion narrows the result to one
                // customer.
                listed = Reply(enquiries, "customerEnquiries", "BuildCustomersXML", Map(enquiries, "MapCustomers", "<customers><customer><city>Polokwane</city></customer></customers>"));
                Assert.Equal(new[] { "C2" }, Values(listed, "//customer/number"));
                // The 51-character city is one over the limit, and the whole mapping fails even
                // though the second customer is valid.
                Assert.Equal("The max length for city is 50.", Assert.Throws<InvalidUserOperationException>(() => Map(enquiries, "MapCustomers", "<customers><customer><city>" + new string('x', 51) + "</city></customer><customer><number>C1</number></customer></customers>")).Message);
            }
        }

        [Fact]
        public void CustomerCategoryEnquiryReturnsAll()
        {
            using (TestCompany company = new TestCompany())
            {
                company.Execute("insert into tblCustomerCat (strCustCategory, strDesc, bitInactive, decInstallSaleFC, decArrPenalty) values ('RET', 'Retail', 0, 0, 0)");
                // WHO is seeded inactive so the inactive flag can be checked below.
                company.Execute("insert into tblCustomerCat (strCustCategory, strDesc, bitInactive, decInstallSaleFC, decArrPenalty) values ('WHO', 'Wholesale', 1, 0, 0)");
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "customerCategoryEnquiries", "BuildCustomerCategoriesXML", AR.Categories.GetAllItems(ref connection, ref transaction));
                Assert.Equal(new[] { "RET", "WHO" }, Values(all, "//customerCategory/name").OrderBy(n => n).ToArray());
                // The flag is written in lowercase, as "true".
                Assert.Equal("true", all.SelectSingleNode("//customerCategory[name='WHO']/inactive").InnerText);
            }
        }

        [Fact]
        public void InventoryCategoryEnquiryReturnsAllOrTheWebstoreOnes()
        {
            using (TestCompany company = new TestCompany())
            {
                company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, intMinMarginAction) values ('HW', 'Hardware', 0, 0)");
                company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, intMinMarginAction) values ('SW', 'Software', 0, 0)");
                // P1 is the only webstore item, and it sits in HW. P2 in SW is not on the
                // webstore.
                company.Execute("insert into tblInv (strPartNumber, strDesc, intType, strCategory, bitWebstoreItem) values ('P1', 'Widget', 1, 'HW', 1)");
                company.Execute("insert into tblInv (strPartNumber, strDesc, intType, strCategory, bitWebstoreItem) values ('P2', 'Editor', 1, 'SW', 0)");
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "inventoryCategoryEnquiries", "BuildInventoryCategoriesXML", Categories.GetAllItems(ref connection, ref transaction));
                Assert.Equal(new[] { "Hardware", "Software" }, Values(all, "//inventoryCategory/description").OrderBy(n => n).ToArray());

                // Only categories that hold a webstore item.
                XmlDocument webstore = Reply(enquiries, "inventoryCategoryEnquiries", "BuildInventoryCategoriesXML", Categories.GetWebstoreItems(ref connection, ref transaction));
                // SW holds no webstore item, so only HW is returned.
                Assert.Equal(new[] { "HW" }, Values(webstore, "//inventoryCategory/name"));
            }
        }

        [Fact]
        public void LocationEnquiryReturnsAllOrTheDefault()
        {
            using (TestCompany company = new TestCompany())
            {
                // BACK is added next to the MAIN location that the new company already has, as the
                // assertion below expects.
                company.Execute("insert into tblInvLoc values ('BACK', 'Back Store', 0, 1, 0, 0, 1, 1)");
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "inventoryLocationEnquiries", "BuildInventoryLocationXML", Locations.GetAllLocations(ref connection, ref transaction));
                Assert.Equal(new[] { "BACK", "MAIN" }, Values(all, "//inventoryLocation/name").OrderBy(n => n).ToArray());
                // The positional insert leaves BACK with custSales written as false.
                Assert.Equal("false", all.SelectSingleNode("//inventoryLocation[name='BACK']/custSales").InnerText);

                XmlDocument defaultOnly = Reply(enquiries, "inventoryLocationEnquiries", "BuildInventoryLocationXML", Locations.GetDefaultLocation(ref connection, ref transaction));
                // The default-location getter returns MAIN alone, and its reply marks it with
                // isDefault.
                Assert.Equal(new[] { "MAIN" }, Values(defaultOnly, "//inventoryLocation/name"));
                Assert.Equal("true", defaultOnly.SelectSingleNode("//isDefault").InnerText);
            }
        }

        /// <summary>
        /// A company with a stock item P1 in HW, a service S1 in SW and a stock item P2 in HW on
        /// the webstore, made by the inventory items job.
        /// </summary>
        private static TestCompany CompanyWithItems()
        {
            // The items are created through the maintenance path and then adjusted with direct
            // updates. The caller owns the returned company and has to dispose it.
            TestCompany company = MaintenanceTests.NewCompany();
            MaintenanceTests.MaintainAll<InventoryItem>(company, "<inventoryItems>" + MaintenanceTests.Item("P1", "Widget", "ITEM") + MaintenanceTests.Item("S1", "Fitting", "SERVICE") +
                                                                 MaintenanceTests.Item("P2", "Gadget", "ITEM") + "</inventoryItems>", 3);
            // S1 is moved to SW, so a category search for HW finds only the stock items.
            company.Execute("update tblInv set strCategory = 'SW' where strPartNumber = 'S1'");
            // P2 becomes the only webstore item, which the webstore assertions in both inventory
            // tests rely on.
            company.Execute("update tblInv set strCategory = 'HW', bitWebstoreItem = 1 where strPartNumber = 'P2'");
            // Gives P2 a Retail price, so the listed reply includes a pricelist entry.
            company.Execute("insert into tblInvPrice (strPartNumber, strPricelist, decSelling) values ('P2', 'Retail', 12.5)");
            return company;
        }

        [Fact]
        public void InventoryEnquiryReturnsAllTheListedOrTheWebstoreItems()
        {
            using (TestCompany company = CompanyWithItems())
            {
                // The on-hand value is set directly so it can be checked in the reply.
                company.Execute("update tblInv set decSumValue = 67.5 where strPartNumber = 'P2'");
                // The image bytes 1, 2 and 3 come back base64-encoded as "AQID".
                company.Execute("insert into tblInvImg values (1, 'P2', @p0, 1)", new byte[] { 1, 2, 3 });
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                // No root is passed, because the inventory builder writes the whole reply itself.
                XmlDocument all = Reply(enquiries, null, "BuildInventoryItemsXML", InventoryItems.GetAllItems(ref connection, ref transaction));
                // Two stock items and one service, counted by Reply from the item types.
                Assert.Equal("2", all.DocumentElement.GetAttribute("items"));
                Assert.Equal("1", all.DocumentElement.GetAttribute("services"));
                Assert.Equal(new[] { "P1", "P2", "S1" }, Values(all, "//inventoryItem/partNumber").OrderBy(n => n).ToArray());

                // Listing by part number returns the full item, including prices, value and
                // images.
                XmlDocument listed = Reply(enquiries, null, "BuildInventoryItemsXML", Map(enquiries, "MapInventoryItems", "<inventoryItems><inventoryItem><partNumber>P2</partNumber></inventoryItem></inventoryItems>"));
                Assert.Equal(new[] { "Gadget" }, Values(listed, "//inventoryItem/description"));
                Assert.Equal(12.5m, decimal.Parse(listed.SelectSingleNode("//pricelist[name='Retail']/sellingPrice").InnerText));
                Assert.Equal(67.5m, decimal.Parse(listed.SelectSingleNode("//sumOnHandValue").InnerText));
                Assert.Equal(new[] { "AQID" }, Values(listed, "//images/image/data"));
                // An empty partNumber element fails the mapping with the required-field message.
                Assert.Equal("Part Number is required.", Assert.Throws<InvalidUserOperationException>(() => Map(enquiries, "MapInventoryItems", "<inventoryItems><inventoryItem><partNumber /></inventoryItem></inventoryItems>")).Message);

                XmlDocument webstore = Reply(enquiries, null, "BuildInventoryItemsXML", InventoryItems.GetWebstoreItems(ref connection, ref transaction));
                Assert.Equal(new[] { "P2" }, Values(webstore, "//inventoryItem/partNumber"));
                // This flag comes back capitalised as "True", while the category and location
                // flags come back in lowercase.
                Assert.Equal("True", webstore.SelectSingleNode("//webstoreItem").InnerText);
            }
        }

        [Fact]
        public void InventoryEnquiryByCategoriesReturnsTheirItemsOrTheirWebstoreItems()
        {
            using (TestCompany company = CompanyWithItems())
            {
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;
                // The same HW request feeds both the all-items search and the webstore search.
                string request = "<categories><category><categoryName>HW</categoryName></category></categories>";

                // The mapped list is converted to a List of Category for the category getters. HW
                // holds P1 and P2, while S1 was moved to SW.
                XmlDocument byCategory = Reply(enquiries, null, "BuildInventoryItemsXML", InventoryItems.GetItemsByCategories(Map(enquiries, "MapInventoryCategories", request).Cast<Category>().ToList(), ref connection, ref transaction));
                Assert.Equal(new[] { "P1", "P2" }, Values(byCategory, "//inventoryItem/partNumber").OrderBy(n => n).ToArray());
                // An empty categoryName fails the mapping with the required-field message.
                Assert.Equal("Category Name is required.", Assert.Throws<InvalidUserOperationException>(() => Map(enquiries, "MapInventoryCategories", "<categories><category><categoryName /></category></categories>")).Message);

                XmlDocument webstore = Reply(enquiries, null, "BuildInventoryItemsXML", InventoryItems.GetWebstoreItemsByCategories(Map(enquiries, "MapInventoryCategories", request).Cast<Category>().ToList(), ref connection, ref transaction));
                Assert.Equal(new[] { "P2" }, Values(webstore, "//inventoryItem/partNumber"));
                // Only P2 is both in HW and on the webstore, so the items count is 1.
                Assert.Equal("1", webstore.DocumentElement.GetAttribute("items"));
            }
        }

        [Fact]
        public void InventoryAdjustmentEnquiryReturnsAllOrTheListed()
        {
            using (TestCompany company = new TestCompany())
            {
                // ADJ1 has a NULL department, and ADJ2 has department 2.
                company.Execute("insert into tblInvAdjDoc values ('ADJ1', @p0, 'Tester', 'MAIN', 'Count', 5300, 20, NULL)", Today);
                company.Execute("insert into tblInvAdjDoc values ('ADJ2', @p0, 'Tester', 'MAIN', 'Damage', 5300, -7.5, 2)", Today);
                // ADJ1 gets one line, and ADJ2 gets two lines, one for P2 and one for P1.
                company.Execute("insert into tblInvAdjDocDT values (1, 'P1', 2, 10, 20, 'ADJ1')");
                company.Execute("insert into tblInvAdjDocDT values (2, 'P2', -1, 5, -5, 'ADJ2')");
                company.Execute("insert into tblInvAdjDocDT values (1, 'P1', -0.25, 10, -2.5, 'ADJ2')");
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "inventoryAdjustmentsEnquiries", "BuildInventoryAdjustmentsXML", Adjustments.GetAllItems(ref connection, ref transaction));
                Assert.Equal(new[] { "ADJ1", "ADJ2" }, Values(all, "//inventoryAdjustment/docNumber").OrderBy(n => n).ToArray());
                // The NULL department is written as an empty element.
                Assert.Equal("", all.SelectSingleNode("//inventoryAdjustment[docNumber='ADJ1']/department").InnerText);

                // The mapper name is used as the class spells it. Listing ADJ2 returns it together
                // with its lines.
                XmlDocument listed = Reply(enquiries, "inventoryAdjustmentsEnquiries", "BuildInventoryAdjustmentsXML", Map(enquiries, "MapInventoryAjustments", "<inventoryAdjustments><inventoryAdjustment><docNumber>ADJ2</docNumber></inventoryAdjustment></inventoryAdjustments>"));
                Assert.Equal("1", listed.DocumentElement.GetAttribute("total"));
                Assert.Equal(new[] { "Damage" }, Values(listed, "//comment"));
                // Both of ADJ2's lines appear, in the order the builder writes them.
                Assert.Equal(new[] { "P1", "P2" }, Values(listed, "//line/partNumber"));
                Assert.Equal("2", listed.SelectSingleNode("//department").InnerText);
                Assert.Equal("Document Number is required.", Assert.Throws<InvalidUserOperationException>(() => Map(enquiries, "MapInventoryAjustments", "<inventoryAdjustments><inventoryAdjustment><docNumber /></inventoryAdjustment></inventoryAdjustments>")).Message);
            }
        }

        [Fact]
        public void TenderTypeEnquiryReturnsAllButSplitPaymentInDisplayOrder()
        {
            using (TestCompany company = new TestCompany())
            {
                // The positional values end up as glNumber 1000 and displayOrder 2 for Cash.
                // Account has no GL number and displayOrder 1.
                company.Execute("insert into tblTenderTypes values ('Cash', 'Cash', 1000, 0, 0, 2, 1, '', 0)");
                company.Execute("insert into tblTenderTypes values ('Account', 'On account', NULL, 0, 1, 1, 0, '', 0)");
                // Split Payment is seeded with displayOrder 3, but it is left out of the reply.
                company.Execute("insert into tblTenderTypes values ('Split Payment', 'Split', NULL, 0, 0, 3, 0, '', 0)");
                Enquiries enquiries = company.Attach(new Enquiries());
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                XmlDocument all = Reply(enquiries, "tenderTypesEnquiries", "BuildTenderTypesXML", TenderTypes.GetAllItems(ref connection, ref transaction));
                // The order follows displayOrder, so Account (1) comes before Cash (2), and Split
                // Payment is absent.
                Assert.Equal(new[] { "Account", "Cash" }, Values(all, "//tenderType/name"));
                Assert.Equal(new[] { "1", "2" }, Values(all, "//tenderType/displayOrder"));
                // Account's NULL GL number is written as an empty string.
                Assert.Equal(new[] { "", "1000" }, Values(all, "//tenderType/glNumber"));
                // Only Account is flagged on account.
                Assert.Equal(new[] { "true", "false" }, Values(all, "//tenderType/onAccount"));
            }
        }
    }
}
