/*
 * Holds one vendor application row as plain settable data: identifying text, a date, and a set of
 * decimal amounts with an exchange rate. No property computes or checks anything. How Amount,
 * LocalAmount, the EXCLCurrency pair and OriginalAmount relate to each other and to Exchange
 * therefore depends entirely on the code that fills the row.
 */
using System;

namespace NorreLio.Integration.GL
{
    internal class VendorApplyList
    {
        #region "fields"
        private string number = string.Empty;
        private string name =   string.Empty;   
        /// <summary>
        /// Defaults to Common.DefaultDate, so a row whose date was never set carries that shared
        /// default rather than DateTime.MinValue.
        /// </summary>
        private DateTime date = Common.DefaultDate;
        private string document =string.Empty;                                      
        private string reference =   string.Empty;
        /// <summary>
        /// All decimal amounts and the exchange rate start at zero. Nothing here recalculates one
        /// amount from another when Exchange or any amount changes.
        /// </summary>
        private decimal amount;
        private decimal exchange;
        private decimal localAmount;
        private decimal amountEXCLCurrency;
        private decimal localAmountEXCLCurrency;
        private decimal originalAmount;
   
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
        public decimal Amount {
            get { return amount; }
            set { amount = value;}
        }
        public decimal Exchange {
            get { return exchange; }
            set { exchange = value;}
        }
        public decimal LocalAmount {
            get { return localAmount; }
            set { localAmount = value;}
        }
        public decimal AmountEXCLCurrency {
            get { return amountEXCLCurrency; }
            set { amountEXCLCurrency = value;}
        }
        public decimal LocalAmountEXCLCurrency {
            get { return localAmountEXCLCurrency; }
            set { localAmountEXCLCurrency = value;}
        }
        public decimal OriginalAmount {
            get { return originalAmount; }
            set { originalAmount = value;}
        }
   
        #endregion
    }
}
