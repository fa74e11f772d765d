/*
 * Turns an XML string of receipt and payment journals into GL.ReceiptAndPaymentJournal objects and
 * sorts them into a list that passed every check and a list that failed. For each journal the
 * header elements are read first. Then its payment lines and receipt lines are read, converted to
 * home currency when the journal currency is foreign, checked against the header totals, and given
 * a tax code found through a chain of SQL lookups on tblTaxCodes. Account, department, currency
 * and exchange rate lookups go through helpers that receive the connection and transaction members
 * by ref, while the tax code queries open and close that same connection themselves. Each payment
 * line reads _taxCodesAP and each receipt line reads _taxCodesAR, so both must be assigned before
 * mapping starts.
 */
using System;
using System.Data;
using System.Linq;
using System.Xml;
using System.Collections.Generic;
using System.Data.SqlClient;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        private clTaxCodes _taxCodes;
        /// <summary>
        /// Tax code setup for payment lines. It is passed by ref into each clTaxLine built for a
        /// payment line, and its TaxNotSetup flag decides whether a line gets a TaxLine at all.
        /// </summary>
        private clTaxCodes _taxCodesAP;
        /// <summary>
        /// Tax code setup for receipt lines, used the same way as _taxCodesAP but only by the
        /// receipt line loop.
        /// </summary>
        private clTaxCodes _taxCodesAR;


        /// <summary>
        /// Each receiptAndPaymentJournal element in the XML becomes one journal. Journals that pass
        /// all checks are returned. A journal that throws gets the exception message as its
        /// ErrorMessage and is placed in invalidJournalEntryList, and the journals after it are
        /// still read. XML that fails to load is rethrown to the caller.
        /// </summary>
        private List<GL.ReceiptAndPaymentJournal> MapReceiptAndPaymentJournals(string xmlString, DocumentTypes documentType, out List<GL.ReceiptAndPaymentJournal> invalidJournalEntryList)
        {
            // Holds journals that reach the end of their try block without an exception; this is
            // the method's return value.
            List<GL.ReceiptAndPaymentJournal> journalList = new List<GL.ReceiptAndPaymentJournal>();
            // Collects the rejected journals, each carrying its ErrorMessage. It is handed to the
            // caller through the out parameter only on a normal return.
            List<GL.ReceiptAndPaymentJournal> invalidJournalList = new List<GL.ReceiptAndPaymentJournal>();
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xmlString);

                // The tag name match is case-sensitive and finds matching elements at any depth,
                // in document order. The child element names below are instead lowercased before
                // they are matched.
                XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("receiptAndPaymentJournal");
                // Declared outside the loop so the per-journal catch block can still reach the
                // journal that failed and record its error.
                GL.ReceiptAndPaymentJournal journal = null;
                foreach (XmlNode node in xmlNodes)
                {
                    try
                    {
                        // These start fresh for each journal. A foreign journal with no
                        // exchangeRate element is converted at the default rate of 1, so base and
                        // foreign amounts come out equal.
                        decimal exchangeRate = 1m;
                        decimal paymentsTotal = 0;
                        decimal receiptsTotal = 0;
                        journal = new GL.ReceiptAndPaymentJournal();
                        journal.DocumentType = documentType;
                        journal.UserName = Common.Username;
                        // This company default applies only when the XML has no updateMethod
                        // element, because that element overwrites it.
                        journal.UpdateMethod = Common.CompanyOptions.DefaultUpdateBankInDetail ? JournalUpdateMethod.DETAIL : JournalUpdateMethod.SUMMARY;

                        // A value of -1 means the element was not seen. If either index is still
                        // -1 when the lines are read, the lookup by that index raises an exception
                        // and the journal goes to the invalid list.
                        int paymentLinesIndex = -1;
                        int receiptLinesIndex = -1;

                        // An index loop is used so the positions of the paymentLines and
                        // receiptLines elements can be stored and revisited after all header
                        // fields are known.
                        for (int i = 0; i < node.ChildNodes.Count; i++)
                        {
                            XmlNode childNode = node.ChildNodes[i];

                            // Element names match without regard to case, and names not listed
                            // here are ignored. When an element repeats, the later one overwrites
                            // the earlier value.
                            switch (childNode.Name.ToLower())
                            {
                                case "docno":
                                    // Lengths are counted in characters of the element's full
                                    // inner text, including any surrounding whitespace.
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Document Number is required.");
                                    if (childNode.InnerText.Length > 50)
                                        throw new Classes.InvalidUserOperationException("The max length for document number is 50.");

                                    journal.DocumentNumber = childNode.InnerText;
                                    break;
                                case "docdate":
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Document Date is required.");

                                    // A date that does not parse leaves documentDate at
                                    // DateTime.MinValue, because TryParse writes that value on
                                    // failure. The round trip through ToShortDateString then drops
                                    // the time part.
                                    DateTime documentDate = Common.DefaultDate;
                                    DateTime.TryParse(childNode.InnerText, out documentDate);
                                    journal.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
                                    break;
                                case "accountnumber":
                                    if (childNode.InnerText.Length > 0)
                                    {
                                        // The account must both exist and be active. An empty
                                        // element is rejected too, so every accepted journal that
                                        // has this element carries a looked-up account.
                                        NorreLio.Integration.GL.Account account = GL.Accounts.GetDetails(childNode.InnerText, ref connection, ref transaction);
                                        if (!account.Exists)
                                            throw new Classes.InvalidUserOperationException("The specified account number does not exist.");
                                        if (account.InActive)
                                            throw new Classes.InvalidUserOperationException("The specified account number is not active.");
                                        journal.Account = account;
                                    }
                                    else
                                        throw new Classes.InvalidUserOperationException("Account Number  is required.");
                                    break;
                                case "comment":
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Comment is required.");
                                    if (childNode.InnerText.Length > 200)
                                        throw new Classes.InvalidUserOperationException("The max length for comment is 200.");

                                    journal.Comment = childNode.InnerText;
                                    break;
                                case "currencycode":
                                    if (childNode.InnerText.Length > 3)
                                        throw new Classes.InvalidUserOperationException("The max length for currency code is 3.");
                                    // The value returned by CheckIfCurrencyExists, not the raw
                                    // text, becomes CurrencyCode, and it is what the foreign check
                                    // further down compares against.
                                    journal.CurrencyCode = Currencies.CheckIfCurrencyExists(childNode.InnerText, ref connection, ref transaction);
                                    break;
                                case "exchangerate":
                                    // An unparsable rate is rejected. Only a blank
                                    // element triggers the lookup, which uses whatever currency
                                    // code and document date were already read.
                                    if (!string.IsNullOrWhiteSpace(childNode.InnerText)) exchangeRate = MapDecimal(childNode.InnerText, "Exchange Rate");
                                    if (string.IsNullOrWhiteSpace(childNode.InnerText))
                                    {
                                        exchangeRate = Common.GetExchangeRate(journal.CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, journal.DocumentDate, ref connection, ref transaction);
                                    }
                                    break;
                                case "paymentstotal":
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Payment Total is required.");

                                    // Text that is present but not numeric parses to 0 rather than
                                    // throwing. It is then compared with the sum of the payment
                                    // line totals, so it normally fails that check unless the
                                    // lines also total 0.
                                    decimal.TryParse(childNode.InnerText, out paymentsTotal);
                                    break;
                                case "receiptstotal":
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Receipt Total is required.");

                                    // Same rule as payments: unparsable text becomes 0 and is
                                    // caught later by the receipt total check.
                                    decimal.TryParse(childNode.InnerText, out receiptsTotal);
                                    break;
                                case "updatemethod":
                                    if (childNode.InnerText.Length == 0)
                                        throw new Classes.InvalidUserOperationException("Update Method is required.");

                                    // The text is trimmed and uppercased before comparison, so "
                                    // update bank in detail " maps to DETAIL.
                                    if (childNode.InnerText.ToUpper().Trim().CompareTo("Update Bank in Detail".ToUpper()) == 0)
                                    {
                                        journal.UpdateMethod = (JournalUpdateMethod)Enum.Parse(typeof(JournalUpdateMethod), "DETAIL");
                                    }
                                    else if (childNode.InnerText.ToUpper().Trim().CompareTo("Update Bank in Summary".ToUpper()) == 0)
                                    {
                                        journal.UpdateMethod = (JournalUpdateMethod)Enum.Parse(typeof(JournalUpdateMethod), "SUMMARY");
                                    }
                                    else
                                    {
                                        // Any other text is parsed as an enum name after
                                        // uppercasing, so "summary" becomes SUMMARY. A name that
                                        // is not a member makes Enum.Parse throw, which rejects
                                        // the journal.
                                        journal.UpdateMethod = (JournalUpdateMethod)Enum.Parse(typeof(JournalUpdateMethod), childNode.InnerText.ToUpper());
                                    }
                                    break;
                                // Only the position is stored here. The lines are read after the
                                // header loop ends, so every header value is known by then
                                // regardless of element order.
                                case "paymentlines":
                                    paymentLinesIndex = i;
                                    break;
                                case "receiptlines":
                                    receiptLinesIndex = i;
                                    break;
                            }
                        }

                        // The comment element already rejects empty text. This check also catches
                        // a journal whose Comment is still empty once the scan is done.
                        if (journal.Comment.Length == 0)
                            throw new Classes.InvalidUserOperationException("The document comment is required when processing a receipt and payment journal.");

                        string homeCurrencyCode = mSystemVariables.PL_HomeCurrencyCode;
                        // This assignment replaces the value read on the line above, so the home
                        // currency comes from _currencyFormat.
                        homeCurrencyCode = _currencyFormat.ReturnHomeCurrencyCode();

                        // The string comparison is exact and case-sensitive, so a currency code
                        // that differs from the home code only by case is treated as foreign.
                        journal.IsForeign = journal.CurrencyCode != homeCurrencyCode;
                        if (!journal.IsForeign)
                        {
                            journal.ExchangeRate = 1m;
                            // Receipts become debits and payments become credits. For a
                            // home-currency journal the foreign-currency fields are zeroed.
                            journal.TotalDebits = receiptsTotal;
                            journal.TotalCredits = paymentsTotal;
                            journal.TotalDebitsF = 0;
                            journal.TotalCreditsF = 0;
                        }
                        else
                        {
                            journal.ExchangeRate = exchangeRate;
                            // A foreign journal stores the entered totals in the F fields and
                            // their converted values in the base fields. For example, receipts 100
                            // at rate 1.5 give TotalDebits 150 and TotalDebitsF 100.
                            journal.TotalDebits = receiptsTotal * exchangeRate;
                            journal.TotalCredits = paymentsTotal * exchangeRate;
                            journal.TotalDebitsF = receiptsTotal;
                            journal.TotalCreditsF = paymentsTotal;
                        }

                        // These sums run across all payment lines. totalPaymentsValue adds up only
                        // the line "total" elements and feeds the check after the loop.
                        // paymentLinesTotalAmount and paymentTaxLineTotal also keep adding through
                        // the receipt lines below.
                        decimal paymentLinesTotalAmount = 0, paymentTaxLineTotal = 0, totalPaymentsValue = 0;
                        // Declared outside the loop and reused by the receipt loop, so it only
                        // ever holds the most recently looked-up line account.
                        NorreLio.Integration.GL.Account paymentLineAccount = null;
                        // Every child node of the paymentLines element is treated as one line, and
                        // each line gets a fresh journalLine and fresh amounts.
                        for (int i = 0; i < node.ChildNodes[paymentLinesIndex].ChildNodes.Count; i++)
                        {
                            XmlNode childNode = node.ChildNodes[paymentLinesIndex].ChildNodes[i];
                            GL.ReceiptAndPaymentJournalLine journalLine = new GL.ReceiptAndPaymentJournalLine();
                            decimal paymentLineAmount = 0;
                            decimal paymentLineTax = 0;
                            decimal paymentLineTotal = 0;
                            object paymentLineTaxCode = null;
                            // Line values left unset by missing elements stay at 0 or null.
                            // Unrecognised element names are skipped.
                            for (int j = 0; j < childNode.ChildNodes.Count; j++)
                            {
                                XmlNode grandChildNode = childNode.ChildNodes[j];
                                switch (grandChildNode.Name.ToLower())
                                {
                                    case "lineno":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Payment Line Number is required.");

                                        // Convert.ToInt32 throws on non-integer text or on values
                                        // beyond the int range, and that exception rejects the
                                        // whole journal.
                                        journalLine.LineNumber = grandChildNode.InnerText.Length > 0 ? Convert.ToInt32(grandChildNode.InnerText) : 0;
                                        break;
                                    case "accountnumber":
                                        if (grandChildNode.InnerText.Length > 0)
                                        {
                                            paymentLineAccount = GL.Accounts.GetDetails(grandChildNode.InnerText, ref connection, ref transaction);
                                            if (!paymentLineAccount.Exists)
                                                throw new Classes.InvalidUserOperationException("The specified account number does not exist.");
                                            if (paymentLineAccount.InActive)
                                                throw new Classes.InvalidUserOperationException("The specified account number is not active.");
                                            journalLine.Account = paymentLineAccount;
                                        }
                                        else
                                            throw new Classes.InvalidUserOperationException(string.Format("Account Number for line {0} is required.", journalLine.LineNumber));
                                        break;
                                    case "department":
                                        if (grandChildNode.InnerText.Length > 50)
                                            throw new Classes.InvalidUserOperationException("The max length for department is 50.");
                                        // The department text, even when empty, is passed to
                                        // GetDepartmentID, and the returned identifier is stored
                                        // instead of the text.
                                        journalLine.Department = Departments.GetDepartmentID(grandChildNode.InnerText, ref connection, ref transaction);
                                        break;
                                    case "reference":
                                        if (grandChildNode.InnerText.Length > 200)
                                            throw new Classes.InvalidUserOperationException("The max length for reference is 200.");
                                        journalLine.Reference = grandChildNode.InnerText;
                                        break;
                                    case "linecomment":
                                        if (grandChildNode.InnerText.Length > 200)
                                            throw new Classes.InvalidUserOperationException("The max length for department is 200.");

                                        // Because the whole header is read before any line,
                                        // journal.Comment is already set here and becomes the
                                        // fallback for an empty line comment.
                                        if (grandChildNode.InnerText.Length == 0)
                                            journalLine.LineComment = journal.Comment;
                                        else
                                            journalLine.LineComment = grandChildNode.InnerText;
                                        break;
                                    case "taxcode":
                                        // Payment line tax codes are limited to two characters
                                        // here, while receipt lines further down accept three.
                                        if (grandChildNode.InnerText.Length > 2)
                                            throw new Classes.InvalidUserOperationException("The max length for line tax code is 2.");
                                        paymentLineTaxCode = grandChildNode.InnerText;
                                        break;
                                    case "amount":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Amount is required.");

                                        // Unparsable text leaves the amount at 0 and adds nothing
                                        // to the running sum, but the line is still kept.
                                        if (decimal.TryParse(grandChildNode.InnerText, out paymentLineAmount))
                                            paymentLinesTotalAmount += paymentLineAmount;
                                        break;
                                    case "tax":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Tax Amount is required.");

                                        if (decimal.TryParse(grandChildNode.InnerText, out paymentLineTax))
                                            paymentTaxLineTotal += paymentLineTax;
                                        break;
                                    case "total":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Total Amount is required.");

                                        // Only this per-line total counts toward the match with
                                        // paymentsTotal. Amount and tax values take no part in
                                        // that check.
                                        if (decimal.TryParse(grandChildNode.InnerText, out paymentLineTotal))
                                            totalPaymentsValue += paymentLineTotal;
                                        break;
                                }
                            }

                            // The tax rate is derived from the line itself rather than taken from
                            // the XML, and it drives every tax code lookup below.
                            decimal TaxRate = 0;

                            if (paymentLineAmount > 0)
                            {
                                // Worked example: amount 200 and tax 30 give 30 / 200 * 100 =
                                // 15.00. Any line whose amount is 0 or negative keeps a rate of 0
                                // at this step.
                                TaxRate = System.Math.Abs(System.Math.Round((paymentLineTax / paymentLineAmount) * 100, 2));
                            }
                            // Math.Round on a decimal rounds to the nearest whole number with ties
                            // going to even, so 12.5 becomes 12 and 13.5 becomes 14. Only tax
                            // codes whose decRate equals a whole number can match these queries.
                            TaxRate = System.Math.Round(TaxRate);


                            // A supplied code is only confirmed, never trusted. The query returns
                            // the same code when it is allowed for journal type 0 or Purchases and
                            // has a rate row equal to the computed rate. Otherwise it returns null
                            // and the code is dropped for the fallbacks. An empty taxCode element
                            // still counts as supplied.
                            if (paymentLineTaxCode != null)
                            {
                                // Values go in as parameters, and AddWithValue infers each SQL
                                // type from the .NET value passed.
                                SqlCommand TaxCodeCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where decRate = @decRate) and strTaxCode = @strTaxCode", connection);
                                TaxCodeCommand.Parameters.AddWithValue("@intAllowedJournals", Convert.ToInt32(mEntEnums.PL_AllowedTaxcode.Purchases));
                                TaxCodeCommand.Parameters.AddWithValue("@strTaxCode", paymentLineTaxCode);
                                TaxCodeCommand.Parameters.AddWithValue("@decRate", TaxRate);
                                // Each tax query opens the connection only if it is closed and
                                // closes it afterwards, so the connection is left closed after
                                // every lookup, whatever its state was before.
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                // ExecuteScalar returns the first column of the first row, or null
                                // when no row matches.
                                paymentLineTaxCode = TaxCodeCommand.ExecuteScalar();
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }

                            }
                            // First fallback: any allowed tax code with a non-included rate row at
                            // the computed rate. The query has no ORDER BY, so when several codes
                            // qualify, which one comes back is not defined.
                            if (paymentLineTaxCode == null)
                            {
                                SqlCommand TaxCodeCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where bitIncluded = @bitIncluded and decRate = @decRate)", connection);
                                TaxCodeCommand.Parameters.AddWithValue("@intAllowedJournals", Convert.ToInt32(mEntEnums.PL_AllowedTaxcode.Purchases));
                                TaxCodeCommand.Parameters.AddWithValue("@bitIncluded", false);
                                TaxCodeCommand.Parameters.AddWithValue("@decRate", TaxRate);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                paymentLineTaxCode = TaxCodeCommand.ExecuteScalar();
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }
                            }
                            // Second fallback: this one is limited to included-rate codes flagged
                            // as the payments default. The rate is recomputed with a != 0 test, so
                            // a negative amount now gets a rate; amount -200 and tax -30 give 15.
                            if (paymentLineTaxCode == null)
                            {
                                TaxRate = 0;
                                if (paymentLineAmount != 0)
                                {
                                    TaxRate = System.Math.Abs(System.Math.Round((paymentLineTax / paymentLineAmount) * 100, 2));
                                }
                                TaxRate = System.Math.Round(TaxRate);


                                SqlCommand TaxCodeCommand1 = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where bitIncluded = @bitIncluded and decRate = @decRate)  and bitDefCBPayments=1", connection);
                                TaxCodeCommand1.Parameters.AddWithValue("@intAllowedJournals", Convert.ToInt32(mEntEnums.PL_AllowedTaxcode.Purchases));
                                TaxCodeCommand1.Parameters.AddWithValue("@bitIncluded", true);
                                TaxCodeCommand1.Parameters.AddWithValue("@decRate", TaxRate);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                paymentLineTaxCode = TaxCodeCommand1.ExecuteScalar();
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }              
                            }
                            // If all three lookups return null, TaxCode is left as it was and is
                            // not overwritten.
                            if (paymentLineTaxCode != null)
                            {
                                journalLine.TaxCode = Convert.ToString(paymentLineTaxCode);
                            }

                            // TaxNotSetup is tested first. A TaxLine is attached only when tax is
                            // set up and the line ended with a non-empty code.
                            if (!_taxCodesAP.TaxNotSetup
                                && journalLine.TaxCode.Length > 0)
                            {
                                clTaxExemptions ClassAllowTaxEX = new clTaxExemptions();
                                // The same clTaxExemptions instance is passed for both exemption
                                // parameters. The clTaxLine receives the code and the line amount
                                // before conversion to home currency.
                                clTaxLine ClassTax = new clTaxLine(ref _taxCodesAP, ref ClassAllowTaxEX, ref ClassAllowTaxEX);
                                ClassTax.InputTaxCode = journalLine.TaxCode;
                                ClassTax.InputLineAmount = paymentLineAmount;
                                journalLine.TaxLine = ClassTax;
                            }

                            // Line conversion follows the header rule: home-currency lines keep
                            // their amounts in the base fields and zero the F fields.
                            if (!journal.IsForeign)
                            {
                                journalLine.Amount = paymentLineAmount;
                                journalLine.Tax = paymentLineTax;
                                journalLine.Total = paymentLineTotal;
                                journalLine.AmountF = 0;
                                journalLine.TaxF = 0;
                                journalLine.TotalF = 0;
                            }
                            else
                            {
                                // Worked example: amount 80 at rate 1.25 stores Amount 100 and
                                // AmountF 80. Tax and total are scaled the same way with the
                                // header exchange rate.
                                journalLine.Amount = paymentLineAmount * exchangeRate;
                                journalLine.Tax = paymentLineTax * exchangeRate;
                                journalLine.Total = paymentLineTotal * exchangeRate;
                                journalLine.AmountF = paymentLineAmount;
                                journalLine.TaxF = paymentLineTax;
                                journalLine.TotalF = paymentLineTotal;
                            }

                            journal.PaymentLines.Add(journalLine);
                        }

                        // The comparison is exact decimal equality on the entered values before
                        // conversion. Header 115 with line totals of 100 and 15 passes, while
                        // 115.00 against 114.99 rejects the journal.
                        if (paymentsTotal != totalPaymentsValue)
                            throw new Classes.InvalidUserOperationException("Payment Totals does not match the sum of the payment line totals.");

                        // This sum adds up only the receipt line "total" elements, for the check
                        // after the receipt loop.
                        decimal totalReceiptsValue = 0;
                        // Receipt lines follow the payment line pattern with these differences:
                        // they use a tax code length limit of 3, a literal 1 for allowed journals,
                        // a guarded code check, the receipts default flag and _taxCodesAR.
                        for (int i = 0; i < node.ChildNodes[receiptLinesIndex].ChildNodes.Count; i++)
                        {
                            XmlNode childNode = node.ChildNodes[receiptLinesIndex].ChildNodes[i];
                            GL.ReceiptAndPaymentJournalLine journalLine = new GL.ReceiptAndPaymentJournalLine();
                            object receiptLineTaxCode = null;
                            decimal receiptLineAmount = 0;
                            decimal receiptLineTax = 0;
                            decimal receiptLineTotal = 0;
                            for (int j = 0; j < childNode.ChildNodes.Count; j++)
                            {
                                XmlNode grandChildNode = childNode.ChildNodes[j];
                                switch (grandChildNode.Name.ToLower())
                                {
                                    case "lineno":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Line Number is required.");

                                        journalLine.LineNumber = grandChildNode.InnerText.Length > 0 ? Convert.ToInt32(grandChildNode.InnerText) : 0;
                                        break;
                                    case "accountnumber":
                                        if (grandChildNode.InnerText.Length > 0)
                                        {
                                            // This is the account variable declared for payment
                                            // lines. Here it holds the latest receipt line
                                            // account.
                                            paymentLineAccount = GL.Accounts.GetDetails(grandChildNode.InnerText, ref connection, ref transaction);
                                            if (!paymentLineAccount.Exists)
                                                throw new Classes.InvalidUserOperationException("The specified account number does not exist.");
                                            if (paymentLineAccount.InActive)
                                                throw new Classes.InvalidUserOperationException("The specified account number is not active.");
                                            journalLine.Account = paymentLineAccount;
                                        }
                                        else
                                            throw new Classes.InvalidUserOperationException(string.Format("Account Number for line {0} is required.", journalLine.LineNumber));
                                        break;
                                    case "department":
                                        if (grandChildNode.InnerText.Length > 50)
                                            throw new Classes.InvalidUserOperationException("The max length for department is 50.");
                                        journalLine.Department = Departments.GetDepartmentID(grandChildNode.InnerText, ref connection, ref transaction);
                                        break;
                                    case "reference":
                                        if (grandChildNode.InnerText.Length > 200)
                                            throw new Classes.InvalidUserOperationException("The max length for reference is 200.");
                                        journalLine.Reference = grandChildNode.InnerText;
                                        break;
                                    case "linecomment":
                                        if (grandChildNode.InnerText.Length > 200)
                                            throw new Classes.InvalidUserOperationException("The max length for department is 200.");

                                        if (grandChildNode.InnerText.Length == 0)
                                            journalLine.LineComment = journal.Comment;
                                        else
                                            journalLine.LineComment = grandChildNode.InnerText;
                                        break;
                                    case "taxcode":
                                        if (grandChildNode.InnerText.Length > 3)
                                            throw new Classes.InvalidUserOperationException("The max length for line tax code is 3.");
                                        receiptLineTaxCode = grandChildNode.InnerText;
                                        break;
                                    case "amount":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Amount is required.");

                                        if (decimal.TryParse(grandChildNode.InnerText, out receiptLineAmount))
                                            paymentLinesTotalAmount += receiptLineAmount;
                                        break;
                                    case "tax":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Tax Amount is required.");

                                        if (decimal.TryParse(grandChildNode.InnerText, out receiptLineTax))
                                            paymentTaxLineTotal += receiptLineTax;
                                        break;
                                    case "total":
                                        if (grandChildNode.InnerText.Length == 0)
                                            throw new Classes.InvalidUserOperationException("Total Amount is required.");

                                        // Only receipt line totals feed totalReceiptsValue.
                                        // Receipt amounts and tax are added to the payment sums
                                        // declared earlier.
                                        if (decimal.TryParse(grandChildNode.InnerText, out receiptLineTotal))
                                            totalReceiptsValue += receiptLineTotal;
                                        break;
                                }
                            }

                            decimal TaxRate = 0;

                            // The rate is worked out exactly as for payment lines: amount 100 and
                            // tax 14 give 14, and an amount of 0 or less gives 0.
                            if (receiptLineAmount > 0)
                            {
                                TaxRate = System.Math.Abs(System.Math.Round((receiptLineTax / receiptLineAmount) * 100, 2));
                            }
                            TaxRate = System.Math.Round(TaxRate);

                            if (receiptLineTaxCode != null)
                            {
                                SqlCommand TaxCodeCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where decRate = @decRate) and strTaxCode = @strTaxCode", connection);
                                // The allowed-journal filter here is the literal 1, while payment
                                // lines pass the PL_AllowedTaxcode.Purchases value.
                                TaxCodeCommand.Parameters.AddWithValue("@intAllowedJournals", 1);
                                TaxCodeCommand.Parameters.AddWithValue("@strTaxCode", receiptLineTaxCode);
                                TaxCodeCommand.Parameters.AddWithValue("@decRate", TaxRate);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                // Any exception from this query is swallowed and treated as no
                                // match, so the line falls through to the next lookup. The
                                // matching payment query has no such guard, and a failure there
                                // rejects the journal.
                                try
                                {
                                    receiptLineTaxCode = TaxCodeCommand.ExecuteScalar();
                                }
                                catch (Exception x)
                                {
                                    receiptLineTaxCode = null;
                                }
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }
                            }
                            // First fallback for receipts: any allowed code with a non-included
                            // rate row at the computed rate, with no defined order when several
                            // match.
                            if (receiptLineTaxCode == null)
                            {
                                SqlCommand TaxCodeCommand = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where bitIncluded = @bitIncluded and decRate = @decRate)", connection);
                                TaxCodeCommand.Parameters.AddWithValue("@intAllowedJournals", 1);
                                TaxCodeCommand.Parameters.AddWithValue("@bitIncluded", false);
                                TaxCodeCommand.Parameters.AddWithValue("@decRate", TaxRate);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                receiptLineTaxCode = TaxCodeCommand.ExecuteScalar();
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }
                            }


                            // Second fallback: this one is limited to included-rate codes flagged
                            // as the receipts default.
                            if (receiptLineTaxCode == null)
                            {

                                TaxRate = 0;
                                // The recomputed rate uses the same > 0 test as before, so a
                                // negative receipt amount still searches at rate 0, unlike the
                                // payment fallback.
                                if (receiptLineAmount > 0)
                                {
                                    TaxRate = System.Math.Abs(System.Math.Round((receiptLineTax / receiptLineAmount) * 100, 2));
                                }
                                TaxRate = System.Math.Round(TaxRate);


                                SqlCommand TaxCodeCommand1 = new SqlCommand(@"select strTaxCode from tblTaxCodes where intAllowedJournals in (0, @intAllowedJournals) and strTaxCode in (select strTaxCode from tblTaxCodeExt where bitIncluded = @bitIncluded and decRate = @decRate) and bitDefCBReceipts=1", connection);
                                TaxCodeCommand1.Parameters.AddWithValue("@intAllowedJournals", 1);
                                TaxCodeCommand1.Parameters.AddWithValue("@bitIncluded", true);
                                TaxCodeCommand1.Parameters.AddWithValue("@decRate", TaxRate);
                                if (connection.State == ConnectionState.Closed)
                                {
                                    connection.Open();
                                }
                                receiptLineTaxCode = TaxCodeCommand1.ExecuteScalar();
                                if (connection.State == ConnectionState.Open)
                                {
                                    connection.Close();
                                }              
                            }
                            // When nothing matched, TaxCode keeps whatever value it already had.
                            if (receiptLineTaxCode != null)
                            {
                                journalLine.TaxCode = Convert.ToString(receiptLineTaxCode);
                            }



                            // The receipt TaxLine is built from the receivables tax setup and the
                            // unconverted receipt amount.
                            if (!_taxCodesAR.TaxNotSetup
                                && journalLine.TaxCode.Length > 0)
                            {
                                clTaxExemptions ClassAllowTaxEX = new clTaxExemptions();
                                clTaxLine ClassTax = new clTaxLine(ref _taxCodesAR, ref ClassAllowTaxEX, ref ClassAllowTaxEX);
                                ClassTax.InputTaxCode = journalLine.TaxCode;
                                ClassTax.InputLineAmount = receiptLineAmount;
                                journalLine.TaxLine = ClassTax;

                            }

                            // Receipt lines are converted with the same header exchange rate and
                            // the same home and foreign split as payment lines.
                            if (!journal.IsForeign)
                            {
                                journalLine.Amount = receiptLineAmount;
                                journalLine.Tax = receiptLineTax;
                                journalLine.Total = receiptLineTotal;
                                journalLine.AmountF = 0;
                                journalLine.TaxF = 0;
                                journalLine.TotalF = 0;
                            }
                            else
                            {
                                journalLine.Amount = receiptLineAmount * exchangeRate;
                                journalLine.Tax = receiptLineTax * exchangeRate;
                                journalLine.Total = receiptLineTotal * exchangeRate;
                                journalLine.AmountF = receiptLineAmount;
                                journalLine.TaxF = receiptLineTax;
                                journalLine.TotalF = receiptLineTotal;
                            }

                            journal.ReceiptLines.Add(journalLine);
                        }

                        // The same exact match on entered values applies here as for payments,
                        // this time against the receipts total.
                        if (receiptsTotal != totalReceiptsValue)
                            throw new Classes.InvalidUserOperationException("Receipt Totals does not match the sum of the receipt line totals.");

                        // Both default code queries share one open connection, which is closed
                        // once both have run.
                        if (connection.State == ConnectionState.Closed)
                        {
                            connection.Open();
                        }

                        SqlCommand TaxCodeCommandpayment = new SqlCommand(@"SELECT strTaxCode FROM tblTaxCodes WHERE bitDefCBPayments = 1", connection);
                        SqlCommand TaxCodeCommandreceipt = new SqlCommand(@"SELECT strTaxCode FROM tblTaxCodes WHERE bitDefCBReceipts = 1", connection);
                        // Each query returns the first flagged code it finds, or null when no tax
                        // code carries that default flag.
                        object TaxPaymentcode = TaxCodeCommandpayment.ExecuteScalar();
                        object Taxreceiptcode = TaxCodeCommandreceipt.ExecuteScalar();
                        if (connection.State == ConnectionState.Open)
                        {
                            connection.Close();
                        }

                        // These defaults are checked only after all lines are mapped. A journal
                        // with no payment lines does not need a payment default, and one with no
                        // receipt lines does not need a receipt default.
                        if (journal.PaymentLines.Count > 0 && TaxPaymentcode == null)
                        {
                            throw new Classes.InvalidUserOperationException("Default tax code for Payment journals was not found.Please set default under taxes setup before you continue.");
                        }
                        if (journal.ReceiptLines.Count > 0 && Taxreceiptcode == null)
                        {
                            throw new Classes.InvalidUserOperationException("Default tax code for Receipt journals was not found.Please set default under taxes setup before you continue.");
                        }

                        // This point is reached only when every header, line and total check above
                        // has passed.
                        journalList.Add(journal);
                    }
                    catch (Exception error)
                    {
                        // The journal keeps every field and line set before the failure, along
                        // with the message. Mapping then continues with the next journal element.
                        journal.ErrorMessage = error.Message;
                        invalidJournalList.Add(journal);
                    }
                }


            }
            catch (Exception error)
            {
                throw error;
            }

            // The out parameter is assigned only on this normal path. When the XML fails to load,
            // the method exits by the rethrow and the caller gets neither list.
            invalidJournalEntryList = invalidJournalList;
            return journalList;
        }
    }
}
