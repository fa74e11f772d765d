using System;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// One allocation line of a payment, which applies an amount and any discount taken to a single
    /// vendor transaction.
    /// </summary>
    internal class PaymentLine : Base
    {
        private string documentNumber = string.Empty;
        public string DocumentNumber
        {
            get { return documentNumber; }
            set { documentNumber = value; }
        }

        /// <summary>
        /// This records the balance owing on the transaction when the payment was taken, in local
        /// currency and again in foreign currency.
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
