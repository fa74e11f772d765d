/*
 * Holds one document-application record as plain settable data: customer text, a journal date,
 * invoice and department identifiers, two amounts, a foreign flag with currency and rate, and a
 * link to another ApplyDocument. No property validates or derives anything, so any consistency
 * among the amounts, currency and exchange rate depends on the code that fills the object.
 */
using System;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;

namespace NorreLio.Integration.GL
{
    internal class ApplyDocument : Base
    {

        #region "fields"
       
        private string custName = String.Empty;
        private string custDesc = String.Empty;
        /// <summary>
        /// Starts at Common.DefaultDate, not DateTime.MinValue, so a date that was never set reads
        /// as that shared default.
        /// </summary>
        private DateTime journalDate = Common.DefaultDate;
        private string invoiceDocID = string.Empty;
        private string invDeptNumber = string.Empty;
        /// <summary>
        /// The decimal fields start at zero and isForeign starts at false until a caller sets them.
        /// </summary>
        private decimal amountorCredits;
        private bool isForeign;
        private decimal amountForDebit;
        private string currency = string.Empty;
        private decimal exchange;
        /// <summary>
        /// Null until assigned; it holds another ApplyDocument, so instances can link to one
        /// another.
        /// </summary>
        private ApplyDocument existingApplyDoc;

        #endregion

        #region "properties"

        public  string CustName {                 
            set{custName = value;}
            get { return custName; }
        }
        public  string CustDesc {                 
            set{custDesc = value;}
            get { return custDesc; }
        }
        public DateTime JournalDate {
            set {journalDate = value; }
            get { return journalDate; }
        }
        public string InvoiceDocID {
            set {invoiceDocID = value; }
            get { return invoiceDocID; }
        }
        public string InvDeptNumber {
            set {invDeptNumber = value; }
            get { return invDeptNumber; }
        }
        public decimal AmountorCredits {
            set { amountorCredits = value; }
            get { return amountorCredits; }
        }
        public bool IsForeign {
            set { isForeign = value; }
            get { return isForeign; }
        }
        public decimal AmountForDebit {
            set{amountForDebit = value;}
            get { return amountForDebit; }
        }
        public string Currency {
            set { currency = value; }
            get { return currency; }
        }
        public decimal Exchange {
            set { exchange = value; }
            get { return exchange; }
        }
        public ApplyDocument ExistingApplyDoc {
            set { existingApplyDoc = value; }
            get { return existingApplyDoc; }
        }
     
        #endregion

    }
}
