/*
 * Data holders for a payment and receipt journal: a header with an account, document details,
 * currency settings, totals and two separate line lists, and a line type holding amounts, tax and
 * totals. No method here computes anything. The totals, tax figures and line totals keep whatever
 * the caller assigns, and each F property is stored on its own beside its plain counterpart rather
 * than derived from ExchangeRate.
 */
using System;
using System.Collections.Generic;
using NorreLio.Classes;

namespace NorreLio.Integration.GL
{
    /// <summary>
    /// Define the payment and receipt header
    /// </summary>
    internal class ReceiptAndPaymentJournal : Base
    {
        /// <summary>
        /// The header account starts as a new Account instance, so Account is non-null until a
        /// caller replaces it, unlike the line account below.
        /// </summary>
        private Account account = new Account();
        private DocumentTypes documentType;
        private string documentNumber = string.Empty;
        /// <summary>
        /// SystemDate is fixed to the date the object was created and has no setter, so it keeps
        /// that day however long the journal lives. DocumentDate instead starts at
        /// Common.DefaultDate until it is set.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        private DateTime documentDate = Common.DefaultDate;
        private string userName = string.Empty;
        private string comment = string.Empty;
        private string currencyCode = string.Empty;
        private bool isForeign;
        /// <summary>
        /// ExchangeRate defaults to 1, so a journal that never sets it carries a one-to-one rate.
        /// Nothing here ties the rate to IsForeign or CurrencyCode.
        /// </summary>
        private decimal exchangeRate = 1;
        private decimal totalDebits;
        private decimal totalDebitsF;
        private decimal totalCredits;
        private decimal totalCreditsF;
        /// <summary>
        /// Payment and receipt lines are held in two independent lists. Both are created empty so
        /// lines can be added at once, and the setters allow either list to be replaced, including
        /// with null.
        /// </summary>
        private List<ReceiptAndPaymentJournalLine> paymentlines = new List<ReceiptAndPaymentJournalLine>();
        private List<ReceiptAndPaymentJournalLine> receiptlines = new List<ReceiptAndPaymentJournalLine>();
        /// <summary>
        /// UpdateMethod is only stored; the header itself does not act on it.
        /// </summary>
        private JournalUpdateMethod updateMethod;

        public Account Account
        {
            get { return account; }
            set { account = value; }
        }

        public DocumentTypes DocumentType
        {
            get { return documentType; }
            set { documentType = value; }
        }

        public string DocumentNumber
        {
            get { return documentNumber; }
            set { documentNumber = value; }
        }

        public DateTime SystemDate
        {
            get { return systemDate; }
        }

        public DateTime DocumentDate
        {
            get { return documentDate; }
            set { documentDate = value; }
        }

        public string UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        public string CurrencyCode
        {
            get { return currencyCode; }
            set { currencyCode = value; }
        }

        public bool IsForeign
        {
            get { return isForeign; }
            set { isForeign = value; }
        }

        public decimal ExchangeRate
        {
            get { return exchangeRate; }
            set { exchangeRate = value; }
        }

        public decimal TotalDebits
        {
            get { return totalDebits; }
            set { totalDebits = value; }
        }

        public decimal TotalDebitsF
        {
            get { return totalDebitsF; }
            set { totalDebitsF = value; }
        }

        public decimal TotalCredits
        {
            get { return totalCredits; }
            set { totalCredits = value; }
        }

        public decimal TotalCreditsF
        {
            get { return totalCreditsF; }
            set { totalCreditsF = value; }
        }

        public JournalUpdateMethod UpdateMethod
        {
            get { return updateMethod; }
            set { updateMethod = value; }
        }

        public List<ReceiptAndPaymentJournalLine> PaymentLines
        {
            get { return paymentlines; }
            set { paymentlines = value; }
        }

        public List<ReceiptAndPaymentJournalLine> ReceiptLines
        {
            get { return receiptlines; }
            set { receiptlines = value; }
        }

    }

    /// <summary>
    /// Define each receipt and payment line
    /// </summary>
    internal class ReceiptAndPaymentJournalLine
    {
        /// <summary>
        /// Lines start with a null Account and a null TaxLine, so a caller must set both before
        /// anything reads through them. Department is a plain integer that defaults to zero.
        /// </summary>
        private int lineNumber;
        private string reference = string.Empty;
        private Account account;
        private string lineComment = string.Empty;
        private int department;
        private decimal amount;
        private decimal amountF;
        private decimal tax;
        private decimal taxF;
        private NorreLio.Classes.clTaxLine taxLine;
        /// <summary>
        /// Total and TotalF are not computed from Amount and Tax here: a line with Amount 100 and
        /// Tax 15 still reports Total 0 until a value is assigned.
        /// </summary>
        private decimal total;
        private decimal totalF;
        private string taxCode = string.Empty;

        public int LineNumber
        {
            get { return lineNumber; }
            set { lineNumber = value; }
        }

        public Account Account
        {
            get { return account; }
            set { account = value; }
        }

        public int Department
        {
            get { return department; }
            set { department = value; }
        }

        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }

        public string LineComment
        {
            get { return lineComment; }
            set { lineComment = value; }
        }

        public decimal Amount
        {
            get { return amount; }
            set { amount = value; }
        }

        public decimal AmountF
        {
            get { return amountF; }
            set { amountF = value; }
        }

        public decimal Tax
        {
            get { return tax; }
            set { tax = value; }
        }

        public decimal TaxF
        {
            get { return taxF; }
            set { taxF = value; }
        }

        public string TaxCode
        {
            get { return taxCode; }
            set { taxCode = value; }
        }

        public clTaxLine TaxLine
        {
            get { return taxLine; }
            set { taxLine = value; }
        }

        public decimal Total
        {
            get { return total; }
            set { total = value; }
        }

        public decimal TotalF
        {
            get { return totalF; }
            set { totalF = value; }
        }
    }
}
