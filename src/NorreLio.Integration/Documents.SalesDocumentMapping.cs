/*
 * Turns an XML string of sales documents into Document objects and splits them into two groups.
 * The returned list holds documents that passed every check, and the out list holds documents that
 * failed, each carrying the message of the exception that stopped it. For each document element,
 * one pass over its children reads the header fields. The header is then checked against existing
 * database rows and company options, and amounts are set in home or foreign currency. Only after
 * that are the children of the lines element read into DocumentLine objects with their bins and
 * serial or lot numbers, and generated discount, delivery and difference lines are added through
 * helpers that take the document by reference. All lookups share the class's connection and
 * transaction, and the connection is opened whenever it is found closed and closed again after
 * several queries.
 */
using System;
using System.Xml;
using NorreLio.Integration.AR;
using NorreLio.Integration.AP;
using Document = NorreLio.Integration.AR.Document;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using NorreLio.Classes;
using System.Globalization;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        /// <summary>
        /// The documentType argument applies to every document in the XML. It decides the number
        /// prefix, the sign rules for credit notes, which reference and bin checks run, and whether
        /// bin detail is read at all. A failure inside one document puts that document in
        /// invalidDocumentList and the loop goes on with the next one. A failure outside the loop,
        /// such as text that XmlDocument cannot load, is rethrown to the caller instead, so no list
        /// is returned in that case.
        /// </summary>
        private List<Document> MapSalesDocuments(string xmlString, DocumentTypes documentType, out List<Document> invalidDocumentList)
        {
            // Documents are added here only at the very end of their try block, after the default
            // tax code check. This way each document element ends up in exactly one of the two
            // lists.
            List<Document> validDocumentList = new List<Document>();
            // Collected locally and handed to the out parameter only after every document element
            // has been processed.
            List<Document> invalidDocList = new List<Document>();
            try
            {
               
                // LoadXml throws on text that is not well-formed XML. That exception reaches the
                // outer catch and leaves the method, so one malformed string rejects the whole
                // batch rather than a single document.
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xmlString);
                // GetElementsByTagName matches the exact, case-sensitive name "document" at any
                // depth of the tree, in document order. This differs from the child elements
                // below, whose names are lower-cased before matching.
                XmlNodeList xmlList = xmlDoc.GetElementsByTagName("document");
                // Declared outside the per-document try so that its catch can still reach the
                // document being built and record the error on it. A fresh Document replaces it at
                // the start of each iteration.
                Document objDoc = null;
                // This catch sits inside the foreach. When one document throws, it goes into the
                // invalid list with its message and the later documents in the same XML are read.
                foreach (XmlNode documentNode in xmlList)
                {
                    try
                    {
                        #region Document Import
                        // Stays 1 unless an exchangerate element sets it. It is only applied when
                        // the customer's currency differs from the home currency.
                        decimal exchangeRate = 1;
                        // These hold the header amounts exactly as the XML sends them, rounded to
                        // 2 places. They feed both the stored totals and the total-versus-parts
                        // check further down.
                        decimal docSubTotal = decimal.Zero, docTaxAmt = decimal.Zero, docDelCost = decimal.Zero, docTotal = decimal.Zero;
                        // A new object per document element, so nothing read for one document
                        // carries into the next. The document type and the current user name are
                        // set before the header pass, because the docno case needs the type both
                        // to generate a number and to choose a prefix.
                        objDoc = new Document();
                        objDoc.DocumentType = documentType;
                        objDoc.UserName = Common.Username;

                        // Remembers where the lines element sits among the document's children.
                        // Lines are parsed only after every header field has been read and
                        // validated.
                        int linesIndex = -1;
                        // Walks every direct child of the document element once, in XML order.
                        // Element names are lower-cased before matching, so DocNo and docno are
                        // treated alike. Names that match no case are skipped without error, and
                        // text or comment nodes, whose names start with "#", match none of them.
                        // The lines element is only noted here; its children are read after the
                        // header checks.
                        for (int documentIndex = 0; documentIndex < documentNode.ChildNodes.Count; documentIndex++)
                        {
                            XmlNode node = documentNode.ChildNodes[documentIndex];
                            switch (node.Name.ToLower())
                            {
                                case "docno":
                                    // An empty docno gets the next number from the system's
                                    // sequence for this document type, before the length and
                                    // prefix rules run.
                                    if (node.InnerText.Length == 0)
                                    {
                                        long last;
                                        // The generated number is written back into the element's
                                        // text. The length check and the prefix rules below then
                                        // read it from the node exactly like a number that was
                                        // sent.
                                        node.InnerText = Common.LastIDs.GenerateDocumentNumber(objDoc.DocumentType, out last);
                                    }
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for document number is 50.");
                                    }
                                    // The prefix tests compare the upper-cased form of this text,
                                    // while a prefix, when needed, is joined to the node text as
                                    // it stands. A number that already starts with the prefix
                                    // letters, such as "SO1042" for an order, is therefore kept
                                    // even without a hyphen.
                                    string documentNumber = node.InnerText;

                                    // Orders and quotes get a type prefix unless the number
                                    // already starts with it, in any case. For example, "1042" as
                                    // an SO becomes "SO-1042", and "so-1042" is kept as is. The
                                    // prefix counts toward the stored number but not toward the
                                    // 50-character check above.
                                    if (documentType == DocumentTypes.SO)
                                    {
                                        if (!documentNumber.ToUpper().StartsWith("SO"))
                                        {
                                            documentNumber = string.Format("SO-{0}", node.InnerText);
                                        }
                                    }
                                    else if (documentType == DocumentTypes.SQ)
                                    {
                                        if (!documentNumber.ToUpper().StartsWith("QU"))
                                        {
                                            documentNumber = string.Format("QU-{0}", node.InnerText);
                                        }
                                    }
                                    else if (documentType == DocumentTypes.SFHQ)
                                    {
                                        if (!documentNumber.ToUpper().StartsWith("QS"))
                                        {
                                            documentNumber = string.Format("QS-{0}", node.InnerText);
                                        }
                                    }
                                    // Other document types, such as SI, CN and CR, keep the number
                                    // exactly as sent or generated, without any prefix.
                                    objDoc.DocumentNumber = documentNumber;
                                    break;
                                case "docdate":
                                    // An empty docdate keeps the time of day from DateTime.Now. A
                                    // parsed date has its time dropped by round-tripping it
                                    // through the short date string.
                                    if (node.InnerText.Length == 0)
                                    {
                                        objDoc.DocumentDate = DateTime.Now;
                                    }
                                    else
                                    {
                                        DateTime date = Common.DefaultDate;
                                        // If parsing fails, TryParse sets date to
                                        // DateTime.MinValue, not Common.DefaultDate, so an
                                        // unreadable date becomes MinValue.
                                        DateTime.TryParse(node.InnerText, out date);
                                        objDoc.DocumentDate = Convert.ToDateTime(date.ToShortDateString());
                                    }
                                    break;
                                case "reqdate":
                                    DateTime reqDate = Common.DefaultDate;
                                    // A missing or unreadable required date falls back to the
                                    // document date plus the company's AR required days. For
                                    // example, a document date of the 1st plus 30 days gives the
                                    // 31st. This uses whatever DocumentDate has been read so far,
                                    // so docdate must come first.
                                    if (DateTime.TryParse(node.InnerText, out reqDate))
                                    {
                                        objDoc.RequiredDate = Convert.ToDateTime(reqDate.ToShortDateString());
                                    }
                                    else
                                    {
                                        objDoc.RequiredDate = objDoc.DocumentDate.AddDays(Common.CompanyOptions.ARRequiredDays);
                                    }
                                    break;
                                case "custnumber":
                                    // Customer number may be empty only for document type 0. Every
                                    // other type rejects the document here.
                                    if (documentType != DocumentTypes.SFHQ && node.InnerText.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Customer Number is required.");
                                    }
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for customer number is 50.");
                                    }
                                    // The customer may not exist in the system. In that case the
                                    // Exists flag is false, and later code copies the document
                                    // currency and term onto it.
                                    objDoc.Customer = Customers.GetDetails(node.InnerText, ref connection, ref transaction);
                                    bool soldToNodeExists = false;
                                    bool shipToNodeExists = false;
                                    // Scans all sibling elements, not just the ones read so far.
                                    // This way sold-to and ship-to are built from the customer
                                    // only when the XML has no such element at all. If the element
                                    // appears later, its own case sets the value.
                                    int documentNodesIndex = 0;
                                    while (documentNodesIndex < documentNode.ChildNodes.Count)
                                    {
                                        if (documentNode.ChildNodes[documentNodesIndex].Name.ToLower() == "soldto")
                                        {
                                            soldToNodeExists = true;
                                        }
                                        if (documentNode.ChildNodes[documentNodesIndex].Name.ToLower() == "shipto")
                                        {
                                            shipToNodeExists = true;
                                        }
                                        documentNodesIndex++;
                                    }
                                    // Both conditions must hold: the document has no soldto
                                    // element anywhere, and no sold-to has been set so far. The
                                    // text is then built from the customer just looked up.
                                    if (!soldToNodeExists && string.IsNullOrEmpty(objDoc.SoldTo))
                                    {
                                        string soldTo = CreateSoldTo(objDoc.Customer);
                                        // Addresses built from customer data go through the same
                                        // 500-character limit as addresses sent in the XML.
                                        if (soldTo.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for sold to is 500.");
                                        }
                                        objDoc.SoldTo = soldTo;
                                    }
                                    // The same rule applies to ship-to, built from the customer
                                    // only when no shipto element exists in the document and none
                                    // has been set yet.
                                    if (!shipToNodeExists && string.IsNullOrEmpty(objDoc.ShipTo))
                                    {
                                        string shipTo = CreateShipTo(objDoc.Customer);
                                        if (shipTo.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for ship to is 500.");
                                        }
                                        objDoc.ShipTo = shipTo;
                                    }
                                    break;
                                case "soldto":
                                    // An empty soldto element is filled from the customer. That
                                    // only works if custnumber appeared earlier in the document.
                                    if (node.InnerText.Length == 0)
                                    {
                                        string soldTo = CreateSoldTo(objDoc.Customer);
                                        if (soldTo.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for sold to is 500.");
                                        }
                                        objDoc.SoldTo = soldTo;
                                    }
                                    else
                                    {
                                        // The 500-character limit is checked on the text as sent,
                                        // before HTML decoding.
                                        if (node.InnerText.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for sold to is 500.");
                                        }
                                        objDoc.SoldTo = node.InnerText.Replace("&amp;", "&");
                                        // The stored sold-to is the HTML-decoded element text. For
                                        // example, "A &amp; B" is stored as "A & B".
                                        objDoc.SoldTo = System.Net.WebUtility.HtmlDecode(node.InnerText);
                                    }
                                    break;
                                case "shipto":
                                    // An empty shipto element is filled from the customer, so
                                    // custnumber must come earlier in the document.
                                    if (node.InnerText.Length == 0)
                                    {
                                        string shipTo = CreateShipTo(objDoc.Customer);
                                        if (shipTo.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for ship to is 500.");
                                        }
                                        objDoc.ShipTo = shipTo;
                                    }
                                    else
                                    {
                                        // As for sold-to, the 500-character limit is checked on
                                        // the sent text before decoding.
                                        if (node.InnerText.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for ship to is 500.");
                                        }
                                        objDoc.ShipTo = node.InnerText.Replace("&amp;", "&");
                                        // The stored ship-to is the HTML-decoded element text, as
                                        // for sold-to.
                                        objDoc.ShipTo = System.Net.WebUtility.HtmlDecode(node.InnerText);
                                    }
                                    break;
                                case "tendertype":
                                    // The length check comes before the empty test. An empty
                                    // element always passes it and falls through to the on-account
                                    // lookup.
                                    if (node.InnerText.Length > 20)
                                    {
                                        throw new InvalidUserOperationException("The max length for tender type is 20.");
                                    }
                                    // An empty tender type means an on-account tender. It may
                                    // still be replaced after the header is read if the company
                                    // does not allow payments.
                                    if (node.InnerText.Length == 0)
                                    {
                                        objDoc.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                                    }
                                    else
                                    {
                                        // A named tender is looked up by its code. After the
                                        // header pass, its IsAccount flag decides whether the
                                        // ARAllowPayments option swaps it for the on-account
                                        // tender.
                                        objDoc.TenderType = TenderTypes.GetDetails(node.InnerText, ref connection, ref transaction);
                                    }
                                    break;
                                // Stored as sent. After the header pass it may be required,
                                // checked for reuse by other documents of the same customer, or
                                // filled from a converting document when left empty.
                                case "reference":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for reference is 50.");
                                    }
                                    objDoc.Reference = node.InnerText;
                                    break;
                                // Stored as sent. A converting document fills it only when it is
                                // still empty after the header pass.
                                case "additionalinfo":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for additional info is 50.");
                                    }
                                    objDoc.AdditionalInfo = node.InnerText;
                                    break;
                                case "bookmark":
                                    // The element text is turned into the bookmark flag by
                                    // Common.GetBooleanValue.
                                    objDoc.IsBookmark = Common.GetBooleanValue(node.InnerText);
                                    break;
                                // Both quotedocnumber and orderorquotedocnumber write the same
                                // ConvertingDocNumber, so whichever comes last in the XML wins.
                                case "quotedocnumber":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for quote document number is 50.");
                                    }
                                    // A non-empty converting number makes the method read
                                    // reference, additional info and notes from the matching
                                    // tblOrderDoc row after the header pass. It also drives the
                                    // order-line quantity lookup for each line.
                                    objDoc.ConvertingDocNumber = node.InnerText;
                                    break;
                                case "orderorquotedocnumber":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for order or quote document number is 50.");
                                    }
                                    objDoc.ConvertingDocNumber = node.InnerText;
                                    break;
                                case "originaldocnumber":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for original document number is 50.");
                                    }
                                    // Stored as sent for every document type, but only credit
                                    // notes act on it after the header pass.
                                    objDoc.OriginalDocumentNumber = node.InnerText;
                                    break;
                                case "field01":
                                    // Fields 1 to 12 follow one pattern. Text longer than 100
                                    // characters rejects the document, and anything else,
                                    // including empty text, is stored unchanged.
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 1 is 100.");
                                    }
                                    objDoc.Field01 = node.InnerText;
                                    break;
                                case "field02":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 2 is 100.");
                                    }
                                    objDoc.Field02 = node.InnerText;
                                    break;
                                case "field03":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 3 is 100.");
                                    }
                                    objDoc.Field03 = node.InnerText;
                                    break;
                                case "field04":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 4 is 100.");
                                    }
                                    objDoc.Field04 = node.InnerText;
                                    break;
                                case "field05":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 5 is 100.");
                                    }
                                    objDoc.Field05 = node.InnerText;
                                    break;
                                case "field06":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 6 is 100.");
                                    }
                                    objDoc.Field06 = node.InnerText;
                                    break;
                                case "field07":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 7 is 100.");
                                    }
                                    objDoc.Field07 = node.InnerText;
                                    break;
                                case "field08":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 8 is 100.");
                                    }
                                    objDoc.Field08 = node.InnerText;
                                    break;
                                case "field09":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 9 is 100.");
                                    }
                                    objDoc.Field09 = node.InnerText;
                                    break;
                                case "field10":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 10 is 100.");
                                    }
                                    objDoc.Field10 = node.InnerText;
                                    break;
                                case "field11":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 11 is 100.");
                                    }
                                    objDoc.Field11 = node.InnerText;
                                    break;
                                case "field12":
                                    if (node.InnerText.Length > 100)
                                    {
                                        throw new InvalidUserOperationException("The max length for field 12 is 100.");
                                    }
                                    objDoc.Field12 = node.InnerText;
                                    break;
                                case "field13":
                                    // An unparsable field13 leaves the document's existing Field13
                                    // untouched rather than storing a default.
                                    DateTime field13 = Common.DefaultDate;
                                    if (DateTime.TryParse(node.InnerText, out field13))
                                    {
                                        objDoc.Field13 = field13;
                                    }
                                    break;
                                case "field14":
                                    // An unparsable field14 leaves the document's existing Field14
                                    // untouched.
                                    DateTime field14 = Common.DefaultDate;
                                    if (DateTime.TryParse(node.InnerText, out field14))
                                    {
                                        objDoc.Field14 = field14;
                                    }
                                    break;
                                case "notes":
                                    // The 4000-character limit applies to the notes as sent,
                                    // before any source notes are put in front of them for a
                                    // converting document.
                                    if (node.InnerText.Length > 4000)
                                    {
                                        throw new InvalidUserOperationException("The max length for notes is 4000.");
                                    }
                                    objDoc.Notes = node.InnerText;
                                    break;
                                case "department":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for department is 50.");
                                    }
                                    // An unknown department name gives ID 0. That is rejected only
                                    // when the company requires departments at both pre and post
                                    // stage; otherwise it is kept as 0.
                                    if (node.InnerText != string.Empty)
                                    {
                                        objDoc.Department = Departments.GetDepartmentID(node.InnerText, ref connection, ref transaction);
                                        if (objDoc.Department == 0 && Common.CompanyOptions.ARDepartmentRequired == mEnums.PL_DepartmentReq.post_and_pre)
                                        {
                                            throw new InvalidUserOperationException("The department does not exist.");
                                        }
                                    }
                                    break;
                                case "term":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for term is 50.");
                                    }
                                    // The term is looked up in the AR module. A customer that does
                                    // not exist gets this term copied onto it later, and a blank
                                    // term rejects the document.
                                    objDoc.Term = Terms.GetDetails(Module.AR, node.InnerText, ref connection, ref transaction);
                                    break;
                                case "creditnotereason":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for credit note reason is 50.");
                                    }
                                    // Stored as sent for any document type once it fits the
                                    // 50-character limit.
                                    objDoc.CreditNoteReason = node.InnerText;
                                    break;
                                case "bypasssalespersonvalidation":
                                    // An empty element means the salesperson check is bypassed.
                                    // Any other text must be a value Convert.ToBoolean accepts,
                                    // such as "true" or "False", or the document is rejected.
                                    if (node.InnerText.Length == 0)
                                    {
                                        //Set Default Value as True

                                        objDoc.IsBypassSalesPersonValidation = true;
                                    }
                                    else
                                    {
                                        // Convert.ToBoolean ignores case and surrounding white
                                        // space, so " TRUE " is accepted. Text such as "1" or
                                        // "yes" throws a FormatException and rejects the document.
                                        objDoc.IsBypassSalesPersonValidation = Convert.ToBoolean(node.InnerText);
                                    }
                                    break;
                                case "salesname":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for sales name is 50.");
                                    }
                                    // The bypass flag read so far is passed to the lookup, so
                                    // bypasssalespersonvalidation must come before salesname to
                                    // take effect.
                                    objDoc.SalesPerson = Integration.AR.SalesPersons.GetDetails(node.InnerText, ref connection, ref transaction, objDoc.IsBypassSalesPersonValidation);
                                    break;
                                case "currencycode":
                                    // A code longer than three characters is rejected before the
                                    // existence check runs.
                                    if (node.InnerText.Length > 3)
                                    {
                                        throw new InvalidUserOperationException("The max length for currency code is 3.");
                                    }
                                    // Whatever is stored here is later replaced by the customer's
                                    // currency if the two differ.
                                    objDoc.CurrencyCode = Currencies.CheckIfCurrencyExists(node.InnerText, ref connection, ref transaction);
                                    break;
                                case "exchangerate":
                                    // Blank text fetches the rate from currency to home currency
                                    // on the document date. Non-blank text that fails to parse
                                    // is rejected.
                                    if (!string.IsNullOrWhiteSpace(node.InnerText)) exchangeRate = MapDecimal(node.InnerText, "Exchange Rate");
                                    if (string.IsNullOrWhiteSpace(node.InnerText))
                                    {
                                        // The lookup uses CurrencyCode and DocumentDate as read so
                                        // far. For it to use the sent values, currencycode and
                                        // docdate must come before exchangerate in the XML.
                                        exchangeRate = Common.GetExchangeRate(objDoc.CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, objDoc.DocumentDate, ref connection, ref transaction);
                                    }
                                    break;
                                case "delmethodcode":
                                    if (node.InnerText.Length > 50)
                                    {
                                        throw new InvalidUserOperationException("The max length for delivery method is 50.");
                                    }
                                    // A non-blank code later makes AddDeliveryCostAR add delivery
                                    // lines. It also keeps the total difference from being booked
                                    // as a separate line.
                                    objDoc.DelMethodCode = node.InnerText;
                                    break;
                                case "totalweight":
                                    // TryParse sets the out value to 0 when the text does not
                                    // parse. Bad or empty weights are therefore stored as 0
                                    // without an error, and the same holds for totalvolweight,
                                    // discountperc and the other TryParse fields.
                                    decimal totalWeight = 0;
                                    decimal.TryParse(node.InnerText, out totalWeight);
                                    objDoc.TotalWeight = totalWeight;
                                    break;
                                case "totalvolweight":
                                    decimal totalVolweight = 0;
                                    decimal.TryParse(node.InnerText, out totalVolweight);
                                    objDoc.TotalVolWeight = totalVolweight;
                                    break;
                                case "subtotal":
                                    // Values that do not parse leave the subtotal at 0 and are not
                                    // reported. Credit notes must carry zero or negative amounts.
                                    // The same sign rule applies to tax and total below.
                                    if (decimal.TryParse(node.InnerText, out docSubTotal))
                                    {
                                        docSubTotal = Math.Round(docSubTotal, 2);
                                        if (documentType == DocumentTypes.CN && docSubTotal > 0)
                                        {
                                            throw new InvalidUserOperationException("Subtotal cannot be greater than zero.");
                                        }
                                    }
                                    break;
                                case "discountperc":
                                    // A percentage above 0 later makes AddDiscountLineAR add a
                                    // discount line, after all sent lines have been read.
                                    decimal discountPerc = 0;
                                    decimal.TryParse(node.InnerText, out discountPerc);
                                    objDoc.DiscountPerc = discountPerc;
                                    break;
                                case "delmethodcost":
                                    decimal delCost = 0;
                                    decimal.TryParse(node.InnerText, out delCost);
                                    objDoc.DelCost = delCost;
                                    // The raw delivery cost is stored on the document. The rounded
                                    // copy is used only in the total check.
                                    docDelCost = Math.Round(delCost, 2);
                                    break;
                                // The case label contains an upper-case F, while the switch
                                // compares against the lower-cased element name. A delmethodcostF
                                // element therefore never reaches this branch.
                                case "delmethodcostF":
                                    decimal delCostF = 0;
                                    decimal.TryParse(node.InnerText, out delCostF);
                                    objDoc.DelCostF = delCostF;
                                    break;
                                case "tax":
                                    if (decimal.TryParse(node.InnerText, out docTaxAmt))
                                    {
                                        docTaxAmt = Math.Round(docTaxAmt, 2);
                                        if (documentType == DocumentTypes.CN && docTaxAmt > 0)
                                        {
                                            throw new InvalidUserOperationException("Tax cannot be greater than zero.");
                                        }
                                    }
                                    break;
                                case "total":
                                    // The rounded total set here feeds three later steps: the
                                    // stored totals, the check against the sum of the parts, and
                                    // the sales invoice rule that a total below 0 is rejected.
                                    // With no total element, docTotal stays 0.
                                    if (decimal.TryParse(node.InnerText, out docTotal))
                                    {
                                        docTotal = Math.Round(docTotal, 2);
                                        if (documentType == DocumentTypes.CN && docTotal > 0)
                                        {
                                            throw new InvalidUserOperationException("Total cannot be greater than zero.");
                                        }
                                    }
                                    break;
                                case "docreditcheck":

                                    // Only the exact text "True" turns the credit check on. "true"
                                    // or "1" turn it off. The same applies to dooverduecheck.
                                    if (node.InnerText == "True")
                                    {
                                        objDoc.DoCreditCheck = true;
                                    }
                                    else
                                    {
                                        objDoc.DoCreditCheck = false;
                                    }

                                    break;
                                case "dooverduecheck":
                                    if (node.InnerText == "True")
                                    {
                                        objDoc.DoOverdueCheck = true;
                                    }
                                    else
                                    {
                                        objDoc.DoOverdueCheck = false;
                                    }
                                    break;
                                case "lines":
                                    // Only the position is kept. If several lines elements appear,
                                    // the last one is the one read.
                                    linesIndex = documentIndex;
                                    break;
                            }
                        }

                        #endregion Document Import

                        // A Common instance is created per document to run the plain SQL lookups
                        // below through GetDBRecordsasDataset.
                        Common obj = new Common();
                        // The LIKE pattern has a leading wildcard only. It rejects this number if
                        // any existing invoice ID ends with it. For example, importing "SO-10"
                        // would also clash with an existing "XSO-10". Single quotes are doubled so
                        // a number containing an apostrophe stays inside the string literal.
                        DataTable dt = obj.GetDBRecordsasDataset("Select * from tblInvoiceDoc where strInvDocID like '%" + (objDoc.DocumentNumber ?? string.Empty).Replace("'", "''") + "'");
                        // Any matching row counts as a clash. The message names only the number
                        // being imported, not the existing document it matched.
                        if (dt.Rows.Count > 0)
                        {
                            throw new InvalidUserOperationException(string.Format("Document No:" + objDoc.DocumentNumber + " cannot be in duplicate.", objDoc.DocumentNumber));
                        }


                        // A credit note that names an original invoice must point at an invoice
                        // that exists and belongs to the same customer.
                        if ((objDoc.DocumentType == DocumentTypes.CN) && (objDoc.OriginalDocumentNumber.Length > 0))
                        {
                            // Unlike the duplicate check above, this is an exact match on the
                            // invoice ID.
                            DataTable odt = obj.GetDBRecordsasDataset("Select * from tblInvoiceDoc where strInvDocID = '" + objDoc.OriginalDocumentNumber.Replace("'", "''") + "'");
                            if (odt.Rows.Count == 0)
                            {
                                throw new InvalidUserOperationException(string.Format("Original Document No:" + objDoc.OriginalDocumentNumber + " Does not exist.", objDoc.OriginalDocumentNumber));
                            }
                            else
                            {
                                
                                // The connection is opened if it is closed, because the customer
                                // query below runs directly on it with ExecuteScalar.
                                if (connection.State == ConnectionState.Closed)
                                    connection.Open();
                                // Only transactions with bitReversed = 0 count. If the original
                                // has been fully reversed, ExecuteScalar returns null and the
                                // customer comparison fails with the "may be reversed" message.
                                // When several rows match, only the first customer name is
                                // compared.
                                SqlCommand customerCommand = new SqlCommand("SELECT DISTINCT tblCustTrans.strCustName FROM tblCustTrans INNER JOIN tblCustTransDT ON tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID WHERE tblCustTrans.strInvDocID = @strInvDocID AND tblCustTransDT.bitReversed = 0", connection);
                                // The original number is passed as a parameter here, while the two
                                // lookups above build it into the SQL text.
                                customerCommand.Parameters.AddWithValue("@strInvDocID", objDoc.OriginalDocumentNumber);
                                String customerNo = (String)customerCommand.ExecuteScalar();
                                if (objDoc.Customer.Number != customerNo)
                                {
                                    throw new InvalidUserOperationException(string.Format("Credit Note:" + objDoc.DocumentNumber + " cannot be processed as original Document:" + objDoc.OriginalDocumentNumber + " does't belong to the customer specified (It may be reversed).", objDoc.DocumentNumber, objDoc.OriginalDocumentNumber));
                                }

                            }

                        }

                        // Covers documents with no reqdate element at all, using the same document
                        // date plus required days rule as an unreadable reqdate.
                        if (objDoc.RequiredDate == Common.DefaultDate)
                        {
                            objDoc.RequiredDate = objDoc.DocumentDate.AddDays(Common.CompanyOptions.ARRequiredDays);
                        }
                        // A document without a tendertype element reaches this point with no
                        // tender. It gets the on-account tender, so the IsAccount test below
                        // always has a tender to read.
                        if (objDoc.TenderType == null)
                        {
                            objDoc.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                        }
                        // When the company does not allow payments, any non-account tender is
                        // quietly changed to on account instead of being rejected.
                        if ((!objDoc.TenderType.IsAccount && !Common.CompanyOptions.ARAllowPayments))
                        {
                            objDoc.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                        }
                        // A salesperson lookup that came back with an empty name falls back to the
                        // customer's salesperson. A missing salesname element leaves an empty
                        // SalesPerson so the checks below can read SalesName.
                        if (objDoc.SalesPerson != null && objDoc.SalesPerson.SalesName.Length == 0)
                        {
                            objDoc.SalesPerson = objDoc.Customer.SalesPerson;
                        }
                        else if (objDoc.SalesPerson == null)
                        {
                            objDoc.SalesPerson = new SalesPerson();
                        }
                        // A blank salesperson is rejected here only when the requirement is set at
                        // document level. Line-level requirements are checked per line.
                        if (objDoc.SalesPerson.SalesName.Length == 0 && Common.CompanyOptions.ARSalesPersonRequired == mEnums.PL_SalesPersonReq.post_and_pre && Common.CompanyOptions.ARSalesPersonLevel == false)
                        {
                            throw new InvalidUserOperationException("Your system administrator has determined that sales persons cannot be left blank (" + ((Common.CompanyOptions.ARSalesPersonLevel == false) ? "Document Level" : "Line Level") + "). Please add the appropriate sales person and try again.");
                        }

                        // Reference required and unique rules come from the AP company options,
                        // even though this imports AR documents.
                        if (objDoc.Reference.Length == 0 && Common.CompanyOptions.APReferenceRequired == mEnums.PL_RefReq.post_and_pre)
                        {
                            throw new InvalidUserOperationException("Your system administrator has determined that reference numbers cannot be left blank. Please add the appropriate reference number and try again.");
                        }
                        else if (objDoc.Reference.Length > 0 && Common.CompanyOptions.APReferenceChecking == mEnums.PL_RefCheck.post_and_pre)
                        {
                            if (objDoc.DocumentType != DocumentTypes.SQ || (int)objDoc.DocumentType != 0)
                            {
                                // list collects the numbers of other documents that already use
                                // this reference for the same customer. commandText stays empty
                                // for types other than SI, CN, SO and CR.
                                string list = string.Empty;
                                string commandText = string.Empty;
                                if (objDoc.DocumentType == DocumentTypes.SI || objDoc.DocumentType == DocumentTypes.CN)
                                {
                                    // Invoices and credit notes are checked against existing
                                    // invoices for the same customer. Orders and type CR are
                                    // checked against tblOrderDoc rows with intDocType 1. This
                                    // document's own number is excluded from the clash list.
                                    commandText = "select strInvDocID from tblInvoiceDoc where strReference = @strReference and strCustName = @strCustName";
                                }
                                else if (objDoc.DocumentType == DocumentTypes.SO || objDoc.DocumentType == DocumentTypes.CR)
                                {
                                    commandText = "select strOrdDocID from tblOrderDoc where intDocType = 1 and strReference = @strReference and strCustName = @strCustName";
                                }
                                // Only the four types that have a query run it. For any other type
                                // nothing is read, list stays empty and the check passes.
                                if (objDoc.DocumentType == DocumentTypes.SI || objDoc.DocumentType == DocumentTypes.CN || objDoc.DocumentType == DocumentTypes.SO || objDoc.DocumentType == DocumentTypes.CR)
                                {
                                    SqlCommand command = new SqlCommand(commandText, connection);
                                    #region Transaction
                                    // The command is enlisted in the shared transaction when one
                                    // is set.
                                    if (transaction != null)
                                    {
                                        command.Transaction = transaction;
                                    }
                                    #endregion Transaction
                                    command.Parameters.AddWithValue("@strReference", objDoc.Reference);
                                    command.Parameters.AddWithValue("@strCustName", objDoc.Customer.Number);
                                    // Opened only if closed, since earlier steps may have left the
                                    // connection either open or closed.
                                    if (connection.State == ConnectionState.Closed)
                                    {
                                        connection.Open();
                                    }
                                    using (SqlDataReader reader = command.ExecuteReader())
                                    {
                                        while (reader.Read())
                                        {
                                            if (objDoc.DocumentNumber != Convert.ToString(reader[0]))
                                            {
                                                list += string.Format("{0} ", Convert.ToString(reader[0]));
                                            }
                                        }
                                        reader.Close();
                                    }
                                }
                                // The clashing document numbers are collected space-separated, so
                                // the message can list every one, for example "SI-10 SI-12".
                                list = list.Trim();
                                if (list.Length > 0)
                                {
                                    throw new InvalidUserOperationException(string.Format("Your system administrator has determined that reference numbers cannot be used twice. This reference number also appears in: {0}.", list));
                                }
                            }
                        }


                        #region Converting documents
                        // Converting from an order or quote fills in a blank reference and
                        // additional info from the source document. The source notes go first,
                        // followed by a new line and then the imported notes.
                        if (objDoc.ConvertingDocNumber.Length > 0)
                        {
                            // The read below needs an open connection, so a connection in any
                            // state other than Open is opened first.
                            if (connection.State != ConnectionState.Open)
                            {
                                connection.Open();
                            }

                            // The existing from doc must take
                            // the ref and additional info
                            SqlCommand comm = new SqlCommand("select strReference, strAddInfo, strNotes from tblOrderDoc where strOrdDocID = @strOrdDocID", connection);
                            // The source is matched on strOrdDocID, so ConvertingDocNumber must
                            // equal an order document number exactly as it is stored.
                            comm.Parameters.AddWithValue("@strOrdDocID", objDoc.ConvertingDocNumber);
                            string notes = string.Empty;
                            using (SqlDataReader reader = comm.ExecuteReader())
                            {
                                // Read's result is not checked. If the source number matches no
                                // row, reading the columns throws and the document is rejected.
                                reader.Read();
                                if (objDoc.Reference.Length == 0)
                                {
                                    // Sent values win here. Reference and additional info are
                                    // copied only when they are still empty after the header pass.
                                    objDoc.Reference = Convert.ToString(reader[0]);
                                }
                                if (objDoc.AdditionalInfo.Length == 0)
                                {
                                    objDoc.AdditionalInfo = Convert.ToString(reader[1]);
                                }
                                // The source notes are always read and joined in front of the
                                // imported notes with a new line. For example, if both are empty,
                                // the document's notes become a single Environment.NewLine.
                                notes = Convert.ToString(reader[2]);
                                reader.Close();
                            }
                            // The connection is closed after this read. Later steps reopen it
                            // whenever they find it closed.
                            if (connection.State != ConnectionState.Closed)
                            {
                                connection.Close();
                            }
                            notes = notes + Environment.NewLine + objDoc.Notes;
                            objDoc.Notes = notes;
                        }
                        // For a sales order converted from another document, an empty reference
                        // becomes the source document number.
                        if (objDoc.Reference.Length == 0 && objDoc.ConvertingDocNumber.Length > 0 && objDoc.DocumentType == DocumentTypes.SO)
                        {
                            objDoc.Reference = objDoc.ConvertingDocNumber;
                        }

                        #endregion Converting documents

                        // The home currency code is read once per document. It is used to decide
                        // IsForeign and to format home-currency amounts.
                        string homeCurrencycode = _currencyFormat.ReturnHomeCurrencyCode();
                        // A customer that does not exist takes the document currency and the
                        // document term. Such a customer can only be imported with a non-blank
                        // term.
                        if (!objDoc.Customer.Exists)
                        {
                            // The customer takes the sent currency here. For such a customer, the
                            // currency comparison below therefore keeps the document's own
                            // currency.
                            objDoc.Customer.CurrencyCode = objDoc.CurrencyCode;
                            if (objDoc.Term == null)
                            {
                                try
                                {
                                    // The exception is thrown and caught locally, then thrown
                                    // again. It ends in the per-document catch, and its message
                                    // becomes the document's ErrorMessage.
                                    throw new Exception(@"The Term is Blank for the document. Please set the term.");
                                }
                                catch (Exception e)
                                {

                                    throw e; ;
                                }
                            }
                            else if (objDoc.Term.Name == null || objDoc.Term.Name == String.Empty)
                            {

                                try
                                {
                                    throw new Exception(@"The Term is Blank for the document. Please set the term.");
                                }
                                catch (Exception e)
                                {

                                    throw e; ;
                                }
                            }

                            // The document term becomes the term of the customer that does not
                            // exist in the system.
                            objDoc.Customer.Term = objDoc.Term;
                        }
                        // Every document needs a term with a non-empty name, whether or not the
                        // customer exists.
                        if (objDoc.Term == null)
                        {

                            try
                            {
                                throw new Exception(@"The Term is Blank for the document. Please set the term.");
                            }
                            catch (Exception e)
                            {

                                throw e; ;
                            }
                          

                        }
                        else if (objDoc.Term.Name == null || objDoc.Term.Name == String.Empty)
                        {

                            try
                            {
                                throw new Exception(@"The Term is Blank for the document. Please set the term.");
                            }
                            catch (Exception e)
                            {

                                throw e;
                            }
                        }

                        // The customer's currency always wins over the currency sent in the XML.
                        // This decides IsForeign and whether the exchange rate is applied.
                        if (objDoc.CurrencyCode != objDoc.Customer.CurrencyCode)
                        {
                            objDoc.CurrencyCode = objDoc.Customer.CurrencyCode;
                        }
                        // IsForeign is decided on the code after the customer override. For
                        // example, a document sent in a foreign currency for a home-currency
                        // customer is treated as a home document, and its amounts are not
                        // multiplied by any rate.
                        objDoc.IsForeign = (objDoc.CurrencyCode != homeCurrencycode);



                        // Set in one of the two branches below from the document's own discount
                        // amount, rounded to 2 places. It is used only in the check of the total
                        // against its parts.
                        decimal discountAmt = decimal.Zero;



                        #region Foreign
                        // Home-currency documents store the XML amounts as the home values, and
                        // the foreign-currency fields are zeroed.
                        if (!objDoc.IsForeign)
                        {
                            objDoc.ExchangeRate = 1;
                            objDoc.SubTotal = docSubTotal;
                            objDoc.VAT = docTaxAmt;
                            objDoc.Total = docTotal;
                            objDoc.SubTotalF = 0;
                            objDoc.VATF = 0;
                            objDoc.TotalF = 0;
                            // Formatted strings use the home currency code, and only this branch
                            // sets FormattedDelCost.
                            objDoc.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(objDoc.SubTotal, homeCurrencycode);
                            objDoc.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(objDoc.DiscountAmt, homeCurrencycode);
                            objDoc.FormattedVAT = _currencyFormat.FormatNumberToCurrency(objDoc.VAT, homeCurrencycode);
                            objDoc.FormattedTotal = _currencyFormat.FormatNumberToCurrency(objDoc.Total, homeCurrencycode);
                            objDoc.FormattedDelCost = _currencyFormat.FormatNumberToCurrency(objDoc.DelCost, homeCurrencycode);
                            discountAmt = Math.Round(objDoc.DiscountAmt, 2);
                        }
                        else
                        {
                            // Foreign documents keep the XML amounts as the foreign values and
                            // multiply them by the rate for the home values. For example, a
                            // subtotal of 100.00 at rate 1.25 gives a home subtotal of 125.00.
                            // Home values are not rounded after the multiply.
                            objDoc.ExchangeRate = exchangeRate;
                            objDoc.SubTotal = docSubTotal * exchangeRate;
                            objDoc.VAT = docTaxAmt * exchangeRate;
                            objDoc.Total = docTotal * exchangeRate;
                            objDoc.SubTotalF = docSubTotal;
                            objDoc.VATF = docTaxAmt;
                            objDoc.TotalF = docTotal;
                            // Formatted amounts for foreign documents show the foreign values,
                            // formatted in the document currency.
                            objDoc.FormattedSubtotal = _currencyFormat.FormatNumberToCurrency(objDoc.SubTotalF, objDoc.CurrencyCode);
                            objDoc.FormattedDiscountAmt = _currencyFormat.FormatNumberToCurrency(objDoc.DiscountAmtF, objDoc.CurrencyCode);
                            objDoc.FormattedVAT = _currencyFormat.FormatNumberToCurrency(objDoc.VATF, objDoc.CurrencyCode);
                            objDoc.FormattedTotal = _currencyFormat.FormatNumberToCurrency(objDoc.TotalF, objDoc.CurrencyCode);
                            // The foreign discount amount is the one used in the total check,
                            // matching the foreign amounts that check compares.
                            discountAmt = Math.Round(objDoc.DiscountAmtF, 2);
                        }
                        #endregion Foreign

                       

                        #region Check document total not equal sum of subtotal, tax, disc
                        decimal difference = 0;
                        // The header total is compared against subtotal + delivery + discount +
                        // tax, all in the amounts as sent. Only an excess of the total above 0.05
                        // is rejected. For example, total 100.04 against parts of 100.00 gives a
                        // difference of 0.04, which passes. A total 3.00 below the parts also
                        // passes, since the difference is negative. A non-zero difference is later
                        // booked as a separate line when there is no delivery method.
                        if (docTotal != (docSubTotal + docDelCost + discountAmt + docTaxAmt))
                        {
                            difference = docTotal - (docSubTotal + docDelCost + discountAmt + docTaxAmt);
                            if (difference > 0.05m)
                            {
                                throw new InvalidUserOperationException("Document Total does not match the sum of the subtotal, tax and discount.");
                            }
                        }
                        #endregion Check document total not equal sum of subtotal, tax, disc

                        #region Negative posting
                        // Sales invoices may not have a negative total; negative values have to
                        // come in as credit notes.
                        if (documentType == DocumentTypes.SI)
                        {
                            // The check uses the rounded header total as sent. A sales invoice
                            // with no total element has 0 and passes.
                            if (docTotal < 0)
                            {
                                throw new InvalidUserOperationException("The document value is less than zero. Please pass through as a Credit Note.");
                            }
                        }
                        #endregion Negative posting

                        // These add up line discounts and line tax across the document, plus the
                        // generated discount and delivery lines. The values are only used for this
                        // running total.
                        decimal discountAmtExcl = 0.00M;
                        decimal discountAmtTax = 0.00M;
                        #region Line Import
                        // Each child of the lines element is one line. Line children are read in
                        // XML order, so partnumber must come before type, partdesc, qty,
                        // unitofmeasure, unitprice and binids, because those read from the part.
                        for (int lineNumber = 0; lineNumber < documentNode.ChildNodes[linesIndex].ChildNodes.Count; lineNumber++)
                        {
                            XmlNode sLineNode = documentNode.ChildNodes[linesIndex].ChildNodes[lineNumber];
                            DocumentLine objLine = new DocumentLine();
                            bool isJournalItem = false;
                            // Each child of the lines element starts a fresh line. Its currency is
                            // the document currency after the customer override.
                            objLine.CurrencyCode = objDoc.CurrencyCode;

                            // Per-line values: the unit price as sent or taken from the part, the
                            // line tax used to take tax out of inclusive prices, and the line
                            // total as sent, which the computed total later replaces.
                            decimal docUnitPriceExcl = 0.00M;
                            decimal lineTaxAmount = 0.00M;
                            decimal docLineTotalExcl = 0.00M;
                            string taxIncludedText;

                            // Line children are matched on lower-cased names, as in the header,
                            // and names that match no case are skipped.
                            for (int i = 0; i < sLineNode.ChildNodes.Count; i++)
                            {
                                XmlNode node = sLineNode.ChildNodes[i];

                                switch (node.Name.ToLower())
                                {
                                    case "lineno":
                                        // An empty lineno is rejected here, so the length test in
                                        // the next statement always finds text.
                                        if (node.InnerText.Length == 0)
                                        {
                                            throw new InvalidUserOperationException("Line Number is required.");
                                        }
                                        // Line numbers must be integers. Non-numeric text throws
                                        // and rejects the whole document.
                                        objLine.LineNumber = node.InnerText.Length > 0 ? Convert.ToInt32(node.InnerText) : 0;
                                        break;
                                    case "type":
                                        if (node.InnerText.Length == 0)
                                        {
                                            // An empty type takes the part's own type, so the part
                                            // must already have been read.
                                            objLine.Type = objLine.Part.Type;
                                        }
                                        else
                                        {
                                            // The type text is upper-cased and must match an
                                            // ItemTypes name, or the document is rejected.
                                            objLine.Type = (ItemTypes)Enum.Parse(typeof(ItemTypes), node.InnerText.ToUpper());
                                        }
                                        // Set by every type element. Journal lines later skip the
                                        // default bin and must refer to an existing item.
                                        isJournalItem = objLine.Type == ItemTypes.JOURNAL;
                                        break;
                                    case "partnumber":
                                        // Part number is required and limited to 50 characters.
                                        // The lookup below replaces the line's Part object, so a
                                        // second partnumber element on the same line would replace
                                        // it again.
                                        if (node.InnerText.Length == 0)
                                        {
                                            throw new InvalidUserOperationException("Part Number is required.");
                                        }
                                        if (node.InnerText.Length > 50)
                                        {
                                            throw new InvalidUserOperationException("The max length for part number is 50.");
                                        }
                                        objLine.Part = InventoryItems.GetDetails(node.InnerText, ref connection, ref transaction);
                                        // Inventory fields 1 to 6 are copied only for parts that
                                        // exist in the system.
                                        if (objLine.Part.Exists)
                                        {
                                            objLine.InvField01 = objLine.Part.Field01;
                                            objLine.InvField02 = objLine.Part.Field02;
                                            objLine.InvField03 = objLine.Part.Field03;
                                            objLine.InvField04 = objLine.Part.Field04;
                                            objLine.InvField05 = objLine.Part.Field05;
                                            objLine.InvField06 = objLine.Part.Field06;
                                        }
                                        break;
                                    case "partdesc":
                                        if (node.InnerText.Length > 500)
                                        {
                                            throw new InvalidUserOperationException("The max length for line description is 500.");
                                        }
                                        // The description is written onto this line's Part object,
                                        // replacing the description the lookup returned.
                                        objLine.Part.Description = node.InnerText;
                                        break;
                                    case "partextendeddesc":
                                        // Extended description is limited to 4000 characters and
                                        // is stored on the line, not on the part.
                                        if (node.InnerText.Length > 4000)
                                        {
                                            throw new InvalidUserOperationException("The max length for part extended description is 4000.");
                                        }
                                        objLine.PartExtendedDesc = node.InnerText;
                                        break;
                                    case "location":
                                        if (node.InnerText.Length == 0)
                                        {
                                            // An empty location becomes "DEFAULT". It is then
                                            // length-checked like any other location.
                                            node.InnerText = "DEFAULT";
                                        }
                                        if (node.InnerText.Length > 10)
                                        {
                                            throw new InvalidUserOperationException("The max length for location is 10.");
                                        }
                                        objLine.Location = node.InnerText;
                                        break;
                                    case "qty":
                                        if (node.InnerText.Length == 0)
                                        {
                                            node.InnerText = "1";
                                        }
                                        decimal quantity = 1;
                                        // An empty qty means 1. Text that does not parse becomes 0
                                        // and is rejected as a zero quantity just below.
                                        decimal.TryParse(node.InnerText, out quantity);
                                        // QuantityRemain starts equal to the sold quantity.
                                        objLine.Quantity = quantity;
                                        objLine.QuantityRemain = quantity;
                                        // The credit note sign check runs before the zero check,
                                        // so each qty on a credit note must be strictly negative.
                                        // For example, -2 passes, while 0 and 2 are both rejected.
                                        if (documentType == DocumentTypes.CN && quantity > 0)
                                        {
                                            throw new InvalidUserOperationException("Quantity cannot be greater than zero.");
                                        }
                                        if (objLine.Quantity == 0)
                                        {
                                            throw new InvalidUserOperationException("Quantity cannot be zero. Please review posting for Document:" + objDoc.DocumentNumber + " , line number:" + objLine.LineNumber + ".");
                                        }
                                        // The stock quantity is the sold quantity times the part's
                                        // SellFromStock factor. For example, 3 boxes with a factor
                                        // of 12 gives 36 stock units.
                                        objLine.StockQuantity = quantity * objLine.Part.SellFromStock;
                                        objLine.StockQuantityRemaining = quantity * objLine.Part.SellFromStock;
                                        break;
                                    case "unitofmeasure":
                                        // Both the line unit and the stock unit take the same
                                        // value here. This value serves the serial unit and the
                                        // required-unit check, and it is replaced by the part's
                                        // units once the line has been read.
                                        if (node.InnerText.Length > 15)
                                        {
                                            throw new InvalidUserOperationException("The max length for unit of measure is 15.");
                                        }
                                        if (node.InnerText.Length == 0)
                                        {
                                            objLine.StockUnitOfMeasure = objLine.UnitOfMeasure
                                           = objLine.Part.UnitOfMeasure;
                                        }
                                        else
                                        {
                                            objLine.StockUnitOfMeasure = objLine.UnitOfMeasure
                                                = node.InnerText;
                                        }
                                        break;
                                    case "cost":
                                        // cost and standardcost both write StandardCost, so
                                        // whichever comes later in the line wins.
                                        decimal unitCost = 0;
                                        decimal.TryParse(node.InnerText, out unitCost);
                                        objLine.StandardCost = unitCost;
                                        break;
                                    case "unitprice":
                                        decimal unitPrice = 0;
                                        if (node.InnerText.Length == 0)
                                        {
                                            // An empty unit price takes the part's selling price.
                                            objLine.UnitPriceExcl = docUnitPriceExcl = objLine.Part.Selling;
                                        }
                                        else
                                        {
                                            // Text that does not parse leaves unitPrice at 0, so
                                            // the line is priced at 0 without an error.
                                            decimal.TryParse(node.InnerText, out unitPrice);
                                            docUnitPriceExcl = unitPrice;
                                            objLine.UnitPriceExcl = unitPrice;
                                        
                                        }
                                        break;
                                    case "ispricetaxinclusive":

                                        if (node.InnerText.Length == 0)
                                        {
                                            objLine.IsPriceTaxInclusive = Common.GetBooleanValue(node.InnerText);
                                        }
                                        break;
                                    case "linediscountperc":
                                        decimal docDiscPerc = 0;
                                        // Text that does not parse gives 0. Only a percentage
                                        // above 0 produces a discount amount after the line is
                                        // read.
                                        decimal.TryParse(node.InnerText, out docDiscPerc);
                                        objLine.LineDiscountPerc = docDiscPerc;
                                        break;
                                    case "taxcode":
                                        if (node.InnerText.Length > 3)
                                        {
                                            throw new InvalidUserOperationException("The max length for line tax code is 3.");
                                        }
                                        if (node.InnerText.Length == 0)
                                        {
                                            objLine.TaxCode = objDoc.Customer.TaxCode;
                                        }
                                        else
                                        {
                                            objLine.TaxCode = node.InnerText;
                                        }
                                        // The tax code, sent or taken from the customer, must be
                                        // allowed on journal 1, which this message calls the Sales
                                        // Journal.
                                        if (string.IsNullOrEmpty(objLine.TaxCode) || !Common.AllowedTaxcodeJournal(connection, 1, objLine.TaxCode.Trim()))
                                        {
                                            throw new InvalidUserOperationException("Invalid taxcode is used. Taxcode is either empty or not available for the Sales Journal.");
                                        }
                                        break;
                                    case "linetax":
                                        // Line tax is parsed with the invariant culture, so a
                                        // decimal point is always ".". Other amounts use the
                                        // current culture. Unparsable text throws.
                                        lineTaxAmount = node.InnerText.Length > 0 ? Convert.ToDecimal(node.InnerText, CultureInfo.InvariantCulture) : decimal.Zero;
                                        if (documentType == DocumentTypes.CN && lineTaxAmount > 0)
                                        {
                                            throw new InvalidUserOperationException("Line tax cannot be greater than zero.");
                                        }
                                        // Each sent line tax is added to the document-wide running
                                        // tax total.
                                        discountAmtTax += lineTaxAmount;
                                        break;
                                    case "linetotal":
                                        // Text that does not parse leaves 0. The credit note sign
                                        // check applies to the sent value, even though the
                                        // computed line total replaces it after the line is read.
                                        decimal.TryParse(node.InnerText, out docLineTotalExcl);
                                        if (documentType == DocumentTypes.CN && docLineTotalExcl > 0)
                                        {
                                            throw new InvalidUserOperationException("Line total cannot be greater than zero.");
                                        }
                                        objLine.LineTotalExcl = docLineTotalExcl;
                                        break;
                                    case "vendnumber":
                                        if (node.InnerText.Length > 50)
                                        {
                                            throw new InvalidUserOperationException("The max length for vendor number is 50.");
                                        }
                                        // The vendor is looked up by number, and an empty number
                                        // is passed to the lookup as is.
                                        objLine.Vendor = Vendors.GetDetails(node.InnerText, ref connection, ref transaction);
                                        break;
                                    case "linefield01":
                                        // Line fields 1 to 12 share one rule. More than 100
                                        // characters rejects the document, and otherwise the text
                                        // is stored as sent.
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 1 is 100.");
                                        }
                                        objLine.LineField01 = node.InnerText;
                                        break;
                                    case "linefield02":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 2 is 100.");
                                        }
                                        objLine.LineField02 = node.InnerText;
                                        break;
                                    case "linefield03":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 3 is 100.");
                                        }
                                        objLine.LineField03 = node.InnerText;
                                        break;
                                    case "linefield04":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 4 is 100.");
                                        }
                                        objLine.LineField04 = node.InnerText;
                                        break;
                                    case "linefield05":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 5 is 100.");
                                        }
                                        objLine.LineField05 = node.InnerText;
                                        break;
                                    case "linefield06":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 6 is 100.");
                                        }
                                        objLine.LineField06 = node.InnerText;
                                        break;
                                    case "linefield07":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 7 is 100.");
                                        }
                                        objLine.LineField07 = node.InnerText;
                                        break;
                                    case "linefield08":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 8 is 100.");
                                        }
                                        objLine.LineField08 = node.InnerText;
                                        break;
                                    case "linefield09":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 9 is 100.");
                                        }
                                        objLine.LineField09 = node.InnerText;
                                        break;
                                    case "linefield10":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 10 is 100.");
                                        }
                                        objLine.LineField10 = node.InnerText;
                                        break;
                                    case "linefield11":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 11 is 100.");
                                        }
                                        objLine.LineField11 = node.InnerText;
                                        break;
                                    case "linefield12":
                                        if (node.InnerText.Length > 100)
                                        {
                                            throw new InvalidUserOperationException("The max length for line field 12 is 100.");
                                        }
                                        objLine.LineField12 = node.InnerText;
                                        break;
                                    case "buyoutcost":
                                        if (node.InnerText.Length > 0)
                                        {
                                            // These decimal.Parse calls throw on bad text and
                                            // reject the document, unlike the TryParse fields,
                                            // which fall back to 0.
                                            objLine.BuyoutCost = decimal.Parse(node.InnerText);
                                        }
                                        else
                                        {
                                            objLine.BuyoutCost = 0;
                                        }
                                        break;
                                    case "itemweight":
                                        if (node.InnerText.Length > 0)
                                        {
                                            // Item weight, volumetric weight and standard cost
                                            // follow the same rule as buyout cost: empty text
                                            // stores 0.
                                            objLine.ItemWeight = decimal.Parse(node.InnerText);
                                        }
                                        else
                                        {
                                            objLine.ItemWeight = 0;
                                        }
                                        break;
                                    case "volumetricweight":
                                        if (node.InnerText.Length > 0)
                                        {
                                            objLine.VolumetricWeight = decimal.Parse(node.InnerText);
                                        }
                                        else
                                        {
                                            objLine.VolumetricWeight = 0;
                                        }
                                        break;
                                    case "standardcost":
                                        if (node.InnerText.Length > 0)
                                        {
                                            objLine.StandardCost = decimal.Parse(node.InnerText);
                                        }
                                        else
                                        {
                                            objLine.StandardCost = 0;
                                        }
                                        break;
                                    case "salesname":

                                        // Line salespersons are always looked up with validation
                                        // bypassed.
                                        objLine.SalesPerson = Integration.AR.SalesPersons.GetDetails(node.InnerText, ref connection, ref transaction, true);
                                        
                                        break;
                                    case "binids":
                                        // Bin detail is read only for invoices and credit notes.
                                        // Each child of binids is one bin entry for this line.
                                        if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN)
                                        {
                                            // Summed over all bin entries of this line and
                                            // compared with the line quantity once every entry has
                                            // been read.
                                            decimal TotalBinQty = 0;
                                            // j counts bin entries from 1, and each entry is the
                                            // child at position j - 1.
                                            for (int j = 1; j <= sLineNode.ChildNodes[i].ChildNodes.Count; j++)
                                            {
                                                XmlNodeList binChildNodes = sLineNode.ChildNodes[i].ChildNodes[j - 1].ChildNodes;
                                                clInvExtBin binLocation = new clInvExtBin();
                                                // Each bin record copies the part number, location
                                                // and line number read so far. For these to be
                                                // right, partnumber, location and lineno must come
                                                // before binids in the line.
                                                binLocation.PartNumber = objLine.Part.Number;
                                                binLocation.Location = objLine.Location;
                                                binLocation.LineNumber = objLine.LineNumber;
                                                if ((binChildNodes != null))
                                                {
                                                    for (int bin = 0; bin < binChildNodes.Count; bin++)
                                                    {
                                                        switch (binChildNodes[bin].Name.ToLower())
                                                        {
                                                            case "bincode":
                                                                if (binChildNodes[bin].InnerText.Length == 0)
                                                                {
                                                                    // Bins are resolved only when the database version
                                                                    // is at least 1298. Below that, bin ID and code stay
                                                                    // unset. An empty bincode resolves the location's
                                                                    // default bin for this part, and ID 0 means none was
                                                                    // found.
                                                                    if (Common.DatabaseVersion >= 1298)
                                                                    {
                                                                        long binID = GetBinId(objLine.Location, string.Empty, objLine.Part.Number, ref connection, ref transaction);
                                                                        if (binID == 0)
                                                                        {
                                                                            throw new InvalidUserOperationException("This location dosen't have default bin ");
                                                                        }
                                                                        else
                                                                        {
                                                                            // BinCode stays unset when the default bin is used;
                                                                            // it is filled only for a bin named in the XML.
                                                                            binLocation.BinID = binID;
                                                                        }
                                                                    }
                                                                }
                                                                else
                                                                {
                                                                    if (Common.DatabaseVersion >= 1298)
                                                                    {
                                                                        // A named bin code is resolved for this part and
                                                                        // location. ID 0 rejects the document with the
                                                                        // location and code in the message.
                                                                        long binID = GetBinId(objLine.Location, binChildNodes[bin].InnerText, objLine.Part.Number, ref connection, ref transaction);
                                                                        if (binID == 0)
                                                                        {
                                                                            throw new InvalidUserOperationException(objLine.Location + " location dosen't have " + binChildNodes[bin].InnerText + " bin ");
                                                                        }
                                                                        else
                                                                        {
                                                                            binLocation.BinID = binID;
                                                                            binLocation.BinCode = binChildNodes[bin].InnerText;
                                                                        }
                                                                    }
                                                                }
                                                                break;
                                                            case "quantity":
                                                                decimal binQuantity = 0.0M;
                                                                // An empty quantity counts as 0, as does text that
                                                                // does not parse.
                                                                if (!string.IsNullOrEmpty(Convert.ToString(binChildNodes[bin].InnerText)))
                                                                {
                                                                    decimal.TryParse(binChildNodes[bin].InnerText, out binQuantity);
                                                                }
                                                                // Bin quantities are rounded to 4 places before
                                                                // being added up. For example, 1.23456 counts as
                                                                // 1.2346.
                                                                binLocation.Quantity = Math.Round(binQuantity, 4);
                                                                TotalBinQty = TotalBinQty + Math.Round(binQuantity, 4);
                                                                if (documentType == DocumentTypes.CN && binLocation.Quantity > 0)
                                                                {
                                                                    throw new InvalidUserOperationException("Quantity cannot be greater than zero.");
                                                                }
                                                                break;
                                                            case "serialnumbers":
                                                                if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN)
                                                                {
                                                                    // SerialQty sums the quantities in one serialnumbers
                                                                    // element and is compared with this bin entry's
                                                                    // Quantity after the loop. For the comparison to use
                                                                    // the sent value, the quantity child must come
                                                                    // before serialnumbers in the bin entry.
                                                                    decimal SerialQty = 0;
                                                                    // Serial entries are read only for parts marked
                                                                    // IsSerialType. For other parts the element is
                                                                    // skipped and no quantity comparison is made.
                                                                    if (objLine.Part.IsSerialType)
                                                                    {
                                                                        // Each serial entry is read by position: child 0 is
                                                                        // the number, child 1 the quantity and, for lots,
                                                                        // child 2 the expiry date. Each entry's ID is set to
                                                                        // the index of its bin.
                                                                        for (int k = 1; k <= binChildNodes[bin].ChildNodes.Count; k++)
                                                                        {
                                                                            // Children are read by position, not by name. An
                                                                            // entry with fewer children than a position needs
                                                                            // makes the access throw, and the document is
                                                                            // rejected.
                                                                            XmlNodeList serialChildNodes = binChildNodes[bin].ChildNodes[k - 1].ChildNodes;
                                                                            clSerialNumber serialNumber = new clSerialNumber();
                                                                            serialNumber.SerialNumber = Convert.ToString(serialChildNodes[0].InnerText);
                                                                            if (documentType == DocumentTypes.SI)
                                                                            {
                                                                                // On invoices the serials go out, and on credit
                                                                                // notes they come back, which Receiving records as
                                                                                // false or true.
                                                                                serialNumber.Receiving = false;
                                                                            }
                                                                            else
                                                                            {
                                                                                serialNumber.Receiving = true;
                                                                            }
                                                                            // Convert.ToDecimal throws on text that does not
                                                                            // parse, which rejects the document.
                                                                            serialNumber.Quantity = Convert.ToDecimal(serialChildNodes[1].InnerText);
                                                                            if((objDoc.DocumentType == DocumentTypes.CN) && serialNumber.Quantity < 0)
                                                                            {
                                                                                // Credit note serial quantities are turned positive,
                                                                                // because the bin quantity is negative. The bin
                                                                                // check below compares the negated sum. For example,
                                                                                // serials 1 + 1 = 2 against a bin quantity of -2
                                                                                // matches.
                                                                                serialNumber.Quantity *= -1;
                                                                            }
                                                                            SerialQty += serialNumber.Quantity;
                                                                            // The serial unit is the line's unit of measure as
                                                                            // read so far, or the part's sell stock unit when
                                                                            // that is blank.
                                                                            serialNumber.Unit = Convert.ToString(objLine.UnitOfMeasure).Trim().Length == 0 ? objLine.Part.SellStockUnit : objLine.UnitOfMeasure;
                                                                            serialNumber.ID = Convert.ToInt32(j);
                                                                            // The part's serial or lot type is lower-cased, so
                                                                            // SERIAL and Serial both match.
                                                                            switch (objLine.Part.ItemSerialOrLOTType.ToLower())
                                                                            {
                                                                                case "serial":
                                                                                    serialNumber.SerialLotType = Convert.ToInt32(mEntEnums.PL_SerialLotType.UsingSerial);
                                                                                    // Serial items must carry quantity 1 per number,
                                                                                    // except on credit notes.
                                                                                    if (serialNumber.Quantity != 1 && documentType != DocumentTypes.CN)
                                                                                    {
                                                                                        throw new InvalidUserOperationException("Quantity must be one for Serial Item - " + Convert.ToString(serialChildNodes[0].InnerText));
                                                                                    }
                                                                                    // On an invoice, the serial or lot must already
                                                                                    // exist in the resolved bin. Credit notes mark
                                                                                    // numbers as receiving and skip this check.
                                                                                    if (documentType == DocumentTypes.SI)
                                                                                    {
                                                                                        // The lookup uses binLocation.BinID and the message
                                                                                        // uses BinCode. For both to be set, bincode must
                                                                                        // come before serialnumbers in the bin entry.
                                                                                        if (string.IsNullOrEmpty(GetSerialLot(objLine.Part.Number, serialChildNodes[0].InnerText, binLocation.BinID, "serial", ref connection, ref transaction)))
                                                                                        {
                                                                                            throw new InvalidUserOperationException("Serial Number (" + serialChildNodes[0].InnerText + ") Dosen't Exist Within BIN Location (" + binLocation.BinCode + ")");
                                                                                        }
                                                                                    }
                                                                                    break;
                                                                                case "lot":
                                                                                    serialNumber.SerialLotType = Convert.ToInt32(mEntEnums.PL_SerialLotType.UsingLot);
                                                                                    if (documentType == DocumentTypes.SI)
                                                                                    {
                                                                                        if (string.IsNullOrEmpty(GetSerialLot(objLine.Part.Number, serialChildNodes[0].InnerText, binLocation.BinID, "lot", ref connection, ref transaction)))
                                                                                        {
                                                                                            throw new InvalidUserOperationException("Lot Number (" + serialChildNodes[0].InnerText + ") Dosen't Exist Within BIN Location (" + binLocation.BinCode + ")");
                                                                                        }
                                                                                    }
                                                                                    DateTime expDate;
                                                                                    // Lots use a third child as the expiry date. Text
                                                                                    // that does not parse leaves ExpiryDateExists unset,
                                                                                    // and a parsed date is stored as text from
                                                                                    // DateTime.ToString in the current culture's format.
                                                                                    if (DateTime.TryParse(serialChildNodes[2].InnerText, out expDate))
                                                                                    {
                                                                                        serialNumber.ExpiryDateExists = true;
                                                                                        serialNumber.ExpiryDate = expDate.ToString();
                                                                                    }
                                                                                    break;
                                                                                default:
                                                                                    throw new InvalidUserOperationException("Serial Number Types can only be SERIAL or LOT ");
                                                                            }
                                                                            binLocation.SerialNumbers.Add(serialNumber);
                                                                        }
                                                                        if((objDoc.DocumentType == DocumentTypes.CN))
                                                                        {
                                                                            if (SerialQty * -1 != binLocation.Quantity)
                                                                            {
                                                                                throw new InvalidUserOperationException("Serial/Lot quantity must be same as Bin quantity in Line #" + objLine.LineNumber);
                                                                            }
                                                                        }
                                                                        else
                                                                        {
                                                                        // For invoices, the serial/lot quantities must add
                                                                        // up to exactly the bin quantity. For example, three
                                                                        // serials of 1 require a bin quantity of 3.
                                                                        if (SerialQty != binLocation.Quantity)
                                                                        {
                                                                            throw new InvalidUserOperationException("Serial/Lot quantity must be same as Bin quantity in Line #" + objLine.LineNumber);
                                                                        }
                                                                
                                                                        }
                                                                    }
                                                                }
                                                                break;
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // A bin entry with no child elements is booked to
                                                    // the default bin for the whole line quantity.
                                                    if (Common.DatabaseVersion >= 1298)
                                                    {
                                                        long binID = GetBinId(objLine.Location, string.Empty, objLine.Part.Number, ref connection, ref transaction);
                                                        if (binID == 0)
                                                        {
                                                            throw new InvalidUserOperationException(objLine.Location + " location dosen't have default bin ");
                                                        }
                                                        else
                                                        {
                                                            binLocation.BinID = binID;
                                                            binLocation.Quantity = objLine.Quantity;
                                                            TotalBinQty = objLine.Quantity;
                                                        }
                                                    }
                                                }
                                                // Every bin entry adds a record to the line. A
                                                // record without a bin ID occurs only below database
                                                // version 1298.
                                                objLine.BinIds.Add(binLocation);
                                            }
                                            // All bin quantities must add up to exactly the line
                                            // quantity. For example, a line of 5 split over bins
                                            // of 2 and 3 passes, and 2 and 2.5 fails.
                                            if (TotalBinQty != objLine.Quantity)
                                            {
                                                throw new InvalidUserOperationException("Receiving quantity must be same as Transaction quantity");
                                            }
                                        }
                                        break;

                                    case "seriallotnumbers":
                                       
                                        // Serial/lot numbers given directly on the line are used
                                        // only when the database version is below 1298. At that
                                        // version and above, they must sit inside binids. The
                                        // entries go into one bin record with no bin ID.
                                        if (Common.DatabaseVersion < 1298)
                                        {
                                            // Unlike the records built under binids, this record
                                            // gets no part number, location or line number.
                                            clInvExtBin binLocation = new clInvExtBin();
                                            if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN)
                                            {
                                                
                                                decimal SerialQty = 0;
                                                if (objLine.Part.IsSerialType)
                                                {
                                                    // Each child of seriallotnumbers is one serial or
                                                    // lot entry, read by position as under binids.
                                                    for (int k = 1; k <= sLineNode.ChildNodes[i].ChildNodes.Count; k++)
                                                    {
                                                        XmlNodeList serialChildNodes = sLineNode.ChildNodes[i].ChildNodes[k - 1].ChildNodes;
                                                        clSerialNumber serialNumber = new clSerialNumber();
                                                        serialNumber.SerialNumber = Convert.ToString(serialChildNodes[0].InnerText);
                                                        if (documentType == DocumentTypes.SI)
                                                        {
                                                            serialNumber.Receiving = false;
                                                        }
                                                        else
                                                        {
                                                            serialNumber.Receiving = true;
                                                        }
                                                        // Here serial quantities are not made positive for
                                                        // credit notes, and their sum is not compared with
                                                        // the line quantity.
                                                        serialNumber.Quantity = Convert.ToDecimal(serialChildNodes[1].InnerText);
                                                        SerialQty += serialNumber.Quantity;
                                                        serialNumber.Unit = Convert.ToString(objLine.UnitOfMeasure).Trim().Length == 0 ? objLine.Part.SellStockUnit : objLine.UnitOfMeasure;
                                                        // Here the ID is the entry's own 1-based position,
                                                        // not the index of a bin.
                                                        serialNumber.ID = Convert.ToInt32(k);
                                                        switch (objLine.Part.ItemSerialOrLOTType.ToLower())
                                                        {
                                                            case "serial":
                                                                serialNumber.SerialLotType = Convert.ToInt32(mEntEnums.PL_SerialLotType.UsingSerial);
                                                                if (serialNumber.Quantity != 1 && documentType != DocumentTypes.CN)
                                                                {
                                                                    throw new InvalidUserOperationException("Quantity must be one for Serial Item - " + Convert.ToString(serialChildNodes[0].InnerText));
                                                                }
                                                                break;
                                                            case "lot":
                                                                // Unlike the binids path, lots are not looked up in
                                                                // stock here, and an unparsable expiry date leaves
                                                                // ExpiryDateExists unset.
                                                                serialNumber.SerialLotType = Convert.ToInt32(mEntEnums.PL_SerialLotType.UsingLot);
                                                                DateTime expDate;
                                                                if (DateTime.TryParse(serialChildNodes[2].InnerText, out expDate))
                                                                {
                                                                    serialNumber.ExpiryDateExists = true;
                                                                    serialNumber.ExpiryDate = expDate.ToString();
                                                                }
                                                                break;
                                                            default:
                                                                throw new InvalidUserOperationException("Serial Number Types can only be SERIAL or LOT ");
                                                        }
                                                        binLocation.SerialNumbers.Add(serialNumber);
                                                    }

                                                    // One bin record is added per seriallotnumbers
                                                    // element, and only for serial-type parts.
                                                    objLine.BinIds.Add(binLocation);
                                                }
                                            }
                                        }
                                        

                                        break;
                                }
                            }
                            // A unit of measure must be sent for a part that does not exist. After
                            // this check, the line's unit is always replaced by the part's sell
                            // and stock units, whatever the XML said.
                            if (objLine.UnitOfMeasure.Length == 0 && !objLine.Part.Exists)
                            {
                                throw new InvalidUserOperationException(string.Format("Unit Of Measure is required on line {0} for part {1}", objLine.LineNumber, objLine.Part.Number));
                            }

                            objLine.UnitOfMeasure = objLine.Part.SellUnit;
                            objLine.StockUnitOfMeasure = objLine.Part.SellStockUnit;

                            // Journal lines must refer to an existing item.
                            if (!objLine.Part.Exists && objLine.Type == ItemTypes.JOURNAL)
                            {
                                // A plain Exception is used here, but its message still becomes
                                // the document's ErrorMessage through the per-document catch.
                                throw new Exception("Journal Codes need to exist in the system before they can be used.");
                            }


                            // Line salespersons are kept only in the Update_2 release, and only
                            // when the line-level option is on and the line's name is empty, in
                            // which case the document salesperson is used. In every other case the
                            // line gets an empty SalesPerson.
                            if (Common.Release == Release.Update_2)
                            {
                                // The requirement check runs before the fallback below. With the
                                // line-level option on and the requirement set, a line without its
                                // own salesperson is rejected, so the fallback to the document
                                // salesperson only applies when the requirement is not set.
                                if (Common.CompanyOptions.ARSalesPersonRequired == mEnums.PL_SalesPersonReq.post_and_pre && Common.CompanyOptions.ARSalesPersonLevel == true)
                                {
                                    if (objLine.SalesPerson == null || objLine.SalesPerson.SalesName.Length == 0)
                                    {
                                        throw new InvalidUserOperationException("Your system administrator has determined that sales persons cannot be left blank(Line Level). Please add the appropriate sales person and try again.");
                                    }
                                }
                                if (objLine.SalesPerson != null && objLine.SalesPerson.SalesName.Length == 0 && Common.CompanyOptions.ARSalesPersonLevel == true)
                                {
                                    objLine.SalesPerson = objDoc.SalesPerson;
                                }
                                else
                                {
                                    objLine.SalesPerson = new SalesPerson();
                                }
                            }
                            else
                            {
                                objLine.SalesPerson = new SalesPerson();
                            }
                            // For documents coming from an order, the order line is matched by
                            // line number, location and part, so all three must match the source
                            // order line. If several rows match, the last one read wins.
                            if (Common.DatabaseVersion >= 1145 && objDoc.IsFromOrder)
                            {
                                // The command is created on the shared connection and transaction.
                                SqlCommand sqlCmd = new SqlCommand
                                    ("SELECT decQty, decQtyRemaining FROM tblOrderDocDT WHERE strOrdDocID = @SQstrOrdDocID " +
                                    "AND intLineNo = @SQintLineNo AND strLocation = @SQstrLocation " +
                                    "AND strPartNumber = @SQstrPartNumber", connection, transaction);
                                sqlCmd.Parameters.AddWithValue("@SQstrOrdDocId", objDoc.ConvertingDocNumber);
                                sqlCmd.Parameters.AddWithValue("@SQintLineNo", objLine.LineNumber);
                                sqlCmd.Parameters.AddWithValue("@SQstrPartNumber", objLine.Part.Number);
                                sqlCmd.Parameters.AddWithValue("@SQstrLocation", objLine.Location);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                using (SqlDataReader reader = sqlCmd.ExecuteReader())
                                {
                                    while (reader.Read())
                                    {
                                        objLine.SalesOrderQuantity = (decimal)reader[0];
                                        objLine.SalesOrderQuantityRemaining = (decimal)reader[1];
                                    }
                                    reader.Close();
                                }
                            }
                            decimal disc = 0.00M;
                            // The discount is unit price × quantity × percent / 100. For example,
                            // 10.00 × 3 × 5% = 1.50. It is added to, not taken from, the line
                            // total below.
                            if (objLine.LineDiscountPerc > decimal.Zero)
                            {
                                disc = objLine.UnitPriceExcl * objLine.Quantity * (objLine.LineDiscountPerc / 100M);
                                // LineDiscountAmt is set only when the percentage is above 0.
                                // Otherwise it keeps its initial value, and that value is what the
                                // total formulas below add.
                                objLine.LineDiscountAmt = disc;
                            }
                            // Whether the price includes tax comes from the tax code setup (the
                            // line code, or the customer's code when the line has none). This
                            // overrides any ispricetaxinclusive element.
                            SqlCommand taxCmd = new SqlCommand("select bitIncluded from tblTaxCodeExt where strTaxCode = @TaxCode", connection);
                            // The parameter falls back to the customer's tax code when the line
                            // has none. That happens only when no taxcode element was sent,
                            // because a sent one must be non-empty to pass validation.
                            taxCmd.Parameters.AddWithValue("@TaxCode", (!string.IsNullOrEmpty(objLine.TaxCode) ? objLine.TaxCode : objDoc.Customer.TaxCode));
                            if (connection.State == ConnectionState.Closed)
                            {
                                connection.Open();
                            }
                            taxIncludedText = Convert.ToString(taxCmd.ExecuteScalar());
                            // The connection is closed after every line's tax lookup, and the
                            // steps that follow reopen it when they need it.
                            if (connection.State == ConnectionState.Open)
                            {
                                connection.Close();                            
                            }
                            objLine.IsPriceTaxInclusive = Common.GetBooleanValue(taxIncludedText);



                            if (Common.GetBooleanValue(taxIncludedText) != objLine.IsPriceTaxInclusive)
                            {
                                throw new InvalidUserOperationException(string.Format("IsPriceTaxInclusive value for tax code {0} on line {1} for part {2} is not correct", (!string.IsNullOrEmpty(objLine.TaxCode) ? objLine.TaxCode : objDoc.Customer.TaxCode), objLine.LineNumber, objLine.Part.Number));
                            }

                            // With tax-inclusive prices, the line tax is taken out of the line
                            // total. For example, 11.50 × 2 + 0 - 3.00 tax = 20.00. Without it,
                            // the total is price × quantity + discount. Either way this replaces
                            // any linetotal from the XML.
                            if (objLine.IsPriceTaxInclusive)
                            {
                                objLine.LineTotalExcl = (objLine.UnitPriceExcl * objLine.Quantity) + objLine.LineDiscountAmt - lineTaxAmount;
                            }
                            else
                            {
                                objLine.LineTotalExcl = (objLine.UnitPriceExcl * objLine.Quantity) + objLine.LineDiscountAmt;
                            }

                            // Lines with a positive discount amount are marked as not a VAT
                            // discount, and other lines keep their initial value.
                            if (objLine.LineDiscountAmt > 0)
                            {
                                objLine.IsVATDiscount = false;
                            }

                            // Line discounts add to the document running total, along with the
                            // generated discount and delivery lines below.
                            discountAmtExcl = discountAmtExcl + objLine.LineDiscountAmt;


                            int lineNo = objLine.LineNumber;
                            // Line numbers must be positive. The message refers to the line by its
                            // 1-based position in the XML.
                            if (lineNo <= 0)
                            {
                                throw new InvalidUserOperationException(string.Format("Please enter line no for part {0} and for line {1} ", objLine.Part.Number, lineNumber + 1));
                            }
                            // When no bins were given and the database is at version 1298 or
                            // later, non-journal lines get one default-bin entry for the full
                            // quantity. Document type 0 does not require the default bin to exist.
                            if (objLine.BinIds == null || objLine.BinIds.Count == 0)
                            {
                                if (Common.DatabaseVersion >= 1298)
                                {
                                    clInvExtBin binLocation = new clInvExtBin();
                                    binLocation.PartNumber = objLine.Part.Number;
                                    binLocation.Location = objLine.Location;
                                    binLocation.LineNumber = objLine.LineNumber;
                                    // The default bin is looked up even for journal lines and SFHQ
                                    // documents, but only other document types and non-journal
                                    // lines require it to exist.
                                    long binID = GetBinId(objLine.Location, string.Empty, objLine.Part.Number, ref connection, ref transaction);
                                    if (documentType != DocumentTypes.SFHQ && !isJournalItem)
                                    {
                                        if (binID == 0)
                                        {
                                            throw new InvalidUserOperationException(objLine.Location + " location dosen't have default bin ");
                                        }
                                        else
                                        {
                                            binLocation.BinID = binID;
                                            binLocation.Quantity = objLine.Quantity;
                                        }
                                    }
                                    // Journal lines get no bin record. On SFHQ documents,
                                    // non-journal lines get a record with part, location and line
                                    // number but no bin ID or quantity.
                                    if (!isJournalItem)
                                        objLine.BinIds.Add(binLocation);
                                }

                            }
                            // The line is added only after all its own checks have passed. A later
                            // line that fails still rejects the whole document.
                            objDoc.Lines.Add(objLine);
                        }
                        // A header discount percentage adds a generated discount line. Its foreign
                        // or home amounts are added to the running totals depending on IsForeign.
                        if (objDoc.DiscountPerc > 0)
                        {
                            // The helper takes the document by reference and returns the line it
                            // built. That line's foreign or home totals are read according to
                            // IsForeign.
                            DocumentLine invoiceLine = AddDiscountLineAR(ref objDoc);
                            discountAmtExcl = discountAmtExcl + (objDoc.IsForeign ? invoiceLine.LineTotalExclF : invoiceLine.LineTotalExcl);
                            discountAmtTax = discountAmtTax + (objDoc.IsForeign ? invoiceLine.LineTaxAmtF : invoiceLine.LineTaxAmt);
                        }
                        // Each line generated for the delivery method is added to the running
                        // discount and tax totals.
                        if (!string.IsNullOrWhiteSpace(objDoc.DelMethodCode))
                        {
                            // AddDeliveryCostAR returns a list, so one delivery method may add
                            // several lines, each counted in the running totals.
                            List<DocumentLine> delLine = AddDeliveryCostAR(ref objDoc);

                            foreach (DocumentLine invoiceLine in delLine)
                            {
                                discountAmtExcl = discountAmtExcl + (objDoc.IsForeign ? invoiceLine.LineTotalExclF : invoiceLine.LineTotalExcl);
                                discountAmtTax = discountAmtTax + (objDoc.IsForeign ? invoiceLine.LineTaxAmtF : invoiceLine.LineTaxAmt);
                            }
                        }
                        // The total-versus-parts difference is booked as its own line only when
                        // there is no delivery method.
                        if((difference != decimal.Zero) && string.IsNullOrWhiteSpace(objDoc.DelMethodCode))
                        {
                            // The difference passed here is the one from the total check. It is
                            // either negative or at most 0.05 above the sum of the parts, because
                            // a larger excess has already been rejected.
                            AddDifferenceLineAR(ref objDoc, difference);
                        }

                        #endregion Line Import

                        // Reopened here because the per-line tax lookup and the
                        // converting-document read may have closed the connection.
                        if (connection.State == ConnectionState.Closed)
                        {
                            connection.Open();
                        }
                        object defTax;
                        // Any document with lines requires a tax code marked as the default for
                        // customers. This is checked after the lines are built, so a missing
                        // default rejects each such document.
                        SqlCommand defCmd = new SqlCommand("SELECT strTaxCode FROM tblTaxCodes WHERE bitDefCustomers = 1", connection);
                        // ExecuteScalar returns null when no tax code has bitDefCustomers set.
                        // With several such codes it returns the first row's code, and only the
                        // null case matters below.
                        defTax = defCmd.ExecuteScalar();
                        if (connection.State == ConnectionState.Open)
                        {
                            connection.Close();
                        }
                        // A document whose Lines list is empty at this point passes even without a
                        // default tax code.
                        if (objDoc.Lines.Count > 0 && defTax == null)
                        {
                            throw new InvalidUserOperationException("Default tax code for Customers was not found.Please set default under taxes setup before you continue.");
                        }
                        validDocumentList.Add(objDoc);
                    }
                    catch (Exception ex)
                    {
                       
                        // The document keeps whatever fields were set before the failure, so an
                        // invalid document can be partly filled. Only the exception message is
                        // kept on it.
                        objDoc.ErrorMessage = ex.Message;
                        invalidDocList.Add(objDoc);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            // The out list is set only here, after every document element has been handled.
            invalidDocumentList = invalidDocList;
            return validDocumentList;
        }
    }
}
