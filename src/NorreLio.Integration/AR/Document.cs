/*
 * Holds one sales document's header values in private fields behind get/set properties, plus its
 * lines in a List<DocumentLine>. Most properties store and return a value unchanged and enforce
 * nothing, so SubTotal, VAT, Total, their foreign counterparts and the Formatted strings agree
 * with each other only if callers set each of them. The members that compute anything are
 * IsFromOrder and LineCount, which read other fields, DiscountAmt and DiscountAmtF, which are
 * worked out from DiscountPerc on each read, and IsApproved, whose getter consults
 * Common.CompanyOptions. Field defaults are applied at construction, and the ones taken from
 * DateTime.Today and DateTime.Now fix the moment the object was created.
 */
using System;
using System.Collections.Generic;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Sales document model. Foreign-currency amounts are kept in separate F fields next to the
    /// local ones and are never converted here.
    /// </summary>
    class Document : Base
    {
        #region Fields

        /// <summary>
        /// Never initialised, so DocumentType holds the enum's zero value until a caller sets it.
        /// </summary>
        private DocumentTypes documentType;
        /// <summary>
        /// Starts empty rather than null, as do the other string fields, so a string property of a
        /// new document returns null only if a caller has assigned null.
        /// </summary>
        private string documentNumber = string.Empty;
        /// <summary>
        /// DateTime.Today is evaluated once when the object is built, giving that date with a
        /// midnight time. The value does not advance later, and it differs from systemDateTime,
        /// which keeps the time of day.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        /// <summary>
        /// The document and required dates start at Common.DefaultDate, not today, so an unset date
        /// can be told apart.
        /// </summary>
        private DateTime documentDate = Common.DefaultDate;
        private DateTime requiredDate = Common.DefaultDate;
        private string userName = string.Empty;
        /// <summary>
        /// Customer, SalesPerson and Term get no initialiser here, so they keep their type's
        /// default value until a caller assigns them.
        /// </summary>
        private Customer customer;
        private string soldTo = string.Empty;
        private string shipTo = string.Empty;
        private string reference = string.Empty;
        /// <summary>
        /// SubTotal, VAT and Total are independent stored values. Nothing here recomputes them from
        /// Lines or from one another, and among the computed members only DiscountAmt reads
        /// subTotal.
        /// </summary>
        private decimal subTotal = 0;
        private decimal vat = 0;
        private decimal total = 0;
        /// <summary>
        /// IsFromOrder returns true as soon as this holds any character, even a space, and false
        /// while it stays empty.
        /// </summary>
        private string convertingDocNumber = string.Empty;
        private string delMethodCode = string.Empty;
        /// <summary>
        /// The delivery cost is kept as a local amount, a foreign amount and a display string, each
        /// set separately. None of them feeds SubTotal or Total in this class.
        /// </summary>
        private decimal delCost = 0;
        private decimal delCostF = 0;
        private string formattedDelCost = string.Empty;
        /// <summary>
        /// Weight totals are stored as given and are not summed from the lines here.
        /// </summary>
        private decimal totalweight = 0;
        private decimal totalvolweight = 0;
        private bool isHistoryTrans = false;
        private string notes = string.Empty;
        /// <summary>
        /// The printed, emailed and cleared flags start false and are only stored and returned
        /// here; no member of this class sets them.
        /// </summary>
        private bool isPrinted = false;
        private bool isEmailed = false;        
        private bool isCleared = false;
        /// <summary>
        /// Nullable, so an account number that was never set (null) is distinguishable from an
        /// account number of 0.
        /// </summary>
        private int? accountNumber = null;
        private SalesPerson salesPerson;
        private bool doCreditCheck = false;
        private bool doOverdueCheck = false;
        private string additionalInfo = string.Empty;
        private bool isReserved = false;
        /// <summary>
        /// CurrencyCode, IsForeign and ExchangeRate are set independently. Nothing here derives one
        /// from another or applies the rate to any amount.
        /// </summary>
        private string currencyCode = string.Empty;
        private bool isForeign = false;
        /// <summary>
        /// These foreign totals mirror subTotal, vat and total, and DiscountAmtF reads subTotalF in
        /// the same way that DiscountAmt reads subTotal.
        /// </summary>
        private decimal subTotalF = 0;
        private decimal vatF = 0;
        private decimal totalF = 0;
        /// <summary>
        /// Defaults to 1, so a document with no rate set treats foreign and local amounts as equal.
        /// </summary>
        private decimal exchangeRate = 1;
        private Term term;
        private int department = 0;      // 2011.02.13 Upgrade
        /// <summary>
        /// Field01 to Field12 are string slots with no rules attached in this class, and Field13
        /// and Field14 are their date counterparts.
        /// </summary>
        private string field01 = string.Empty;     // 2011.04.04 Upgrade
        private string field02 = string.Empty;       // 2011.04.04 Upgrade
        private string field03 = string.Empty;       // 2011.04.04 Upgrade
        private string field04 = string.Empty;       // 2011.04.04 Upgrade
        private string field05 = string.Empty;       // 2011.04.04 Upgrade
        private string field06 = string.Empty;       // 2011.04.04 Upgrade
        private string field07 = string.Empty;       // 2011.04.04 Upgrade
        private string field08 = string.Empty;       // 2011.04.04 Upgrade
        private string field09 = string.Empty;       // 2011.04.04 Upgrade
        private string field10 = string.Empty;       // 2011.04.04 Upgrade
        private string field11 = string.Empty;       // 2011.04.04 Upgrade
        private string field12 = string.Empty;       // 2011.04.04 Upgrade
        /// <summary>
        /// Unlike documentDate, these start at today's date, so an unset Field13 or Field14 cannot
        /// be told apart from one set to the creation date.
        /// </summary>
        private DateTime field13 = DateTime.Today;      // 2011.04.04 Upgrade
        private DateTime field14 = DateTime.Today;      // 2011.04.04 Upgrade
        /// <summary>
        /// The formatted strings are not updated when the numeric totals change. A caller that sets
        /// SubTotal, VAT or Total must refresh these itself for them to match.
        /// </summary>
        private string formattedSubTotal = string.Empty;       // 2011.06.14 Upgrade 2010.2
        private string formattedVAT = string.Empty;        // 2011.06.14 Upgrade 2010.2
        private string formattedTotal = string.Empty;       // 2011.06.14 Upgrade 2010.2
        /// <summary>
        /// Read as a whole percentage, so 15 means 15%, because both discount properties divide it
        /// by 100. Values of 0 or below give no discount, and no upper limit is applied, so 120
        /// yields a discount larger than the subtotal.
        /// </summary>
        private decimal discountPerc = 0;       // 2011.07.23 Upgrade 2010.3
        /// <summary>
        /// Not derived from DiscountAmt; it holds whatever text a caller assigns.
        /// </summary>
        private string formattedDiscountAmt = string.Empty;     // 2011.09.28 Upgrade 2011.0.0.9
        private string status = string.Empty;     // 2011.10.10 Upgrade 2011.0
        private string creditNoteReason = string.Empty;     // 2011.10.10 Upgrade 2011.0
        private bool isBookmark = false;     // 2012.01.11 Upgrade 2012.1
        private TenderType tenderType;      // 2012.05.31 Upgrade 2012.1
        private string fqDocumentNumber = string.Empty;     // 2012.05.31 Upgrade 2012.1
        private bool isRepair = false;      // 2012.05.31 Upgrade 2012.1
        /// <summary>
        /// Starts as true, so salesperson validation is bypassed unless a caller turns it off.
        /// </summary>
        private bool isBypassSalesPersonValidation = true;      // 2012.06.23 Upgrade 2012.1
        private int sentDoc = 0;        // 2012.07.16 Upgrade 2012.1
        /// <summary>
        /// TotalCost and TotalMarkup are stored values, and nothing here computes markup from cost
        /// or from the totals.
        /// </summary>
        private decimal totalCost = 0;      // 2012.09.28 Upgrade 2012.1
        private decimal totalMarkup = 0;        // 2012.09.28 Upgrade 2012.1
        private string originalDocumentNumber = string.Empty;     // 2012.10.04 Upgrade 2012.1
        /// <summary>
        /// IsDeclined and IsApproved are separate flags, so nothing here stops both from being true
        /// at once.
        /// </summary>
        private bool isDeclined = false;        // 2013.06.21 Upgrade 2013.1
        private bool isApproved = false;        // 2013.06.21 Upgrade 2013.1
        private string approvedBy = string.Empty;       // 2013.06.21 Upgrade 2013.1
        /// <summary>
        /// Set when the object is created, not when it is approved, so it means nothing unless
        /// IsApproved is set.
        /// </summary>
        private DateTime approvedDate = DateTime.Now;       // 2013.06.21 Upgrade 2013.1
        /// <summary>
        /// Taken from DateTime.Now at construction. Like approvedDate, it stays at the moment the
        /// object was built unless reassigned.
        /// </summary>
        private DateTime systemDateTime = DateTime.Now;     // 2012.06.23 Upgrade 2012.2
        /// <summary>
        /// Starts as an empty list, so LineCount is 0 and lines can be added straight away. The
        /// Lines setter stores the list it is given, not a copy, so later changes to that list show
        /// through this document.
        /// </summary>
        private List<DocumentLine> lines = new List<DocumentLine>();
        private string partExtendedDesc = string.Empty;
        private string buyerName = string.Empty;
        #endregion Fields

        #region Properties

        public DocumentTypes DocumentType { get { return documentType; } set { documentType = value; } }
        public string DocumentNumber { get { return documentNumber; } set { documentNumber = value; } }
        public DateTime SystemDate { get { return systemDate; } set { systemDate = value; } }
        public DateTime DocumentDate { get { return documentDate; } set { documentDate = value; } }
        public DateTime RequiredDate { get { return requiredDate; } set { requiredDate = value; } }
        public string UserName { get { return userName; } set { userName = value; } }
        public Customer Customer { get { return customer; } set { customer = value; } }
        public string SoldTo { get { return soldTo; } set { soldTo = value; } }
        public string ShipTo { get { return shipTo; } set { shipTo = value; } }
        public string Reference { get { return reference; } set { reference = value; } }
        public decimal SubTotal { get { return subTotal; } set { subTotal = value; } }
        public decimal VAT { get { return vat; } set { vat = value; } }
        public decimal Total { get { return total; } set { total = value; } }
        /// <summary>
        /// Derived from ConvertingDocNumber. A null value throws here, so assign an empty string
        /// instead of null.
        /// </summary>
        public bool IsFromOrder { get { return convertingDocNumber.Length > 0; } }
        public string ConvertingDocNumber { get { return convertingDocNumber; } set { convertingDocNumber = value; } }
        public string DelMethodCode { get { return delMethodCode; } set { delMethodCode = value; } }
        public decimal DelCost { get { return delCost; } set { delCost = value; } }
        public decimal DelCostF { get { return delCostF; } set { delCostF = value; } }
        public string FormattedDelCost { get { return formattedDelCost; } set { formattedDelCost = value; } }
        public decimal TotalWeight { get { return totalweight; } set { totalweight = value; } }
        public decimal TotalVolWeight { get { return totalvolweight; } set { totalvolweight = value; } }
        public bool IsHistoryTrans { get { return isHistoryTrans; } set { isHistoryTrans = value; } }
        public string Notes { get { return notes; } set { notes = value; } }
        public bool IsPrinted { get { return isPrinted; } set { isPrinted = value; } }
        public bool IsEmailed { get { return isEmailed; } set { isEmailed = value; } }        
        public bool IsCleared { get { return isCleared; } set { isCleared = value; } }
        public int? AccountNumber { get { return accountNumber; } set { accountNumber = value; } }
        public SalesPerson SalesPerson { get { return salesPerson; } set { salesPerson = value; } }
        public bool IsBypassSalesPersonValidation { get { return isBypassSalesPersonValidation; } set { isBypassSalesPersonValidation = value; } }
        public bool DoCreditCheck { get { return doCreditCheck; } set { doCreditCheck = value; } }
        public bool DoOverdueCheck { get { return doOverdueCheck; } set { doOverdueCheck = value; } }
        public string AdditionalInfo { get { return additionalInfo; } set { additionalInfo = value; } }
        public bool IsReserved { get { return isReserved; } set { isReserved = value; } }
        public string CurrencyCode { get { return currencyCode; } set { currencyCode = value; } }
        public bool IsForeign { get { return isForeign; } set { isForeign = value; } }
        public decimal SubTotalF { get { return subTotalF; } set { subTotalF = value; } }
        /// <summary>
        /// Foreign-currency version of DiscountAmt, taken from SubTotalF. Example: SubTotalF 200 at
        /// 5% gives -10.
        /// </summary>
        public decimal DiscountAmtF
        {
            get
            {
                decimal val = 0;
                if (discountPerc > 0)
                {
                    // Dividing by 100 first keeps decimal precision. A zero or negative percentage
                    // gives a discount of 0.
                    val = (subTotalF * (discountPerc / 100));
                }
                // Negating turns a positive discount into a negative amount. A negative subTotalF
                // flips the sign, so -200 at 5% returns 10.
                return (val * -1);
            }
        }

        public decimal VATF { get { return vatF; } set { vatF = value; } }
        public decimal TotalF { get { return totalF; } set { totalF = value; } }
        public decimal ExchangeRate { get { return exchangeRate; } set { exchangeRate = value; } }
        public Term Term { get { return term; } set { term = value; } }
        public int Department { get { return department; } set { department = value; } }
        public string Field01 { get { return field01; } set { field01 = value; } }
        public string Field02 { get { return field02; } set { field02 = value; } }
        public string Field03 { get { return field03; } set { field03 = value; } }
        public string Field04 { get { return field04; } set { field04 = value; } }
        public string Field05 { get { return field05; } set { field05 = value; } }
        public string Field06 { get { return field06; } set { field06 = value; } }
        public string Field07 { get { return field07; } set { field07 = value; } }
        public string Field08 { get { return field08; } set { field08 = value; } }
        public string Field09 { get { return field09; } set { field09 = value; } }
        public string Field10 { get { return field10; } set { field10 = value; } }
        public string Field11 { get { return field11; } set { field11 = value; } }
        public string Field12 { get { return field12; } set { field12 = value; } }
        public DateTime Field13 { get { return field13; } set { field13 = value; } }
        public DateTime Field14 { get { return field14; } set { field14 = value; } }
        public string FormattedSubtotal { get { return formattedSubTotal; } set { formattedSubTotal = value; } }
        public string FormattedVAT { get { return formattedVAT; } set { formattedVAT = value; } }
        public string FormattedTotal { get { return formattedTotal; } set { formattedTotal = value; } }
        public decimal DiscountPerc { get { return discountPerc; } set { discountPerc = value; } }
        /// <summary>
        /// Returns the discount as a negative amount so it can be added to totals. Example:
        /// SubTotal 1000 at 15% gives -150. It is worked out each time it is read and does not
        /// change SubTotal or Total.
        /// </summary>
        public decimal DiscountAmt
        {
            get
            {
                decimal val = 0;
                if (discountPerc > 0)
                {
                    // Worked example: DiscountPerc 12.5 and SubTotal 80 give 12.5 / 100 = 0.125,
                    // then 0.125 * 80 = 10, which is returned as -10.
                    val = (subTotal * (discountPerc / 100));
                }
                return (val * -1);
            }
        }
         public string FormattedDiscountAmt { get { return formattedDiscountAmt; } set { formattedDiscountAmt = value; } }
         public string Status { get { return status; } set { status = value; } }
         public string CreditNoteReason { get { return creditNoteReason; } set { creditNoteReason = value; } }
        public bool IsBookmark { get { return isBookmark; } set { isBookmark = value; } }
        public TenderType TenderType { get { return tenderType; } set { tenderType = value; } }
        public string FQDocumentNumber { get { return fqDocumentNumber; } set { fqDocumentNumber = value; } }
        public bool IsRepair { get { return isRepair; } set { isRepair = value; } }
        public int SentDoc { get { return sentDoc; } set { sentDoc = value; } }
        public decimal TotalCost { get { return totalCost; } set { totalCost = value; } }
        public decimal TotalMarkup { get { return totalMarkup; } set { totalMarkup = value; } }
        public string OriginalDocumentNumber { get { return originalDocumentNumber; } set { originalDocumentNumber = value; } }
        public bool IsDeclined { get { return isDeclined; } set { isDeclined = value; } }
        public bool IsApproved
        {
            get {
                bool retVal = false;
                // When the company does not require approval this always returns true, whatever
                // was assigned. The stored value counts only when approval is required.
                if (!Common.CompanyOptions.FHQRequireApproval)
                {
                    retVal = true;
                }
                else
                {
                    retVal = isApproved;
                }
                return retVal;
            }
            // The setter always stores the value, even while the getter ignores it. Because the
            // company option is read on every get, the stored value shows once that option
            // requires approval.
            set { isApproved = value; }
        }
        public string ApprovedBy { get { return approvedBy; } set { approvedBy = value; } }
        public DateTime ApprovedDate { get { return approvedDate; } set { approvedDate = value; } }
        public DateTime SystemDateTime { get { return systemDateTime; } set { systemDateTime = value; } }
        /// <summary>
        /// Reads the current Lines list. Setting Lines to null makes this throw.
        /// </summary>
        public int LineCount { get { return lines.Count; } }
        /// <summary>
        /// Replacing the list changes what LineCount reports, because LineCount reads whichever
        /// list is current.
        /// </summary>
        public List<DocumentLine> Lines { get { return lines; } set { lines = value; } }
        public string PartExtendedDesc { get { return partExtendedDesc; } set { partExtendedDesc = value; } }
        public string BuyerName { get { return buyerName; } set { buyerName = value; } }
        #endregion Properties
    }
}
