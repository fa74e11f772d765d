/*
 * Imports vendor, customer, sales person and inventory item records from caller-supplied XML into
 * the accounting database and answers with an XML status report for each batch. Each public
 * Process method stores the company setting, runs the licensing and compatibility checks, refuses
 * the IND and BUS editions, and then passes the cleaned XML to its Map method. The Map method
 * builds one object per record element and splits the objects into a valid list and an invalid
 * list. Each valid object then goes to a per-record Process method, which saves it inside its own
 * transaction and closes the connection afterwards. The connection and transaction fields are the
 * shared state: Map lookups and saves both receive them by reference, so the connection must be
 * assigned before mapping starts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Integration.AP;
using System.Xml;
using NorreLio.Classes;
using NorreLio.Integration.AR;
using NorreLio.Integration.GL;
using Customers = NorreLio.Integration.AR.Customers;
using Vendors = NorreLio.Integration.AP.Vendors;

namespace NorreLio.Integration
{
    /// <summary>
    /// Keeps one database connection and the current transaction as instance fields, so a single
    /// instance serves one import call at a time. Every public method replaces the connection with
    /// a fresh one from Common before any mapping begins.
    /// </summary>
    public class Maintenance
    {
        /// <summary>
        /// Assigned by each public method from Common.GetSqlConnection and then passed by ref into
        /// every lookup and save, so a callee may replace it. Mapping can leave it open, and each
        /// per-record save closes it again in its finally block.
        /// </summary>
        SqlConnection connection;
        /// <summary>
        /// Null until a per-record save begins a transaction, and set back to null after a commit.
        /// Map lookups receive whatever this field holds at that moment, which on a new instance is
        /// null.
        /// </summary>
        SqlTransaction transaction;

        /// <summary>
        /// This Function Will Process Vendors.
        /// </summary>
        /// <param name="settingName">Company Account To Which Data Will Be Inserted.
        /// If Value Is 0, Default Settings Are Used</param>
        /// <param name="xmlString">Xml Vendor String</param>
        /// <returns>string</returns>
        public string ProcessVendors(string settingName, string xmlString)
        {
            // Stored in static Common state before any check runs, so the licensing, connection
            // and edition checks below all work against this setting. Because the value is static,
            // it is not limited to this instance.
            Common.SettingName = settingName;
            string resultStr = string.Empty;
            try
            {
                // A licensing or compatibility failure returns the message that Common wrote into
                // resultStr as the whole answer, with no vendors element. The edition checks
                // further down throw to the caller instead.
                if (!Common.CheckAPILicensing(out resultStr))
                {
                    return resultStr;
                }

                // The connection has to exist before mapping, because MapVendors passes it by ref
                // to every lookup. Later code opens it only when its State is not Open.
                connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(connection, out resultStr))
                {
                    return resultStr;
                }

                // Only editions other than IND and BUS may continue. Both rejections throw
                // InvalidUserOperationException, which the catch below rethrows, so the caller
                // receives an exception rather than a status document.
                if (Common.Edition == DatabaseEdition.IND)
                {
                    throw new InvalidUserOperationException("Vendors cannot be maintained through the API for Zaltetro Accounting Individual.");
                }

                if (Common.Edition == DatabaseEdition.BUS)
                {
                    throw new InvalidUserOperationException("Vendors cannot be maintained through the API for Zaltetro Accounting Business.");
                }

                // Cleaning runs before parsing, so whatever Common strips never reaches
                // XmlDocument.LoadXml. Malformed XML still makes MapVendors throw, and that
                // exception leaves this method without any report.
                xmlString = Common.ReplaceUnwantedCharacters(xmlString);
                List<Vendor> invVend = null;
                // MapVendors fills invVend through its out parameter with a list on every normal
                // return, so the Count used below never meets null once the call has returned.
                List<Vendor> vendList = MapVendors(xmlString, out invVend);

                // The header is written before any save, so the success attribute holds the
                // literal placeholder successCount until it is swapped for the real number after
                // the loop. Convert.ToChar(34) supplies the double quote around each attribute
                // value. For example, 3 parsed records plus 1 rejected record give total="4".
                resultStr = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><vendors success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invVend.Count + vendList.Count);
                bool success = false;
                string errMessage = string.Empty;
                int successCount = 0;
                // Valid records are saved one at a time, each in its own transaction, so a failure
                // rolls back only that vendor and the loop carries on with the next one.
                foreach (Vendor vend in vendList)
                {
                    // errMessage is overwritten on every call and is empty after a success, so
                    // each entry reports only its own outcome.
                    success = ProcessVendor(vend, out errMessage);
                    if (success) { successCount++; }
                    resultStr += string.Format("<vendor><number>{0}</number><status>{1}</status><errorMessage>{2}</errorMessage></vendor>", vend.Number, (success ? "SUCCESS" : "FAILED"), errMessage);
                }

                // Rejected records are written after the processed ones. The report therefore
                // lists the valid vendors in document order first, then every record MapVendors
                // rejected, each with status Invalid XML and the message caught while mapping it.
                foreach (Vendor vend in invVend)
                {
                    resultStr += string.Format("<vendor><number>{0}</number><status>{1}</status><errorMessage>{2}</errorMessage></vendor>", vend.Number, "Invalid XML", vend.ErrorMessage);
                }

                // For example, 3 valid vendors of which 2 save, plus 1 rejected record, turn the
                // header into success="2" total="4" followed by four vendor entries.
                resultStr = resultStr.Replace("successCount", successCount.ToString());
                resultStr += "</vendors>";
            }
            catch (Exception ex)
            {
                // Any exception that gets here, such as an edition rejection or an XML parse error
                // from MapVendors, propagates to the caller. Per-record save errors never arrive
                // here because ProcessVendor catches them and turns them into a FAILED entry.
                throw ex;
            }
            return resultStr;
        }

        /// <summary>
        /// This Function Will Process Customers.
        /// </summary>
        /// <param name="settingName">Company Account To Which Data Will Be Inserted.
        /// If Value Is 0, Default Settings Are Used</param>
        /// <param name="xmlString">Xml Customer String</param>
        /// <returns>string</returns>
        public string ProcessCustomers(string settingName, string xmlString)
        {
            // Follows the same sequence as ProcessVendors: the static setting is stored first,
            // then licensing, connection, compatibility and edition are checked before any XML is
            // read.
            Common.SettingName = settingName;
            string resultStr = string.Empty;
            try
            {
                if (!Common.CheckAPILicensing(out resultStr))
                {
                    return resultStr;
                }

                // MapCustomers reaches the database through this connection for the number, term,
                // sales person and other lookups, so it must be assigned before mapping.
                connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(connection, out resultStr))
                {
                    return resultStr;
                }

                // Both edition rejections throw rather than return, so the caller sees an
                // exception instead of a customers document.
                if (Common.Edition == DatabaseEdition.IND)
                {
                    throw new InvalidUserOperationException("Customers cannot be maintained through the API for Zaltetro Accounting Individual.");
                }

                if (Common.Edition == DatabaseEdition.BUS)
                {
                    throw new InvalidUserOperationException("Customers cannot be maintained through the API for Zaltetro Accounting Business.");
                }

                xmlString = Common.ReplaceUnwantedCharacters(xmlString);
                List<Customer> invCust = null;
                // invCust always comes back as a list. Records whose mapping threw, including
                // those rejected by the Term check at the end of MapCustomers, end up there.
                List<Customer> custList = MapCustomers(xmlString, out invCust);

                // The total counts parsed and rejected customers together. The success attribute
                // keeps the placeholder successCount until the loop has counted the saves.
                resultStr = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><customers success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invCust.Count + custList.Count);
                bool success = false;
                string errMessage = string.Empty;
                int successCount = 0;
                foreach (Customer cust in custList)
                {
                    // ProcessCustomer chooses Edit or New from the Exists flag set by the lookup
                    // during mapping, and it closes the connection before returning.
                    success = ProcessCustomer(cust, out errMessage);
                    if (success) { successCount++; }
                    resultStr += string.Format("<customer><number>{0}</number><status>{1}</status><errorMessage>{2}</errorMessage></customer>", cust.Number, (success ? "SUCCESS" : "FAILED"), errMessage);
                }

                foreach (Customer cust in invCust)
                {
                    // A rejected customer reports the number its object held when mapping failed.
                    // If the failure happened before Customers.GetDetails returned, that is the
                    // number of the fresh object, not the submitted text.
                    resultStr += string.Format("<customer><number>{0}</number><status>{1}</status><errorMessage>{2}</errorMessage></customer>", cust.Number, "Invalid XML", cust.ErrorMessage);
                }

                // The placeholder is filled only after every save, and the closing tag is appended
                // last, so the document is complete only on this path.
                resultStr = resultStr.Replace("successCount", successCount.ToString());
                resultStr += "</customers>";
            }
            catch (Exception ex)
            {
                // Parse errors from MapCustomers and edition rejections propagate from here.
                // Individual save failures are already recorded in the report.
                throw ex;
            }
            return resultStr;
        }

        /// <summary>
        /// This Function Will Process Sales Persons.
        /// </summary>
        /// <param name="settingName">Company Account To Which Data Will Be Inserted.
        /// If Value Is 0, Default Settings Are Used</param>
        /// <param name="xmlString">Xml Sales Person String</param>
        /// <returns>string</returns>
        public string ProcessSalesPersons(string settingName, string xmlString)
        {
            // Uses the same check order as the vendor and customer imports, except that sales
            // persons are identified by name instead of by number.
            Common.SettingName = settingName;
            string resultStr = string.Empty;
            try
            {
                if (!Common.CheckAPILicensing(out resultStr))
                {
                    return resultStr;
                }

                // Assigned before mapping because MapSalesPersons looks up each name through
                // SalesPersons.GetDetails on this connection.
                connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(connection, out resultStr))
                {
                    return resultStr;
                }

                // The IND and BUS editions are both refused with an exception before the XML is
                // parsed.
                if (Common.Edition == DatabaseEdition.IND)
                {
                    throw new InvalidUserOperationException("Sales Persons cannot be maintained through the API for Zaltetro Accounting Individual.");
                }

                if (Common.Edition == DatabaseEdition.BUS)
                {
                    throw new InvalidUserOperationException("Sales Persons cannot be maintained through the API for Zaltetro Accounting Business.");
                }

                xmlString = Common.ReplaceUnwantedCharacters(xmlString);
                List<SalesPerson> invalidSalesPersons = null;
                // Records are matched on the exact element name salesPerson, so a differently
                // cased element such as salesperson is not picked up as a record.
                List<SalesPerson> salesPersonList = MapSalesPersons(xmlString, out invalidSalesPersons);

                // Entries are keyed by salesName rather than by number. The total again adds
                // parsed and rejected records together.
                resultStr = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><salesPersons success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invalidSalesPersons.Count + salesPersonList.Count);
                bool success = false;
                string errMessage = string.Empty;
                int successCount = 0;
                foreach (SalesPerson salesPerson in salesPersonList)
                {
                    // Each save runs in its own transaction. A failed save leaves FAILED and the
                    // exception message in its entry, and the loop continues.
                    success = ProcessSalesPerson(salesPerson, out errMessage);
                    if (success) { successCount++; }
                    resultStr += string.Format("<salesPerson><salesName>{0}</salesName><status>{1}</status><errorMessage>{2}</errorMessage></salesPerson>", salesPerson.SalesName, (success ? "SUCCESS" : "FAILED"), errMessage);
                }

                foreach (SalesPerson salesPerson in invalidSalesPersons)
                {
                    // A rejected sales person reports whatever SalesName its object held when
                    // mapping threw.
                    resultStr += string.Format("<salesPerson><salesName>{0}</salesName><status>{1}</status><errorMessage>{2}</errorMessage></salesPerson>", salesPerson.SalesName, "Invalid XML", salesPerson.ErrorMessage);
                }

                // successCount is substituted only once the loop has finished; until then the
                // header still contains the placeholder text.
                resultStr = resultStr.Replace("successCount", successCount.ToString());
                resultStr += "</salesPersons>";
            }
            catch (Exception ex)
            {
                // Exceptions from parsing or from the edition checks reach the caller with their
                // original type.
                throw ex;
            }
            return resultStr;
        }

        /// <summary>
        /// This Function Will Process Inventory Items.
        /// </summary>
        /// <param name="settingName">Company Account To Which Data Will Be Inserted.
        /// If Value Is 0, Default Settings Are Used</param>
        /// <param name="xmlString">Xml Inventory Item String</param>
        /// <returns>string</returns>
        public string ProcessInventoryItems(string settingName, string xmlString)
        {
            // Runs the same setting, licensing, connection, compatibility and edition sequence as
            // the other three imports.
            Common.SettingName = settingName;
            string resultStr = string.Empty;
            try
            {
                if (!Common.CheckAPILicensing(out resultStr))
                {
                    return resultStr;
                }

                // MapInventoryItems may open this connection itself for the unit-of-measure
                // fallback query, so it must be assigned before mapping.
                connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(connection, out resultStr))
                {
                    return resultStr;
                }

                // The IND and BUS editions are rejected with an exception; every other edition
                // proceeds to parsing.
                if (Common.Edition == DatabaseEdition.IND)
                {
                    throw new InvalidUserOperationException("Inventory Items cannot be maintained through the API for Zaltetro Accounting Individual.");
                }

                if (Common.Edition == DatabaseEdition.BUS)
                {
                    throw new InvalidUserOperationException("Inventory Items cannot be maintained through the API for Zaltetro Accounting Business.");
                }

                xmlString = Common.ReplaceUnwantedCharacters(xmlString);
                List<InventoryItem> invalidItems = null;
                // invalidItems holds the rejected items and invItemList holds the valid ones.
                List<InventoryItem> invItemList = MapInventoryItems(xmlString, out invalidItems);

                // Item entries use partNumber as their identifying element, filled from the item's
                // Number property. The total adds parsed and rejected items together.
                resultStr = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryItems success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invalidItems.Count + invItemList.Count);
                bool success = false;
                string errMessage = string.Empty;
                int successCount = 0;
                foreach (InventoryItem invItem in invItemList)
                {
                    // ProcessInventoryItem decides between Edit and New from the Exists flag on
                    // the object that InventoryItems.GetDetails returned during mapping.
                    success = ProcessInventoryItem(invItem, out errMessage);
                    if (success) { successCount++; }
                    resultStr += string.Format("<inventoryItem><partNumber>{0}</partNumber><status>{1}</status><errorMessage>{2}</errorMessage></inventoryItem>", invItem.Number, (success ? "SUCCESS" : "FAILED"), errMessage);
                }

                foreach (InventoryItem invItem in invalidItems)
                {
                    // Rejected items are reported as Invalid XML with the mapping exception's
                    // message, after all of the processed items.
                    resultStr += string.Format("<inventoryItem><partNumber>{0}</partNumber><status>{1}</status><errorMessage>{2}</errorMessage></inventoryItem>", invItem.Number, "Invalid XML", invItem.ErrorMessage);
                }

                // For example, 5 valid items that all save, with no rejects, give success="5"
                // total="5".
                resultStr = resultStr.Replace("successCount", successCount.ToString());
                resultStr += "</inventoryItems>";
            }
            catch (Exception ex)
            {
                // An XmlException from LoadXml or an edition rejection leaves the method through
                // here, and the caller receives no partial report.
                throw ex;
            }
            return resultStr;
        }

        /// <summary>
        /// Generate List Of Vendors Based On Xml String
        /// </summary>
        /// <param name="xmlString">Xml string to map vendors on</param>
        /// <param name="invalidVend">Xml With Invalid Vendors</param>
        List<Vendor> MapVendors(string xmlString, out List<Vendor> invalidVend)
        {
            // Returns the valid vendors and hands back the rejected ones through invalidVend. Both
            // lists are created up front, so the out value is a list on every normal return.
            List<Vendor> vendList = new List<Vendor>();
            List<Vendor> inValidVendList = new List<Vendor>();
            try
            {
                // The whole string is parsed in one step. A malformed document throws from
                // LoadXml, bypasses the per-record handling and is rethrown by the outer catch.
                XmlDocument Doc = new XmlDocument();
                Doc.LoadXml(xmlString);
                // GetElementsByTagName matches the exact, case-sensitive name vendor at any depth.
                // The child switch below lower-cases names, so child elements match in any case
                // but the record element does not.
                XmlNodeList vendorNodes = Doc.GetElementsByTagName("vendor");
                Vendor vend = null;
                // Each vendor element is mapped inside its own try block, so a bad field rejects
                // only that record and parsing continues with the next one.
                foreach (XmlNode nodeA in vendorNodes)
                {
                    try
                    {
                        // The record starts from this fresh object. The number case replaces it
                        // with the object Vendors.GetDetails returns, so any field read before
                        // <number> is lost, and number should be the first child.
                        vend = new Vendor();
                        // Children are read in document order and each case sets one property.
                        // Element names with no matching case are ignored, and a repeated element
                        // overwrites the earlier value.
                        for (int childCountA = 0; childCountA < nodeA.ChildNodes.Count; childCountA++)
                        {
                            XmlNode childNode = nodeA.ChildNodes[childCountA];
                            switch (childNode.Name.ToLower())
                            {
                                case "number":
                                    string num = string.Empty;
                                    // A number is mandatory only under the system-generated and
                                    // manual conventions. Under the first-characters-of-name
                                    // convention an empty number is allowed, because the name case
                                    // generates one.
                                    if (Common.CompanyOptions.APCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_SYSTEMGENAUTOKEYCODES || Common.CompanyOptions.APCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES)
                                    {
                                        if (childNode.InnerText.Length == 0)
                                        {
                                            throw new InvalidUserOperationException("Vendor Number is required.");
                                        }
                                    }

                                    // The 50-character limit applies under every convention and is
                                    // checked before the text is used.
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for vendor number is 50.");
                                    }

                                    num = childNode.InnerText;

                                    // Under manual codes the number is split into two segments:
                                    // the first APCodeConSeg1CharCount characters and the
                                    // remainder. A number shorter than that count makes Substring
                                    // throw, which rejects the record with that exception's
                                    // message. The length of the remainder is not compared with
                                    // the segment 2 count.
                                    if (Common.CompanyOptions.APCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES)
                                    {
                                        string strSeg1 = string.Empty;
                                        string strSeg2 = string.Empty;
                                        string errStr = string.Empty;

                                        strSeg1 = num.Substring(0, Common.CompanyOptions.APCodeConSeg1CharCount);
                                        strSeg2 = num.Substring(Common.CompanyOptions.APCodeConSeg1CharCount);
                                        // Type A rejects any numeric character and type N requires
                                        // every character to be numeric, using char.IsNumber,
                                        // which also counts non-ASCII numeric characters. Any
                                        // other type letter skips the check. For example, with a
                                        // count of 3 and types A then N, ABC123 passes while
                                        // AB1234 fails in segment 1.
                                        if (Common.CompanyOptions.APCodeConSeg1CharType == "A")
                                        {
                                            for (int i = 0; i < strSeg1.Length; i++)
                                            {
                                                if (char.IsNumber(strSeg1, i))
                                                {
                                                    errStr = string.Format("Vendor Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", vend.Number);
                                                }
                                            }
                                        }
                                        else if (Common.CompanyOptions.APCodeConSeg1CharType == "N")
                                        {
                                            for (int i = 0; i < strSeg1.Length; i++)
                                            {
                                                if (!char.IsNumber(strSeg1, i))
                                                {
                                                    errStr = string.Format("Vendor Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", vend.Number);
                                                }
                                            }
                                        }

                                        // Segment 2 is checked after segment 1, and errStr keeps
                                        // only the last message written. When both segments fail,
                                        // the message from the segment 2 loop is the one reported.
                                        if (Common.CompanyOptions.APCodeConSeg2CharType == "A")
                                        {
                                            for (int i = 0; i < strSeg2.Length; i++)
                                            {
                                                if (char.IsNumber(strSeg2, i))
                                                {
                                                    errStr = string.Format("Vendor Number {0} segment 2 doesn't comply with the Coding Convention Specified in Company Options", vend.Number);
                                                }
                                            }
                                        }
                                        else if (Common.CompanyOptions.APCodeConSeg2CharType == "N")
                                        {
                                            for (int i = 0; i < strSeg2.Length; i++)
                                            {
                                                if (!char.IsNumber(strSeg2, i))
                                                {
                                                    errStr = string.Format("Vendor Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", vend.Number);
                                                }
                                            }
                                        }

                                        // The thrown message combines the convention, both segment
                                        // formats and the failure. Inside this block the
                                        // convention is always manual, so with counts 3 and 4 and
                                        // types A and N it reads Manual - Format: Alpha Character
                                        // Places: 3; Format: Numeric Character Places: 4 -
                                        // followed by the segment message.
                                        if (errStr.Length > 0)
                                        {
                                            string convention = Common.CompanyOptions.APCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES ? "Manual" : "System Generated";
                                            string strPlaces1 = string.Format("Format: {0} Character Places: {1}", Common.CompanyOptions.APCodeConSeg1CharType == "A" ? "Alpha" : "Numeric", Common.CompanyOptions.APCodeConSeg1CharCount);
                                            string strPlaces2 = string.Format("Format: {0} Character Places: {1}", Common.CompanyOptions.APCodeConSeg2CharType == "A" ? "Alpha" : "Numeric", Common.CompanyOptions.APCodeConSeg2CharCount);
                                            throw new InvalidUserOperationException(string.Format("{0} - {1}", string.Format("{0} - {1}; {2}", convention, strPlaces1, strPlaces2), errStr));
                                        }
                                    }

                                    // The lookup result replaces vend outright. Its Exists flag
                                    // later selects Edit or New in ProcessVendor, and it also
                                    // gates number generation in the name case.
                                    vend = Vendors.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "name":
                                    // A name is required under every convention and is limited to
                                    // 200 characters.
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Vendor Name is required.");
                                    }

                                    if (childNode.InnerText.Length > 200)
                                    {
                                        throw new InvalidUserOperationException("The max length for vendor Name is 200.");
                                    }

                                    vend.Name = childNode.InnerText;
                                    // Only a vendor that does not exist yet, under the
                                    // first-characters-of-name convention, gets a generated
                                    // number, so an existing vendor's number is never rebuilt from
                                    // a changed name. If <name> comes before <number>, this test
                                    // runs on the fresh object, and the number lookup then
                                    // replaces vend, discarding the name and any generated number.
                                    if (!vend.Exists && Common.CompanyOptions.APCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_FIRSTCHARNAME)
                                    {
                                        // The prefix is the name with spaces removed, cut to the
                                        // segment 1 count and upper-cased. For example, Acme Tools
                                        // with a count of 3 becomes AcmeTools, then Acm, then ACM.
                                        // A space-stripped name shorter than the count makes
                                        // Substring throw and rejects the record, and a type other
                                        // than A or N keeps the whole stripped name.
                                        string keyPromptValue = vend.Name.Replace(" ", "");
                                        if (Common.CompanyOptions.APCodeConSeg1CharType == "A")
                                        {
                                            keyPromptValue = keyPromptValue.Substring(0, Common.CompanyOptions.APCodeConSeg1CharCount);
                                        }
                                        else if (Common.CompanyOptions.APCodeConSeg1CharType == "N")
                                        {
                                            keyPromptValue = keyPromptValue.Substring(0, Common.CompanyOptions.APCodeConSeg1CharCount);
                                        }
                                        // GenerateNumber receives the AP module and the prefix. An
                                        // empty result counts as failure and rejects the record
                                        // with InvalidOperationException.
                                        vend.Number = Common.GenerateNumber(Module.AP, keyPromptValue.ToUpper(), ref connection, ref transaction);
                                        if (vend.Number.Length == 0)
                                        {
                                            throw new InvalidOperationException("Unable to Generate Vendor Number");
                                        }
                                    }
                                    break;

                                case "contactname":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for contact name is 100.");
                                    }

                                    vend.Contact = childNode.InnerText;
                                    break;

                                case "street1":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 1 is 100.");
                                    }

                                    vend.Street1 = childNode.InnerText;
                                    break;

                                case "street2":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 2 is 100.");
                                    }

                                    vend.Street2 = childNode.InnerText;
                                    break;

                                case "city":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for city is 50.");
                                    }

                                    vend.City = childNode.InnerText;
                                    break;

                                case "province":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for province is 50.");
                                    }

                                    vend.Province = childNode.InnerText;
                                    break;

                                case "postal":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for postal code is 20.");
                                    }

                                    vend.Postal = childNode.InnerText;
                                    break;

                                case "countrycode":
                                    if (childNode.InnerText.Length > 10)
                                    {
                                        throw new InvalidUserOperationException("The max length for country code is 10.");
                                    }

                                    // The stored code is whatever CheckIfCountryCodeExists
                                    // returns, not the raw text, after the 10-character check.
                                    vend.CountryCode = Countries.CheckIfCountryCodeExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "phone":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for phone number is 50.");
                                    }

                                    vend.PhoneNumber = childNode.InnerText;
                                    break;

                                case "cell":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for cell number is 50.");
                                    }

                                    vend.CellNumber = childNode.InnerText;
                                    break;

                                case "fax":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for fax number is 50.");
                                    }

                                    vend.FaxNumber = childNode.InnerText;
                                    break;

                                case "website":
                                    if (childNode.InnerText.Length > 200)
                                    {
                                        throw new InvalidUserOperationException("The max length for website is 200.");
                                    }

                                    vend.WebSite = childNode.InnerText;
                                    break;

                                case "email":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for email is 50.");
                                    }
                                    vend.EmailMain = childNode.InnerText;
                                    break;

                                case "vat":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for vat number is 50.");
                                    }
                                    vend.VATNumber = childNode.InnerText;
                                    break;

                                case "ck":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for CK number is 50.");
                                    }
                                    vend.CKNumber = childNode.InnerText;
                                    break;

                                case "term":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for term is 50.");
                                    }

                                    // Term, tender type, category, currency, department and tax
                                    // code are all resolved through database lookups on the shared
                                    // connection and the current transaction. Each of them
                                    // therefore depends on the connection being assigned before
                                    // mapping.
                                    vend.Term = Terms.GetDetails(Module.AP, childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "tendertype":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for tender type is 20.");
                                    }

                                    // An empty tender type falls back to the on-account tender
                                    // type from TenderTypes.GetOnAccount instead of being left
                                    // blank.
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        vend.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                                    }
                                    else
                                    {
                                        vend.TenderType = TenderTypes.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                    }
                                    break;

                                case "category":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for category is 20.");
                                    }

                                    vend.Category = AP.Categories.CheckIfCategoryExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "currencycode":
                                    if (childNode.InnerText.Length > 3)
                                    {
                                        throw new InvalidUserOperationException("The max length for currency code is 3.");
                                    }

                                    vend.CurrencyCode = Currencies.CheckIfCurrencyExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "department":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for department is 50.");
                                    }

                                    vend.Department = Departments.GetDepartmentID(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "tradediscountperc":
                                    if (childNode.InnerText.Length > 0)
                                    {
                                        // Convert.ToDecimal parses with the current culture and
                                        // throws on non-numeric text, which rejects the record.
                                        // Empty text leaves TradeDiscount as the object already
                                        // had it.
                                        vend.TradeDiscount = Convert.ToDecimal(childNode.InnerText);
                                    }
                                    break;

                                case "delmethod":
                                    // The text is upper-cased before Enum.Parse, so letter case
                                    // does not matter. A name outside DeliveryMethods throws and
                                    // rejects the record, and empty text gives POST.
                                    vend.DeliveryMethod = childNode.InnerText.Length > 0 ? (DeliveryMethods)Enum.Parse(typeof(DeliveryMethods), childNode.InnerText.ToUpper()) : DeliveryMethods.POST;
                                    break;

                                case "vendortype":
                                    // Empty text gives VendorType.NONE. The expense account case
                                    // reads this value, so <vendorType> must come before
                                    // <expenseAccount> for the EXPENSE requirement to apply.
                                    vend.VendorType = childNode.InnerText.Length > 0 ? (VendorType)Enum.Parse(typeof(VendorType), childNode.InnerText.ToUpper()) : VendorType.NONE;
                                    break;

                                case "expenseaccount":
                                    // Only an EXPENSE vendor with an empty account is rejected.
                                    // Any other text is stored without a database check.
                                    if (vend.VendorType == VendorType.EXPENSE && childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Expense Account Required For Vendors Of Type Expense.");
                                    }

                                    vend.ExpenseAccount = childNode.InnerText;
                                    break;

                                case "invoiceworkflownew":
                                    // The three workflow flags go through Common.GetBooleanValue
                                    // with different second arguments: true for the new and PO
                                    // flags, false for GRV.
                                    vend.InvoiceWorkflowNew = Common.GetBooleanValue(childNode.InnerText, true);
                                    break;

                                case "invoiceworkflowgrv":
                                    vend.InvWorkflowGRV = Common.GetBooleanValue(childNode.InnerText, false);
                                    break;
                                case "invoiceworkflowpo":
                                    vend.InvWorkflowPO = Common.GetBooleanValue(childNode.InnerText, true);
                                    break;

                                case "buyername":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for buyer name is 50.");
                                    }

                                    vend.BuyerName = childNode.InnerText;
                                    break;

                                case "accountglnumberap":

                                    // A non-empty account number must match intGLNumber in
                                    // tblAccounts. The parameterised query may open the shared
                                    // connection, which then stays open until the next save closes
                                    // it. Empty text is stored as it is, with no lookup.
                                    if (!string.IsNullOrEmpty(childNode.InnerText))
                                    {
                                        if (connection.State != ConnectionState.Open)
                                        {
                                            connection.Open();
                                        }

                                        SqlCommand cmd = new SqlCommand("SELECT * FROM tblAccounts  where intGLNumber = @AccountNumber", connection, transaction);
                                        cmd.Parameters.AddWithValue("@AccountNumber", childNode.InnerText);
                                        // ExecuteScalar returns null when no row matches, and that
                                        // rejects the record. Otherwise the first column of the
                                        // first row is stored as text, so the saved value comes
                                        // from the table rather than from the input. On a match
                                        // the query runs twice.
                                        if (cmd.ExecuteScalar() != null)
                                        {
                                            vend.AccountGLNumberAP = cmd.ExecuteScalar().ToString();
                                        }
                                        else
                                        {
                                            throw new InvalidUserOperationException("Please enter valid Account Number!");
                                        }
                                    }
                                    else
                                    {
                                        vend.AccountGLNumberAP = childNode.InnerText;
                                    }
                                    break;

                                case "accountglnumberprepay":

                                    // The prepay account follows the same rule as the AP account:
                                    // a non-empty number must exist in tblAccounts, and empty text
                                    // is kept without a lookup.
                                    if (!string.IsNullOrEmpty(childNode.InnerText))
                                    {
                                        if (connection.State != ConnectionState.Open)
                                        {
                                            connection.Open();
                                        }

                                        SqlCommand cmd = new SqlCommand("SELECT * FROM tblAccounts  where intGLNumber = @AccountNumber", connection, transaction);
                                        cmd.Parameters.AddWithValue("@AccountNumber", childNode.InnerText);
                                        if (cmd.ExecuteScalar() != null)
                                        {
                                            vend.AccountGLNumberPrePay = cmd.ExecuteScalar().ToString();
                                        }
                                        else
                                        {
                                            throw new InvalidUserOperationException("Please enter valid Account Number!");
                                        }
                                    }
                                    else
                                    {
                                        vend.AccountGLNumberPrePay = childNode.InnerText;
                                    }
                                    break;

                                case "taxcode":
                                    // Tax codes are resolved for the AP module and have no length
                                    // check of their own.
                                    vend.TaxCode = TaxCodes.CheckIfTaxCodeExists(Module.AP, childNode.InnerText, ref connection, ref transaction);
                                    break;

                                // Vendor custom fields 1 to 12 share a 50-character limit, half of
                                // the 100 characters allowed for customer custom fields.
                                case "field01":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 1 is 50.");
                                    }
                                    vend.Field01 = childNode.InnerText;
                                    break;

                                case "field02":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 2 is 50.");
                                    }
                                    vend.Field02 = childNode.InnerText;
                                    break;

                                case "field03":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 3 is 50.");
                                    }
                                    vend.Field03 = childNode.InnerText;
                                    break;

                                case "field04":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 4 is 50.");
                                    }
                                    vend.Field04 = childNode.InnerText;
                                    break;

                                case "field05":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 5 is 50.");
                                    }
                                    vend.Field05 = childNode.InnerText;
                                    break;

                                case "field06":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 6 is 50.");
                                    }
                                    vend.Field06 = childNode.InnerText;
                                    break;

                                case "field07":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 7 is 50.");
                                    }
                                    vend.Field07 = childNode.InnerText;
                                    break;

                                case "field08":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 8 is 50.");
                                    }
                                    vend.Field08 = childNode.InnerText;
                                    break;

                                case "field09":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 9 is 50.");
                                    }
                                    vend.Field09 = childNode.InnerText;
                                    break;

                                case "field10":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 10 is 50.");
                                    }
                                    vend.Field10 = childNode.InnerText;
                                    break;

                                case "field11":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 11 is 50.");
                                    }
                                    vend.Field11 = childNode.InnerText;
                                    break;

                                case "field12":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 12 is 50.");
                                    }
                                    vend.Field12 = childNode.InnerText;
                                    break;

                                case "notes":
                                    // Notes take up to 4000 characters, the largest limit in the
                                    // vendor map.
                                    if (childNode.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for notes is 4000.");
                                    }
                                    vend.Notes = childNode.InnerText;
                                    break;
                            }
                        }

                        // Only a record that passed every case without an exception reaches the
                        // valid list.
                        vendList.Add(vend);
                    }
                    catch (Exception ex)
                    {
                        // The message of whatever failed, whether a length check, a lookup or a
                        // parse, becomes the record's ErrorMessage. The object kept is whatever
                        // vend held at that moment, so a failure inside the number case reports
                        // the fresh object's number.
                        vend.ErrorMessage = ex.Message;
                        inValidVendList.Add(vend);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // The out parameter is assigned only after the loop, so on the rethrow path the caller
            // receives neither list.
            invalidVend = inValidVendList;
            return vendList;
        }

        /// <summary>
        /// Insert Or Update Vendor In Database
        /// </summary>
        /// <param name="vendor">Vendor Object To Be Saved</param>
        /// <param name="errorMessage">Error Message In Case Of Failed Save</param>
        /// <returns>True If Successfully Saves Otherwise, False</returns>
        bool ProcessVendor(Vendor vendor, out string errorMessage)
        {
            // Saves one vendor in a transaction of its own. It reports the outcome through the
            // return value and the message through errorMessage, and it never throws.
            bool success = false;
            string errStr = string.Empty;
            try
            {
                // The connection is opened here when needed, because the previous record's save
                // closed it in its finally block, and mapping may or may not have left it open.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                // The new transaction is stored in the shared field, so Vendors.Save, which
                // receives it by ref, runs its statements inside it.
                transaction = connection.BeginTransaction();

                Vendor origVen = null;
                // Edit is chosen for vendors that GetDetails found and New for the rest. The value
                // Save returns is replaced by true once Commit succeeds, so only an exception
                // marks the record FAILED.
                success = Vendors.Save(vendor.Exists ? Action.Edit : Action.New, vendor, ref connection, ref transaction, out origVen);
                transaction.Commit();
                // Clearing the field after the commit stops later code from using a transaction
                // that has already finished.
                if (transaction != null) { transaction = null; }
                success = true;
                errStr = string.Empty;
            }
            catch (Exception ex)
            {
                // Any exception, from Open, Save or Commit, triggers a rollback when a transaction
                // exists and becomes a false result carrying the exception message.
                if (transaction != null)
                {
                    transaction.Rollback();
                }
                success = false;
                errStr = ex.Message;
            }
            finally
            {
                // The connection is closed after every record, whatever the outcome. Errors from
                // Close are swallowed so they cannot replace the save result already decided.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }
            errorMessage = errStr;
            return success;
        }

        /// <summary>
        /// Generate List Of Customers Based On Xml String
        /// </summary>
        /// <param name="xmlString">Xml string to map customers on</param>
        /// <param name="invalidCust">Xml With Invalid Customers</param>
        List<Customer> MapCustomers(string xmlString, out List<Customer> invalidCust)
        {
            // Builds customers in two passes over each record's children. The first pass handles
            // only number, so the looked-up object is in place before the second pass sets any
            // other field. Element order within a customer therefore does not matter, unlike in
            // the vendor map.
            List<Customer> custList = new List<Customer>();
            List<Customer> inValidCustList = new List<Customer>();
            try
            {
                XmlDocument Doc = new XmlDocument();
                Doc.LoadXml(xmlString);
                XmlNodeList customerNodes = Doc.GetElementsByTagName("customer");
                Customer cust = null;
                foreach (XmlNode nodeA in customerNodes)
                {
                    try
                    {
                        cust = new Customer();
                        // Position of the shippingLocations child, or -1 when it is absent. If
                        // that element appears more than once, the last one wins.
                        int shipLocIndex = -1;

                        // First pass: only number is handled, so the object returned by
                        // Customers.GetDetails exists before any other field is applied. Several
                        // number elements would each replace cust, with the last one winning.
                        for (int childCountA = 0; childCountA < nodeA.ChildNodes.Count; childCountA++)
                        {
                            XmlNode childNode = nodeA.ChildNodes[childCountA];
                            string fieldName = childNode.Name.ToLower();

                            if (fieldName == "number")
                            {
                                string num = string.Empty;
                                // A number is required under system-generated and manual codes.
                                // The first-characters-of-name convention allows it to be empty,
                                // because the name case generates one.
                                if (Common.CompanyOptions.ARCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_SYSTEMGENAUTOKEYCODES || Common.CompanyOptions.ARCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES)
                                {
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Customer Number is required.");
                                    }
                                }

                                if (childNode.InnerText.Length > 50)
                                {
                                    throw new InvalidUserOperationException("The max length for customer number is 50.");
                                }

                                num = childNode.InnerText;

                                // Manual codes split the number at ARCodeConSeg1CharCount and
                                // check each part against its type: A forbids numeric characters
                                // and N allows only numeric ones. For example, with a count of 2
                                // and types A and N, XY450 passes and X1450 fails in segment 1. A
                                // number shorter than the count makes Substring throw and rejects
                                // the customer.
                                if (Common.CompanyOptions.ARCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES)
                                {
                                    string strSeg1 = string.Empty;
                                    string strSeg2 = string.Empty;
                                    string errStr = string.Empty;

                                    strSeg1 = num.Substring(0, Common.CompanyOptions.ARCodeConSeg1CharCount);
                                    strSeg2 = num.Substring(Common.CompanyOptions.ARCodeConSeg1CharCount);
                                    if (Common.CompanyOptions.ARCodeConSeg1CharType == "A")
                                    {
                                        for (int i = 0; i < strSeg1.Length; i++)
                                        {
                                            if (char.IsNumber(strSeg1, i))
                                            {
                                                errStr = string.Format("Customer Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", cust.Number);
                                            }
                                        }
                                    }
                                    else if (Common.CompanyOptions.ARCodeConSeg1CharType == "N")
                                    {
                                        for (int i = 0; i < strSeg1.Length; i++)
                                        {
                                            if (!char.IsNumber(strSeg1, i))
                                            {
                                                errStr = string.Format("Customer Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", cust.Number);
                                            }
                                        }
                                    }

                                    if (Common.CompanyOptions.ARCodeConSeg2CharType == "A")
                                    {
                                        for (int i = 0; i < strSeg2.Length; i++)
                                        {
                                            if (char.IsNumber(strSeg2, i))
                                            {
                                                errStr = string.Format("Customer Number {0} segment 2 doesn't comply with the Coding Convention Specified in Company Options", cust.Number);
                                            }
                                        }
                                    }
                                    else if (Common.CompanyOptions.ARCodeConSeg2CharType == "N")
                                    {
                                        for (int i = 0; i < strSeg2.Length; i++)
                                        {
                                            if (!char.IsNumber(strSeg2, i))
                                            {
                                                errStr = string.Format("Customer Number {0} segment 1 doesn't comply with the Coding Convention Specified in Company Options", cust.Number);
                                            }
                                        }
                                    }

                                    // errStr keeps the last failure written, so a failure found by
                                    // the segment 2 loop overrides one from segment 1. Inside this
                                    // block the convention text is always Manual.
                                    if (errStr.Length > 0)
                                    {
                                        string convention = Common.CompanyOptions.ARCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_MANUALCODES ? "Manual" : "System Generated";
                                        string strPlaces1 = string.Format("Format: {0} Character Places: {1}", Common.CompanyOptions.ARCodeConSeg1CharType == "A" ? "Alpha" : "Numeric", Common.CompanyOptions.ARCodeConSeg1CharCount);
                                        string strPlaces2 = string.Format("Format: {0} Character Places: {1}", Common.CompanyOptions.ARCodeConSeg2CharType == "A" ? "Alpha" : "Numeric", Common.CompanyOptions.ARCodeConSeg2CharCount);
                                        throw new InvalidUserOperationException(string.Format("{0} - {1}", string.Format("{0} - {1}; {2}", convention, strPlaces1, strPlaces2), errStr));
                                    }
                                }

                                // The lookup uses the validated text and replaces the fresh
                                // object. The result carries the Exists flag that ProcessCustomer
                                // uses to choose Edit or New.
                                cust = Customers.GetDetails(num, ref connection, ref transaction);
                            }
                        }

                        // Second pass: every other field is now applied to the looked-up customer.
                        // Number has no case here and is skipped.
                        for (int childCountA = 0; childCountA < nodeA.ChildNodes.Count; childCountA++)
                        {
                            XmlNode childNode = nodeA.ChildNodes[childCountA];
                            switch (childNode.Name.ToLower())
                            {
                                case "name":
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Customer Name is required.");
                                    }

                                    if (childNode.InnerText.Length > 200)
                                    {
                                        throw new InvalidUserOperationException("The max length for customer name is 200.");
                                    }

                                    cust.Name = childNode.InnerText;
                                    // A generated number is made only for a customer that does not
                                    // exist yet, under the first-characters-of-name convention.
                                    // Because the first pass has already run, Exists here reflects
                                    // the database lookup whatever the element order.
                                    if (!cust.Exists && Common.CompanyOptions.ARCodeConvention == mEntEnums.PL_AccountNumberCodeCon.PL_FIRSTCHARNAME)
                                    {
                                        // Spaces are removed, the first ARCodeConSeg1CharCount
                                        // characters are kept and the result is upper-cased before
                                        // GenerateNumber. For example, a count of 4 and the name
                                        // Blue Sky Farms give BlueSkyFarms, then BLUE. A stripped
                                        // name shorter than the count throws and rejects the
                                        // record.
                                        string keyPromptValue = cust.Name.Replace(" ", "");
                                        if (Common.CompanyOptions.ARCodeConSeg1CharType == "A")
                                        {
                                            keyPromptValue = keyPromptValue.Substring(0, Common.CompanyOptions.ARCodeConSeg1CharCount);
                                        }
                                        else if (Common.CompanyOptions.ARCodeConSeg1CharType == "N")
                                        {
                                            keyPromptValue = keyPromptValue.Substring(0, Common.CompanyOptions.ARCodeConSeg1CharCount);
                                        }
                                        cust.Number = Common.GenerateNumber(Module.AR, keyPromptValue.ToUpper(), ref connection, ref transaction);
                                        if (cust.Number.Length == 0)
                                        {
                                            throw new InvalidOperationException("Unable to Generate Customer Number");
                                        }
                                    }
                                    break;

                                case "contactname":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for contact name is 100.");
                                    }

                                    cust.Contact = childNode.InnerText;
                                    break;

                                case "contact2":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for contact name is 100.");
                                    }

                                    cust.Contact2 = childNode.InnerText;
                                    break;

                                case "street1":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 1 is 100.");
                                    }

                                    cust.Street1 = childNode.InnerText;
                                    break;

                                case "street2":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 2 is 100.");
                                    }

                                    cust.Street2 = childNode.InnerText;
                                    break;

                                case "suburb":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for suburb is 50.");
                                    }

                                    cust.Suburb = childNode.InnerText;
                                    break;

                                case "city":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for city is 50.");
                                    }

                                    cust.City = childNode.InnerText;
                                    break;

                                case "province":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for province is 50.");
                                    }

                                    cust.Province = childNode.InnerText;
                                    break;

                                case "postal":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for postal code is 20.");
                                    }

                                    cust.Postal = childNode.InnerText;
                                    break;

                                case "countrycode":
                                    if (childNode.InnerText.Length > 10)
                                    {
                                        throw new InvalidUserOperationException("The max length for country code is 10.");
                                    }

                                    // Country, currency, category, price list, department and tax
                                    // code go through lookup methods on the shared connection and
                                    // the current transaction. The stored value is whatever the
                                    // lookup returns.
                                    cust.CountryCode = Countries.CheckIfCountryCodeExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "vat":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for VAT number is 50.");
                                    }

                                    cust.VATNumber = childNode.InnerText;
                                    break;

                                case "ck":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for CK number is 50.");
                                    }

                                    cust.CKNumber = childNode.InnerText;
                                    break;

                                case "website":
                                    if (childNode.InnerText.Length > 200)
                                    {
                                        throw new InvalidUserOperationException("The max length for website is 200.");
                                    }

                                    cust.WebSite = childNode.InnerText;
                                    break;

                                case "phone":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for phone number is 50.");
                                    }

                                    cust.PhoneNumber = childNode.InnerText;
                                    break;

                                case "cell":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for cell number is 50.");
                                    }

                                    cust.CellNumber = childNode.InnerText;
                                    break;

                                case "fax":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for fax number is 50.");
                                    }

                                    cust.FaxNumber = childNode.InnerText;
                                    break;

                                case "email":
                                    // Customer email addresses allow 250 characters, more than the
                                    // 50 allowed for vendor and sales person email.
                                    if (childNode.InnerText.Length > 250)
                                    {
                                        throw new InvalidUserOperationException("The max length for email is 250.");
                                    }
                                    cust.EmailMain = childNode.InnerText;
                                    break;

                                case "emailinv":
                                    if (childNode.InnerText.Length > 250)
                                    {
                                        throw new InvalidUserOperationException("The max length for email invoices is 250.");
                                    }
                                    cust.EmailInvoices = childNode.InnerText;
                                    break;

                                case "emailstat":
                                    if (childNode.InnerText.Length > 250)
                                    {
                                        throw new InvalidUserOperationException("The max length for email statement is 250.");
                                    }
                                    cust.EmailStatements = childNode.InnerText;
                                    break;

                                case "emailoso":
                                    if (childNode.InnerText.Length > 250)
                                    {
                                        throw new InvalidUserOperationException("The max length for email statement is 250.");
                                    }
                                    cust.EmailOso = childNode.InnerText;
                                    break;

                                case "delmethod":
                                    // The text is upper-cased before Enum.Parse. An unknown name
                                    // throws and rejects the customer, and empty text gives POST.
                                    cust.DeliveryMethod = childNode.InnerText.Length > 0 ? (DeliveryMethods)Enum.Parse(typeof(DeliveryMethods), childNode.InnerText.ToUpper()) : DeliveryMethods.POST;
                                    break;

                                case "creditctrl":
                                    cust.CreditControl = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "creditlimit":
                                    decimal dCreditLimit = decimal.Zero;
                                    // decimal.TryParse sets the value to zero when the text does
                                    // not parse, so bad or empty text gives a credit limit of 0
                                    // instead of rejecting the record. The interest rate and trade
                                    // discount below behave the same way.
                                    decimal.TryParse(childNode.InnerText, out dCreditLimit);
                                    cust.CreditLimit = dCreditLimit;
                                    break;

                                case "onhold":
                                    cust.CreditHold = Common.GetBooleanValue(childNode.InnerText, false);
                                    break;

                                case "intrate":
                                    decimal dInterestRate = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out dInterestRate);
                                    cust.InterestRate = dInterestRate;
                                    break;

                                case "term":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for term is 50.");
                                    }
                                    cust.Term = Terms.GetDetails(Module.AR, childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "salesname":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for sales name is 50.");
                                    }
                                    // An empty sales name gives the customer a new, blank
                                    // SalesPerson instead of a lookup. Any other name is looked up
                                    // through SalesPersons.GetDetails.
                                    if (childNode.InnerText.Length > 0)
                                    {
                                        cust.SalesPerson = SalesPersons.GetDetails(childNode.InnerText, ref connection, ref transaction, true);
                                    }
                                    else
                                    {
                                        cust.SalesPerson = new SalesPerson();
                                    }
                                    break;

                                case "category":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for category is 20.");
                                    }

                                    cust.Category = AR.Categories.CheckIfCategoryExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "invoiceworkflownew":
                                    // Only yes, true, y and 1 count as true, after trimming and
                                    // lower-casing. Any other text, including empty text, gives
                                    // false; for example ' YES ' is true and 'on' is false.
                                    string stringNew = childNode.InnerText.Trim().ToLower();
                                    cust.InvoiceWorkflowNew = stringNew == "yes" || stringNew == "true" || stringNew == "y" || stringNew == "1";
                                    break;

                                case "invoiceworkflowda":
                                    string stringDA = childNode.InnerText.Trim().ToLower();
                                    cust.InvoiceWorkflowDA = stringDA == "yes" || stringDA == "true" || stringDA == "y" || stringDA == "1";
                                    break;

                                case "invoiceworkflowso":
                                    string stringSO = childNode.InnerText.Trim().ToLower();
                                    cust.InvoiceWorkflowSO = stringSO == "yes" || stringSO == "true" || stringSO == "y" || stringSO == "1";
                                    break;

                                case "tendertype":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for tender type is 20.");
                                    }

                                    // An empty tender type falls back to the on-account type, the
                                    // same as in the vendor map.
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        cust.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                                    }
                                    else
                                    {
                                        cust.TenderType = TenderTypes.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                    }
                                    break;

                                case "currencycode":
                                    if (childNode.InnerText.Length > 3)
                                    {
                                        throw new InvalidUserOperationException("The max length for currency code is 3.");
                                    }

                                    cust.CurrencyCode = Currencies.CheckIfCurrencyExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "pricelist":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 1 is 20.");
                                    }

                                    cust.Pricelist = Pricelists.CheckIfPricelistExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "department":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for department is 50.");
                                    }

                                    cust.Department = Departments.GetDepartmentID(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "delmethodcode":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for Delivery Method Code is 50.");
                                    }

                                    cust.DeliveryMethodCode = childNode.InnerText;
                                    break;

                                case "tradediscountperc":
                                    decimal dTradeDiscount = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out dTradeDiscount);
                                    cust.TradeDiscount = dTradeDiscount;
                                    break;

                                case "accountglnumberar":

                                    // A non-empty AR account must exist as intGLNumber in
                                    // tblAccounts, or the customer is rejected. On a match, the
                                    // first column of the first row, as ExecuteScalar returns it,
                                    // is stored. The query may open the shared connection and runs
                                    // twice.
                                    if (!string.IsNullOrEmpty(childNode.InnerText))
                                    {
                                        if (connection.State != ConnectionState.Open)
                                        {
                                            connection.Open();
                                        }

                                        SqlCommand cmd = new SqlCommand("SELECT * FROM tblAccounts  where intGLNumber = @AccountNumber", connection, transaction);
                                        cmd.Parameters.AddWithValue("@AccountNumber", childNode.InnerText);
                                        if (cmd.ExecuteScalar() != null)
                                        {
                                            cust.AccountGLNumberAR = cmd.ExecuteScalar().ToString();
                                        }
                                        else
                                        {
                                            throw new InvalidUserOperationException("Please enter valid Account Number!");
                                        }
                                    }
                                    else
                                    {
                                        cust.AccountGLNumberAR = childNode.InnerText;
                                    }
                                    break;

                                case "accountglnumberdeposit":

                                    // The deposit account follows the same rule: it must be found
                                    // in tblAccounts, and empty text is stored with no lookup.
                                    if (!string.IsNullOrEmpty(childNode.InnerText))
                                    {
                                        if (connection.State != ConnectionState.Open)
                                        {
                                            connection.Open();
                                        }

                                        SqlCommand cmd = new SqlCommand("SELECT * FROM tblAccounts  where intGLNumber = @AccountNumber", connection, transaction);
                                        cmd.Parameters.AddWithValue("@AccountNumber", childNode.InnerText);
                                        if (cmd.ExecuteScalar() != null)
                                        {
                                            cust.AccountGLNumberDeposit = cmd.ExecuteScalar().ToString();
                                        }
                                        else
                                        {
                                            throw new InvalidUserOperationException("Please enter valid Account Number!");
                                        }
                                    }
                                    else
                                    {
                                        cust.AccountGLNumberDeposit = childNode.InnerText;
                                    }
                                    break;

                                case "taxcode":
                                    cust.TaxCode = TaxCodes.CheckIfTaxCodeExists(Module.AR, childNode.InnerText, ref connection, ref transaction);
                                    break;

                                // Customer custom fields allow 100 characters each.
                                case "field01":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 1 is 100.");
                                    }
                                    cust.Field01 = childNode.InnerText;
                                    break;

                                case "field02":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 2 is 100.");
                                    }
                                    cust.Field02 = childNode.InnerText;
                                    break;

                                case "field03":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 3 is 100.");
                                    }
                                    cust.Field03 = childNode.InnerText;
                                    break;

                                case "field04":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 4 is 100.");
                                    }
                                    cust.Field04 = childNode.InnerText;
                                    break;

                                case "field05":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 5 is 100.");
                                    }
                                    cust.Field05 = childNode.InnerText;
                                    break;

                                case "field06":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 6 is 100.");
                                    }
                                    cust.Field06 = childNode.InnerText;
                                    break;

                                case "field07":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 7 is 100.");
                                    }
                                    cust.Field07 = childNode.InnerText;
                                    break;

                                case "field08":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 8 is 100.");
                                    }
                                    cust.Field08 = childNode.InnerText;
                                    break;

                                case "field09":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 9 is 100.");
                                    }
                                    cust.Field09 = childNode.InnerText;
                                    break;

                                case "field10":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 10 is 100.");
                                    }
                                    cust.Field10 = childNode.InnerText;
                                    break;

                                case "field11":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 11 is 100.");
                                    }
                                    cust.Field11 = childNode.InnerText;
                                    break;

                                case "field12":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 12 is 100.");
                                    }
                                    cust.Field12 = childNode.InnerText;
                                    break;

                                case "notes":
                                    if (childNode.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for notes is 4000.");
                                    }
                                    cust.Notes = childNode.InnerText;
                                    break;

                                case "naprintmethod":
                                    int naPrintMethod = 0;
                                    // int.TryParse gives 0 for empty or non-numeric text, so the
                                    // print method defaults to 0.
                                    int.TryParse(childNode.InnerText, out naPrintMethod);
                                    cust.NAPrintMethod = naPrintMethod;
                                    break;

                                case "shippinglocations":
                                    // Only the position is recorded here. The locations themselves
                                    // are read after this pass finishes, starting from the
                                    // recorded index.
                                    shipLocIndex = childCountA;
                                    break;
                            }
                        }

                        // Every child of the shippingLocations element becomes one
                        // CustomerShippingLocation, whatever that child is named. Each one is
                        // appended to the ShippingLocations list already on the customer.
                        if (shipLocIndex > -1)
                        {
                            for (int childCountA = 0; childCountA < nodeA.ChildNodes[shipLocIndex].ChildNodes.Count; childCountA++)
                            {
                                XmlNode childNode = nodeA.ChildNodes[shipLocIndex].ChildNodes[childCountA];
                                CustomerShippingLocation shipLoc = new CustomerShippingLocation();

                                // Reads the fields of one location; unknown names are ignored. A
                                // failed check here rejects the whole customer, not just this
                                // location.
                                for (int childCountShipLoc = 0; childCountShipLoc < childNode.ChildNodes.Count; childCountShipLoc++)
                                {
                                    XmlNode childNodeShipLoc = childNode.ChildNodes[childCountShipLoc];
                                    switch (childNodeShipLoc.Name.ToLower())
                                    {
                                        case "name":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for name is 50.");
                                            }

                                            shipLoc.Name = childNodeShipLoc.InnerText;
                                            break;

                                        case "number":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for Number is 50.");
                                            }

                                            shipLoc.Number = childNodeShipLoc.InnerText;
                                            break;

                                        case "street1":
                                            if (childNodeShipLoc.InnerText.Length > 100)
                                            {
                                                throw new InvalidUserOperationException("The max length for street 1 is 100.");
                                            }

                                            shipLoc.Street1 = childNodeShipLoc.InnerText;
                                            break;

                                        case "street2":
                                            if (childNodeShipLoc.InnerText.Length > 100)
                                            {
                                                throw new InvalidUserOperationException("The max length for street 2 is 100.");
                                            }

                                            shipLoc.Street2 = childNodeShipLoc.InnerText;
                                            break;

                                        case "city":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for city is 50.");
                                            }

                                            shipLoc.City = childNodeShipLoc.InnerText;
                                            break;

                                        case "province":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for province is 50.");
                                            }

                                            shipLoc.Province = childNodeShipLoc.InnerText;
                                            break;

                                        case "postal":
                                            if (childNodeShipLoc.InnerText.Length > 20)
                                            {
                                                throw new InvalidUserOperationException("The max length for postal is 20.");
                                            }

                                            shipLoc.Postal = childNodeShipLoc.InnerText;
                                            break;

                                        case "countrycode":
                                            if (childNodeShipLoc.InnerText.Length > 10)
                                            {
                                                throw new InvalidUserOperationException("The max length for country code is 10.");
                                            }

                                            // The country code is resolved first, and the country
                                            // name is then looked up from the resolved code, so
                                            // both properties come from the database.
                                            shipLoc.CountryCode = Countries.CheckIfCountryCodeExists(childNodeShipLoc.InnerText, ref connection, ref transaction);
                                            shipLoc.Country = Countries.GetCountryName(shipLoc.CountryCode, ref connection, ref transaction);
                                            break;

                                        case "deliveryroutecode":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for delivery route code is 50.");
                                            }

                                            shipLoc.DeliveryRoute = childNodeShipLoc.InnerText;
                                            break;

                                        case "salesperson":
                                            if (childNodeShipLoc.InnerText.Length > 50)
                                            {
                                                throw new InvalidUserOperationException("The max length for sales person is 50.");
                                            }
                                            // A location's sales person is looked up by name even
                                            // when the text is empty. The customer-level salesname
                                            // case instead creates a blank object for empty text.
                                            shipLoc.SalesPerson = SalesPersons.GetDetails(childNodeShipLoc.InnerText, ref connection, ref transaction, true);
                                            break;
                                    }
                                }

                                cust.ShippingLocations.Add(shipLoc);
                            }
                        }

                        // A customer whose Term is null or has an empty name is rejected, whether
                        // the term element was missing or the lookup returned no name. An existing
                        // customer passes when GetDetails supplied a named term.
                        if (cust.Term == null || cust.Term.Name == null || cust.Term.Name == string.Empty)
                        {
                            try { throw new Exception("The record can’t be inserted as the Term is Blank, and the Default Term hasn’t been activated."); }
                            catch (Exception ex) { throw ex; }
                        }

                        custList.Add(cust);
                    }
                    catch (Exception ex)
                    {
                        // ErrorMessage goes on whichever object cust held when the failure
                        // happened: the fresh one if the number pass failed, otherwise the
                        // looked-up one.
                        cust.ErrorMessage = ex.Message;
                        inValidCustList.Add(cust);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Both lists are handed out only on normal completion. A parse failure rethrown above
            // reaches ProcessCustomers instead.
            invalidCust = inValidCustList;
            return custList;
        }

        /// <summary>
        /// Insert Or Update Customer In Database
        /// </summary>
        /// <param name="customer">Customer Object To Be Saved</param>
        /// <param name="errorMessage">Error Message In Case Of Failed Save</param>
        /// <returns>True If Successfully Saves Otherwise, False</returns>
        bool ProcessCustomer(Customer customer, out string errorMessage)
        {
            // Mirrors ProcessVendor for customers: it opens the connection if needed, begins a
            // transaction held in the shared field, saves, commits, and closes the connection in
            // every case.
            bool success = false;
            string errStr = string.Empty;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                transaction = connection.BeginTransaction();

                Customer origCust = null;
                // The Exists flag from Customers.GetDetails picks Edit or New. Save's own return
                // value is replaced by true after the commit, so failure is signalled only by an
                // exception.
                success = Customers.Save(customer.Exists ? Action.Edit : Action.New, customer, ref connection, ref transaction, out origCust);
                transaction.Commit();
                if (transaction != null) { transaction = null; }
                success = true;
                errStr = string.Empty;
            }
            catch (Exception ex)
            {
                // An exception from opening, saving or committing rolls back any begun transaction
                // and becomes a false result carrying its message.
                if (transaction != null)
                {
                    transaction.Rollback();
                }
                success = false;
                errStr = ex.Message;
            }
            finally
            {
                // Close errors are swallowed, so the caller reports the per-record result decided
                // above.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }
            errorMessage = errStr;
            return success;
        }

        /// <summary>
        /// Generate List Of Sales Persons Based On Xml String
        /// </summary>
        /// <param name="xmlString">Xml string to map sales persons on</param>
        /// <param name="invalidItems">Xml with Invalid Sales Persons</param>
        List<SalesPerson> MapSalesPersons(string xmlString, out List<SalesPerson> invalidItems)
        {
            // Sales persons are keyed by name. The salesname case loads the record through
            // SalesPersons.GetDetails and replaces the fresh object, so salesName should come
            // before the other elements, whose values would otherwise be set on the discarded
            // object.
            List<SalesPerson> salesPersonList = new List<SalesPerson>();
            List<SalesPerson> invalidSalesPersonList = new List<SalesPerson>();
            try
            {
                XmlDocument Doc = new XmlDocument();
                Doc.LoadXml(xmlString);
                // The match is case-sensitive: only elements named exactly salesPerson are taken
                // as records, at any depth in the document.
                XmlNodeList salesPersonNodes = Doc.GetElementsByTagName("salesPerson");
                SalesPerson salesPerson = null;
                foreach (XmlNode nodeA in salesPersonNodes)
                {
                    try
                    {
                        salesPerson = new SalesPerson();

                        for (int childCountA = 0; childCountA < nodeA.ChildNodes.Count; childCountA++)
                        {
                            XmlNode childNode = nodeA.ChildNodes[childCountA];

                            switch (childNode.Name.ToLower())
                            {
                                case "salesname":
                                    // The sales name is required and limited to 50 characters, and
                                    // both checks run before the lookup.
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Sales Name is required.");
                                    }

                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for sales name is 50.");
                                    }
                                    salesPerson = SalesPersons.GetDetails(childNode.InnerText, ref connection, ref transaction, true);
                                    break;

                                case "street1":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 1 is 100.");
                                    }

                                    salesPerson.Street1 = childNode.InnerText;
                                    break;

                                case "street2":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for street 2 is 100.");
                                    }

                                    salesPerson.Street2 = childNode.InnerText;
                                    break;

                                case "city":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for city is 50.");
                                    }

                                    salesPerson.City = childNode.InnerText;
                                    break;

                                case "province":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for province is 50.");
                                    }

                                    salesPerson.Province = childNode.InnerText;
                                    break;

                                case "postal":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for postal code is 20.");
                                    }

                                    salesPerson.Postal = childNode.InnerText;
                                    break;

                                case "countrycode":
                                    if (childNode.InnerText.Length > 10)
                                    {
                                        throw new InvalidUserOperationException("The max length for country code is 10.");
                                    }

                                    // The country code is resolved first, and the country name is
                                    // then fetched from that resolved code.
                                    salesPerson.CountryCode = Countries.CheckIfCountryCodeExists(childNode.InnerText, ref connection, ref transaction);
                                    salesPerson.Country = Countries.GetCountryName(salesPerson.CountryCode, ref connection, ref transaction);
                                    break;

                                case "phone":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for phone number is 50.");
                                    }

                                    salesPerson.PhoneNumber = childNode.InnerText;
                                    break;

                                case "cell":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for cell number is 50.");
                                    }

                                    salesPerson.CellNumber = childNode.InnerText;
                                    break;

                                case "fax":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for fax number is 50.");
                                    }

                                    salesPerson.FaxNumber = childNode.InnerText;
                                    break;

                                case "email":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for email is 50.");
                                    }
                                    salesPerson.Email = childNode.InnerText;
                                    break;

                                case "facebook":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for facebook is 100.");
                                    }

                                    salesPerson.Facebook = childNode.InnerText;
                                    break;

                                case "linkedin":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for linkedin is 100.");
                                    }

                                    salesPerson.LinkedIn = childNode.InnerText;
                                    break;

                                case "skype":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for skype is 100.");
                                    }

                                    salesPerson.Skype = childNode.InnerText;
                                    break;

                                case "notes":
                                    if (childNode.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for notes is 4000.");
                                    }
                                    salesPerson.Notes = childNode.InnerText;
                                    break;
                            }
                        }

                        // A record is valid once every child element has mapped without an
                        // exception. There is no required-field check beyond the salesname case,
                        // so a record with no salesname element still lands here.
                        salesPersonList.Add(salesPerson);
                    }
                    catch (Exception ex)
                    {
                        // The rejected object keeps its message and whatever SalesName it held
                        // when mapping failed, for use in the report.
                        salesPerson.ErrorMessage = ex.Message;
                        invalidSalesPersonList.Add(salesPerson);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // Returned only on normal completion; malformed XML is rethrown to
            // ProcessSalesPersons.
            invalidItems = invalidSalesPersonList;
            return salesPersonList;
        }

        /// <summary>
        /// Insert Or Update SalesPerson In Database
        /// </summary>
        /// <param name="salesPerson">SalesPerson Object To Be Saved</param>
        /// <param name="errorMessage">Error Message In Case Of Failed Save</param>
        /// <returns>True If Successfully Saves Otherwise, False</returns>
        bool ProcessSalesPerson(SalesPerson salesPerson, out string errorMessage)
        {
            // Uses the same save pattern as the vendor and customer saves: one transaction per
            // sales person, a commit or a rollback, then the connection is closed.
            bool success = false;
            string errStr = string.Empty;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                transaction = connection.BeginTransaction();

                SalesPerson origSalesPers = null;
                // Exists on the object from SalesPersons.GetDetails chooses Edit over New. Only an
                // exception produces a FAILED entry, because success is set to true after the
                // commit.
                success = SalesPersons.Save(salesPerson.Exists ? Action.Edit : Action.New, salesPerson, ref connection, ref transaction, out origSalesPers);
                transaction.Commit();
                if (transaction != null) { transaction = null; }
                success = true;
                errStr = string.Empty;
            }
            catch (Exception ex)
            {
                // The rollback undoes only this sales person's statements; records already
                // committed stay saved.
                if (transaction != null)
                {
                    transaction.Rollback();
                }
                success = false;
                errStr = ex.Message;
            }
            finally
            {
                try
                {
                    // Closing here means the next record's call has to reopen the connection.
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }
            errorMessage = errStr;
            return success;
        }

        /// <summary>
        /// Maps each inventoryItem element to an InventoryItem and collects records whose mapping
        /// threw into invalidItems, each with the exception message. The partnumber case replaces
        /// the working object with the one InventoryItems.GetDetails returns, so partNumber should
        /// be the first child. Most numeric fields fall back to zero on bad text, while dates and
        /// the two conversion factors reject the record.
        /// </summary>
        List<InventoryItem> MapInventoryItems(string xmlString, out List<InventoryItem> invalidItems)
        {
            List<InventoryItem> invItemList = new List<InventoryItem>();
            List<InventoryItem> invalidItemsList = new List<InventoryItem>();
            try
            {
                XmlDocument Doc = new XmlDocument();
                Doc.LoadXml(xmlString);
                // The match is exact and case-sensitive on inventoryItem, anywhere in the
                // document.
                XmlNodeList itemNodes = Doc.GetElementsByTagName("inventoryItem");
                InventoryItem invItem = null;
                foreach (XmlNode nodeA in itemNodes)
                {
                    try
                    {
                        invItem = new InventoryItem();
                        for (int childCountA = 0; childCountA < nodeA.ChildNodes.Count; childCountA++)
                        {
                            XmlNode childNode = nodeA.ChildNodes[childCountA];
                            switch (childNode.Name.ToLower())
                            {
                                case "partnumber":
                                    // A part number is required and capped at 50 characters before
                                    // the lookup.
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Item Part Number is required.");
                                    }

                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for part number is 50.");
                                    }

                                    // The Exists flag on the returned object decides Edit or New
                                    // in ProcessInventoryItem.
                                    invItem = InventoryItems.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "description":
                                    if (childNode.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Item Description is required.");
                                    }

                                    if (childNode.InnerText.Length > 500)
                                    {
                                        throw new InvalidUserOperationException("The max length for description is 500.");
                                    }

                                    invItem.Description = childNode.InnerText;
                                    break;

                                case "barcode":
                                    if (childNode.InnerText.Length > 300)
                                    {
                                        throw new InvalidUserOperationException("The max length for barcode is 300.");
                                    }

                                    invItem.BarCode = childNode.InnerText;
                                    break;

                                case "type":
                                    // The text is upper-cased before Enum.Parse. Empty text gives
                                    // an inventory item (ITEM). The accountset case reads this value, so <type>
                                    // should come before <accountSet>.
                                    invItem.Type = childNode.InnerText.ToUpper().Length > 0 ? (ItemTypes)Enum.Parse(typeof(ItemTypes), childNode.InnerText.ToUpper()) : ItemTypes.ITEM;
                                    break;

                                case "expaccount":
                                    string expAccount = childNode.InnerText;
                                    // Stored as given, with no length check and no account lookup.
                                    invItem.ExpAccount = expAccount;
                                    break;

                                case "category":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for category is 20.");
                                    }

                                    invItem.Category = Categories.CheckIfCategoryExists(childNode.InnerText, ref connection, ref transaction);
                                    break;

                                case "isserialtype":
                                    invItem.IsSerialType = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "serialtype":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for serial type is 20.");
                                    }

                                    invItem.SerialType = childNode.InnerText;
                                    break;

                                case "allowpricechange":
                                    invItem.AllowPriceChange = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "buyunit":
                                    if (childNode.InnerText.Length > 15)
                                    {
                                        throw new InvalidUserOperationException("The max length for buy unit is 15.");
                                    }

                                    // An empty buy unit defaults to EA, the same default used for
                                    // the buy stock unit and both sell units.
                                    invItem.BuyUnit = childNode.InnerText.Length > 0 ? childNode.InnerText : "EA";
                                    break;

                                case "buystockunit":
                                    if (childNode.InnerText.Length > 15)
                                    {
                                        throw new InvalidUserOperationException("The max length for buy stock unit is 15.");
                                    }

                                    invItem.BuyStockUnit = childNode.InnerText.Length > 0 ? childNode.InnerText : "EA";
                                    break;

                                case "buytostock":
                                    decimal buyToStock = decimal.One;
                                    // The factor defaults to 1. Convert.ToDecimal runs first on
                                    // non-empty text and throws on non-numeric input, which
                                    // rejects the item, while a parsed zero is ignored so the
                                    // factor stays 1. For example, empty or 0 gives 1, and 2.5
                                    // gives 2.5.
                                    if (childNode.InnerText.Length > 0 && Convert.ToDecimal(childNode.InnerText) != decimal.Zero)
                                    {
                                        decimal.TryParse(childNode.InnerText, out buyToStock);
                                    }
                                    invItem.BuyToStock = buyToStock;
                                    break;

                                case "sellunit":
                                    if (childNode.InnerText.Length > 15)
                                    {
                                        throw new InvalidUserOperationException("The max length for sell unit is 15.");
                                    }

                                    // A single sellUnit element sets both the sell unit and the
                                    // sell stock unit, since this map has no separate element for
                                    // the latter.
                                    invItem.SellUnit = childNode.InnerText.Length > 0 ? childNode.InnerText : "EA";
                                    invItem.SellStockUnit = childNode.InnerText.Length > 0 ? childNode.InnerText : "EA";
                                    break;

                                case "sellfromstock":
                                    decimal sellFromStock = decimal.One;
                                    // Follows the same rule as buyToStock: 0 or empty keeps 1, and
                                    // non-numeric text rejects the item.
                                    if (childNode.InnerText.Length > 0 && Convert.ToDecimal(childNode.InnerText) != decimal.Zero)
                                    {
                                        decimal.TryParse(childNode.InnerText, out sellFromStock);
                                    }
                                    invItem.SellFromStock = sellFromStock;
                                    break;

                                case "standardcost":
                                    decimal standardCost = decimal.Zero;
                                    // Costs and measurements use TryParse, so empty or bad text
                                    // silently becomes 0 rather than rejecting the item.
                                    decimal.TryParse(childNode.InnerText, out standardCost);
                                    invItem.StandardCost = standardCost;
                                    break;

                                case "repaircharge":
                                    decimal repairCharge = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out repairCharge);
                                    invItem.RepairCharge = repairCharge;
                                    break;

                                case "mass":
                                    decimal mass = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out mass);
                                    invItem.Mass = mass;
                                    break;

                                case "volumetricweight":
                                    decimal volWeight = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out volWeight);
                                    invItem.VolumetricWeight = volWeight;
                                    break;

                                case "unitofmeasure":
                                    // Empty text takes strDimUnitOfMeasure from the first row of
                                    // tblCoOpts, opening the shared connection if needed. When no
                                    // row exists, UnitOfMeasure keeps whatever the object already
                                    // had, and a database NULL becomes an empty string through
                                    // ToString.
                                    if (string.IsNullOrEmpty(childNode.InnerText))
                                    {
                                        if (connection.State != ConnectionState.Open)
                                        {
                                            connection.Open();
                                        }

                                        SqlCommand cmd = new SqlCommand("SELECT strDimUnitOfMeasure FROM tblCoOpts", connection, transaction);
                                        if (cmd.ExecuteScalar() != null)
                                        {
                                            invItem.UnitOfMeasure = cmd.ExecuteScalar().ToString();
                                        }
                                    }
                                    else
                                    {
                                        invItem.UnitOfMeasure = childNode.InnerText;
                                    }
                                    break;

                                case "width":
                                    decimal width = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out width);
                                    // Width, height and depth are stored in W, H and D, and text
                                    // that does not parse gives 0.
                                    invItem.W = width;
                                    break;

                                case "height":
                                    decimal height = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out height);
                                    invItem.H = height;
                                    break;

                                case "depth":
                                    decimal depth = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out depth);
                                    invItem.D = depth;
                                    break;

                                case "cube":
                                    decimal cube = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out cube);
                                    invItem.Cube = cube;
                                    break;

                                case "factor":
                                    decimal factor = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out factor);
                                    invItem.Factor = factor;
                                    break;

                                case "accountset":
                                    if (childNode.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for account set is 20.");
                                    }

                                    // The length check runs before the lookup, and the stored
                                    // value is whatever CheckIfAccountSetExists returns.
                                    invItem.AccountSet = AccountSets.CheckIfAccountSetExists(childNode.InnerText, invItem.Type, ref connection, ref transaction);
                                    break;

                                case "reorderqty":
                                    int reOrderFrom = 0;
                                    // Empty or non-integer text gives 0. Fractional text such as
                                    // 2.5 also fails integer parsing and gives 0.
                                    int.TryParse(childNode.InnerText, out reOrderFrom);
                                    invItem.ReorderQuantity = reOrderFrom;
                                    break;

                                case "usebom":
                                    invItem.UseBOM = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "bomqty":
                                    int bomQuantity = 1;
                                    int.TryParse(childNode.InnerText, out bomQuantity);
                                    invItem.BOMQuantity = bomQuantity;
                                    break;

                                case "bomnotes":
                                    if (childNode.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for bom notes is 4000.");
                                    }

                                    invItem.BOMNotes = childNode.InnerText;
                                    break;

                                case "autobuild":
                                    invItem.AutoBuild = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "field1":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 1 is 100.");
                                    }

                                    invItem.Field01 = childNode.InnerText;
                                    break;

                                case "field2":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 2 is 100.");
                                    }

                                    invItem.Field02 = childNode.InnerText;
                                    break;

                                case "field3":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 3 is 100.");
                                    }

                                    invItem.Field03 = childNode.InnerText;
                                    break;

                                case "field4":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 4 is 100.");
                                    }

                                    invItem.Field04 = childNode.InnerText;
                                    break;

                                case "field5":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 5 is 100.");
                                    }

                                    invItem.Field05 = childNode.InnerText;
                                    break;

                                case "field6":
                                    if (childNode.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 6 is 100.");
                                    }

                                    invItem.Field06 = childNode.InnerText;
                                    break;

                                case "additionalinfo":
                                    if (childNode.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for additional info is 4000.");
                                    }

                                    invItem.AdditionalInfo = childNode.InnerText;
                                    break;

                                case "itemnumconvused":
                                    invItem.UseItemNumberConvention = Common.GetBooleanValue(childNode.InnerText);
                                    break;

                                case "itemnumconvname":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for item number convention name is 50.");
                                    }

                                    invItem.ItemNumberConvention = childNode.InnerText;
                                    break;

                                case "itemsegment1":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for item segment 1 is 50.");
                                    }

                                    invItem.ItemSegment1 = childNode.InnerText;
                                    break;

                                case "itemsegment2":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for item segment 2 is 50.");
                                    }

                                    invItem.ItemSegment2 = childNode.InnerText;
                                    break;

                                case "itemsegment3":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for item segment 3 is 50.");
                                    }

                                    invItem.ItemSegment3 = childNode.InnerText;
                                    break;

                                case "itemsegment4":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for item segment 4 is 50.");
                                    }

                                    invItem.ItemSegment4 = childNode.InnerText;
                                    break;

                                case "lastppunit":
                                    decimal lastPP = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out lastPP);
                                    invItem.LastPPPerUnit = lastPP;
                                    break;

                                case "uselpponpo":
                                    invItem.UseLastPPOnPO = Common.GetBooleanValue(childNode.InnerText, true);
                                    break;

                                case "costonpo":
                                    int costPO = 0;
                                    int.TryParse(childNode.InnerText, out costPO);
                                    invItem.CostOnPO = costPO;
                                    break;

                                case "lastsaledate":
                                    // Empty text defaults to today's date. Other text goes through
                                    // Convert.ToDateTime with the current culture, and text it
                                    // cannot read rejects the item.
                                    invItem.LastSaleDate = childNode.InnerText.Length > 0 ? Convert.ToDateTime(childNode.InnerText) : DateTime.Today;
                                    break;

                                case "lastpurchasedate":
                                    invItem.LastPurchasedDate = childNode.InnerText.Length > 0 ? Convert.ToDateTime(childNode.InnerText) : DateTime.Today;
                                    break;

                                case "binlocation":
                                    if (childNode.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for bin location is 50.");
                                    }

                                    invItem.BinLocation = childNode.InnerText;
                                    break;

                                case "invextdesconbrq":
                                    invItem.InvExtDescOnBRQ = Common.GetBooleanValue(childNode.InnerText, true);
                                    break;
                                //Locations containers
                                case "locations":
                                    // A locations element replaces the item's whole Locations list
                                    // with a new one, so any list the looked-up item carried is
                                    // not merged with the submitted locations.
                                    invItem.Locations = new List<InvLoc>();

                                    for (int childCountB = 0; childCountB < childNode.ChildNodes.Count; childCountB++)
                                    {
                                        // Every child of locations adds one InvLoc, which is
                                        // non-default unless its isDefaultLocation element says
                                        // otherwise. A child not named location is still added,
                                        // with only that default set.
                                        InvLoc invLoc = new InvLoc();
                                        invLoc.IsDefaultLocation = false;
                                        XmlNode childNodeB = childNode.ChildNodes[childCountB];
                                        string nodeNameB = childNodeB.Name.ToLower();

                                        //Location container
                                        if (nodeNameB == "location")
                                        {
                                            for (int childCountLoc = 0; childCountLoc < childNodeB.ChildNodes.Count; childCountLoc++)
                                            {
                                                XmlNode childNodeLoc = childNodeB.ChildNodes[childCountLoc];
                                                string nodeNameLoc = childNodeLoc.Name.ToLower();
                                                switch (nodeNameLoc)
                                                {
                                                    case "locationname":
                                                        invLoc.LocationName = childNodeLoc.InnerText;
                                                        break;

                                                    case "isdefaultlocation":
                                                        invLoc.IsDefaultLocation = Common.GetBooleanValue(childNodeLoc.InnerText, false);
                                                        break;

                                                    case "accountset":
                                                        if (childNodeLoc.InnerText.Length > 20)
                                                        {
                                                            throw new InvalidUserOperationException("The max length for account set is 20.");
                                                        }

                                                        // The location's account set is stored as text with
                                                        // only the length check, unlike the item-level
                                                        // account set, which goes through a lookup.
                                                        invLoc.AccountSet = childNodeLoc.InnerText;
                                                        break;
                                                    //Bins container
                                                    case "bins":
                                                        // A bins element likewise replaces the location's
                                                        // bin list. Each child adds one InvBin, which is
                                                        // filled in only when the child is named bin.
                                                        invLoc.Bins = new List<InvBin>();

                                                        for (int childCountBin = 0; childCountBin < childNodeLoc.ChildNodes.Count; childCountBin++)
                                                        {
                                                            InvBin invBin = new InvBin();
                                                            invBin.IsDefaultBin = false;
                                                            XmlNode childNodeBin = childNodeLoc.ChildNodes[childCountBin];
                                                            string nodeNameBin = childNodeBin.Name.ToLower();

                                                            //Bin container
                                                            if (nodeNameBin == "bin")
                                                            {
                                                                for (int childCountSubBin = 0; childCountSubBin < childNodeBin.ChildNodes.Count; childCountSubBin++)
                                                                {
                                                                    XmlNode childNodeSubBin = childNodeBin.ChildNodes[childCountSubBin];
                                                                    string nodeNameSubBin = childNodeSubBin.Name.ToLower();
                                                                    switch (nodeNameSubBin)
                                                                    {
                                                                        case "bincode":
                                                                            invBin.BinCode = childNodeSubBin.InnerText;
                                                                            break;

                                                                        case "isdefaultbin":
                                                                            invBin.IsDefaultBin = Common.GetBooleanValue(childNodeSubBin.InnerText, false);
                                                                            break;
                                                                    }
                                                                }
                                                            }
                                                            invLoc.Bins.Add(invBin);
                                                        }
                                                        break;
                                                }
                                            }
                                        }
                                        invItem.Locations.Add(invLoc);
                                    }
                                    break;
                            }
                        }

                        // Reached only when every child, including nested locations and bins, has
                        // mapped without an exception.
                        invItemList.Add(invItem);
                    }
                    catch (Exception ex)
                    {
                        // The first failure's message is kept, together with the object invItem
                        // held at that moment, which is the fresh one if partnumber had not yet
                        // been looked up.
                        invItem.ErrorMessage = ex.Message;
                        invalidItemsList.Add(invItem);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // invalidItems is assigned last, so a rethrown parse error leaves the caller with
            // neither list.
            invalidItems = invalidItemsList;
            return invItemList;
        }

        /// <summary>
        /// Insert Or Update Inventory Item In Database
        /// </summary>
        /// <param name="inventoryItem">Inventory Object To Be Saved</param>
        /// <param name="errorMessage">Error Message In Case Of Failed Save</param>
        /// <returns>True If Successfully Saves Otherwise, False</returns>
        bool ProcessInventoryItem(InventoryItem inventoryItem, out string errorMessage)
        {
            // Saves one item in a transaction of its own, following the same pattern as the other
            // per-record saves.
            bool success = false;
            string errStr = string.Empty;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                transaction = connection.BeginTransaction();

                InventoryItem origInvItem = null;
                // Save's return value is replaced by true after Commit, so an item is reported
                // FAILED only when Open, Save or Commit throws.
                success = InventoryItems.Save(inventoryItem.Exists ? Action.Edit : Action.New, inventoryItem, ref connection, ref transaction, out origInvItem);
                transaction.Commit();
                if (transaction != null) { transaction = null; }
                success = true;
                errStr = string.Empty;
            }
            catch (Exception ex)
            {
                if (transaction != null)
                {
                    // The rollback is limited to this item; items committed earlier remain saved.
                    transaction.Rollback();
                }
                success = false;
                errStr = ex.Message;
            }
            finally
            {
                try
                {
                    // Closing after each item keeps the connection closed between records, and the
                    // next save reopens it.
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }
            errorMessage = errStr;
            return success;
        }
    }
}
