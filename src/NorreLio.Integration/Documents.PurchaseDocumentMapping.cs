/*
 * Turns an XML string of purchase documents into validated Document objects and sorts them into a
 * returned list of accepted documents and an out list of rejected ones. Each document element is
 * read in two passes. A switch over its direct children fills the header and some local totals and
 * notes where the lines element sits. A later loop then builds each line with its bins, serial or
 * lot entries and a matched tax code. Between and after these passes the code runs type-specific
 * database checks, settles currency and exchange rate, and reconciles the header totals against
 * the line sums. All lookups share the connection and transaction fields, and any exception inside
 * one document moves that document, with its message, to the rejected list while the others carry
 * on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Data.SqlClient;
using System.Xml;

using NorreLio.Classes;
using NorreLio.Integration.AP;
using NorreLio.Integration;

namespace NorreLio.Integration {
public partial class Documents : BaseClass
{
    /// <summary>
    /// The documentType argument applies to every document in the string, because the XML itself
    /// carries no type. The returned list holds only documents that passed every check, in input
    /// order. Rejected documents go to invalidDocumentList, also in input order, so one call can
    /// fill both lists. An input with no document elements gives back two empty lists. Lookups use
    /// the connection and transaction fields, which are passed by ref to every helper.
    /// </summary>
    private System.Collections.Generic.List<Document> MapPurchaseDocuments(string xmlString, NorreLio.Integration.DocumentTypes documentType, out System.Collections.Generic.List<Document> invalidDocumentList)
    {
        System.Collections.Generic.List<Document> purchaseDocuments = new System.Collections.Generic.List<Document>();

        // The out list is assigned before anything can fail, so the caller always gets a list
        // back.
        invalidDocumentList = new List<Document>();
        // The outer try wraps only setup and the loop. Per-document failures never reach its
        // catch, because the inner catch below absorbs them and records them on the document. Only
        // errors raised before or between documents, such as parsing, end up in the outer catch.
        try {

            XmlDocument xmlDoc = new XmlDocument();
            // Clearing the resolver keeps LoadXml from fetching external DTDs or entities that the
            // incoming text refers to, so parsing depends only on the string passed in.
            xmlDoc.XmlResolver = null;
            xmlDoc.LoadXml(xmlString);

            // Document elements are found at any depth, and the tag match is case-sensitive.
            XmlNodeList documentNodesList = xmlDoc.GetElementsByTagName(@"document");

            // Declared outside the loop so that the catch at the end of each pass can still reach
            // it. Each pass replaces it with a new Document before any statement that can throw. A
            // failure therefore always records the document being built, never the one from the
            // previous pass.
            Document purchaseDocument = default(Document);
            // Every element with this tag becomes one candidate document, nested or not, in
            // document order. Each is handled inside its own try, so one bad document does not
            // stop the ones after it, and the same element is never visited twice.
            foreach (XmlNode documentNode in documentNodesList) {
            try {
                // These locals hold the header figures as sent, rounded to two places, until the
                // checks further down. The rate starts at 1 and keeps that value when no
                // exchangerate element is present. The totals start at 0, so a document that
                // leaves out subtotal, tax or total is checked as if it had sent 0 for that
                // figure.
                decimal exchangeRate = decimal.One;
                decimal documentTotal = decimal.Zero;
                decimal documentSubTotal = decimal.Zero;
                decimal documentTaxTotal = decimal.Zero;

                purchaseDocument = new Document();
                purchaseDocument.DocumentType = documentType;
                // The user name stored here is the one the GV warehouse security query compares
                // with the users listed for a location. It is set before any line is processed so
                // that each GV line's check can read it.
                purchaseDocument.UserName = Common.Username;

                // A value of -1 means no lines element has been seen yet. If a document holds more
                // than one lines element, the index of the last one wins, and only that element is
                // read as lines further down.
                int linesIndex = -1;
                // Only direct children of the document element are visited here. The contents of
                // the lines element are left for the line loop, which runs after the header checks
                // and the currency decision have finished.
                for (int i = 0; i <= documentNode.ChildNodes.Count - 1; i++) {
                    XmlNode node = documentNode.ChildNodes[i];
                    // Field names are matched case-insensitively, and unknown elements are
                    // ignored.
                    switch (node.Name.ToLower()) {
                        // The 50-character limit is checked on the text as sent, before any prefix
                        // is added. A 50-character PO number without the prefix is therefore
                        // stored with 53 characters: "PO-" followed by the 50 that were sent.
                        case @"docno":

                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for document number is 50.");
                            }

                            string documentNumber = node.InnerText;
                            // The prefix is added only when the number doesn't already start with
                            // it, ignoring case. For example, "1234" becomes "PO-1234" and "po77"
                            // stays as it is. A blank number stays blank.
                            if (documentType == DocumentTypes.PO && !string.IsNullOrWhiteSpace(documentNumber) && !documentNumber.ToUpper().StartsWith("PO")) {
                                documentNumber = string.Format("PO-{0}", node.InnerText);
                            }

                            // For GV the prefix that is tested and added is GR. So "55" becomes
                            // "GR-55", while "gr55" and "GR-55" stay as sent. Only one of these
                            // two tests can apply to a document, since each compares documentType
                            // with a different type.
                            if (documentType == DocumentTypes.GV && !string.IsNullOrWhiteSpace(documentNumber) && !documentNumber.ToUpper().StartsWith("GR")) {
                                documentNumber = string.Format("GR-{0}", node.InnerText);
                            }

                            purchaseDocument.DocumentNumber = documentNumber;

                            break;

                        // The first check catches only zero-length text. Text made of spaces
                        // passes it, then fails TryParse and is rejected with the invalid-date
                        // message instead. A document with no docdate element skips both checks,
                        // and DocumentDate keeps the value a new Document starts with.
                        case "docdate":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Document Date is required.");
                            }

                            DateTime documentDate = Common.DefaultDate;
                            // The time part is dropped through the short-date round trip. A date
                            // that fails to parse is rejected.
                            if (DateTime.TryParse(node.InnerText, out documentDate)) {
                                // TryParse and Convert.ToDateTime both use the current culture, so
                                // whether day or month comes first follows the host's settings.
                                // The short-date string is written and read back under the same
                                // culture, which keeps the round trip consistent and leaves only
                                // the date part.
                                purchaseDocument.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
                            } else {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Document Date is not a valid date.");
                            }

                            break;

                        // Unlike docdate, reqdate is never rejected, because empty or unparsable
                        // text takes the fallback. For example, with APRequiredDays set to 30, a
                        // blank reqdate becomes the date 30 days after the document date read so
                        // far.
                        case "reqdate":

                            DateTime requiredDate = Common.DefaultDate;
                            if (DateTime.TryParse(node.InnerText, out requiredDate)) {
                                purchaseDocument.RequiredDate = Convert.ToDateTime(requiredDate.ToShortDateString());
                            } else {
                                // The fallback is counted from the DocumentDate already read, so
                                // docdate needs to come before reqdate. A missing reqdate element
                                // is handled after the loop.
                                purchaseDocument.RequiredDate = purchaseDocument.DocumentDate.AddDays(Common.CompanyOptions.APRequiredDays);
                            }

                            break;

                        // The vendor lookup runs on the shared connection and transaction. A
                        // number that matches no vendor is not rejected here. The returned object
                        // is kept with its Exists flag, and the case is handled after the header
                        // loop has finished.
                        case "vendnumber":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Vendor Number is required.");
                            }
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for vendor number is 50.");
                            }

                            purchaseDocument.Vendor = Vendors.GetDetails(node.InnerText, ref connection, ref transaction);
                            break;

                        // Both address elements are required only when they are present. A
                        // document that leaves either element out skips these checks completely.
                        // For GV both values are replaced afterwards by the addresses on the order
                        // header.
                        case "boughtfrom":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Bought From Address is required.");
                            }
                            if (node.InnerText.Length > 500) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for bought from is 500.");
                            }

                            purchaseDocument.BoughtFrom = node.InnerText;
                            break;

                        case "shipto":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Ship To Address is required.");
                            }
                            if (node.InnerText.Length > 500) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for ship to is 500.");
                            }
                            purchaseDocument.ShipTo = node.InnerText;
                            break;

                        // A named tender is resolved through TenderTypes.GetDetails on the shared
                        // connection. The company payment option can still replace a non-account
                        // tender after the loop, so the tender named here is not always the one
                        // the document keeps.
                        case "tendertype":

                            if (node.InnerText.Length > 20) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for tender type is 20.");
                            }
                            if (node.InnerText.Length == 0) {
                                // A blank tender type means an on-account tender.
                                purchaseDocument.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                            } else {
                                purchaseDocument.TenderType = TenderTypes.GetDetails(node.InnerText, ref connection, ref transaction);
                            }

                            break;

                        // The reference is stored as sent. The company rules on required and
                        // unique references run after the header loop, and a conversion from
                        // another document can overwrite this value with the source document's
                        // reference.
                        case "reference":
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for reference is 50.");
                            }

                            purchaseDocument.Reference = node.InnerText;

                            break;

                        // Additional info, like the reference, is replaced by the source
                        // document's value when the document is converted from a quote, order or
                        // receipt that is found in the database.
                        case "additionalinfo":
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for additional info is 50.");
                            }

                            purchaseDocument.AdditionalInfo = node.InnerText;

                            break;

                        // DocumentType was set from documentType at the top of the loop, so both
                        // operands test the same value, and a blank number is rejected for PI and
                        // DN only. For other types a blank number is stored and still goes through
                        // the duplicate check below.
                        case "vendinvoicenbr":
                            if (node.InnerText.Length == 0) {
                                if (documentType == NorreLio.Integration.DocumentTypes.PI | purchaseDocument.DocumentType == NorreLio.Integration.DocumentTypes.DN) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Vendor Invoice Number is required.");
                                }
                            }
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for vendor invoice number is 50.");
                            }

                            purchaseDocument.VendInvNumber = node.InnerText;

                            // The duplicate check uses the vendor read so far, so vendnumber must
                            // come before vendinvoicenbr.
                            string duplicateInvoices = Vendors.CheckVendorInvNumber(purchaseDocument.Vendor.Number, purchaseDocument.VendInvNumber, ref connection, ref transaction);
                            // Only results longer than three characters count as real duplicates.
                            if (!string.IsNullOrEmpty(duplicateInvoices) && duplicateInvoices.Length > 3) {
                                throw new NorreLio.Classes.InvalidUserOperationException("The vendinvoicenbr cannot be used twice for the selected Vendor. This vendinvoicenbr also appears in: " + duplicateInvoices + ".");
                            }

                            break;

                        case @"bookmark":

                            purchaseDocument.IsBookmark = Common.GetBooleanValue(node.InnerText);

                            break;

                        // Three elements can set ConvertingDocNumber, and whichever comes last
                        // wins. quotedocnumber leaves ConvertingFromGRV untouched,
                        // orderorquotedocnumber clears it and grvdocnumber sets it. Sending
                        // quotedocnumber after grvdocnumber therefore keeps the flag true while
                        // the number changes.
                        case "quotedocnumber":
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for quote document number is 50.");
                            }

                            purchaseDocument.ConvertingDocNumber = node.InnerText;

                            break;

                        case "orderorquotedocnumber":
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for order or quote document number is 50.");
                            }

                            purchaseDocument.ConvertingDocNumber = node.InnerText;
                            purchaseDocument.ConvertingFromGRV = false;

                            break;

                        case "grvdocnumber":
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for grv document number is 50.");
                            }

                            purchaseDocument.ConvertingDocNumber = node.InnerText;
                            purchaseDocument.ConvertingFromGRV = true;

                            break;

                        // For any type other than GV this element is ignored without an error. For
                        // GV it is required once present. It sets ConvertingFromPO, which later
                        // chooses the uncleared-order lookup, and its number drives the order
                        // header and order line queries.
                        case "purchasedocnumber":

                            if (documentType != DocumentTypes.GV) {
                                break;
                            }

                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Purchase Document Number is required.");
                            }
                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for purchase document number is 50.");
                            }

                            purchaseDocument.ConvertingFromPO = true;
                            purchaseDocument.ConvertingDocNumber = node.InnerText;

                            break;

                        // Delivery note numbers are kept only for GV. Other types pass over the
                        // element without any length check.
                        case "deliverynotenumber":

                            if (documentType != DocumentTypes.GV) {
                                break;
                            }

                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for delivery note number is 50.");
                            }

                            purchaseDocument.DeliveryNoteNumber = node.InnerText;

                            break;

                        // The twelve free fields, field01 to field12, share one pattern. Each is
                        // stored as sent when it has at most 100 characters, and a longer value
                        // rejects the whole document with a message naming that field.
                        case "field01":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 1 is 100.");
                            }

                            purchaseDocument.Field01 = node.InnerText;
                            break;

                        case "field02":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 2 is 100.");
                            }

                            purchaseDocument.Field02 = node.InnerText;
                            break;

                        case "field03":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 3 is 100.");
                            }

                            purchaseDocument.Field03 = node.InnerText;
                            break;

                        case "field04":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 4 is 100.");
                            }

                            purchaseDocument.Field04 = node.InnerText;
                            break;

                        case "field05":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 5 is 100.");
                            }

                            purchaseDocument.Field05 = node.InnerText;
                            break;

                        case "field06":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 6 is 100.");
                            }

                            purchaseDocument.Field06 = node.InnerText;
                            break;

                        case "field07":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 7 is 100.");
                            }

                            purchaseDocument.Field07 = node.InnerText;
                            break;

                        case "field08":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 8 is 100.");
                            }

                            purchaseDocument.Field08 = node.InnerText;
                            break;

                        case "field09":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 9 is 100.");
                            }

                            purchaseDocument.Field09 = node.InnerText;
                            break;

                        case "field10":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 10 is 100.");
                            }

                            purchaseDocument.Field10 = node.InnerText;
                            break;

                        case "field11":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 11 is 100.");
                            }

                            purchaseDocument.Field11 = node.InnerText;
                            break;

                        case "field12":
                            if (node.InnerText.Length > 100) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for field 12 is 100.");
                            }

                            purchaseDocument.Field12 = node.InnerText;
                            break;

                        // The 4000-character limit applies to the XML notes alone. When the
                        // document is converted from another one, the source notes and a line
                        // break are put in front later, so the stored notes can be longer than the
                        // text checked here.
                        case @"notes":
                            if (node.InnerText.Length > 4000) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for notes is 4000.");
                            }

                            purchaseDocument.Notes = node.InnerText;

                            break;

                        case @"buyername":

                            if (node.InnerText.Length > 500) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for buyername from is 50.");
                            }

                            purchaseDocument.BuyerName = node.InnerText;

                            break;
                        // The department name is turned into an ID through
                        // Departments.GetDepartmentID on the shared connection, and the document
                        // stores that ID rather than the text.
                        case @"department":

                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for department is 50.");
                            }
                            purchaseDocument.Department = Departments.GetDepartmentID(node.InnerText, ref connection, ref transaction);

                            break;

                        // The term is looked up for Module.AP. For an unknown vendor the term read
                        // here also becomes the vendor's term after the loop. For GV it is
                        // replaced by the term stored on the order header.
                        case "term":

                            if (node.InnerText.Length > 50) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for terms is 50.");
                            }
                            purchaseDocument.Term = Terms.GetDetails(Module.AP, node.InnerText, ref connection, ref transaction);

                            break;

                        // The document stores whatever CheckIfCurrencyExists returns for the text.
                        // That value matters in two later places: the lookup for a blank
                        // exchangerate reads it, and an unknown vendor takes it as its currency.
                        // For a known vendor the vendor's own currency replaces it.
                        case "currencycode":
                            if (node.InnerText.Length > 3) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for currency code is 3.");
                            }

                            purchaseDocument.CurrencyCode = Currencies.CheckIfCurrencyExists(node.InnerText, ref connection, ref transaction);

                            break;

                        case @"exchangerate":
                            // A blank rate is looked up for the document's currency and date, so
                            // currencycode and docdate should come first. A non-numeric rate
                            // is rejected.
                            if (!string.IsNullOrWhiteSpace(node.InnerText)) exchangeRate = MapDecimal(node.InnerText, "Exchange Rate");
                            // The two conditions are opposites, so exactly one of them sets the
                            // local rate. A looked-up rate converts from the document currency to
                            // PL_HomeCurrencyCode on the document date. The local value reaches
                            // the document only if the final currency is foreign, and a
                            // home-currency document uses 1 instead.
                            if (string.IsNullOrWhiteSpace(node.InnerText)) {
                                exchangeRate = Common.GetExchangeRate(purchaseDocument.CurrencyCode, NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode, purchaseDocument.DocumentDate, ref connection, ref transaction);
                            }
                            break;

                        // The weights use TryParse with the current culture, so unreadable text
                        // silently becomes 0 instead of rejecting the document. The itemweight
                        // line element differs: there Convert.ToDecimal throws on bad text.
                        case "netitemweight":
                            decimal netItemWeight = decimal.Zero;
                            decimal.TryParse(node.InnerText, out netItemWeight);
                            purchaseDocument.NetItemWeight = netItemWeight;
                            break;
                        case "netvolumetricweight":
                            decimal netVolumetricWeight = decimal.Zero;
                            decimal.TryParse(node.InnerText, out netVolumetricWeight);
                            purchaseDocument.NetVolumetricWeight = netVolumetricWeight;
                            break;
                        // Only empty text is rejected; spaces or non-numeric text pass and read as
                        // 0. Math.Round with two places rounds a midpoint to its even neighbour,
                        // so 10.005 becomes 10.00 and 10.015 becomes 10.02.
                        case "subtotal":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Subtotal is required.");
                            }
                            decimal.TryParse(node.InnerText, out documentSubTotal);
                            // Header amounts are rounded to two places so they compare exactly
                            // with the rounded line sums. Text that fails to parse becomes 0.
                            documentSubTotal = Math.Round(documentSubTotal, 2);
                            break;

                        // The percentage is stored unrounded, and unparsable text gives 0. Any
                        // value above 0 adds a discount line once all the XML lines are read, and
                        // that line's amounts are added to the line sums used in the final total
                        // check.
                        case "discountperc":
                            decimal discountPerc = decimal.Zero;
                            decimal.TryParse(node.InnerText, out discountPerc);
                            purchaseDocument.DiscountPerc = discountPerc;

                            break;
                        // Tax and total follow the subtotal rules. Empty text is rejected, other
                        // unreadable text reads as 0, and the result is rounded to two places,
                        // with a midpoint going to its even neighbour.
                        case @"tax":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Tax is required.");
                            }
                            decimal.TryParse(node.InnerText, out documentTaxTotal);
                            documentTaxTotal = Math.Round(documentTaxTotal, 2);
                            break;

                        case "total":
                            if (node.InnerText.Length == 0) {
                                throw new NorreLio.Classes.InvalidUserOperationException(@"Total is required.");
                            }
                            decimal.TryParse(node.InnerText, out documentTotal);
                            documentTotal = Math.Round(documentTotal, 2);
                            break;
                        // The lines are not read here; only their position is kept. Line
                        // processing needs the finished header first: vendor, currency, exchange
                        // rate and the type-specific checks.
                        case "lines":
                            linesIndex = i;
                            break;

                    }
                }
               
                if (purchaseDocument.ExchangeRate == decimal.Zero) {
                    purchaseDocument.ExchangeRate = decimal.One;
                }

                // If Goods Receiving Document
                if (documentType == DocumentTypes.GV) {
                    // Take certain values from Order Document
                   
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    // Goods receipts take vendor, addresses, requested date and term from the
                    // order header. These replace any values given in the XML.
                    SqlCommand selectCommand = new SqlCommand("SELECT strVendName, strShipTo, strBoughtFrom, bitIsForeign, dteRequired, strTerm FROM tblOrderDocP WHERE strOrdPDocID = @SQstrOrdPDocID", connection);
                    // The order number comes from ConvertingDocNumber as the header loop left it,
                    // normally taken from purchasedocnumber. The same number is used again for
                    // each line's order line query further down.
                    selectCommand.Parameters.AddWithValue("@SQstrOrdPDocID", purchaseDocument.ConvertingDocNumber);

                    string vendorNumber = "";
                        string term = "";
                    using (SqlDataReader dr = selectCommand.ExecuteReader(CommandBehavior.SingleRow)) {
                        if (!dr.HasRows) {
                            // HasRows is checked before reading, so an unknown order number fails
                            // with its own message instead of leaving the vendor blank.
                            throw new NorreLio.Classes.InvalidUserOperationException(string.Format(@"Purchase Order {0} does not exist.", purchaseDocument.ConvertingDocNumber));
                        }
                        // SingleRow limits the reader to one row, so this loop runs at most once.
                        // Convert.ToDateTime throws on a NULL dteRequired, and that exception
                        // sends the document to the invalid list.
                        while (dr.Read()) {
                            vendorNumber = dr[@"strVendName"].ToString();
                            purchaseDocument.RequestedByDate = Convert.ToDateTime(dr[@"dteRequired"]);
                            purchaseDocument.BoughtFrom = dr[@"strBoughtFrom"].ToString();
                            purchaseDocument.ShipTo = dr[@"strShipTo"].ToString();
                            term = dr[@"strTerm"].ToString();
                        }

                        dr.Close();
                    }

                    // The vendor is fetched again from the order's strVendName and replaces the
                    // one from vendnumber. The term string read from the order replaces any term
                    // element in the same way.
                    purchaseDocument.Vendor = Vendors.GetDetails(vendorNumber, ref connection, ref transaction);

                    purchaseDocument.Term = NorreLio.Integration.Terms.GetDetails(Module.AP, term, ref connection, ref transaction);

                    // The connection is closed once the order header has been read. Later queries
                    // open it again when they need it.
                    if (connection.State != ConnectionState.Closed) {
                        connection.Close();
                    }
                }

                // This covers documents with no reqdate element at all. The default comes from the
                // final document date.
                if (purchaseDocument.RequiredDate == Common.DefaultDate) {
                    purchaseDocument.RequiredDate = purchaseDocument.DocumentDate.AddDays(Common.CompanyOptions.APRequiredDays);
                }

                // This check runs whether or not a vendinvoicenbr element was sent. It therefore
                // also covers PI documents that left the element out, which the element case could
                // not see.
                if (purchaseDocument.DocumentType == DocumentTypes.PI && purchaseDocument.VendInvNumber.Length == 0) {
                    throw new NorreLio.Classes.InvalidUserOperationException(@"The vendor invoice number cannot be blank.");
                }

                // TenderType can only still be null here when the document had no tendertype
                // element, because that case assigns a tender on both of its branches.
                if (purchaseDocument.TenderType == null) {
                    purchaseDocument.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                }

                // When payments are not allowed, any tender other than an account tender falls
                // back to on account.
                if (!purchaseDocument.TenderType.IsAccount && !Common.CompanyOptions.APAllowPayments) {
                    purchaseDocument.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                }

                if (NorreLio.Classes.mSystemVariables.PL_DepartmentsEnabled && Common.CompanyOptions.APDepartmentRequired == NorreLio.Classes.mEnums.PL_DepartmentReq.DepartmentRequired) {
                    throw new NorreLio.Classes.InvalidUserOperationException(@"Your system administrator has determined that department cannot be left blank. Please select the appropriate department and try again.");
                }

                // An empty reference is rejected only when the company requires references.
                if (purchaseDocument.Reference.Length == 0 & Common.CompanyOptions.APReferenceRequired == NorreLio.Classes.mEnums.PL_RefReq.ReferenceRequired) {
                    throw new NorreLio.Classes.InvalidUserOperationException(@"Your system administrator has determined that reference numbers cannot be left blank. Please add the appropriate reference number and try again.");
                }

                // A reference may be reused by the same vendor only on quotes and within the same
                // document number. Matches from other documents are listed in the error.
                if (purchaseDocument.Reference.Length > 0 & Common.CompanyOptions.APReferenceChecking == NorreLio.Classes.mEnums.PL_RefCheck.ReferenceDoubleCheck & purchaseDocument.DocumentType != DocumentTypes.PQ) {
                    string strReferences = string.Empty;
                    string sqlSelect = string.Empty;

                    // The table searched depends on the type. PI and DN share tblInvoiceDocP, so a
                    // reference used on a PI also blocks the same reference on a DN for that
                    // vendor. PO searches tblOrderDocP rows with intDocType 1, and GV searches
                    // tblOrderDocPG.
                    if (purchaseDocument.DocumentType == DocumentTypes.PI | purchaseDocument.DocumentType == DocumentTypes.DN) {

                        sqlSelect = @"select strInvPDocID from tblInvoiceDocP where strReference = @strReference and strVendName = @strVendName";

                    } else if (purchaseDocument.DocumentType == DocumentTypes.PO) {

                        sqlSelect = @"select strOrdPDocID from tblOrderDocP where intDocType = 1 and strReference = @strReference and strVendName = @strVendName";

                    } else if (purchaseDocument.DocumentType == DocumentTypes.GV) {

                        sqlSelect = @"SELECT  strOrdPGDocID FROM tblOrderDocPG WHERE strReference = @strReference and strVendName = @strVendName";

                    }

                    // The same four types that chose a query are tested again, so the query never
                    // runs with an empty sqlSelect. For any other type strReferences stays empty
                    // and the check below passes.
                    if (purchaseDocument.DocumentType == DocumentTypes.PI | purchaseDocument.DocumentType == DocumentTypes.DN | purchaseDocument.DocumentType == DocumentTypes.PO | purchaseDocument.DocumentType == DocumentTypes.GV) {

                        if (connection.State != ConnectionState.Open) {
                            connection.Open();
                        }

                        SqlCommand syncCommand = new SqlCommand(sqlSelect, connection);

                        // The command joins the shared transaction when one exists, so the search
                        // runs inside the same transaction as the caller's other work on this
                        // connection.
                        if (transaction != null)
                            syncCommand.Transaction = transaction;

                        syncCommand.Parameters.AddWithValue("@strReference", purchaseDocument.Reference);
                        // Matches are limited to this vendor number, so the same reference on
                        // another vendor's document does not count.
                        syncCommand.Parameters.AddWithValue("@strVendName", purchaseDocument.Vendor.Number);

                        using (SqlDataReader dr = syncCommand.ExecuteReader()) {

                            while (dr.Read()) {
                                // The document's own number is skipped, so a resubmitted document
                                // does not clash with itself.
                                if (purchaseDocument.DocumentNumber != System.Convert.ToString(dr[0])) {
                                    // Each number is appended with a trailing space, for example
                                    // "PI1 PI2 ". The Trim below removes the last space before the
                                    // length test, so the message lists the numbers cleanly.
                                    strReferences += string.Format("{0} ", dr[0]);
                                }
                            }

                            dr.Close();
                        }

                        if (connection.State != ConnectionState.Closed) {
                            connection.Close();
                        }
                    }

                    strReferences = strReferences.Trim();
                    if (strReferences.Length > 0) {
                        throw new NorreLio.Classes.InvalidUserOperationException(string.Format(@"Your system administrator has determined that reference numbers cannot be used twice. This reference number also appears in: {0}.", strReferences));
                    }
                }

                // When converting from a quote, order or receipt, the reference and additional
                // info are copied from the source and replace the XML values. If the source is not
                // found they are left as sent.
                if (purchaseDocument.ConvertingDocNumber.Length > 0 & !purchaseDocument.ConvertingFromPO) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    // This branch runs for every conversion except the GV receipt against a PO. It
                    // always reads tblOrderDocPG, whichever of quotedocnumber,
                    // orderorquotedocnumber or grvdocnumber supplied the number.
                    SqlCommand selectCommand = new SqlCommand(@"select strReference, strAddInfo, strNotes from tblOrderDocPG where strOrdPGDocID = @strOrdPDocID", connection);
                    selectCommand.Parameters.AddWithValue("@strOrdPDocID", purchaseDocument.ConvertingDocNumber);

                    string notes = string.Empty;
                    using (SqlDataReader dr = selectCommand.ExecuteReader()) {
                        // HasRows guards the single Read, so only the first matching row is used.
                        // NULL columns become empty strings through Convert.ToString and replace
                        // the values sent. With no row the reference and additional info stay as
                        // sent, and the source notes stay empty.
                        if (dr.HasRows) {
                            dr.Read();
                            purchaseDocument.Reference = Convert.ToString(dr[0]);
                            purchaseDocument.AdditionalInfo = Convert.ToString(dr[1]);
                            notes = Convert.ToString(dr[2]);
                            dr.Close();
                        }
                    }

                    if (connection.State != ConnectionState.Closed) {
                        connection.Close();
                    }

                    // The source notes come first and the notes from the XML follow on a new line.
                    // With no source row, the notes start with an empty line.
                    notes = notes + System.Environment.NewLine + purchaseDocument.Notes;
                    purchaseDocument.Notes = notes;
                }

                // ConvertingFromPO is set only by purchasedocnumber, which is read only for GV, so
                // only GV documents reach this branch.
                if (purchaseDocument.ConvertingDocNumber.Length > 0 & purchaseDocument.ConvertingFromPO) {
                    if (connection.State != ConnectionState.Open) {
                        connection.Open();
                    }

                    // Only orders that are not yet cleared can be received against. A cleared or
                    // unknown order fails here.
                    SqlCommand selectCommand = new SqlCommand(@"select strReference, strAddInfo, strNotes from tblOrderDocP where strOrdPDocID = @strOrdPDocID and bitCleared = 0", connection);

                    selectCommand.Parameters.AddWithValue("@strOrdPDocID", purchaseDocument.ConvertingDocNumber);

                    string notes = string.Empty;
                    using (SqlDataReader dr = selectCommand.ExecuteReader()) {
                        if (dr.HasRows) {
                            dr.Read();
                            purchaseDocument.Reference = Convert.ToString(dr[0]);
                            purchaseDocument.AdditionalInfo = Convert.ToString(dr[1]);
                            notes = Convert.ToString(dr[2]);
                            dr.Close();
                        } else {
                            throw new NorreLio.Classes.InvalidUserOperationException(string.Format("Purchase order number {0} is invalid as is has already been cleared.", purchaseDocument.ConvertingDocNumber));
                        }
                    }

                    if (connection.State != ConnectionState.Closed) {
                        connection.Close();
                    }

                    notes = notes + System.Environment.NewLine + purchaseDocument.Notes;
                    purchaseDocument.Notes = notes;
                }

                // The home currency from _currencyFormat decides IsForeign below. It is also the
                // currency used to format the home amounts of home-currency documents and of every
                // GV document.
                string homeCurrency = _currencyFormat.ReturnHomeCurrencyCode();

                // An unknown vendor takes its currency, name and term from the document, so the
                // currency check below keeps the document's currency.
                if (!purchaseDocument.Vendor.Exists) {
                    purchaseDocument.Vendor.CurrencyCode = purchaseDocument.CurrencyCode;
                    purchaseDocument.Vendor.Name = purchaseDocument.Vendor.Number;
                    purchaseDocument.Vendor.Term = purchaseDocument.Term;
                }

                // The vendor's currency always wins over the currency code in the XML.
                if (purchaseDocument.CurrencyCode != purchaseDocument.Vendor.CurrencyCode) {
                    purchaseDocument.CurrencyCode = purchaseDocument.Vendor.CurrencyCode;

                }

                // The foreign flag depends only on whether the final currency differs from the
                // home currency.
                purchaseDocument.IsForeign = purchaseDocument.CurrencyCode != homeCurrency;

                decimal discAmountF = decimal.Zero;
                // For a home-currency document the rate is forced to 1 whatever the XML sent. The
                // XML totals go into the home fields and the F fields are zeroed. The discount
                // used in the total check comes from the document's DiscountAmt property, not from
                // any element read in the header loop.
                if (!purchaseDocument.IsForeign) {
                    purchaseDocument.ExchangeRate = decimal.One;

                    purchaseDocument.SubTotal = documentSubTotal;
                    purchaseDocument.VAT = documentTaxTotal;
                    purchaseDocument.Total = documentTotal;

                    purchaseDocument.SubTotalF = decimal.Zero;
                    purchaseDocument.VATF = decimal.Zero;
                    purchaseDocument.TotalF = decimal.Zero;
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.SubTotal, homeCurrency);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(purchaseDocument.DiscountAmt, homeCurrency);
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(purchaseDocument.VAT, homeCurrency);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.Total, homeCurrency);

                    discAmountF = purchaseDocument.DiscountAmt;

                } else {
                    // A rate of 0 would make every home amount zero, so it becomes 1.
                    if (exchangeRate == decimal.Zero) {
                        exchangeRate = decimal.One;
                    }

                    // The rate stored on the document is the local value after the 0-to-1 step.
                    // The document and every line that is converted further down therefore use the
                    // same rate.
                    purchaseDocument.ExchangeRate = exchangeRate;

                    // Home amounts are the foreign amounts times the rate. For example, 100.00 at
                    // a rate of 1.5 is 150.00 at home, and the F fields keep 100.00.
                    purchaseDocument.SubTotal = documentSubTotal * exchangeRate;
                    purchaseDocument.VAT = documentTaxTotal * exchangeRate;
                    purchaseDocument.Total = documentTotal * exchangeRate;
                    purchaseDocument.SubTotalF = documentSubTotal;
                    purchaseDocument.VATF = documentTaxTotal;
                    purchaseDocument.TotalF = documentTotal;
                    // Foreign documents format their figures in the document's own currency from
                    // the F fields, while home documents use the home currency.
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.SubTotalF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(purchaseDocument.DiscountAmtF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(purchaseDocument.VATF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.TotalF, purchaseDocument.CurrencyCode);
                    discAmountF = purchaseDocument.DiscountAmtF;
                }

                // Each side is compared exactly as decimals, so a total that is off by one cent
                // rejects the document. For example, 120.01 fails against 100.00 + 5.00 + 15.00
                // for the adding types.
                if (purchaseDocument.DocumentType == DocumentTypes.PO | purchaseDocument.DocumentType == DocumentTypes.PQ | purchaseDocument.DocumentType == DocumentTypes.GV | purchaseDocument.DocumentType == DocumentTypes.PI) {
                    discAmountF = Math.Round(discAmountF, 2);
                    // Worked example for PO, PQ, GV and PI: subtotal 100.00, discount 5.00 and tax
                    // 15.00 need a total of exactly 120.00. The discount is rounded to two places
                    // first, and the subtotal, tax and total were already rounded when read, so
                    // the comparison is exact.
                    if (documentTotal != (documentSubTotal + discAmountF + documentTaxTotal)) {
                        throw new NorreLio.Classes.InvalidUserOperationException(@"Document Total does not match the sum of the subtotal, tax and discount");
                    }
                } else {
                    // Debit notes and any other type subtract the discount instead. With the same
                    // 100.00, 5.00 and 15.00, the total must be 110.00.
                    if (documentTotal != (documentSubTotal - discAmountF + documentTaxTotal)) {
                        throw new NorreLio.Classes.InvalidUserOperationException(@"Document Total does not match the sum of the subtotal, tax and discount");
                    }
                }

                // The line sums start at 0 for each document. linesTotal is raised only by the
                // discount line further down, so without a document discount it stays 0, and the
                // totals compare as tax plus subtotal.
                decimal linesTotalTax = decimal.Zero;
                decimal linesTotalSubTotal = decimal.Zero;
                decimal linesTotal = decimal.Zero;
                // Every child of the lines element is handled as one line, whatever its name, and
                // b is its 0-based position. The DN first-line quantity check after the children
                // are read tests b.
                for (int b = 0; b <= documentNode.ChildNodes[linesIndex].ChildNodes.Count - 1; b++) {
                    XmlNode lineNode = documentNode.ChildNodes[linesIndex].ChildNodes[b];
                    // Each line uses the DocumentLine type from the AR namespace. Its currency
                    // starts as the document's final currency, which is already settled at this
                    // point. GV lines later take the currency stored on the matching order line.
                    Integration.AR.DocumentLine documentLine = new Integration.AR.DocumentLine();
                    bool isJournalItem = false;

                    documentLine.CurrencyCode = purchaseDocument.CurrencyCode;

                    // These per-line figures start at 0. A line without unitprice, linetax or
                    // linetotal is therefore priced at 0, and a zero line total leaves the derived
                    // tax rate at 0.
                    decimal unitPrice = decimal.Zero;
                    decimal lineTaxAmount = decimal.Zero;
                    decimal lineTotal = decimal.Zero;

                    for (int l = 0; l <= lineNode.ChildNodes.Count - 1; l++) {
                        XmlNode childNode = lineNode.ChildNodes[l];
                        switch (childNode.Name.ToLower()) {
                            case @"lineno":
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Line Number is required.");
                                }
                                
                                // Line numbers must be integers. Other text throws and becomes the
                                // document's error.
                                documentLine.LineNumber = childNode.InnerText.Length > 0 ? Convert.ToInt32(childNode.InnerText) : b;
                                break;
                            // Besides member names, Enum.Parse also accepts digits. Numeric text
                            // therefore maps to the enum value with that number, even when no
                            // member has that value.
                            case @"type":
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Item Type is required.");
                                }
                                // The type is matched by upper-cased enum name, and an unknown
                                // value throws.
                                ItemTypes type = (ItemTypes)Enum.Parse(typeof(ItemTypes), childNode.InnerText.ToUpper());
                                
                                documentLine.Type = type;
                                // isJournalItem lets a line pass with a bin ID of 0 and keeps bin
                                // entries off the line. A journal line still needs its part to
                                // exist, which is checked after all of the line's children are
                                // read.
                                isJournalItem = type == ItemTypes.JOURNAL;
                                break;

                            // An unknown part number is not rejected here. The returned part is
                            // kept with Exists false, and its inventory fields are copied only
                            // when it exists. Only journal lines are required to refer to an
                            // existing part.
                            case @"partnumber":
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Part Number is required.");
                                }
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for part number is 50.");
                                }

                                documentLine.Part = InventoryItems.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                if (documentLine.Part.Exists) {
                                    documentLine.InvField01 = documentLine.Part.Field01;
                                    documentLine.InvField02 = documentLine.Part.Field02;
                                    documentLine.InvField03 = documentLine.Part.Field03;
                                    documentLine.InvField04 = documentLine.Part.Field04;
                                    documentLine.InvField05 = documentLine.Part.Field05;
                                    documentLine.InvField06 = documentLine.Part.Field06;
                                }
                                break;

                            // The description is written onto the Part object, and the partnumber
                            // case replaces that object. partdesc therefore takes effect only when
                            // it comes after partnumber within the line.
                            case @"partdesc":
                                if (childNode.InnerText.Length > 500) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for part description is 500.");
                                }
                                documentLine.Part.Description = childNode.InnerText;
                                break;

                            case @"partextendeddesc":
                                if (childNode.InnerText.Length > 4000) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for part extended description is 4000.");
                                }
                                documentLine.PartExtendedDesc = childNode.InnerText;
                                break;

                            // The location feeds the bin lookups, the GV warehouse security and
                            // receiving checks, and the default bin for lines without bins. It
                            // should appear before binids so that bin entries pick it up.
                            case @"location":
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Location is required.");
                                }
                                if (childNode.InnerText.Length > 10) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for location is 10.");
                                }

                                documentLine.Location = childNode.InnerText;
                                break;

                            case @"qty":
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Quantity is required.");
                                }
                                decimal quantity = decimal.One;
                                // Quantity is parsed with the invariant culture, so the decimal
                                // point is always ".". Unparsable text leaves 0.
                                decimal.TryParse(childNode.InnerText, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out quantity);
                                
                                // Debit note quantities must be zero or negative. A positive value
                                // is rejected here.
                                if (documentType == DocumentTypes.DN && quantity > decimal.Zero) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Quantity cannot be greater than zero.");
                                }
                                // Four-place rounding is applied to each stored value. So 1.23456
                                // is kept as 1.2346 in both the quantity and the remaining
                                // quantity.
                                documentLine.Quantity = Math.Round(quantity, 4);
                                documentLine.QuantityRemain = Math.Round(quantity, 4);
                                // Stock quantity is the buying quantity times the part's
                                // SellFromStock factor. For example, 3 units with a factor of 12
                                // gives 36. Part is read here, so partnumber has to come before
                                // qty inside a line.
                                documentLine.StockQuantity = Math.Round(quantity, 4) * documentLine.Part.SellFromStock;
                                documentLine.StockQuantityRemaining = Math.Round(quantity, 4) * documentLine.Part.SellFromStock;
                                break;

                            // For GV, continue moves to the next child of the line. That has the
                            // same effect as break here, and it leaves the unit to be filled from
                            // the order line.
                            case @"unitofmeasure":
                                if (documentType == DocumentTypes.GV) {
                                    // Receipts take the unit, price, discount and tax from the
                                    // order line, so these XML values are skipped.
                                    continue;
                                }
                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Unit Of Measure is required.");
                                }
                                if (childNode.InnerText.Length > 15) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for unit of measure is 15.");
                                }

                                // A known part sets the stock unit to its SellStockUnit. An
                                // unknown part uses the buying unit for both, so partnumber has to
                                // come first for the part's own unit to be used.
                                documentLine.UnitOfMeasure = childNode.InnerText;
                                if (documentLine.Part.Exists) {
                                    documentLine.StockUnitOfMeasure = documentLine.Part.SellStockUnit;
                                } else {
                                    documentLine.StockUnitOfMeasure = documentLine.UnitOfMeasure;
                                }
                                break;

                            case @"unitprice":
                                if (documentType == DocumentTypes.GV) {
                                    continue;
                                }

                                // Any failure in this block is written to the API log as two
                                // entries, the message and then the inner exception, and is then
                                // rethrown, so it still rejects the document. Unreadable text does
                                // not throw: TryParse leaves 0. The price is kept to four places,
                                // so 12.34567 becomes 12.3457.
                                try {
                                    if (childNode.InnerText.Length == 0) {
                                        throw new NorreLio.Classes.InvalidUserOperationException(@"Unit Price is required.");
                                    }
                                    decimal unitPriceExcl = decimal.Zero;
                                    if (childNode.InnerText.Length > 0) {
                                        decimal.TryParse(childNode.InnerText, out unitPriceExcl);
                                    }

                                    unitPrice = unitPriceExcl;
                                    unitPrice = Math.Round(unitPrice, 4);
                                } catch (Exception ex) {
                                    CreateAPILog("Unit Price: " + ex.Message);
                                    CreateAPILog("Unit Price: " + ex.InnerException);
                                    throw ex;
                                }
                                break;

                            case "ispricetaxinclusive":
                                // The inclusive flag changes both the tax-rate formula and how the
                                // unit prices and line totals are split into exclusive and
                                // inclusive fields further down.
                                documentLine.IsPriceTaxInclusive = Common.GetBooleanValue(childNode.InnerText);
                                break;

                                // The percentage is stored as sent, unrounded, and unparsable text
                                // gives 0. The line's discount amount is not computed here. It is
                                // read back later from LineDiscountAmt or LineDiscountAmtF.
                                case "linediscountperc":
                                if (documentType == DocumentTypes.GV) {
                                    continue;
                                }

                                try {
                                    decimal lineDiscPerc = decimal.Zero;
                                    decimal.TryParse(childNode.InnerText, out lineDiscPerc);
                                    documentLine.LineDiscountPerc = lineDiscPerc;
                                } catch (Exception ex) {
                                    CreateAPILog("Line Discount Perc: " + ex.Message);
                                    CreateAPILog("Line Discount Perc: " + ex.InnerException);
                                    throw ex;
                                }

                                break;

                            case @"taxcode":
                                // A tax code is required on each line, is at most two characters
                                // long, and must be allowed for the purchase journal.
                                if (childNode.InnerText.Length > 2) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line tax code is 2.");
                                }

                                // The code is stored untrimmed, while the journal check uses the
                                // trimmed text. The stored code can still be replaced by the tax
                                // matching once all of the line's children are read.
                                documentLine.TaxCode = childNode.InnerText;
                                if (string.IsNullOrEmpty(documentLine.TaxCode) || !Common.AllowedTaxcodeJournal(connection, Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_AllowedTaxcode.Purchases), documentLine.TaxCode.Trim()))
                                {
                                    throw new NorreLio.Classes.InvalidUserOperationException("Invalid taxcode is used. Taxcode is either empty or not available for the Purchase Journal.");
                                }
                                break;

                            // Each line tax is rounded to two places before it joins the running
                            // sum, so the sum is always a two-place figure and rounding it again
                            // changes nothing. For example, 10.004 and 5.006 are added as 10.00
                            // and 5.01, giving 15.01.
                            case "linetax":
                                if (documentType == DocumentTypes.GV) {
                                    continue;
                                }

                                if (childNode.InnerText.Length == 0) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"Line Tax is required.");
                                }
                                decimal.TryParse(childNode.InnerText, out lineTaxAmount);
                                lineTaxAmount = Math.Round(lineTaxAmount, 2);
                                linesTotalTax += lineTaxAmount;
                                linesTotalTax = Math.Round(linesTotalTax, 2);
                                break;

                            // For GV the XML line total is not read, so lineTotal stays 0 here. It
                            // is rebuilt from the order line after the children are processed.
                            case "linetotal":
                                if (documentType != DocumentTypes.GV) {
                                    if (childNode.InnerText.Length == 0) {
                                        throw new NorreLio.Classes.InvalidUserOperationException(@"Line Total is required.");
                                    }
                                    decimal.TryParse(childNode.InnerText, out lineTotal);
                                }
                                lineTotal = Math.Round(lineTotal, 2);
                                break;
                            case @"linefield01":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 1 is 50.");
                                }
                                documentLine.LineField01 = childNode.InnerText;
                                break;

                            case @"linefield02":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 2 is 50.");
                                }
                                documentLine.LineField02 = childNode.InnerText;
                                break;

                            case @"linefield03":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 3 is 50.");
                                }
                                documentLine.LineField03 = childNode.InnerText;
                                break;

                            case @"linefield04":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 4 is 50.");
                                }
                                documentLine.LineField04 = childNode.InnerText;
                                break;

                            case @"linefield05":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 5 is 50.");
                                }
                                documentLine.LineField05 = childNode.InnerText;
                                break;

                            case @"linefield06":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 6 is 50.");
                                }
                                documentLine.LineField06 = childNode.InnerText;
                                break;

                            case @"linefield07":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 7 is 50.");
                                }
                                documentLine.LineField07 = childNode.InnerText;
                                break;

                            case @"linefield08":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 8 is 50.");
                                }
                                documentLine.LineField08 = childNode.InnerText;
                                break;

                            case @"linefield09":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 9 is 50.");
                                }
                                documentLine.LineField09 = childNode.InnerText;
                                break;

                            case @"linefield10":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 10 is 50.");
                                }
                                documentLine.LineField10 = childNode.InnerText;
                                break;

                            case @"linefield11":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 11 is 50.");
                                }
                                documentLine.LineField11 = childNode.InnerText;
                                break;

                            case @"linefield12":
                                if (childNode.InnerText.Length > 50) {
                                    throw new NorreLio.Classes.InvalidUserOperationException(@"The max length for line field 12 is 50.");
                                }
                                documentLine.LineField12 = childNode.InnerText;
                                break;

                            case @"itemweight":
                                // Convert.ToDecimal uses the current culture and throws on bad
                                // text, unlike the invariant parsing used for qty.
                                documentLine.ItemWeight = childNode.InnerText.Length > 0 ? Convert.ToDecimal(childNode.InnerText) : decimal.Zero;
                                break;

                            case @"volumetricweight":
                                documentLine.VolumetricWeight = childNode.InnerText.Length > 0 ? Convert.ToDecimal(childNode.InnerText) : decimal.Zero;
                                break;
                            // Bins are read only for PI, GV and DN; other types pass over the
                            // element. Each child of binids becomes one bin entry, counted by s
                            // from 1. The entry copies the part number, location and line number
                            // from the line as read so far, so partnumber, location and lineno
                            // need to come before binids.
                            case @"binids":
                                switch (documentType) {
                                    case DocumentTypes.PI:
                                    case DocumentTypes.GV:
                                    case DocumentTypes.DN:
                                        decimal binsQuantityTotal = decimal.Zero;
                                        int s = 1;
                                        // With an empty binids element this loop never runs and
                                        // binsQuantityTotal stays 0. The check after the loop then
                                        // rejects any line whose quantity is not 0.
                                        while (s <= childNode.ChildNodes.Count) {
                                            XmlNodeList grandChildNodes = childNode.ChildNodes[s - 1].ChildNodes;
                                            clInvExtBin invExtBin = new clInvExtBin();
                                            invExtBin.PartNumber = documentLine.Part.Number;
                                            invExtBin.Location = documentLine.Location;
                                            invExtBin.LineNumber = documentLine.LineNumber;

                                            if (grandChildNodes != null) {
                                            for (int x = 0; x <= grandChildNodes.Count - 1; x++) {
                                                switch (grandChildNodes[x].Name.ToLower()) {
                                                    case @"bincode":
                                                        if (grandChildNodes[x].InnerText.Length == 0) {

                                                            // Bin codes are only resolved on database versions
                                                            // 1298 and above. Below that, the bin entry is kept
                                                            // without a bin ID.
                                                            if (Common.DatabaseVersion < 1298) {
                                                                continue;
                                                            }
                                                            // A blank bin code means the location's default bin.
                                                            // A result of 0 means none was found, which is
                                                            // rejected unless the item is a journal item.
                                                            long defaultBinId = GetBinId(documentLine.Location, string.Empty, documentLine.Part.Number, ref connection, ref transaction);
                                                            if (defaultBinId == 0 & !isJournalItem) {
                                                                throw new NorreLio.Classes.InvalidUserOperationException(documentLine.Location + "location dosen't have default bin ");
                                                            }

                                                            // continue moves on to the next child of the bin
                                                            // entry. For a blank code only BinID is set, and the
                                                            // BinCode field is left as it was.
                                                            invExtBin.BinID = defaultBinId;
                                                            continue;
                                                        }

                                                        if (Common.DatabaseVersion < 1298) {
                                                            continue;
                                                        }

                                                        // The named bin is looked up for this location and
                                                        // part. A result of 0 rejects the line unless it is
                                                        // a journal item, which then carries BinID 0
                                                        // together with the code that was sent.
                                                        long binId = GetBinId(documentLine.Location, grandChildNodes[x].InnerText, documentLine.Part.Number, ref connection, ref transaction);
                                                        if (binId == 0 & !isJournalItem) {
                                                            throw new NorreLio.Classes.InvalidUserOperationException(documentLine.Location + " location dosen't have " + grandChildNodes[x].InnerText + " bin ");
                                                        }

                                                        invExtBin.BinID = binId;
                                                        invExtBin.BinCode = grandChildNodes[x].InnerText;
                                                        break;
                                                    // Bin quantities are parsed with the current
                                                    // culture, while the line qty uses the invariant
                                                    // culture. On a host whose decimal separator is a
                                                    // comma, the same text may therefore not read as the
                                                    // same number in both places. A missing or
                                                    // unreadable value counts as 0.
                                                    case @"quantity":
                                                        decimal qty = decimal.Zero;
                                                        if (!string.IsNullOrEmpty(Convert.ToString(grandChildNodes[x].InnerText))) {
                                                            decimal.TryParse(grandChildNodes[x].InnerText, out qty);
                                                        }

                                                        invExtBin.Quantity = Math.Round(qty, 4);
                                                        // The sum uses the same four-place rounding as the
                                                        // line quantity, so both sides of the later
                                                        // comparison are rounded the same way.
                                                        binsQuantityTotal += Math.Round(qty, 4);
                                                        
                                                        // As for the line quantity, debit note bin
                                                        // quantities must not be positive.
                                                        if (documentType == DocumentTypes.DN & invExtBin.Quantity > decimal.Zero) {
                                                            throw new NorreLio.Classes.InvalidUserOperationException(@"Quantity cannot be greater than zero.");
                                                        }
                                                        break;
                                                    // Serial or lot entries are read only for parts
                                                    // marked as serial type. For other parts the element
                                                    // is passed over, and the bin entry carries no
                                                    // serials.
                                                    case @"serialnumbers":
                                                        switch (documentType) {
                                                            case DocumentTypes.PI:
                                                            case DocumentTypes.GV:
                                                            case DocumentTypes.DN:

                                                                decimal totalSerialLotQty = decimal.Zero;
                                                                // totalSerialLotQty is reset for each serialnumbers
                                                                // element, so each bin entry is checked only against
                                                                // its own serials and never against those of other
                                                                // bins.
                                                                if (documentLine.Part.IsSerialType) {
                                                                    for (int serialLotIndex = 1; serialLotIndex <= grandChildNodes[x].ChildNodes.Count; serialLotIndex++) {
                                                                        XmlNodeList serialNodes = grandChildNodes[x].ChildNodes[serialLotIndex - 1].ChildNodes;
                                                                        clSerialNumber serialNumber = new clSerialNumber();
                                                                        // Serial entries are read by position: the first
                                                                        // child holds the number, the second the quantity,
                                                                        // and for lots the third holds the expiry date.
                                                                        // Element names are not checked.
                                                                        serialNumber.SerialNumber = Convert.ToString(serialNodes[0].InnerText);

                                                                        // A serial number that is empty or made only of
                                                                        // spaces rejects the whole document.
                                                                        if (string.IsNullOrWhiteSpace(serialNumber.SerialNumber)) {
                                                                            throw new NorreLio.Classes.InvalidUserOperationException("Serial Name must be not null.");
                                                                        }

                                                                        if (documentType == DocumentTypes.DN) {
                                                                            // Receiving is false only for DN, and true for PI
                                                                            // and GV.
                                                                            serialNumber.Receiving = false;
                                                                        } else {
                                                                            serialNumber.Receiving = true;
                                                                        }


                                                                        // Convert.ToDecimal parses with the current culture
                                                                        // and throws on unreadable text. A bad serial
                                                                        // quantity therefore rejects the document instead of
                                                                        // reading as 0.
                                                                        serialNumber.Quantity = Convert.ToDecimal(serialNodes[1].InnerText);

                                                                        if (purchaseDocument.DocumentType == DocumentTypes.DN && serialNumber.Quantity < decimal.Zero) {
                                                                            serialNumber.Quantity = serialNumber.Quantity * decimal.MinusOne;
                                                                        }

                                                                        totalSerialLotQty = totalSerialLotQty + serialNumber.Quantity;

                                                                        // The unit is the line's unit of measure when it has
                                                                        // non-blank text, and otherwise the part's
                                                                        // SellStockUnit. For GV the unitofmeasure element is
                                                                        // skipped, so GV serials usually take the part's
                                                                        // unit.
                                                                        serialNumber.Unit = Convert.ToString(documentLine.UnitOfMeasure).Trim().Length == 0 ? documentLine.Part.SellStockUnit : documentLine.UnitOfMeasure;
                                                                        // The serial record's ID is the 1-based position of
                                                                        // its bin entry, so all serials under one bin share
                                                                        // the same ID.
                                                                        serialNumber.ID = Convert.ToInt32(s);

                                                                        // The part's serial-or-lot setting is compared in
                                                                        // lower case, so SERIAL and Serial both choose the
                                                                        // serial branch. Any other setting rejects the
                                                                        // document.
                                                                        switch (documentLine.Part.ItemSerialOrLOTType.ToLower()) {
                                                                            case "serial":
                                                                                serialNumber.SerialLotType = Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_SerialLotType.SERIAL);
                                                                                // Each serial item counts as one unit, except on
                                                                                // debit notes, where quantities may differ.
                                                                                if (serialNumber.Quantity != decimal.One & documentType != DocumentTypes.DN) {
                                                                                    throw new NorreLio.Classes.InvalidUserOperationException("Quantity must be one for Serial Item - " + Convert.ToString(serialNodes[0].InnerText));
                                                                                }
                                                                                break;
                                                                            case "lot":
                                                                                serialNumber.SerialLotType = Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_SerialLotType.LOT);
                                                                                DateTime result;
                                                                                // An expiry date that cannot be parsed leaves
                                                                                // ExpiryDateExists unset rather than failing the
                                                                                // line.
                                                                                if (DateTime.TryParse(serialNodes[2].InnerText, out result)) {
                                                                                    serialNumber.ExpiryDateExists = true;
                                                                                    // The expiry date is stored as text from ToString,
                                                                                    // which uses the current culture's date and time
                                                                                    // format.
                                                                                    serialNumber.ExpiryDate = result.ToString();
                                                                                }
                                                                                break;
                                                                            default:
                                                                                throw new NorreLio.Classes.InvalidUserOperationException("Serial Number Types can only be SERIAL or LOT ");
                                                                        }

                                                                        // Each serial is added to the current bin entry, so
                                                                        // one bin can carry several serials or lots.
                                                                        invExtBin.SerialNumbers.Add(serialNumber);
                                                                    }
                                                                    if (documentType == DocumentTypes.DN) {

                                                                        // Debit note serial and lot quantities are made
                                                                        // positive when read, but the bin quantity stays
                                                                        // negative. The sum is negated before comparing. For
                                                                        // example, serials of 1 and 2 against a bin quantity
                                                                        // of -3 pass.
                                                                        if ((totalSerialLotQty * decimal.MinusOne) != invExtBin.Quantity) {
                                                                            throw new NorreLio.Classes.InvalidUserOperationException("Serial/Lot quantity must be same as Bin quantity in Line #" + documentLine.LineNumber);
                                                                        }
                                                                    }
                                                                    else {
                                                                        // For receiving types the serial and lot quantities
                                                                        // must add up to exactly the bin quantity.
                                                                        if (totalSerialLotQty != invExtBin.Quantity) {
                                                                            throw new NorreLio.Classes.InvalidUserOperationException("Serial/Lot quantity must be same as Bin quantity in Line #" + documentLine.LineNumber);
                                                                        }
                                                                    }
                                                                }
                                                                break;
                                                        }
                                                        break;
                                                }
                                            }
                                            } else {
                                                // A bin entry with no child nodes takes the default
                                                // bin and the whole line quantity.
                                                long defaultBinId = GetBinId(documentLine.Location, string.Empty, documentLine.Part.Number, ref connection, ref transaction);
                                                if (defaultBinId == 0 & !isJournalItem) {
                                                    throw new NorreLio.Classes.InvalidUserOperationException(documentLine.Location + " location dosen't have default bin ");
                                                }

                                                invExtBin.BinID = defaultBinId;
                                                invExtBin.Quantity = documentLine.Quantity;
                                                // This assigns rather than adds, so the bin total
                                                // equals the line quantity for this entry.
                                                binsQuantityTotal = documentLine.Quantity;
                                            }

                                            // Journal items are validated but never get bin
                                            // entries.
                                            if (!isJournalItem) {
                                                documentLine.BinIds.Add(invExtBin);
                                            }
                                            s += 1;
                                        }

                                        // The quantities across all bin entries must add up to the
                                        // line quantity. For example, bins of 2 and 3 fit a line
                                        // of 5.
                                        if (binsQuantityTotal != documentLine.Quantity) {
                                            throw new NorreLio.Classes.InvalidUserOperationException("Receiving quantity must be same as Transaction quantity");
                                        }

                                        break;
                                }
                                break;

                            case @"seriallotnumbers":
                                // The older seriallotnumbers element is read only on database
                                // versions below 1298. From 1298 on, serials are given inside
                                // binids instead.
                                if (Common.DatabaseVersion >= 1298) {
                                    continue;
                                }
                                switch (documentType) {
                                    case DocumentTypes.PI:
                                    case DocumentTypes.GV:
                                    case DocumentTypes.DN:
                                        // On this older layout one bin entry is built per line,
                                        // with part, location and line number but no bin ID or
                                        // quantity. It is added to the line only for serial-type
                                        // parts.
                                        clInvExtBin invBin = new clInvExtBin();
                                        invBin.PartNumber = documentLine.Part.Number;
                                        invBin.Location = documentLine.Location;
                                        invBin.LineNumber = documentLine.LineNumber;

                                        decimal totalSerialLotQty = decimal.Zero;
                                        if (documentLine.Part.IsSerialType) {
                                            // Entries are read by position, as in the binids path:
                                            // the first child is the number, the second the
                                            // quantity, and for lots the third the expiry date.
                                            // Here the serial ID is the entry's own 1-based
                                            // position, so each serial gets a distinct ID.
                                            int s = 1;
                                            while (s <= childNode.ChildNodes.Count) {
                                                XmlNodeList serialNodes = childNode.ChildNodes[s - 1].ChildNodes;
                                                clSerialNumber serialNumber = new clSerialNumber();
                                                serialNumber.SerialNumber = Convert.ToString(serialNodes[0].InnerText);

                                                if (documentType == DocumentTypes.DN)
                                                {
                                                    serialNumber.Receiving = false;
                                                }
                                                else
                                                {
                                                    serialNumber.Receiving = true;
                                                }


                                                serialNumber.Quantity = Convert.ToDecimal(serialNodes[1].InnerText);
                                                totalSerialLotQty = totalSerialLotQty + serialNumber.Quantity;

                                                serialNumber.Unit = Convert.ToString(documentLine.UnitOfMeasure).Trim().Length == 0 ? documentLine.Part.SellStockUnit : documentLine.UnitOfMeasure;
                                                serialNumber.ID = Convert.ToInt32(s);

                                                switch (documentLine.Part.ItemSerialOrLOTType.ToLower()) {
                                                    case "serial":
                                                        serialNumber.SerialLotType = Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_SerialLotType.SERIAL);
                                                        if (serialNumber.Quantity != decimal.One & documentType != DocumentTypes.DN) {
                                                            throw new NorreLio.Classes.InvalidUserOperationException("Quantity must be one for Serial Item - " + Convert.ToString(serialNodes[0].InnerText));
                                                        }
                                                        break;
                                                    case "lot":
                                                        serialNumber.SerialLotType = Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_SerialLotType.LOT);
                                                        DateTime result;
                                                        if (DateTime.TryParse(serialNodes[2].InnerText, out result)) {
                                                            serialNumber.ExpiryDateExists = true;
                                                            serialNumber.ExpiryDate = result.ToString();
                                                        }
                                                        break;
                                                    default:
                                                        throw new NorreLio.Classes.InvalidUserOperationException("Serial Number Types can only be SERIAL or LOT ");
                                                }

                                                invBin.SerialNumbers.Add(serialNumber);
                                                s += 1;
                                            }
                                            // On the older layout, all serials of a line go into
                                            // one bin entry without a bin ID.
                                            documentLine.BinIds.Add(invBin);
                                        }
                                        break;
                                }
                                break;
                        }
                    }

                    switch (documentType) {
                        case DocumentTypes.PI:
                        case DocumentTypes.GV:
                        case DocumentTypes.DN:
                            // A stock receipt or debit note line that has no bins gets the
                            // location's default bin for its full quantity, on version 1298 and
                            // above.
                            if (documentLine.BinIds == null || documentLine.BinIds.Count == 0) {

                                // On versions below 1298 no default bin is added, so a line can
                                // leave this block with no bin entries at all.
                                if (Common.DatabaseVersion >= 1298) {

                                    long binId = GetBinId(documentLine.Location, string.Empty, documentLine.Part.Number, ref connection, ref transaction);
                                    // Journal items skip both the default-bin requirement and the
                                    // bin entry.
                                    if (!isJournalItem) {
                                        // For items that are not journal items, a missing default
                                        // bin rejects the document. The message does not name the
                                        // location, unlike the bin checks inside binids.
                                        if (binId == 0) {
                                            throw new NorreLio.Classes.InvalidUserOperationException("This location dosen't have default bin ");
                                        }

                                        clInvExtBin invBin = new clInvExtBin();
                                        invBin.PartNumber = documentLine.Part.Number;
                                        invBin.Location = documentLine.Location;
                                        invBin.LineNumber = documentLine.LineNumber;
                                        invBin.BinID = binId;
                                        invBin.Quantity = documentLine.Quantity;
                                        documentLine.BinIds.Add(invBin);
                                    }
                                }
                            }
                            break;
                    }

                    // For GV, each line runs three database checks in turn on the shared
                    // connection: warehouse security for its location, the matching open order
                    // line, and the location's receiving flag. The connection is opened for these
                    // checks and closed at the end of the block, once per line.
                    if (documentType == DocumentTypes.GV) {
                        if (connection.State != ConnectionState.Open) {
                            connection.Open();
                        }

                        // Warehouse Security
                        SqlCommand selectCommand = new SqlCommand(@"SELECT COUNT(strUserName) FROM tblInvLocSec WHERE strLocName = @SQLocName", connection);
                        selectCommand.Parameters.AddWithValue("@SQLocName", documentLine.Location);

                        // Warehouse security applies only when the location has at least one user
                        // listed. With no rows the location is open to everyone. Otherwise the
                        // document's user must be one of the listed users.
                        if (Convert.ToInt32(selectCommand.ExecuteScalar()) > 0) {
                            selectCommand = new SqlCommand(@"SELECT COUNT(strUserName) FROM tblInvLocSec WHERE strLocName = @SQLocName AND strUserName = @SQUserID", connection);
                            selectCommand.Parameters.AddWithValue("@SQLocName", documentLine.Location);
                            selectCommand.Parameters.AddWithValue("@SQUserID", purchaseDocument.UserName);

                            if (Convert.ToInt32(selectCommand.ExecuteScalar()) == 0) {
                                // This raises a UserPrivilegeException rather than the validation
                                // exception, so callers can tell access failures apart.
                                throw new NorreLio.Classes.UserPrivilegeException(@"Warehouse Security Enforced: Warehouse - " + documentLine.Location);
                            }
                        }

                        // The order line must match the order number, part number and line number
                        // exactly and must still have a remaining buy quantity above 0. A line
                        // that has already been fully received therefore fails with the "does not
                        // exist" message, and the XML lineno has to equal the order's intLineNo.
                        selectCommand = new SqlCommand(@"SELECT bitIsForeign, strPartNumber,strLocation,strBuyUnit,strStockUnit, decBuyQty, decBuyQtyRemain, intType, decPriceEaExc, decPriceEaExcF, decItemWeight, decVolumetricWeight, strTaxCode, decEaIncTax, decEaIncTaxF, decTotIncTax, decTotIncTaxF, strCurrency , decLineDiscPerc,decLineTaxAmt, decLineTaxAmtF FROM tblOrderDocPDT " +
                                                      " WHERE strOrdPDocID = @SQstrOrdPDocID AND strPartNumber = @SQstrPartNumber AND decBuyQtyRemain > 0 AND intLineNo = @SQintLineNo", connection);
                        selectCommand.Parameters.AddWithValue("@SQstrOrdPDocID", purchaseDocument.ConvertingDocNumber);
                        selectCommand.Parameters.AddWithValue("@SQstrPartNumber", documentLine.Part.Number);
                        selectCommand.Parameters.AddWithValue("@SQintLineNo", documentLine.LineNumber);

                        using (SqlDataReader dr = selectCommand.ExecuteReader(CommandBehavior.SingleRow)) {
                            if (!dr.HasRows) {
                                throw new NorreLio.Classes.InvalidUserOperationException(string.Format("Part number {0} does not exist on the Purchase Order {1}", documentLine.Part.Number, purchaseDocument.ConvertingDocNumber));
                            }

                            while (dr.Read()) {
                                // The foreign flag, units, tax code, currency, weights and
                                // discount percentage all come from the order line and replace
                                // what the XML line sent.
                                documentLine.IsForeign = Convert.ToBoolean(dr["bitIsForeign"]);
                                // Receipts always use the order's stock unit for both units,
                                // whatever the XML sends.
                                documentLine.UnitOfMeasure = dr["strStockUnit"].ToString();
                                documentLine.StockUnitOfMeasure = dr["strStockUnit"].ToString();

                                //Taxcode verification for PO ---- S (Start)
                                documentLine.TaxCode = dr["strTaxCode"].ToString();
                                documentLine.CurrencyCode = dr["strCurrency"].ToString();
                                //Taxcode verification for PO ---- E (End)

                                documentLine.ItemWeight = Convert.ToDecimal(dr["decItemWeight"]);
                                documentLine.VolumetricWeight = Convert.ToDecimal(dr["decVolumetricWeight"]);
                                documentLine.LineDiscountPerc = Convert.ToDecimal(dr["decLineDiscPerc"]);

                                if (documentLine.Location == "") {
                                    documentLine.Location = dr["strLocation"].ToString();
                                }

                                try {
                                    // If the stored type has no matching enum name, the failure is
                                    // ignored and the type from the XML is kept.
                                    documentLine.Type = (ItemTypes)Enum.Parse(typeof(ItemTypes), Enum.GetName(typeof(ItemTypes), dr["intType"]).ToUpper());
                                } catch (Exception) {
                                }

                                if (documentLine.IsForeign) {
                                    // Both branches take the unit price from decEaIncTax. They
                                    // differ only in whether the prorated tax comes from the
                                    // foreign or the home tax column.
                                    unitPrice = Convert.ToDecimal(dr["decEaIncTax"]);
                                    documentLine.LineTotalExclF = Convert.ToDecimal(dr["strCurrency"]);
                                    // Tax for a receipt is prorated from the order line. For
                                    // example, order tax of 30.00 on 10 units, with 4 received,
                                    // gives 30 / 10 * 4 = 12.00.
                                    lineTaxAmount = (Convert.ToDecimal(dr["decLineTaxAmtF"]) / Convert.ToDecimal(dr["decBuyQty"])) * documentLine.Quantity;
                                } else {
                                    unitPrice = Convert.ToDecimal(dr["decEaIncTax"]);
                                    // With decBuyQty at 0 this decimal division throws, and the
                                    // document is rejected.
                                    lineTaxAmount = (Convert.ToDecimal(dr["decLineTaxAmt"]) / Convert.ToDecimal(dr["decBuyQty"])) * documentLine.Quantity;
                                }

                                // On a goods receipt the line total is rebuilt from the order's
                                // tax-inclusive unit price and the received quantity. Any unit
                                // price or line total in the XML is skipped for this type.
                                lineTotal = (unitPrice * documentLine.Quantity);
                                // The prorated tax is added unrounded, unlike the two-place
                                // rounding of XML line tax. For example, 30 / 7 * 3 adds
                                // 12.857142... to the tax sum.
                                linesTotalTax = linesTotalTax + lineTaxAmount;

                                documentSubTotal = lineTotal - (lineTaxAmount);

                                // CR - GRV subtotal must take discount into account
                                if (purchaseDocument.DocumentType == DocumentTypes.GV) {
                                    if (documentLine.LineDiscountPerc > decimal.Zero) {
                                        // A line discount is taken as a percentage of the gross
                                        // line. For example, 4 units at 50.00 with 10% off gives
                                        // 200 - 20 = 180.00.
                                        lineTotal = (unitPrice * documentLine.Quantity) - (((documentLine.LineDiscountPerc * (unitPrice * documentLine.Quantity)) / (new decimal(100))));
                                    }

                                    documentSubTotal = lineTotal - (lineTaxAmount);
                                }
                            }
                            dr.Close();
                        }

                        // Check if Warehouse Function Receiving Stock is activated
                        selectCommand = new SqlCommand(@"SELECT bitVendReceive FROM tblInvLoc WHERE strLocName = @SQLocName", connection);
                        selectCommand.Parameters.AddWithValue("@SQLocName", documentLine.Location);
                        // End of Warehouse Security

                        bool vendorReceiveFunctionIsActivated = Convert.ToBoolean(selectCommand.ExecuteScalar());
                        // The location must have vendor receiving switched on to accept stock.
                        if (!vendorReceiveFunctionIsActivated) {
                            throw new NorreLio.Classes.InvalidUserOperationException(@"The Warehouse Function Has Not Been Activated To Receive Stock - " + documentLine.Location);
                        }

                        if (connection.State != ConnectionState.Closed) {
                            connection.Close();
                        }
                    }

                    // Journal lines must refer to an existing code, while other items may be new
                    // parts.
                    if (!documentLine.Part.Exists & documentLine.Type == ItemTypes.JOURNAL) {
                        // This throws a plain Exception rather than the validation type. The
                        // per-document catch treats both the same way and records the message on
                        // the document.
                        throw new Exception("Journal Codes need to exist in the system before they can be used.");
                    }

                    // The first line of a debit note must be strictly negative, so zero is also
                    // rejected at this point.
                    if (documentType == DocumentTypes.DN && documentLine.Quantity >= decimal.Zero && b == 0) {
                        throw new NorreLio.Classes.InvalidUserOperationException(@"Quantity cannot be greater than zero.");
                    }
                    // Begin Tax and Rates Matching -- From Order Document we know tax amount by line
                    decimal taxRate = decimal.Zero;
                    // A zero line total would divide by zero, so the rate stays 0.
                    if (lineTotal != decimal.Zero) {
                        // The rate is rounded to two places before Abs is applied. For example,
                        // tax of 10.00 on a net amount of 70.00 gives 14.2857, which is kept as
                        // 14.29.
                        if (documentLine.IsPriceTaxInclusive) {
                            // A tax-inclusive line total contains its tax, so the rate is taken on
                            // the net amount. For example, a total of 115.00 with tax of 15.00
                            // gives 15 / 100 * 100 = 15.00. Abs keeps debit-note lines, which
                            // carry negative amounts, at a positive rate.
                            taxRate = Math.Abs(Math.Round((lineTaxAmount / (lineTotal - lineTaxAmount)) * 100, 2));
                        } else {
                            // A tax-exclusive total is already the net amount. For example, a
                            // total of 100.00 with tax of 15.00 gives 15.00.
                            taxRate = Math.Abs(Math.Round((lineTaxAmount / lineTotal) * 100, 2));
                        }
                    }
                    SqlCommand taxCommand = default(SqlCommand);
                    if (documentLine.TaxCode.Length == 0) {
                        // With no tax code on the line, a code is chosen whose rate equals the
                        // derived rate exactly and whose inclusive flag matches the line.
                        // ExecuteScalar returns only the first column of the first row, so if
                        // several codes qualify, one of them is picked.
                        taxCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where bitIncluded = @bitIncluded and decRate = @decRate)", connection);
                        // The exact match compares against the two-place rate. A derived 14.29
                        // finds no code stored at 14, so the line falls back to the vendor's tax
                        // code.
                        taxCommand.Parameters.AddWithValue("@intAllowedJournals", Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_AllowedTaxcode.Purchases));
                        taxCommand.Parameters.AddWithValue("@bitIncluded", documentLine.IsPriceTaxInclusive);
                        taxCommand.Parameters.AddWithValue("@decRate", taxRate);
                    } else {
                        // With a tax code supplied, the code is kept only if its stored rate lies
                        // within 0.1 of the derived rate. For example, a derived 14.95 matches a
                        // stored 15 but not a stored 15.2.
                        taxCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (SELECT strTaxCode FROM tblTaxCodeExt WHERE (decRate BETWEEN (@decRate - 0.1) AND (@decRate + 0.1)) AND (strTaxCode = @taxCode)) and strTaxCode = @taxCode", connection);
                        // Both queries limit codes to those whose intAllowedJournals is 0 or the
                        // Purchases value.
                        taxCommand.Parameters.AddWithValue("@intAllowedJournals", Convert.ToInt32(NorreLio.Classes.mEntEnums.PL_AllowedTaxcode.Purchases));
                        taxCommand.Parameters.AddWithValue("@decRate", taxRate);
                        taxCommand.Parameters.AddWithValue("@taxCode", documentLine.TaxCode);
                    }

                    // The connection is opened only for this scalar lookup and closed right after
                    // it, once for each line.
                    if (connection.State == ConnectionState.Closed) {
                        connection.Open();
                    }

                    // ExecuteScalar returns null when no code qualifies. That is the case that
                    // chooses the vendor's tax code below.
                    object taxCode_ = taxCommand.ExecuteScalar();
                    if (connection.State == ConnectionState.Open) {
                        connection.Close();
                    }

                    // If no allowed code matches, the line falls back to the vendor's tax code,
                    // and the supplied code is replaced.
                    if (taxCode_ != null) {
                        documentLine.TaxCode = Convert.ToString(taxCode_);
                    } else {
                        documentLine.TaxCode = purchaseDocument.Vendor.TaxCode;
                    }
                    // End of Tax and Rates Matching


                    decimal unitPriceExclusive = decimal.Zero;
                    decimal unitPriceInclusive = decimal.Zero;
                    decimal taxExclusiveLine = decimal.Zero;
                    decimal taxInclusiveLine = decimal.Zero;

                    // On a tax-inclusive line the inclusive unit price is the XML unit price as
                    // sent, while the exclusive unit price is derived from the totals. Neither
                    // price is recomputed from the other.
                    if (documentLine.IsPriceTaxInclusive) {
                        // The quantity is guarded so that a zero quantity divides by one. For
                        // example, a total of 230.00 with tax of 30.00 and a quantity of 2 gives a
                        // net unit price of 100.00.
                        unitPriceExclusive = (lineTotal - lineTaxAmount) / (documentLine.Quantity == decimal.Zero ? decimal.One : documentLine.Quantity);
                        taxExclusiveLine = lineTotal - lineTaxAmount;
                        unitPriceInclusive = unitPrice;
                        taxInclusiveLine = lineTotal;
                    } else {
                        // On a tax-exclusive line the exclusive and inclusive fields carry the
                        // same price and total, and the tax is held only in LineTaxAmt.
                        unitPriceExclusive = unitPrice;
                        taxExclusiveLine = lineTotal;
                        unitPriceInclusive = unitPrice;
                        taxInclusiveLine = lineTotal;
                        if (purchaseDocument.DocumentType == DocumentTypes.PO | purchaseDocument.DocumentType == DocumentTypes.PQ | purchaseDocument.DocumentType == DocumentTypes.GV) {
                            unitPriceInclusive = unitPriceExclusive;
                            taxInclusiveLine = lineTotal;
                        }
                    }

                    // Each line's net amount is rounded to two places before adding, so the
                    // subtotal is a sum of rounded lines. For example, 33.333 and 33.333 add to
                    // 66.66.
                    linesTotalSubTotal += Math.Round(taxExclusiveLine, 2);

                    decimal lineDiscAmt = decimal.Zero;
                    // Home lines store their amounts in the home fields and zero the F fields.
                    // Foreign lines keep the amounts as sent in the F fields and convert them to
                    // home with the local rate, which equals the document's rate. For example, a
                    // unit price of 10.00 at a rate of 1.5 is stored as 15.00 at home.
                    if (!purchaseDocument.IsForeign) {
                        documentLine.UnitPriceExcl = unitPriceExclusive;
                        documentLine.UnitPriceIncl = unitPriceInclusive;
                        documentLine.LineTotalExcl = taxExclusiveLine;
                        documentLine.LineTotalIncl = taxInclusiveLine;
                        documentLine.LineTaxAmt = lineTaxAmount;
                        documentLine.UnitPriceExclF = decimal.Zero;
                        documentLine.UnitPriceInclF = decimal.Zero;
                        documentLine.LineTotalExclF = decimal.Zero;
                        documentLine.LineTotalInclF = decimal.Zero;
                        documentLine.LineTaxAmtF = decimal.Zero;

                        // The discount amount is read from the line's LineDiscountAmt property
                        // after the line's amounts are filled in. Foreign lines read
                        // LineDiscountAmtF instead.
                        lineDiscAmt = documentLine.LineDiscountAmt;
                    } else {
                        documentLine.UnitPriceExcl = unitPriceExclusive * exchangeRate;
                        documentLine.UnitPriceIncl = unitPriceInclusive * exchangeRate;
                        documentLine.LineTotalExcl = taxExclusiveLine * exchangeRate;
                        documentLine.LineTotalIncl = taxInclusiveLine * exchangeRate;
                        documentLine.LineTaxAmt = lineTaxAmount * exchangeRate;
                        documentLine.UnitPriceExclF = unitPriceExclusive;
                        documentLine.UnitPriceInclF = unitPriceInclusive;
                        documentLine.LineTotalExclF = taxExclusiveLine;
                        documentLine.LineTotalInclF = taxInclusiveLine;
                        documentLine.LineTaxAmtF = lineTaxAmount;

                        lineDiscAmt = documentLine.LineDiscountAmtF;
                    }

                    //CR Line Discount

                    if (lineDiscAmt > decimal.Zero) {
                        // Any positive line discount marks the line so that tax is applied after
                        // the discount.
                        documentLine.IsVATDiscount = true;
                    }

                    // Lines are added in XML order, and the discount line, if there is one, is
                    // added after all of them.
                    purchaseDocument.Lines.Add(documentLine);
                }

                // The document discount becomes its own line after all other lines, and its
                // amounts join the line sums used in the total check.
                if (purchaseDocument.DiscountPerc > decimal.Zero) {
                    // AddDiscountLineAP receives the document by ref and returns the line it
                    // built. The amounts added below are taken from that line's F or home fields,
                    // depending on IsForeign.
                    var discline = AddDiscountLineAP(ref purchaseDocument);
                    // The discount line's net amount is the only value ever added to linesTotal,
                    // and its tax joins the tax sum.
                    linesTotal += purchaseDocument.IsForeign ? discline.LineTotalExclF : discline.LineTotalExcl;
                    linesTotalTax += purchaseDocument.IsForeign ? discline.LineTaxAmtF : discline.LineTaxAmt;
                }

                // Goods receipt totals come entirely from the lines. Foreign receipts keep them in
                // the F fields only, with the home amounts left at zero.
                if(documentType == DocumentTypes.GV) 
                {
                    // For GV the XML header totals are discarded and replaced by the line sums, so
                    // the comparison that follows always passes for this type.
                    documentTaxTotal = linesTotalTax;
                    documentSubTotal = linesTotalSubTotal;
                    documentTotal = linesTotalTax + linesTotalSubTotal + linesTotal;
                    if (purchaseDocument.IsForeign) {
                        purchaseDocument.VAT = decimal.Zero;
                        purchaseDocument.SubTotal = decimal.Zero;
                        purchaseDocument.Total = decimal.Zero;

                        purchaseDocument.VATF = documentTaxTotal;
                        purchaseDocument.SubTotalF = documentSubTotal;
                        purchaseDocument.TotalF = documentTotal;

                    }
                    else {
                        purchaseDocument.VAT = documentTaxTotal;
                        purchaseDocument.SubTotal = documentSubTotal;
                        purchaseDocument.Total = documentTotal;
                        
                        purchaseDocument.VATF = decimal.Zero;
                        purchaseDocument.SubTotalF = decimal.Zero;
                        purchaseDocument.TotalF = decimal.Zero;
                    }

                    // These formatted figures use the home currency code for foreign GV documents
                    // as well. FormattedDiscountAmt shows linesTotal, which is the discount line's
                    // amount.
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(documentSubTotal, homeCurrency);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(linesTotal, homeCurrency);
                    
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(documentTaxTotal, homeCurrency);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(documentTotal, homeCurrency);

                }

                // For PI and DN the document totals are replaced by the sums of the lines. The XML
                // totals for these types are only checked by the header formula above.
                if (purchaseDocument.DocumentType != DocumentTypes.PO &&
                    purchaseDocument.DocumentType != DocumentTypes.PQ &&
                    purchaseDocument.DocumentType != DocumentTypes.GV) {
                    documentTaxTotal = linesTotalTax;
                    documentSubTotal = linesTotalSubTotal;
                    documentTotal = linesTotalTax + linesTotalSubTotal + linesTotal;
                }

                // Check if total lines amounts match totals sent by user
                if (documentTaxTotal != linesTotalTax || documentSubTotal != linesTotalSubTotal
                    | documentTotal != (linesTotalTax + linesTotalSubTotal + linesTotal)) {
                    // GV, PI and DN have just had their totals set from the line sums, so only PO
                    // and PQ can reach this error. For example, a PO header subtotal of 100.00
                    // passes with lines of 60.00 and 40.00 but fails with 60.00 and 39.99.
                    throw new NorreLio.Classes.InvalidUserOperationException(@"Document Amounts does not match the sum of the line amounts");
                }

                // The block repeats the earlier currency split with the reconciled totals. PI and
                // DN documents now hold the line sums instead of the XML header figures.
                if (!purchaseDocument.IsForeign) {
                    purchaseDocument.SubTotal = documentSubTotal;
                    purchaseDocument.VAT = documentTaxTotal;
                    purchaseDocument.Total = documentTotal;
                    purchaseDocument.SubTotalF = decimal.Zero;
                    purchaseDocument.VATF = decimal.Zero;
                    purchaseDocument.TotalF = decimal.Zero;
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.SubTotal, homeCurrency);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(purchaseDocument.DiscountAmt, homeCurrency);
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(purchaseDocument.VAT, homeCurrency);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.Total, homeCurrency);

                } else {
                    if (exchangeRate == decimal.Zero) {
                        exchangeRate = decimal.One;
                    }

                    purchaseDocument.SubTotal = documentSubTotal * exchangeRate;
                    purchaseDocument.VAT = documentTaxTotal * exchangeRate;
                    purchaseDocument.Total = documentTotal * exchangeRate;
                    purchaseDocument.SubTotalF = documentSubTotal;
                    purchaseDocument.VATF = documentTaxTotal;
                    purchaseDocument.TotalF = documentTotal;
                    // Foreign documents format their figures here in the document currency. The GV
                    // block that follows formats again, in the home currency.
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.SubTotalF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(purchaseDocument.DiscountAmtF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(purchaseDocument.VATF, purchaseDocument.CurrencyCode);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(purchaseDocument.TotalF, purchaseDocument.CurrencyCode);

                }

                // Receipt totals are set again from the lines after the common block above, which
                // wrote home amounts for foreign receipts as well. Without this step those home
                // amounts would remain.
                if (documentType == DocumentTypes.GV) {
                    documentTaxTotal = linesTotalTax;
                    documentSubTotal = linesTotalSubTotal;
                    documentTotal = linesTotalTax + linesTotalSubTotal + linesTotal;
                    if (purchaseDocument.IsForeign) {
                        purchaseDocument.VAT = decimal.Zero;
                        purchaseDocument.SubTotal = decimal.Zero;
                        purchaseDocument.Total = decimal.Zero;

                        purchaseDocument.VATF = documentTaxTotal;
                        purchaseDocument.SubTotalF = documentSubTotal;
                        purchaseDocument.TotalF = documentTotal;

                    } else {
                        purchaseDocument.VAT = documentTaxTotal;
                        purchaseDocument.SubTotal = documentSubTotal;
                        purchaseDocument.Total = documentTotal;

                        purchaseDocument.VATF = decimal.Zero;
                        purchaseDocument.SubTotalF = decimal.Zero;
                        purchaseDocument.TotalF = decimal.Zero;
                    }

                    // As in the earlier GV block, the formatted figures use the home currency
                    // code, and the discount shows linesTotal.
                    purchaseDocument.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(documentSubTotal, homeCurrency);
                    purchaseDocument.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(linesTotal, homeCurrency);
                    
                    purchaseDocument.FormattedVAT = _currencyFormat.FormatNumberToCurrency(documentTaxTotal, homeCurrency);
                    purchaseDocument.FormattedTotal = _currencyFormat.FormatNumberToCurrency(documentTotal, homeCurrency);
                }


                if (connection.State == ConnectionState.Closed) {
                    connection.Open();
                }

                // The connection is opened just for this lookup and closed again, as with the
                // other queries here.
                object defaultPurchaseTaxCode = new SqlCommand(@"SELECT strTaxCode FROM tblTaxCodes WHERE bitDefVendors = 1", connection).ExecuteScalar();

                if (connection.State == ConnectionState.Open) {
                    connection.Close();
                }

                // Any document with lines needs a vendor default tax code to be configured.
                if (purchaseDocument.Lines.Count > 0 && defaultPurchaseTaxCode == null) {
                    // The lookup runs for every document, but a missing default only matters when
                    // the document has at least one line.
                    throw new NorreLio.Classes.InvalidUserOperationException("Default tax code for Vendors was not found." +
                    "Please set default under taxes setup before you continue.");
                }

                // A document reaches this list only after every check above has passed, and it is
                // then never added to the invalid list.
                purchaseDocuments.Add(purchaseDocument);
            } catch (Exception ex) {

                // The failing document is kept, with the exception message as its error, in the
                // invalid list for the caller.
                purchaseDocument.ErrorMessage = ex.Message;
                // The document keeps every field that was filled before the failure, so the
                // invalid entry shows how far mapping got. Processing then moves on to the next
                // document element.
                invalidDocumentList.Add(purchaseDocument);

            }
            }

        } catch (Exception ex) {
            // Failures outside the per-document try, such as XML that does not parse, are rethrown
            // here. The caller then receives an exception instead of the returned list.
            throw ex;
        }

        // The returned list holds only valid documents; the invalid ones go back to the caller
        // through the out parameter.
        return purchaseDocuments;
    }
}
}
