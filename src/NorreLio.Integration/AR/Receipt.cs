/*
 * Holds one receipt as data: the header with customer, tender type, amounts and reversal flags,
 * home and F-suffixed figures with an exchange rate, and a list of ReceiptLine entries. Totals and
 * discounts are plain fields. They are not summed from the lines, so the caller keeps them
 * consistent.
 */
using System;
using System.Collections.Generic;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Only SystemDate is read-only. LineCount is derived from Lines.
    /// </summary>
    internal class Receipt : Base
    {
        private string documentNumber = string.Empty;
        public string DocumentNumber
        {
            get { return documentNumber; }
            set { documentNumber = value; }
        }

        /// <summary>
        /// Set once, to today's date with no time part, when the object is created. There is no
        /// setter.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        public DateTime SystemDate
        {
            get { return systemDate; }
        }

        /// <summary>
        /// Starts at Common.DefaultDate, not today, so an unset date stays recognisable.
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

        private Customer customer;
        public Customer Customer
        {
            get { return customer; }
            set { customer = value; }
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

        private bool isReversed;
        public bool IsReversed
        {
            get { return isReversed; }
            set { isReversed = value; }
        }

        private bool isReversal;
        public bool IsReversal
        {
            get { return isReversal; }
            set { isReversal = value; }
        }

        private string comment = string.Empty;
        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        private int paidBy;
        public int PaidBy
        {
            get { return paidBy; }
            set { paidBy = value; }
        }

        private decimal deposit;
        public decimal Deposit
        {
            get { return deposit; }
            set { deposit = value; }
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
        /// Starts at 1.0, so home and F-suffixed amounts are on equal terms until a rate is set. No
        /// member here applies the rate.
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

        private decimal depositF;
        public decimal DepositF
        {
            get { return depositF; }
            set { depositF = value; }
        }

        private bool isFromInvPayment;
        public bool IsFromInvPayment
        {
            get { return isFromInvPayment; }
            set { isFromInvPayment = value; }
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
        /// Reads the current list each time. If null is assigned to Lines, this getter throws
        /// NullReferenceException.
        /// </summary>
        public int LineCount
        {
            get
            {
                return lines.Count;
            }
        }

        /// <summary>
        /// Starts as an empty list, so LineCount is 0 on a new receipt.
        /// </summary>
        private List<ReceiptLine> lines = new List<ReceiptLine>();
        public List<ReceiptLine> Lines
        {
            get { return lines; }
            set { lines = value; }
        }
    }
}
