/*
 * Maps general-ledger requests given as XML into lookups and domain objects. MapSalesTax reads
 * each salesTax element, queries the tax definition tables for its tax code, and returns the rows
 * as an XML fragment that is built in a temporary file and read back. MapJournalEntries turns each
 * journalEntry element into a JournalEntry with lines and profit-center allocations. It checks
 * lengths, accounts, currency and balances against the database, and separates valid entries from
 * rejected ones. Both methods use the connection field, and the journal mapping passes it with the
 * transaction field by ref to every lookup helper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region Private Methods

        /// <summary>
        /// Shared by both methods. MapSalesTax opens it when it is closed, and MapJournalEntries
        /// hands it by ref to each lookup helper.
        /// </summary>
        private SqlConnection connection;
        /// <summary>
        /// Passed by ref, together with connection, to every lookup call in MapJournalEntries.
        /// </summary>
        private SqlTransaction transaction;

        /// <summary>
        /// Used in MapJournalEntries for the ENT and PRE editions to supply the home currency code,
        /// which decides whether an entry is foreign.
        /// </summary>
        private clCurrencyFormat _currencyFormat;

        #region Sales Tax

        /// <summary>
        /// Returns true and the generated XML text through xmlStringout when a lookup succeeds. Any
        /// exception, including the validation errors thrown inside, is swallowed and turns into
        /// false with an empty string. With no salesTax element the loop never runs, so the result
        /// is false and empty. The documentType and description are stored on the enquiry object,
        /// but the query uses only the tax code.
        /// </summary>
        private bool MapSalesTax(string xmlString, out string xmlStringout, DocumentTypes documentType)
        {
            bool status = false;
            string xmlStringReturn = string.Empty;
            string filenameXML = string.Empty;
            // Created once for the whole call, so each salesTax element adds one more table. The
            // blank-report check and the writer, however, always read Tables[0], the first
            // element's table.
            DataSet dsReport = new DataSet();
            try
            {
                #region Transform XML String into Sales Tax Object
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(xmlString);
                XmlNodeList tagList = xmlDocument.GetElementsByTagName("salesTax");
                // One enquiry object serves every salesTax element, so an element without a
                // taxcode child reuses the tax code of the element before it.
                NorreLio.Integration.GL.SalesTax salesTaxEnquiry = new NorreLio.Integration.GL.SalesTax();
                #region Populate Array List through transformation of xmlString into Sales Tax Object
                foreach (XmlNode node in tagList)
                {
                    salesTaxEnquiry.DocumentType = documentType;
                    salesTaxEnquiry.UserName = Common.Username;

                    for (int i = 0; i < node.ChildNodes.Count; i++)
                    {
                        #region Transformation
                        XmlNode node1 = node.ChildNodes[i];
                        // Child names are compared in lower case, so TaxCode and taxcode both
                        // match. Children with other names are ignored.
                        switch (node1.Name.ToLower())
                        {
                            case "taxcode":
                                if (node1.InnerText.Length == 0)
                                    throw new InvalidUserOperationException("TaxCode required.");
                                else
                                    salesTaxEnquiry.TaxCode = node1.InnerText;
                                break;
                            case "description":
                                if (node1.InnerText.Length == 0)
                                    throw new InvalidUserOperationException("Description required.");
                                else
                                    salesTaxEnquiry.Description = node1.InnerText;
                                break;
                            default:
                                break;
                        }
                        #endregion
                    }


                    #region Tax Code Enquiry

                    string taxcode = salesTaxEnquiry.TaxCode;

                    // The CASE expressions turn the bit flags into the text Yes or No. The inner
                    // joins keep a code only when it has a definition, an extension row and a code
                    // row, so an unknown code returns no rows and ends in the blank-report error
                    // below.
                    string Query = "SELECT TD.strTaxName,TCE.strTaxCode,intStatus,CASE WHEN bitIncluded=1 then 'Yes' ELSE 'No' END AS bitIncluded,CASE WHEN bitRefundable=1 then 'Yes' ELSE 'No' END AS bitRefundable FROM tblTaxDef TD  INNER JOIN tblTaxCodeExt TCE ON TD.strTaxName=TCE.strTaxName INNER JOIN tblTaxCodes TC ON TCE.strTaxCode=TC.strTaxCode where TCE.strTaxCode=@TaxCode ORDER BY TD.strTaxName,TCE.strTaxCode";

                    SqlCommand SqlCo = new SqlCommand()
                    {
                        CommandText = Query,
                        Connection = connection
                    };

                    // An already open connection is reused as it is.
                    if (connection.State == ConnectionState.Closed)
                        connection.Open();

                    // The tax code is sent as a parameter rather than pasted into the query text.
                    SqlCo.Parameters.AddWithValue("@TaxCode", taxcode);

                    SqlDataReader SqlDR;

                    // This reader is closed once its rows are read, so the connection is free for
                    // the next command.
                    SqlDR = SqlCo.ExecuteReader();

                    // Every column is typed as string, so the numeric intStatus value is stored as
                    // its text form.
                    DataTable dtsalestax = new DataTable();

                    dtsalestax = new DataTable();
                    DataColumn TaxName = new DataColumn("TaxName", Type.GetType("System.String"));
                    DataColumn TaxCode = new DataColumn("TaxCode", Type.GetType("System.String"));
                    DataColumn Status = new DataColumn("Status", Type.GetType("System.String"));
                    DataColumn IncludedinPrice = new DataColumn("IncludedinPrice", Type.GetType("System.String"));
                    DataColumn Refundable = new DataColumn("Refundable", Type.GetType("System.String"));

                    dtsalestax.Columns.Add(TaxName);
                    dtsalestax.Columns.Add(TaxCode);
                    dtsalestax.Columns.Add(Status);
                    dtsalestax.Columns.Add(IncludedinPrice);
                    dtsalestax.Columns.Add(Refundable);

                    DataRow row;

                    while (SqlDR.Read())
                    {
                        row = dtsalestax.NewRow();
                        row["TaxName"] = SqlDR["strTaxName"];
                        row["TaxCode"] = SqlDR["strTaxCode"];
                        row["Status"] = SqlDR["intStatus"];
                        row["IncludedinPrice"] = SqlDR["bitIncluded"];
                        row["Refundable"] = SqlDR["bitRefundable"];

                        dtsalestax.Rows.Add(row);
                    }
                    SqlDR.Close();

                    dsReport.Tables.Add(dtsalestax);

                    // An empty result is raised as an error, which the catch below turns into a
                    // false return with empty output.
                    if (dsReport.Tables[0].Rows.Count <= 0)
                        throw new InvalidUserOperationException("The report requested was blank and therefore cancelled.");

                    // The folder under the common application data path is created on first use.
                    String xmlFolder = String.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));

                    //'check folder exists
                    if (!Directory.Exists(xmlFolder))
                        Directory.CreateDirectory(xmlFolder);

                    // The file name carries a timestamp to the second and a new Guid, for example
                    // ENQUIRIES_CUST_2020-01-31 142530_<guid>.xml, so two enquiries in the same
                    // second each write their own file.
                    filenameXML = String.Format("{0}\\Obberen\\XML\\ENQUIRIES_CUST_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));

                    // No XML declaration or enclosing root element is written, so the output is a
                    // run of sibling elements, five per row in the order TaxName, TaxCode, Status,
                    // IncludedinPrice, Refundable.
                    XmlTextWriter writer = new XmlTextWriter(filenameXML, System.Text.Encoding.UTF8);

                    writer.Formatting = System.Xml.Formatting.Indented;

                    // Each nesting level is indented by one tab character.
                    writer.Indentation = 1;
                    writer.IndentChar = '\t';

                    for (int i = 0; i < dsReport.Tables[0].Rows.Count; i++)
                    {
                        writer.WriteStartElement("TaxName");
                        writer.WriteValue(dsReport.Tables[0].Rows[i]["TaxName"].ToString()); writer.WriteEndElement();
                        writer.WriteStartElement("TaxCode");
                        writer.WriteValue(dsReport.Tables[0].Rows[i]["TaxCode"].ToString()); writer.WriteEndElement();
                        writer.WriteStartElement("Status");
                        writer.WriteValue(dsReport.Tables[0].Rows[i]["Status"].ToString()); writer.WriteEndElement();
                        writer.WriteStartElement("IncludedinPrice");
                        writer.WriteValue(dsReport.Tables[0].Rows[i]["IncludedinPrice"].ToString()); writer.WriteEndElement();
                        writer.WriteStartElement("Refundable");
                        writer.WriteValue(dsReport.Tables[0].Rows[i]["Refundable"].ToString()); writer.WriteEndElement();
                    }
                    // Closing flushes the file so that ReadAllText below sees the full content.
                    writer.Close();

                    // The flag is set before the read-back. If reading the file fails, the catch
                    // still resets it to false.
                    status = true;

                    // The caller gets only the text. The file itself is removed in finally.
                    xmlStringReturn = File.ReadAllText(filenameXML);

                    #endregion
                }
                #endregion
                #endregion
            }
            catch
            {
                status = false;
                xmlStringReturn = string.Empty;
            }
            finally
            {
                // Runs on success and failure alike. When no file was created, filenameXML is
                // still empty and File.Exists returns false, so nothing is deleted.
                if (File.Exists(filenameXML))
                    File.Delete(filenameXML);
            }

            xmlStringout = xmlStringReturn;

            return status;
        }

        #endregion

        #region Journal Entries

        /// <summary>
        /// Returns the entries that passed every check and hands back the rejected ones, each with
        /// ErrorMessage set, through invalidJournalEntryList. Each journalEntry element is read in
        /// two passes. The first reads the header children in document order and notes where the
        /// lines element sits. The second reads the lines. So header values such as DocumentDate
        /// and Comment are settled before any line uses them, whatever their position in the XML.
        /// </summary>
        private List<NorreLio.Integration.GL.JournalEntry> MapJournalEntries(string xmlString, DocumentTypes documentType, out List<NorreLio.Integration.GL.JournalEntry> invalidJournalEntryList)
        {
            List<NorreLio.Integration.GL.JournalEntry> journalEntryList = new List<NorreLio.Integration.GL.JournalEntry>();

            List<NorreLio.Integration.GL.JournalEntry> invalidJournalEntryList_ = new List<NorreLio.Integration.GL.JournalEntry>();

            try
            {
                #region Transform XML String into Journal Entry Object

                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.LoadXml(xmlString);

                //Get Journal Entries from XML String
                XmlNodeList tagList = xmlDocument.GetElementsByTagName("journalEntry");

                // Declared outside the loop so the per-entry catch can reach the entry that
                // failed.
                NorreLio.Integration.GL.JournalEntry journalEntry = null;

                #region Populate Array List through transformation of xmlString into Journal Entry Object

                // Each entry has its own try, so an invalid entry is recorded and processing
                // continues with the next one.
                foreach (XmlNode node in tagList)
                {
                    try
                    {
                        // Defaults: a missing exchangerate element leaves the rate at 1, and
                        // missing totals stay at 0 until the required checks or the balance checks
                        // act on them.
                        decimal exchangeRate = 1;
                        decimal totalDebits = 0;
                        decimal totalCredits = 0;

                        journalEntry = new NorreLio.Integration.GL.JournalEntry();

                        journalEntry.DocumentType = documentType;
                        journalEntry.UserName = Common.Username;

                        // Stays -1 when the entry has no lines element. Indexing ChildNodes with
                        // it in the lines loop then throws, and the entry is recorded as invalid.
                        int lineNodeIndex = -1;

                        for (int i = 0; i < node.ChildNodes.Count; i++)
                        {
                            #region Transformation

                            XmlNode node1 = node.ChildNodes[i];
                            // Names are matched in lower case. Unknown children are skipped, and a
                            // repeated child overwrites the earlier value.
                            switch (node1.Name.ToLower())
                            {
                                case "docno":

                                    if (node1.InnerText.Length == 0)
                                        throw new InvalidUserOperationException("Document Number is required.");
                                    if (node1.InnerText.Length > 50)
                                        throw new InvalidUserOperationException("The max length for document number is 50.");

                                    journalEntry.DocumentNumber = node1.InnerText;

                                    // Any journal entry already stored under this number is looked
                                    // up and kept on ExistingJE. This method does nothing more
                                    // with it.
                                    journalEntry.ExistingJE = NorreLio.Integration.GL.JournalEntries.GetDetails(journalEntry.DocumentNumber, ref connection, ref transaction);

                                    break;
                                case "docdate":
                                    if (node1.InnerText.Length == 0)
                                        throw new InvalidUserOperationException("Document Date is required.");
                                    DateTime docDate = Common.DefaultDate;
                                    DateTime.TryParse(node1.InnerText, out docDate);
                                    // Formatting to the short date and converting back drops the
                                    // time of day. Both steps use the current culture.
                                    journalEntry.DocumentDate = Convert.ToDateTime(docDate.ToShortDateString());

                                    break;
                                case "comment":
                                    if (node1.InnerText.Length == 0)
                                        throw new InvalidUserOperationException("Comment is required.");
                                    if (node1.InnerText.Length > 400)
                                        throw new InvalidUserOperationException("The max length for comment is 200.");

                                    journalEntry.Comment = node1.InnerText;

                                    break;
                                case "currencycode":
                                    if (node1.InnerText.Length > 3)
                                        throw new InvalidUserOperationException("The max length for currency code is 3.");
                                    // In the ENT and PRE editions the supplied code goes through
                                    // the currency lookup. Other editions ignore it and take the
                                    // home currency.
                                    if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
                                        journalEntry.CurrencyCode = Currencies.CheckIfCurrencyExists(node1.InnerText, ref connection, ref transaction);
                                    else
                                        journalEntry.CurrencyCode = NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode;
                                    break;
                                case "exchangerate":

                                    // Text that does not parse is rejected. Empty or
                                    // whitespace text fetches the rate for the entry's currency
                                    // and date instead.
                                    if (!string.IsNullOrWhiteSpace(node1.InnerText)) exchangeRate = MapDecimal(node1.InnerText, "Exchange Rate");

                                    // This lookup reads CurrencyCode and DocumentDate as they
                                    // stand at this point. So currencycode and docdate must come
                                    // before exchangerate in the XML, or the rate is fetched
                                    // without them.
                                    if (string.IsNullOrWhiteSpace(node1.InnerText))
                                        exchangeRate = Common.GetExchangeRate(journalEntry.CurrencyCode, NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode, journalEntry.DocumentDate, ref connection, ref transaction);

                                    break;
                                case "totaldebits":
                                    if (node1.InnerText.Length == 0)
                                        throw new InvalidUserOperationException("Total Debits is required.");
                                    // Text that does not parse becomes 0, and that 0 then takes
                                    // part in the balance checks below.
                                    decimal.TryParse(node1.InnerText, out totalDebits);

                                    break;
                                case "totalcredits":
                                    if (node1.InnerText.Length == 0)
                                        throw new InvalidUserOperationException("Total Credits is required.");
                                    decimal.TryParse(node1.InnerText, out totalCredits);
                                    break;
                                case "profitcentertemplate":
                                    if (node1.InnerText.Length > 30)
                                        throw new InvalidUserOperationException("The max length for profit center template is 30.");
                                    if (node1.InnerText.Length > 0)
                                    {
                                        // A non-empty template name is looked up, and
                                        // UseCenterTemplate follows whether the template was
                                        // found.
                                        journalEntry.ProfitCenterTemplate = NorreLio.Integration.GL.ProfitCenterTemplates.GetDetails(node1.InnerText, ref connection, ref transaction);
                                        journalEntry.UseCenterTemplate = journalEntry.ProfitCenterTemplate.Exists;
                                    }
                                    break;
                                case "lines":
                                    lineNodeIndex = i;
                                    break;
                                default:

                                    break;
                            }


                            #endregion
                        }

                        // This runs after every header child has been read. An entry without a
                        // template gets UseCenterTemplate false, and an inactive template rejects
                        // the whole entry.
                        if (journalEntry.ProfitCenterTemplate != null)
                        {
                            journalEntry.UseCenterTemplate = journalEntry.ProfitCenterTemplate.Exists;

                            if (journalEntry.ProfitCenterTemplate.InActive)
                                throw new InvalidUserOperationException("The profit center template specified is inactive and allocations cannot be made using the template. Please activate the template and try again.");
                        }
                        else
                        {
                            journalEntry.UseCenterTemplate = false;
                        }

                        #region Business logic validation

                        // The header comment is required here even though the comment case only
                        // checks elements that are present.
                        if (journalEntry.Comment.Length == 0)
                            throw new InvalidUserOperationException("The document comment is required when processing a journal entry.");

                        #endregion Business logic validation

                        // Starts from the system home currency. ENT and PRE editions replace it
                        // with the code from the currency format object.
                        String strHomeCurrencyCode = NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode;

                        if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
                            strHomeCurrencyCode = this._currencyFormat.ReturnHomeCurrencyCode();



                        // The BUS edition accepts only entries in the home currency.
                        if (Common.Edition == DatabaseEdition.BUS && journalEntry.CurrencyCode != strHomeCurrencyCode)
                            throw new InvalidUserOperationException("Zaltetro Accounting Business doesn't support multi currency.");

                        // Foreign means the entry's currency differs from the home code, and this
                        // flag drives every conversion below.
                        journalEntry.IsForeign = journalEntry.CurrencyCode != strHomeCurrencyCode;

                        // Home-currency entries keep the given totals and zero foreign fields. For
                        // a foreign entry with totals of 100 at rate 1.25, TotalDebits becomes 125
                        // in home currency and TotalDebitsF keeps the 100.
                        if (!journalEntry.IsForeign)
                        {
                            journalEntry.ExchangeRate = 1;

                            journalEntry.TotalDebits = totalDebits;
                            journalEntry.TotalCredits = totalCredits;

                            journalEntry.TotalDebitsF = 0;
                            journalEntry.TotalCreditsF = 0;
                        }
                        else
                        {
                            journalEntry.ExchangeRate = exchangeRate;

                            journalEntry.TotalDebits = totalDebits * exchangeRate;
                            journalEntry.TotalCredits = totalCredits * exchangeRate;

                            journalEntry.TotalDebitsF = totalDebits;
                            journalEntry.TotalCreditsF = totalCredits;
                        }

                        // The raw totals are compared before conversion, so the rate cannot
                        // introduce a rounding difference between the two sides.
                        if (totalDebits != totalCredits)
                            throw new InvalidUserOperationException("Journal Total does not match.");


                        //Add Lines
                        Decimal DebitsTotalCheck = 0, CreditTotalCheck = 0;

                        // Reused for every line. Each lookup overwrites them, while each line
                        // keeps its own reference to the account it resolved.
                        NorreLio.Integration.GL.Account glAccount = null;
                        NorreLio.Integration.AR.Customer arAccount = null;
                        NorreLio.Integration.AP.Vendor apAccount = null;

                        // Every child of the lines element is treated as one line, whatever its
                        // name.
                        for (int j = 0; j < node.ChildNodes[lineNodeIndex].ChildNodes.Count; j++)
                        {
                            #region Line Properties

                            XmlNode node2 = node.ChildNodes[lineNodeIndex].ChildNodes[j];

                            NorreLio.Integration.GL.JournalEntryLine journalEntryLine = new NorreLio.Integration.GL.JournalEntryLine();

                            decimal lineDebitAmount = 0;
                            decimal lineCreditAmount = 0;

                            int profitCenterNodeIndex = -1;

                            for (int k = 0; k < node2.ChildNodes.Count; k++)
                            {
                                #region Transformation

                                XmlNode node3 = node2.ChildNodes[k];
                                switch (node3.Name.ToLower())
                                {
                                    case "lineno":

                                        if (node3.InnerText.Length == 0)
                                            throw new InvalidUserOperationException("Line Number is required.");

                                        // Non-numeric text makes Convert.ToInt32 throw, which
                                        // rejects the whole entry.
                                        journalEntryLine.LineNumber = node3.InnerText.Length > 0 ? Convert.ToInt32(node3.InnerText) : 0;

                                        break;
                                    case "module":
                                        if (node3.InnerText.Length == 0)
                                            throw new InvalidUserOperationException("Module is required.");

                                        // Matched case-sensitively against GL, AR and AP. The
                                        // module must appear before accountnumber within a line,
                                        // because the account case reads Module as it stands. A
                                        // later module element leaves the account case without a
                                        // module, and the entry is rejected.
                                        journalEntryLine.Module = node3.InnerText;

                                        break;
                                    case "accountnumber":

                                        if (node3.InnerText.Length > 0)
                                        {
                                            string accountNumber = node3.InnerText;

                                            if (journalEntryLine.Module != string.Empty && journalEntryLine.Module.Length > 0 && journalEntryLine.Module == "GL")
                                            {
                                                glAccount = NorreLio.Integration.GL.Accounts.GetDetails(accountNumber, ref connection, ref transaction);

                                                if (!glAccount.Exists)
                                                    throw new InvalidUserOperationException("The specified account number does not exist.");

                                                if (glAccount.InActive)
                                                    throw new InvalidUserOperationException("The specified account number is not active.");

                                                journalEntryLine.Account = glAccount;

                                                // The line's account class comes from the entry
                                                // date, the start of the current year and the GL
                                                // number.
                                                journalEntryLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, NorreLio.Classes.mSysVariables.dteCurrentYearBegan, journalEntryLine.Account.GLNumber, ref connection, ref transaction);
                                            }
                                            else if (journalEntryLine.Module != string.Empty && journalEntryLine.Module.Length > 0 && journalEntryLine.Module == "AR")
                                            {
                                                arAccount = NorreLio.Integration.AR.Customers.GetDetails(accountNumber, ref connection, ref transaction);

                                                if (!arAccount.Exists)
                                                    throw new InvalidUserOperationException("The specified account number does not exist.");

                                                if (arAccount.InActive)
                                                    throw new InvalidUserOperationException("The specified account number is not active.");

                                                journalEntryLine.ARAccount = arAccount;

                                                // For customers the name, not a GL number, is passed
                                                // to the account-class lookup.
                                                journalEntryLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, NorreLio.Classes.mSysVariables.dteCurrentYearBegan, journalEntryLine.ARAccount.CustName, ref connection, ref transaction);
                                            }
                                            else if (journalEntryLine.Module != string.Empty && journalEntryLine.Module.Length > 0 && journalEntryLine.Module == "AP")
                                            {
                                                apAccount = NorreLio.Integration.AP.Vendors.GetDetails(accountNumber, ref connection, ref transaction);

                                                if (!apAccount.Exists)
                                                    throw new InvalidUserOperationException("The specified account number does not exist.");

                                                if (apAccount.InActive)
                                                    throw new InvalidUserOperationException("The specified account number is not active.");

                                                journalEntryLine.APAccount = apAccount;

                                                // Vendors are handled the same way, with the
                                                // vendor's name passed to the class lookup.
                                                journalEntryLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, NorreLio.Classes.mSysVariables.dteCurrentYearBegan, journalEntryLine.APAccount.CustName, ref connection, ref transaction);
                                            }
                                            else
                                                throw new InvalidUserOperationException("Please enter valid module (GL , AR or AP type) .");
                                        }
                                        else
                                            throw new InvalidUserOperationException(string.Format("Account Number for line {0} is required.", journalEntryLine.LineNumber));

                                        break;
                                    case "department":

                                        // Outside ENT and PRE the department element is ignored
                                        // entirely, including its length check.
                                        if (Common.Edition != DatabaseEdition.ENT && Common.Edition != DatabaseEdition.PRE)
                                            break;

                                        if (node3.InnerText.Length > 50)
                                            throw new InvalidUserOperationException("The max length for department is 50.");

                                        journalEntryLine.Department = Departments.GetDepartmentID(node3.InnerText, ref connection, ref transaction);

                                        break;
                                    case "reference":

                                        if (node3.InnerText.Length > 200)
                                            throw new InvalidUserOperationException("The max length for reference is 200.");

                                        journalEntryLine.Reference = node3.InnerText;

                                        break;
                                    case "linecomment":

                                        if (node3.InnerText.Length > 200)
                                            throw new InvalidUserOperationException("The max length for department is 200.");

                                        // An empty element falls back to the entry comment, which
                                        // the header pass has already read. A line with no
                                        // linecomment element does not get this fallback.
                                        if (node3.InnerText.Length == 0)
                                            journalEntryLine.LineComment = journalEntry.Comment;
                                        else
                                            journalEntryLine.LineComment = node3.InnerText;

                                        break;
                                    case "debit":

                                        if (node3.InnerText.Length == 0)
                                            throw new InvalidUserOperationException("Debit Amount is required.");

                                        // Unparseable text counts as 0. Every debit element adds
                                        // to the check total, even when a line repeats it.
                                        decimal.TryParse(node3.InnerText, out lineDebitAmount);

                                        DebitsTotalCheck = DebitsTotalCheck + lineDebitAmount;

                                        break;
                                    case "credit":

                                        if (node3.InnerText.Length == 0)
                                            throw new InvalidUserOperationException("Credit Amount is required.");

                                        // Credits are handled the same way as debits and add to
                                        // CreditTotalCheck.
                                        decimal.TryParse(node3.InnerText, out lineCreditAmount);

                                        CreditTotalCheck = CreditTotalCheck + lineCreditAmount;

                                        break;
                                    case "glaccountnumber":

                                        // The contra account is optional. When given, it is
                                        // checked like a GL line account and later triggers the
                                        // mirroring of the line's amount onto its other side.
                                        if (node3.InnerText.Length == 0)
                                            break;

                                        glAccount = NorreLio.Integration.GL.Accounts.GetDetails(node3.InnerText, ref connection, ref transaction);

                                        if (!glAccount.Exists)
                                            throw new InvalidUserOperationException("The specified GLContraAcc account number does not exist.");

                                        if (glAccount.InActive)
                                            throw new InvalidUserOperationException("The specified GLContraAcc account number is not active.");

                                        journalEntryLine.GLAccountNumber = glAccount;

                                        journalEntryLine.LineAccountClassContra = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, NorreLio.Classes.mSysVariables.dteCurrentYearBegan, journalEntryLine.GLAccountNumber.GLNumber, ref connection, ref transaction);

                                        break;
                                    case "profitcenters":
                                        profitCenterNodeIndex = k;
                                        break;
                                    default:
                                        break;
                                } //End Inner Switch

                                #endregion
                            } //End Line Details For Loop

                            // Lines without a reference take the entry's document number.
                            if (string.IsNullOrEmpty(journalEntryLine.Reference))
                                journalEntryLine.Reference = journalEntry.DocumentNumber;

                            // A line may carry only one side. A line with zero on both sides
                            // passes this check.
                            if (lineDebitAmount > 0 && lineCreditAmount > 0)
                                throw new InvalidUserOperationException(string.Format("Line {0} cannot have debit and credits.", journalEntryLine.LineNumber));

                            // At a rate of 1.25, a foreign line debit of 40 is stored as Debit 50
                            // and DebitF 40. Home-currency lines keep the raw amounts and zero
                            // foreign fields.
                            if (!journalEntry.IsForeign)
                            {
                                journalEntryLine.Debit = lineDebitAmount;
                                journalEntryLine.Credit = lineCreditAmount;

                                journalEntryLine.DebitF = 0;
                                journalEntryLine.CreditF = 0;
                            }
                            else
                            {
                                journalEntryLine.Debit = lineDebitAmount * exchangeRate;
                                journalEntryLine.Credit = lineCreditAmount * exchangeRate;

                                journalEntryLine.DebitF = lineDebitAmount;
                                journalEntryLine.CreditF = lineCreditAmount;
                            }

                            Decimal percentageTotal = 0;
                            Decimal amountTotal = 0;

                            int totalProfitCenterCount = 0;

                            // Lines without a profitCenters element index with -1 and land in the
                            // catch, which ignores that case. Allocation errors below are passed
                            // on, so those checks reject the entry.
                            try
                            {
                                // The line's profitCenters element is found again through the
                                // saved indexes. Each child of it is one allocation.
                                for (int x = 0; x < node.ChildNodes[lineNodeIndex].ChildNodes[j].ChildNodes[profitCenterNodeIndex].ChildNodes.Count; x++)
                                {
                                    #region Populate Profit Centers For Loop

                                    XmlNode node4 = node.ChildNodes[lineNodeIndex].ChildNodes[j].ChildNodes[profitCenterNodeIndex].ChildNodes[x];

                                    NorreLio.Integration.GL.ProfitCenter profitCenter = new NorreLio.Integration.GL.ProfitCenter();

                                    decimal amount = 0;
                                    decimal percentage = 0;

                                    for (int l = 0; l < node4.ChildNodes.Count; l++)
                                    {
                                        #region Transformation

                                        XmlNode node5 = node4.ChildNodes[l];
                                        switch (node5.Name.ToLower())
                                        {
                                            case "name":

                                                if (node5.InnerText.Length == 0)
                                                    throw new InvalidUserOperationException("Center Name is required.");

                                                // The center object comes from the database by name
                                                // and replaces the empty one created above. Amount
                                                // and percentage are set on it after the loop, so
                                                // their order relative to name does not matter.
                                                profitCenter = NorreLio.Integration.GL.ProfitCenters.GetDetails(node5.InnerText, ref connection, ref transaction);

                                                break;
                                            case "amount":

                                                if (node5.InnerText.Length == 0)
                                                    throw new InvalidUserOperationException("Amount to be allocated is required.");

                                                decimal.TryParse(node5.InnerText, out amount);

                                                amountTotal = amountTotal + amount;

                                                break;
                                            case "percentage":

                                                if (node5.InnerText.Length == 0)
                                                    throw new InvalidUserOperationException("Percentage to be allocated is required.");

                                                decimal.TryParse(node5.InnerText, out percentage);

                                                percentageTotal = percentageTotal + percentage;

                                                break;
                                            default:
                                                break;
                                        }

                                        #endregion
                                    }

                                    profitCenter.Amount = amount;
                                    profitCenter.Percentage = percentage;

                                    // An allocation whose center has no full name, such as one
                                    // given without a name element, rejects the entry.
                                    if (profitCenter.FullName.Length == 0)
                                        throw new InvalidUserOperationException("Profit Center Name is required.");

                                    totalProfitCenterCount += 1;

                                    journalEntryLine.ProfitCenters.Add(profitCenter);

                                    #endregion
                                }

                                // An empty profitCenters element adds no allocations and skips
                                // these checks.
                                if (totalProfitCenterCount > 0)
                                {
                                    if (percentageTotal > 100)
                                        throw new InvalidUserOperationException("Cannot allocate more than 100% of the amount.");

                                    // The allocations must add up exactly to the line's
                                    // unconverted amount. For a debit of 200, allocations of 120
                                    // and 80 pass, while 120 and 70 fail.
                                    if (amountTotal != lineDebitAmount + lineCreditAmount)
                                        throw new InvalidUserOperationException("The allocated amount cannot be more than the line total.");


                                    // Counts the allocations across all lines of the entry.
                                    journalEntry.LineCenterCount += journalEntryLine.ProfitCenters.Count;
                                }
                            }
                            catch (Exception)
                            {
                                //ignore when there is no profitCenters element
                                if (profitCenterNodeIndex >= 0)
                                    throw;
                            }

                            // The line is added only after its allocations have been checked.
                            journalEntry.Lines.Add(journalEntryLine);
                            #endregion
                        } //End Lines For Loop

                        // A line with a contra account is mirrored: the missing side takes the
                        // present side's converted amount, and the unconverted amount is added to
                        // the other check total.
                        foreach (var item in journalEntry.Lines)
                        {
                            // A line with both sides zero takes the first branch, copies 0 and
                            // adds nothing to the check total.
                            if (item.GLAccountNumber != null && !string.IsNullOrEmpty(item.GLAccountNumber.GLNumber))
                            {
                                if (item.Credit == 0)
                                {
                                    item.Credit = item.Debit;
                                    CreditTotalCheck += journalEntry.IsForeign ? item.DebitF : item.Credit;
                                }
                                else if (item.Debit == 0)
                                {
                                    item.Debit = item.Credit;
                                    DebitsTotalCheck += journalEntry.IsForeign ? item.CreditF : item.Debit;
                                }
                            }
                        }
                        // The check totals hold unconverted line amounts, including the contra
                        // mirrors.
                        if (totalDebits != DebitsTotalCheck || totalCredits != CreditTotalCheck)
                            throw new InvalidUserOperationException("Journal Entry Amounts does not match the sum of the line amounts.");

                        // Only entries that passed every check reach the valid list.
                        journalEntryList.Add(journalEntry);
                    }
                    catch (Exception ex)
                    {
                        // The entry being built when the exception occurred is the one recorded as
                        // invalid. The entry is created at the start of each pass, so journalEntry
                        // is set here.
                        journalEntry.ErrorMessage = ex.Message;
                        invalidJournalEntryList_.Add(journalEntry);
                    }
                }

                #endregion Populate Array List through transformation of xmlString into Journal Entry Object

                #endregion Transform XML String into Journal Entry Object
            }

            catch (Exception ex)
            {
                // Errors outside the per-entry try, such as malformed XML in LoadXml, go to the
                // caller. In that case the out list is never assigned.
                throw ex;
            }

            // Assigned only on a normal return, after every journalEntry element has been handled.
            invalidJournalEntryList = invalidJournalEntryList_;

            return journalEntryList;
        }

        #endregion

        #endregion
    }
}
