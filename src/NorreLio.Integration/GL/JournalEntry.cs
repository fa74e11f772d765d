/*
 * Holds a journal document in memory as plain get/set properties over private fields, plus a list
 * of JournalEntryLine objects. JournalEntries.GetDetails creates one, copies header columns into
 * it by position and appends one line per detail row; it returns null instead of an instance when
 * the document is missing. No property validates or derives anything, so any value GetDetails does
 * not load keeps its field initializer. Exists is set by GetDetails but not declared here, so it
 * comes from Base.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;
using NorreLio.Integration;
using NorreLio.Integration.AR;
using NorreLio.Integration.AP;
using NorreLio.Classes;
using System.Windows.Forms;

namespace NorreLio.Integration.GL
{
    /// <summary>
    /// A journal document header with its lines. GetDetails fills only some of these properties,
    /// and which ones depends on the database version and edition.
    /// </summary>
    internal class JournalEntry : Base
    {
        #region "fields"
        
        /// <summary>
        /// Read from header column 1 with Convert.ToInt64, so a null or non-numeric value there
        /// makes GetDetails throw.
        /// </summary>
        private  long journalID;
        /// <summary>
        /// GetDetails never sets this, so it stays null unless other code assigns it; the property
        /// holds a reference to that other entry.
        /// </summary>
        private JournalEntry existingJE;
        private string documentNumber = string.Empty;
        /// <summary>
        /// Not read from the database by GetDetails, so it keeps the enum's default value unless a
        /// caller sets it.
        /// </summary>
        private DocumentTypes documentType;
        /// <summary>
        /// Set when the object is created and read-only, so it reflects the creation date rather
        /// than the stored document.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        /// <summary>
        /// GetDetails overwrites this from header column 3, skipping column 2; an entry built by
        /// hand keeps Common.DefaultDate.
        /// </summary>
        private DateTime documentDate = Common.DefaultDate;
        private string userName = string.Empty;
        private string comment = string.Empty;
        /// <summary>
        /// Starts as an empty string rather than null, so comparisons work on entries that were
        /// never loaded.
        /// </summary>
        private string currencyCode = string.Empty;
        /// <summary>
        /// Set on its own: nothing here derives it from CurrencyCode or ExchangeRate, so the three
        /// stay consistent only if callers set them together.
        /// </summary>
        private bool isForeign;
        /// <summary>
        /// Defaults to 1 so that amounts stay unchanged in local currency when no rate is loaded.
        /// </summary>
        private decimal exchangeRate = 1;
        /// <summary>
        /// Loaded only from databases below version 1220; on newer schemas GetDetails leaves it at
        /// 0 even when the entry has lines.
        /// </summary>
        private decimal totalDebits;
        /// <summary>
        /// The F-suffixed totals hold the foreign-currency counterparts of the local totals;
        /// GetDetails never fills them.
        /// </summary>
        private decimal totalDebitsF;
        private decimal totalCredits;
        private decimal totalCreditsF;
        private bool useCenterTemplate;
        private int lineCenterCount;
        /// <summary>
        /// Created with the entry, so the getter returns null only if a caller assigns null.
        /// </summary>
        private ProfitCenterTemplate profitCenterTemplate = new ProfitCenterTemplate();
        /// <summary>
        /// This flag and the two after it come from header columns 8 to 10 on databases below 1220
        /// and stay false otherwise.
        /// </summary>
        private bool reportTaxes;
        private bool salesTaxes;
        private bool purchasesTaxes;
        /// <summary>
        /// Starts as an empty list, so GetDetails can add lines without a null check.
        /// </summary>
        private List<JournalEntryLine> lines = new List<JournalEntryLine>();
        private bool isReversed;
        /// <summary>
        /// Has no initializer, so it is DateTime.MinValue until set, unlike documentDate, which
        /// starts at Common.DefaultDate.
        /// </summary>
        private DateTime reverseDate;

        #endregion

        #region "properties"

        public long JournalID {
            get { return journalID; }
            set { journalID = value;}
        }

        public JournalEntry ExistingJE {
            get { return existingJE; }
            set { existingJE = value; }
        }

        public DocumentTypes DocumentType
        {
            set { documentType = value; }
            get { return documentType; }
        }
        public string DocumentNumber {
            set { documentNumber = value; }
            get { return documentNumber; }
        }
        public DateTime SystemDate {
            get { return systemDate; }
        }
        public DateTime DocumentDate {
            set { documentDate = value;}
            get { return documentDate;}
        }
        public string UserName {
            set { userName = value;}
            get { return userName;}
        }
        public string Comment {
            set { comment = value;}
            get { return comment;}
        }
        public string CurrencyCode {
            set { currencyCode = value; }
            get { return currencyCode; }
        }
        public bool IsForeign {
            set { isForeign = value; }
            get { return isForeign; }
        }
        public decimal ExchangeRate {
            set { exchangeRate = value; }
            get { return exchangeRate; }
        }
        public decimal TotalDebits {
            set { totalDebits = value; }
            get { return totalDebits; }
        }
        public decimal TotalDebitsF {
            set { totalDebitsF = value; }
            get { return totalDebitsF; }
        }
        public decimal TotalCredits {
            set { totalCredits = value; }
            get { return totalCredits; }
        }
        public decimal TotalCreditsF {
            set { totalCreditsF = value; }
            get { return totalCreditsF; }
        }
        public bool UseCenterTemplate
        {
            set { useCenterTemplate = value; }
            get { return useCenterTemplate; }
        }
        public int LineCenterCount
        {
            set { lineCenterCount = value; }
            get { return lineCenterCount; }
        }
        public ProfitCenterTemplate ProfitCenterTemplate
        {
            set { profitCenterTemplate = value; }
            get { return profitCenterTemplate; }
        }
        public bool ReportTaxes
        {
            set { reportTaxes = value; }
            get { return reportTaxes; }
        }
        public bool SalesTaxes
        {
            set { salesTaxes = value; }
            get { return salesTaxes; }
        }
        public bool PurchasesTaxes
        {
            set { purchasesTaxes = value; }
            get { return purchasesTaxes; }
        }
        /// <summary>
        /// The setter swaps the list reference, so code still holding the old list adds to a list
        /// no longer attached to this entry.
        /// </summary>
        public List<JournalEntryLine> Lines {
            set { lines = value;}
            get { return lines;}
        }
        public bool IsReversed
        {
            set { isReversed = value; }
            get { return isReversed; }
        }
        public DateTime ReverseDate
        {
            set { reverseDate = value; }
            get { return reverseDate; }
        }


        #endregion
    }
}
