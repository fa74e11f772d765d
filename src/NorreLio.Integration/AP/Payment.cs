using System;
using System.Collections.Generic;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// A vendor payment, held in local and foreign currency, together with the lines that
    /// allocate it against documents. The twin of AR.Receipt, with a prepayment where a receipt
    /// has a deposit.
    /// </summary>
    internal class Payment : Base
    {
        private string documentNumber = string.Empty;
        public string DocumentNumber
        {
            get { return documentNumber; }
            set { documentNumber = value; }
        }

        /// <summary>
        /// SystemDate has no setter and is fixed to the date on which the object was created.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        public DateTime SystemDate
        {
            get { return systemDate; }
        }

        /// <summary>
        /// DocumentDate starts at Common.DefaultDate, so it has to be set before the payment is
        /// used.
        /// </summary>
        private DateTime documentDate = Common.DefaultDate;
        public DateTime DocumentDate
        {
            get { return documentDate; }
            set { documentDate = value; }
        }

        private string userName = string.Empty;
        public string UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        private Vendor vendor;
        public Vendor Vendor
        {
            get { return vendor; }
            set { vendor = value; }
        }

        private TenderType tenderType;
        public TenderType TenderType
        {
            get { return tenderType; }
            set { tenderType = value; }
        }

        private decimal amount;
        public decimal Amount
        {
            get { return amount; }
            set { amount = value; }
        }

        private string comment = string.Empty;
        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        private decimal prepayment;
        public decimal Prepayment
        {
            get { return prepayment; }
            set { prepayment = value; }
        }

        private int department;
        public int Department
        {
            get { return department; }
            set { department = value; }
        }

        private string currencyCode = string.Empty;
        public string CurrencyCode
        {
            get { return currencyCode; }
            set { currencyCode = value; }
        }

        private bool isForeign;
        public bool IsForeign
        {
            get { return isForeign; }
            set { isForeign = value; }
        }

        /// <summary>
        /// The exchange rate starts at 1, so a payment whose rate is never set treats its foreign
        /// amounts as equal to its local ones.
        /// </summary>
        private decimal exchangeRate = 1.0m;
        public decimal ExchangeRate
        {
            get { return exchangeRate; }
            set { exchangeRate = value; }
        }

        private decimal amountF;
        public decimal AmountF
        {
            get { return amountF; }
            set { amountF = value; }
        }

        private decimal prepaymentF;
        public decimal PrepaymentF
        {
            get { return prepaymentF; }
            set { prepaymentF = value; }
        }

        private decimal total;
        public decimal Total
        {
            get { return total; }
            set { total = value; }
        }

        private decimal totalF;
        public decimal TotalF
        {
            get { return totalF; }
            set { totalF = value; }
        }

        private decimal discounts;
        public decimal Discounts
        {
            get { return discounts; }
            set { discounts = value; }
        }

        private decimal discountsF;
        public decimal DiscountsF
        {
            get { return discountsF; }
            set { discountsF = value; }
        }

        /// <summary>
        /// The line list starts empty.
        /// </summary>
        private List<PaymentLine> lines = new List<PaymentLine>();
        public List<PaymentLine> Lines
        {
            get { return lines; }
            set { lines = value; }
        }
    }
}
