/*
 * Holds one line of a receipt: the document it settles, its date and order number, the transaction
 * type and ID, the amount owing at that time, and the amount paid and discount taken. Each amount
 * has an F-suffixed twin. Every member stores what it is given, with no checks or derived values.
 */
using NorreLio.Classes;
using System;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Each line refers to one document through DocumentNumber, Reference and TransactionID.
    /// Nothing here links it back to its Receipt.
    /// </summary>
    internal class ReceiptLine : Base
    {
        private string documentNumber = string.Empty;
        public string DocumentNumber
        {
            get { return documentNumber; }
            set { documentNumber = value; }
        }

        private string reference = string.Empty;
        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }

        private DateTime date = Common.DefaultDate;
        public DateTime Date
        {
            get { return date; }
            set { date = value; }
        }

        private string orderNumber = string.Empty;
        public string OrderNumber
        {
            get { return orderNumber; }
            set { orderNumber = value; }
        }

        /// <summary>
        /// Defaults to SI when a line is built without a type.
        /// </summary>
        private mEnums.PL_CustTransDTType transType = mEnums.PL_CustTransDTType.SI;
        public mEnums.PL_CustTransDTType TransType
        {
            get { return transType; }
            set { transType = value; }
        }

        /// <summary>
        /// This and its F-suffixed twin start at zero. Nothing here compares Amount plus
        /// DiscountTaken against them.
        /// </summary>
        private decimal amountOwingAtTime = 0.0m;
        public decimal AmountOwingAtTime
        {
            get { return amountOwingAtTime; }
            set { amountOwingAtTime = value; }
        }

        private decimal amountOwingAtTimeF = 0.0m;
        public decimal AmountOwingAtTimeF
        {
            get { return amountOwingAtTimeF; }
            set { amountOwingAtTimeF = value; }
        }

        private bool isReversed;
        public bool IsReversed
        {
            get { return isReversed; }
            set { isReversed = value; }
        }

        private bool isForeign;
        public bool IsForeign
        {
            get { return isForeign; }
            set { isForeign = value; }
        }

        /// <summary>
        /// Zero until set.
        /// </summary>
        private long transactionID;
        public long TransactionID
        {
            get { return transactionID; }
            set { transactionID = value; }
        }

        private decimal amount;
        public decimal Amount
        {
            get { return amount; }
            set { amount = value; }
        }

        private decimal amountF;
        public decimal AmountF
        {
            get { return amountF; }
            set { amountF = value; }
        }

        private decimal discountTaken;
        public decimal DiscountTaken
        {
            get { return discountTaken; }
            set { discountTaken = value; }
        }

        private decimal discountTakenF;
        public decimal DiscountTakenF
        {
            get { return discountTakenF; }
            set { discountTakenF = value; }
        }
    }
}
