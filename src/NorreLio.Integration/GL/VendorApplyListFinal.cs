/*
 * Holds one finished vendor application row as plain settable data: identifying text, a date,
 * separate debit and credit amounts, a currency code, an exchange rate, local and original
 * amounts, and a flag beside each of debit and credit. Setters store values exactly as given, so
 * the flags are not tied to the amounts. DebitFlag can be false while Debit is nonzero unless the
 * filling code keeps the two in step.
 */
using System;

namespace NorreLio.Integration.GL
{
    internal class VendorApplyListFinal
    {
        #region "fields"
        private string number = string.Empty;
        private string name =   string.Empty;   
        /// <summary>
        /// Defaults to Common.DefaultDate when never assigned, not DateTime.MinValue.
        /// </summary>
        private DateTime date = Common.DefaultDate;
        private string document =string.Empty;                                      
        private string reference =   string.Empty;
        /// <summary>
        /// Debit and Credit are separate fields that both start at zero; nothing here prevents both
        /// being nonzero on the same row.
        /// </summary>
        private decimal debit;
        private decimal credit;
        /// <summary>
        /// Starts as an empty string. Its value is independent of Exchange, which starts at zero,
        /// so neither is derived from the other.
        /// </summary>
        private string currency = string.Empty;
        private decimal exchange;
        private decimal localAmount;
        private decimal originalAmount;
        /// <summary>
        /// Both flags start false and change only through their setters.
        /// </summary>
        private bool debitFlag;
        private bool creditFlag;
        #endregion

        #region "properties"

        public string Number {
            get { return number; }
            set { number = value;}
        }
        public string Name {
            get { return name; }
            set { name = value;}
        }
        public DateTime Date {
            get { return date; }
            set { date = value;}
        }
        public string Document {
            get { return document; }
            set { document = value;}
        }
        public string Reference {
            get { return reference; }
            set { reference = value;}
        }
        public decimal Debit {
            get { return debit; }
            set { debit = value;}
        }
        public decimal Credit {
            get { return credit; }
            set { credit = value;}
        }
        public string Currency {
            get { return currency; }
            set { currency = value;}
        }
        public decimal Exchange {
            get { return exchange; }
            set { exchange = value;}
        }
        public decimal LocalAmount {
            get { return localAmount; }
            set { localAmount = value;}
        }
        public decimal OriginalAmount {
            get { return originalAmount; }
            set { originalAmount = value;}
        }
        public bool DebitFlag {
            get { return debitFlag; }
            set { debitFlag = value;}
        }
        public bool CreditFlag {
            get { return creditFlag; }
            set { creditFlag = value;}
        }
        #endregion
    }
}
