/*
 * Turns an XML batch of vendor payments into AP.Payment objects and sorts each one into a valid or
 * an invalid list. Each payment element is read header first: its child tags are matched by
 * lowercased name and looked up against vendors, tender types, GL accounts, departments and
 * currencies through the shared connection and transaction, while the lines element is only
 * remembered by position. Header amounts are then converted with the exchange rate, the lines are
 * read and capped at what is owing, and the amounts may be rebuilt from the lines. A failure in
 * one payment marks only that payment invalid, with its error message, and the rest continue.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Services;
using System.Data.SqlClient;
using System.Xml;
using System.Xml.Serialization;
using NorreLio.Classes;
using System.Data;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region Map Xml To Object

        /// <summary>
        /// Maps the Xml string to AP.Payment object
        /// </summary>
        /// <param name="xmlString">Xml string to be mapped to object</param>
        /// <returns>List of object of type AP.Payment</returns>
        private List<Integration.AP.Payment> MapPayments(string xmlString, out List<Integration.AP.Payment> invalidPaymentList)
        {
            // Payments that pass every check; this is the return value.
            List<Integration.AP.Payment> validPaymentList = new List<Integration.AP.Payment>();
            // Payments whose processing threw, each carrying its ErrorMessage; handed out through
            // invalidPaymentList only after the whole batch is read.
            List<Integration.AP.Payment> invalidPayments = new List<Integration.AP.Payment>();

            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, LoadXml does not fetch external resources such as DTDs or
                // entities referenced by the input.
                doc.XmlResolver = null;
                doc.LoadXml(xmlString);

                // Matches payment elements at any depth by exact, case-sensitive name, whereas the
                // child tags below are matched case-insensitively through ToLower.
                XmlNodeList paymentsNode = doc.GetElementsByTagName("payment");

                AP.Payment payment = null;

                foreach (XmlNode xnPayment in paymentsNode)
                {
                    // The catch sits inside this loop. A payment that throws is recorded as
                    // invalid, and the payments after it are still processed.
                    try
                    {
                        // Defaults used when a tag is absent: a rate of 1 and amounts of 0. They
                        // are declared inside the loop, so values never carry over from the
                        // previous payment.
                        decimal exchangeRate = 1;
                        decimal prepayment = 0;
                        decimal paymentAmount = 0;
                        decimal total = 0;

                        payment = new AP.Payment();

                        // The payment is stamped with the current user's name before any tag is
                        // read.
                        payment.UserName = Common.Username;

                        // Stays -1 if the payment has no lines element. The lines are read only
                        // after the header loop, so vendor, currency and rate are already known
                        // when each line is priced.
                        int linesIndex = -1;

                        for (int i = 0; i < xnPayment.ChildNodes.Count; i++)
                        {
                            XmlNode tag = xnPayment.ChildNodes[i];

                            // Unknown tags fall through the switch and are ignored; a repeated tag
                            // overwrites the value set by the earlier one.
                            switch (tag.Name.ToLower())
                            {
                                case "vendnumber":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Vendor Number is required."); }
                                    if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for vendor number is 50."); }
                                    // The vendor found here is read later by currencycode and by
                                    // the checks after this loop, so vendnumber has to appear
                                    // before currencycode.
                                    payment.Vendor = Integration.AP.Vendors.GetDetails(tag.InnerText, ref connection, ref transaction);
                                    break;
                                case "docno":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Document Number is required."); }
                                    if (tag.InnerText.Length > 100) { throw new InvalidUserOperationException("The max length for document number is 100."); }
                                    payment.DocumentNumber = tag.InnerText;

                                    long numberUsed = 0;
                                    payment.DocumentNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.PY, out numberUsed);

                                    break;
                                case "docdate":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Document Date is required."); }
                                    DateTime documentDate = Common.DefaultDate;

                                    // An unparsable date is rejected.
                                    if (DateTime.TryParse(tag.InnerText, out documentDate))
                                        payment.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
                                    else
                                        throw new InvalidUserOperationException("Document Date is not a valid date.");
                                    break;
                                case "tendertype":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("The Tender Type is required."); }
                                    if (tag.InnerText.Length > 20) { throw new InvalidUserOperationException("The max length for tender type is 20."); }
                                    // The tender type must come before intaccount and
                                    // exchangerate, because both write into payment.TenderType.
                                    payment.TenderType = Integration.TenderTypes.GetDetails(tag.InnerText, ref connection, ref transaction);
                                    if (payment.TenderType.InActive) { throw new InvalidUserOperationException("The specified tender type is not active."); }
                                    break;
                                case "intaccount":
                                    // An empty account leaves the tender type's own account in
                                    // place. An account that is not found (Exists false) is
                                    // ignored, but an inactive one rejects the payment.
                                    if (tag.InnerText.Length > 0)
                                    {
                                        Integration.GL.Account glAccount = Integration.GL.Accounts.GetDetails(tag.InnerText, ref connection, ref transaction);

                                        if (glAccount.InActive) { throw new InvalidUserOperationException("The specified account number is not active."); }

                                        if (glAccount.Exists)
                                        {
                                            payment.TenderType.AccountNumber = glAccount.GLNumber;
                                            // The account counts as foreign when its currency
                                            // differs from the home currency in the system
                                            // variables; exchangerate copies the rate into
                                            // BankExchangeRate only for such accounts.
                                            payment.TenderType.IsForeignAccount = glAccount.CurrencyCode != mSystemVariables.PL_HomeCurrencyCode;
                                            payment.TenderType.AccountCurrencyCode = glAccount.CurrencyCode;
                                        }
                                    }
                                    break;
                                
                                case "department":
                                    if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for department is 50."); }
                                    // An empty department is allowed; only the length is checked.
                                    payment.Department = Integration.Departments.GetDepartmentID(tag.InnerText, ref connection, ref transaction);
                                    break;
                                case "comment":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Comment is required."); }
                                    if (tag.InnerText.Length > 200) { throw new InvalidUserOperationException("The max length for comment is 200."); }
                                    payment.Comment = tag.InnerText;
                                    break;
                                case "currencycode":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Currency Code is required."); }
                                    if (tag.InnerText.Length > 3) { throw new InvalidUserOperationException("The max length for currency code is 3."); }
                                    // Stores the result of checking the vendor's currency code,
                                    // which needs payment.Vendor from an earlier vendnumber tag.
                                    payment.CurrencyCode = Integration.Currencies.CheckIfCurrencyExists(payment.Vendor.CurrencyCode, ref connection, ref transaction);
                                    break;
                                case "exchangerate":
                                    // An unparsable rate is rejected. A blank or
                                    // whitespace value instead looks up the rate for the currency
                                    // and document date, so both of those must already be set.
                                    if (!string.IsNullOrWhiteSpace(tag.InnerText)) exchangeRate = MapDecimal(tag.InnerText, "Exchange Rate");
                                    if(string.IsNullOrWhiteSpace(tag.InnerText))
                                    {
                                        exchangeRate = Common.GetExchangeRate(payment.CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, payment.DocumentDate, ref connection, ref transaction);
                                    }
                                    payment.ExchangeRate = exchangeRate;
                                    if(payment.TenderType.IsForeignAccount)
                                    {
                                        payment.TenderType.BankExchangeRate = exchangeRate;
                                    }
                                    break;
                                case "paymentamount":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Payment Amount is required."); }
                                    // A value that does not parse leaves paymentAmount at 0, since
                                    // TryParse writes 0 on failure. The same holds for prepayment
                                    // and total below.
                                    decimal.TryParse(tag.InnerText, out paymentAmount);
                                    break;
                                case "prepayment":
                                    decimal.TryParse(tag.InnerText, out prepayment);
                                    break;
                                case "total":
                                    if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Document Total is required."); }
                                    decimal.TryParse(tag.InnerText, out total);
                                    break;
                                case "lines":
                                    // Only the position is kept here; the lines are parsed after
                                    // every header tag has been read.
                                    linesIndex = i;
                                    break;
                            }
                        }

                        string homeCurrency = _currencyFormat.ReturnHomeCurrencyCode();

                        // A vendor that was not found takes the payment's currency and uses its
                        // number as its name, so the next check leaves the currency as given.
                        if (!payment.Vendor.Exists)
                        {
                            payment.Vendor.CurrencyCode = payment.CurrencyCode;
                            payment.Vendor.Name = payment.Vendor.Number;
                        }

                        // Otherwise the vendor's currency wins, and a payment in any other
                        // currency is switched to the vendor's.
                        if (payment.CurrencyCode != payment.Vendor.CurrencyCode)
                        {
                            payment.CurrencyCode = payment.Vendor.CurrencyCode;
                        }

                        // Compares with the home currency code from _currencyFormat; the flag
                        // decides below whether amounts are converted.
                        payment.IsForeign = payment.CurrencyCode != homeCurrency;

                        if(payment.IsForeign)
                        {
                            payment.ExchangeRate = exchangeRate;
                            // Home amounts are the document amounts times the rate, rounded to
                            // cents, and the F fields keep the document-currency amounts. Example:
                            // amount 100.00 at rate 1.35 gives Amount 135.00 and AmountF 100.00.
                            payment.Amount = Math.Round((paymentAmount * exchangeRate), 2);
                            payment.Prepayment = Math.Round((prepayment * exchangeRate), 2);
                            payment.Total = Math.Round((total * exchangeRate), 2);
                            payment.AmountF = Math.Round(paymentAmount, 2);
                            payment.PrepaymentF = Math.Round(prepayment, 2);
                            payment.TotalF = Math.Round(total, 2);
                        }
                        else
                        {
                            // For a home-currency payment the rate is forced to 1 and the F fields
                            // are zeroed.
                            payment.ExchangeRate = 1;
                            payment.Amount = Math.Round(paymentAmount, 2);
                            payment.Prepayment = prepayment;
                            payment.Total = total;
                            payment.AmountF = 0;
                            payment.PrepaymentF = 0;
                            payment.TotalF = 0;
                        }

                        // Uses the unconverted document-currency figures. Example: amount 100 and
                        // prepayment 20 need a total of exactly 120; a total of 120.01 rejects the
                        // payment.
                        if ((total) != (Math.Round(paymentAmount, 2) + Math.Round(prepayment, 2)))
                        {
                            throw new InvalidUserOperationException("Document Total does not match the sum of payment amounts and the deposit amount");
                        }

                        // Running sums across all lines. lineAmountExcess collects how far line
                        // amounts went over the amount still owing.
                        decimal sumOfAmountLines = 0;
                        decimal sumOfDiscountLines = 0;
                        decimal lineAmountExcess = 0;

                        // Each child of the lines element is one invoice line, and its own child
                        // tags are matched the same way as the header tags.
                        for (int i = 0; i < xnPayment.ChildNodes[linesIndex].ChildNodes.Count; i++)
                        {
                            XmlNode xnLine = xnPayment.ChildNodes[linesIndex].ChildNodes[i];
                            AP.PaymentLine line = new Integration.AP.PaymentLine();
                            decimal amountForLine = 0;
                            decimal discountForLine = 0;

                            for (int j = 0; j < xnLine.ChildNodes.Count; j++)
                            {
                                XmlNode tag = xnLine.ChildNodes[j];

                                switch (tag.Name.ToLower())
                                {
                                    case "invoicedocno":
                                        if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Invoice Document Number is required."); }
                                        if (tag.InnerText.Length > 50) { throw new InvalidUserOperationException("The max length for invoice document number is 50."); }
                                        line.DocumentNumber = tag.InnerText;

                                        // Looks up the invoice for this vendor and fills the
                                        // line's other fields, including the owing amounts the
                                        // amount tag reads, so invoicedocno has to come before
                                        // amount.
                                        Integration.AP.Transactions.GetDetails(payment.Vendor, ref line, ref connection, ref transaction);

                                        break;
                                    case "amount":
                                        if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Invoice Document Payment Amount is required."); }
                                        // A line whose home owing amount is 0 is rejected as fully
                                        // paid.
                                        if (line.AmountOwingAtTime == 0) { throw new InvalidUserOperationException("Invoice Document Has been paid in full."); }
                                        decimal.TryParse(tag.InnerText, out amountForLine);
                                        // Owing is taken in the payment's own currency: the home
                                        // amount for home payments and the foreign amount for
                                        // foreign ones.
                                        decimal amountOwing = (!payment.IsForeign) ? line.AmountOwingAtTime : line.AmountOwingAtTimeF;
                                        // The cap subtracts only a discount read from an earlier
                                        // discounttaken tag in the same line. Example: owing 100,
                                        // discount 2 first, amount 105: the line is cut to 98 and
                                        // 7 goes into lineAmountExcess. With discounttaken after
                                        // amount, the cap would be 100.
                                        if (amountForLine > (amountOwing - discountForLine))
                                        {
                                            lineAmountExcess += amountForLine - (amountOwing - discountForLine);

                                            amountForLine = (amountOwing - discountForLine);
                                        }  
                                        // The capped amount, not the one given, goes into the sum.
                                        sumOfAmountLines += amountForLine;
                                        break;
                                    case "discounttaken":
                                        if (tag.InnerText.Length == 0) { throw new InvalidUserOperationException("Invoice Document Discount Amount is required."); }
                                        decimal.TryParse(tag.InnerText, out discountForLine);
                                        sumOfDiscountLines += discountForLine;
                                        break;
                                }
                            }

                            if (!payment.IsForeign)
                            {
                                line.DiscountTaken = Math.Round(discountForLine, 2);
                                line.DiscountTakenF = 0;
                                line.Amount = Math.Round(amountForLine, 2);
                                line.AmountF = 0;
                                // The payment's discount total is reset from the running sum on
                                // every line, so after the last line it covers all lines.
                                payment.Discounts = Math.Round(sumOfDiscountLines, 2);
                                payment.DiscountsF = 0;
                            }
                            else
                            {
                                // Same conversion as the header: document currency times the rate
                                // into the home fields, rounded to cents, with the unconverted
                                // value in the F fields.
                                line.DiscountTaken = Math.Round((discountForLine * exchangeRate), 2);
                                line.DiscountTakenF = Math.Round(discountForLine, 2);
                                line.Amount = Math.Round((amountForLine * exchangeRate), 2);
                                line.AmountF = Math.Round(amountForLine, 2);
                                payment.Discounts = Math.Round((sumOfDiscountLines * exchangeRate), 2);
                                payment.DiscountsF = Math.Round(sumOfDiscountLines, 2);
                            }

                            payment.Lines.Add(line);
                        }

                        // The prepayment is compared in document currency: the home value for home
                        // payments and the F value for foreign ones.
                        decimal roundedPrepayment = 0;

                        if(!payment.IsForeign)
                        {
                            roundedPrepayment = Math.Round(payment.Prepayment, 2);
                        }
                        else
                        {
                            roundedPrepayment = Math.Round(payment.PrepaymentF, 2);
                        }

                        // Unless the capped excess equals the prepayment exactly, the header
                        // amounts are rebuilt from the lines. The payment amount becomes the
                        // capped line sum, the prepayment is kept, and the total is their sum.
                        // Example: header amount 105, prepayment 0, and one line capped from 105
                        // to 98 give an excess of 7, so Amount becomes 98 and Total 98.
                        if(lineAmountExcess != roundedPrepayment)
                        {
                            paymentAmount = Math.Round(sumOfAmountLines, 2);
                            prepayment = Math.Round(roundedPrepayment, 2);
                            total = Math.Round(paymentAmount + prepayment, 2);

                            if (!payment.IsForeign)
                            {
                                payment.ExchangeRate = 1;
                                payment.Amount = paymentAmount;
                                payment.Prepayment = prepayment;
                                payment.Total = total;
                                payment.AmountF = 0;
                                payment.PrepaymentF = 0;
                                payment.TotalF = 0;
                            }
                            else
                            {
                                // The foreign rebuild repeats the header conversion with the same
                                // rate.
                                payment.ExchangeRate = exchangeRate;
                                payment.Amount = Math.Round((paymentAmount * exchangeRate), 2);
                                payment.Prepayment = Math.Round((prepayment * exchangeRate), 2);
                                payment.Total = Math.Round((total * exchangeRate), 2);
                                payment.AmountF = paymentAmount;
                                payment.PrepaymentF = prepayment;
                                payment.TotalF = total;
                            }
                        }

                        // Skipped when the lines sum to 0 or there are no lines. After a rebuild
                        // the amounts already match, so this only rejects payments whose excess
                        // equaled the prepayment but whose header amount differs from the line
                        // sum.
                        if (Math.Round(sumOfAmountLines, 2) != 0 && Math.Round(paymentAmount, 2) != Math.Round(sumOfAmountLines, 2))
                        {
                            throw new InvalidUserOperationException("Document Amounts does not match the sum of the payment amounts");
                        }

                        // The query runs once per payment on the shared connection, which is
                        // opened if closed and closed again afterwards.
                        if (connection.State == System.Data.ConnectionState.Closed)
                            connection.Open();

                        string sql = "SELECT strTaxCode FROM tblTaxCodes WHERE bitDefVendors = 1";
                        SqlCommand command = new SqlCommand(sql, connection);
                        // ExecuteScalar returns the first column of the first row, or null when no
                        // tax code is flagged as the vendor default.
                        object defaultTaxCode = command.ExecuteScalar();

                        if (connection.State == System.Data.ConnectionState.Open)
                            connection.Close();

                        // Payments without lines do not need the default tax code.
                        if (payment.Lines.Count > 0 && defaultTaxCode == null)
                        {
                            throw new InvalidUserOperationException("Default tax code for Vendors was not found.Please set default under taxes setup before you continue.");
                        }

                        // For foreign payments, a line paid in full in foreign terms gets its home
                        // amount set to the home amount owing, so rounding at the rate leaves no
                        // remainder on the invoice. Example: 100.00 owing in foreign currency and
                        // 134.99 in home currency at rate 1.35 gives 135.00, which is changed to
                        // 134.99.
                        if(payment.IsForeign)
                        {
                            foreach (var line in payment.Lines)
                            {
                                decimal tempAmountF = line.AmountOwingAtTimeF;
                                decimal tempAmount = line.AmountOwingAtTime;
                                decimal tempLineAmount = line.Amount;
                                tempLineAmount = Math.Round(tempLineAmount, 2);
                                decimal amountToBalance = tempAmount - tempLineAmount;

                                if (line.AmountF == tempAmountF)
                                {
                                    line.Amount = Math.Round(line.Amount + amountToBalance, 2);
                                }
                            }
                        }

                        validPaymentList.Add(payment);
                    }
                    catch (Exception err)
                    {
                        // The payment as built up to the failure is kept, together with the error
                        // message.
                        payment.ErrorMessage = err.Message;
                        invalidPayments.Add(payment);
                    }
                }
            }
            catch (Exception err)
            {
                // Errors outside a single payment, such as XML that does not load, reach the
                // caller, and no lists are returned.
                throw err;
            }

            // The invalid list is assigned only here, after every payment has been tried.
            invalidPaymentList = invalidPayments;
            return validPaymentList;
        }
        #endregion

    }
}
