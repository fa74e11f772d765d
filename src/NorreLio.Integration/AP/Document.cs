/*
 * Holds a purchasing document's header in memory. It keeps the numbers, dates, vendor, totals in
 * base and foreign currency, free-text slots, conversion flags and the list of lines. Every setter
 * stores what it is given with no checks, so values stay consistent only if callers keep them so.
 * Three values are derived rather than stored: DiscountAmt and DiscountAmtF, computed from
 * DiscountPerc and the matching subtotal on each read, and LineCount, taken from the current Lines
 * list. ExchangeRate is stored but never applied here, so base and foreign figures are each
 * assigned separately.
 */
using System;
using System.Collections.Generic;
using NorreLio.Classes;
using DocumentLine = NorreLio.Integration.AR.DocumentLine;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// Header of a purchasing document. The foreign-currency totals are held alongside the
    /// base-currency ones, and the two discount amounts are computed from them.
    /// </summary>
    class Document : Base
    {
        /// <summary>
        /// Starts as an empty string, like the other text fields below, so a new document returns
        /// empty strings rather than null until a setter assigns something else.
        /// </summary>
        string documentNumber = string.Empty;
        /// <summary>
        /// The system date defaults to the current day, while the other dates default to
        /// Common.DefaultDate until they are assigned.
        /// </summary>
        DateTime systemDate = DateTime.Today;
        /// <summary>
        /// DocumentDate, RequiredDate and RequestedByDate share the same starting value, so
        /// comparing one with Common.DefaultDate shows whether it still holds that default.
        /// </summary>
        DateTime documentDate = Common.DefaultDate;
        DateTime requiredDate = Common.DefaultDate;
        DateTime requestedByDate = Common.DefaultDate;
        string userName = string.Empty;
        /// <summary>
        /// Has no initializer, so it starts at the default value of DocumentTypes until
        /// DocumentType is assigned.
        /// </summary>
        DocumentTypes documentType;
        Vendor vendor;
        string boughtFrom = string.Empty;
        string shipTo = string.Empty;
        string reference = string.Empty;
        string vendInvNumber = string.Empty;
        /// <summary>
        /// The three base-currency totals are independent fields. Setting SubTotal to 100 and VAT
        /// to 15 leaves Total at 0 until it is assigned as well.
        /// </summary>
        decimal subTotal = 0;
        decimal vat = 0;
        decimal total = 0;
        /// <summary>
        /// The conversion details are plain stored values. Nothing here keeps IsFromOrder in step
        /// with ConvertingDocNumber, so callers set both.
        /// </summary>
        bool isFromOrder = false;
        string convertingDocNumber = string.Empty;
        string deliveryNoteNumber = string.Empty;
        string sourceMOP = string.Empty;
        /// <summary>
        /// These status flags all start false and change only through their setters.
        /// </summary>
        bool isHistoryTrans = false;
        string notes = string.Empty;
        bool isPrinted = false;
        bool isEmailed = false;
        bool isCleared = false;
        /// <summary>
        /// Nullable, so a missing account number is told apart from any real value.
        /// </summary>
        int? accountNumber = null;
        string additionalInfo = string.Empty;
        bool isReserved = false;
        /// <summary>
        /// CurrencyCode and IsForeign are stored separately. Setting a code does not set IsForeign,
        /// and clearing IsForeign does not clear the code.
        /// </summary>
        string currencyCode = string.Empty;
        bool isForeign = false;
        /// <summary>
        /// The foreign totals are not derived from the base ones. With SubTotal 100 and
        /// ExchangeRate 2, SubTotalF still reads 0 until it is assigned.
        /// </summary>
        decimal subTotalF = 0;
        decimal vatF = 0;
        decimal totalF = 0;
        /// <summary>
        /// Defaults to 1, so a document whose rate is never set converts one to one.
        /// </summary>
        decimal exchangeRate = 1;
        /// <summary>
        /// Term, vendor and tender type start unset, so callers must assign them before use.
        /// </summary>
        Term term;
        /// <summary>
        /// Unlike most fields, department has no explicit default and starts at 0.
        /// </summary>
        int department;
        /// <summary>
        /// Twelve free-text slots that have no meaning in this class. Each one returns exactly what
        /// its setter last received.
        /// </summary>
        string field01 = string.Empty;
        string field02 = string.Empty;
        string field03 = string.Empty;
        string field04 = string.Empty;
        string field05 = string.Empty;
        string field06 = string.Empty;
        string field07 = string.Empty;
        string field08 = string.Empty;
        string field09 = string.Empty;
        string field10 = string.Empty;
        string field11 = string.Empty;
        string field12 = string.Empty;
        /// <summary>
        /// These are text forms of the totals, kept apart from the decimals. Changing SubTotal does
        /// not refresh FormattedSubtotal, and the reverse is also true.
        /// </summary>
        string formattedSubTotal = string.Empty;
        string formattedVAT = string.Empty;
        string formattedTotal = string.Empty;
        /// <summary>
        /// Read as a whole percentage: 10 means ten percent, because both discount getters divide
        /// it by 100 before multiplying.
        /// </summary>
        decimal discountPerc = 0;
        /// <summary>
        /// The weights are stored as given. They are not summed from Lines.
        /// </summary>
        decimal netitemweight = 0;
        decimal netvolumetricweight = 0;
        string formattedDiscountAmt = string.Empty;
        string status = string.Empty;
        bool isBookmark = false;
        /// <summary>
        /// fqDocumentNumber and isFQConvert are independent, so a number can be present while the
        /// flag is false.
        /// </summary>
        string fqDocumentNumber = string.Empty;
        bool isFQConvert = false;
        bool isSOCopy = false;
        bool isSOCopyMulti = false;
        TenderType tenderType;
        /// <summary>
        /// Starts as an empty list, so LineCount is 0 rather than failing on a new document.
        /// </summary>
        List<DocumentLine> lines = new List<DocumentLine>();

        /// <summary>
        /// Three separate conversion-source flags. Nothing here stops more than one from being true
        /// at the same time.
        /// </summary>
        bool convertingFromGRV = false;
        string convertingDocNumberRFQ = string.Empty;
        bool convertingFromRFQ = false;
        bool convertingFromPO = false;
        string buyerName = string.Empty;
        /// <summary>
        /// Starts at 0 and changes only through RevisionNumber. No member of this class increments
        /// it.
        /// </summary>
        int revisionNumber = 0;

        #region Properties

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
            set { systemDate = value; }
        }

        public DateTime DocumentDate
        {
            get { return documentDate; }
            set { documentDate = value; }
        }

        public DateTime RequiredDate
        {
            get { return requiredDate; }
            set { requiredDate = value; }
        }

        public DateTime RequestedByDate
        {
            get { return requestedByDate; }
            set { requestedByDate = value; }
        }

        public string UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        /// <summary>
        /// The vendor reference is stored as given. BoughtFrom and ShipTo are not filled from it.
        /// </summary>
        public Vendor Vendor
        {
            get { return vendor; }
            set { vendor = value; }
        }

        public string BoughtFrom
        {
            get { return boughtFrom; }
            set { boughtFrom = value; }
        }

        public string ShipTo
        {
            get { return shipTo; }
            set { shipTo = value; }
        }

        public string Reference
        {
            get { return reference; }
            set { reference = value; }
        }

        public string VendInvNumber
        {
            get { return vendInvNumber; }
            set { vendInvNumber = value; }
        }

        /// <summary>
        /// Reading DiscountAmt uses the current value of this field, so a new SubTotal changes the
        /// next DiscountAmt read with no other call.
        /// </summary>
        public decimal SubTotal
        {
            get { return subTotal; }
            set { subTotal = value; }
        }

        public decimal VAT
        {
            get { return vat; }
            set { vat = value; }
        }

        public decimal Total
        {
            get { return total; }
            set { total = value; }
        }

        public bool IsFromOrder
        {
            get { return isFromOrder; }
            set { isFromOrder = value; }
        }

        public string ConvertingDocNumber
        {
            get { return convertingDocNumber; }
            set { convertingDocNumber = value; }
        }

        public string DeliveryNoteNumber
        {
            get { return deliveryNoteNumber; }
            set { deliveryNoteNumber = value; }
        }

        public string SourceMOP
        {
            get { return sourceMOP; }
            set { sourceMOP = value; }
        }

        public bool IsHistoryTrans
        {
            get { return isHistoryTrans; }
            set { isHistoryTrans = value; }
        }

        public string Notes
        {
            get { return notes; }
            set { notes = value; }
        }

        public bool IsPrinted
        {
            get { return isPrinted; }
            set { isPrinted = value; }
        }

        public bool IsEmailed
        {
            get { return isEmailed; }
            set { isEmailed = value; }
        }

        public bool IsCleared
        {
            get { return isCleared; }
            set { isCleared = value; }
        }

        public int? AccountNumber
        {
            get { return accountNumber; }
            set { accountNumber = value; }
        }

        public string AdditionalInfo
        {
            get { return additionalInfo; }
            set { additionalInfo = value; }
        }

        public bool IsReserved
        {
            get { return isReserved; }
            set { isReserved = value; }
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

        public decimal SubTotalF
        {
            get { return subTotalF; }
            set { subTotalF = value; }
        }

        /// <summary>
        /// Computed from SubTotalF on every read and has no setter, so changing DiscountPerc or
        /// SubTotalF changes it immediately.
        /// </summary>
        public decimal DiscountAmtF
        {
            get
            {
                decimal discountAmt = 0;
                // A zero or negative percentage gives no discount.
                if (discountPerc > 0)
                {
                    // The product is not rounded. For example, SubTotalF 10.01 with DiscountPerc
                    // 33 gives 3.3033 before the sign is flipped.
                    discountAmt = subTotalF * (discountPerc / 100);
                }
                // Returned as a negative amount, for example SubTotalF 200 with DiscountPerc 10
                // gives -20.
                return discountAmt * -1;
            }
        }

        public decimal VATF
        {
            get { return vatF; }
            set { vatF = value; }
        }

        public decimal TotalF
        {
            get { return totalF; }
            set { totalF = value; }
        }

        /// <summary>
        /// This class only stores the rate. No property multiplies or divides by it, so changing it
        /// leaves every F total as it was.
        /// </summary>
        public decimal ExchangeRate
        {
            get { return exchangeRate; }
            set { exchangeRate = value; }
        }

        public Term Term
        {
            get { return term; }
            set { term = value; }
        }

        public int Department
        {
            get { return department; }
            set { department = value; }
        }

        public string Field01
        {
            get { return field01; }
            set { field01 = value; }
        }

        public string Field02
        {
            get { return field02; }
            set { field02 = value; }
        }

        public string Field03
        {
            get { return field03; }
            set { field03 = value; }
        }

        public string Field04
        {
            get { return field04; }
            set { field04 = value; }
        }

        public string Field05
        {
            get { return field05; }
            set { field05 = value; }
        }

        public string Field06
        {
            get { return field06; }
            set { field06 = value; }
        }

        public string Field07
        {
            get { return field07; }
            set { field07 = value; }
        }

        public string Field08
        {
            get { return field08; }
            set { field08 = value; }
        }

        public string Field09
        {
            get { return field09; }
            set { field09 = value; }
        }

        public string Field10
        {
            get { return field10; }
            set { field10 = value; }
        }

        public string Field11
        {
            get { return field11; }
            set { field11 = value; }
        }

        public string Field12
        {
            get { return field12; }
            set { field12 = value; }
        }

        public string FormattedSubtotal
        {
            get { return formattedSubTotal; }
            set { formattedSubTotal = value; }
        }

        public string FormattedVAT
        {
            get { return formattedVAT; }
            set { formattedVAT = value; }
        }
        
        public string FormattedTotal
        {
            get { return formattedTotal; }
            set { formattedTotal = value; }
        }

        /// <summary>
        /// DiscountPerc drives both discount getters, and no upper limit is applied. A value of 120
        /// on a SubTotal of 50 gives a DiscountAmt of -60.
        /// </summary>
        public decimal DiscountPerc
        {
            get { return discountPerc; }
            set { discountPerc = value; }
        }

        /// <summary>
        /// Same rule as DiscountAmtF but based on SubTotal: SubTotal 150 with 5 percent gives -7.5.
        /// </summary>
        public decimal DiscountAmt
        {
            get
            {
                decimal discountAmt = 0;
                if (discountPerc > 0)
                {
                    // The factor is applied to SubTotal exactly as DiscountAmtF applies it to
                    // SubTotalF. With 12.5 percent on 80 the result is 10, because decimal
                    // arithmetic keeps 0.125 exact.
                    discountAmt = subTotal * (discountPerc / 100);
                }
                // The sign is flipped so the value can be added directly to SubTotal. For example,
                // 150 plus -7.5 gives the discounted 142.5.
                return discountAmt * -1;
            }
        }

        public decimal NetItemWeight
        {
            get { return netitemweight; }
            set { netitemweight = value; }
        }

        public decimal NetVolumetricWeight
        {
            get { return netvolumetricweight; }
            set { netvolumetricweight = value; }
        }

       
        /// <summary>
        /// Stored as text and never recalculated, so it can disagree with DiscountAmt unless the
        /// caller updates it.
        /// </summary>
        public string FormattedDiscountAmt
        {
            get { return formattedDiscountAmt; }
            set { formattedDiscountAmt = value; }
        }

        public string Status
        {
            get { return status; }
            set { status = value; }
        }

        public bool IsBookmark
        {
            get { return isBookmark; }
            set { isBookmark = value; }
        }
        /// <summary>
        /// The FQ number and its convert flag, like the SO copy flags below, are stored values that
        /// no other member reads.
        /// </summary>
        public string FQDocumentNumber
        {
            get { return fqDocumentNumber; }
            set { fqDocumentNumber = value; }
        }

        public bool IsFQConvert
        {
            get { return isFQConvert; }
            set { isFQConvert = value; }
        }

        public bool IsSOCopy
        {
            get { return isSOCopy; }
            set { isSOCopy = value; }
        }

        public bool IsSOCopyMulti
        {
            get { return isSOCopyMulti; }
            set { isSOCopyMulti = value; }
        }

        public TenderType TenderType
        {
            get { return tenderType; }
            set { tenderType = value; }
        }

        /// <summary>
        /// Follows the current Lines list; assigning null to Lines makes this property throw.
        /// </summary>
        public int LineCount
        {
            get { return lines.Count; }
        }

        /// <summary>
        /// The getter returns the stored list object itself. Adding to Lines therefore changes this
        /// document's lines and LineCount right away, and the setter replaces the whole list.
        /// </summary>
        public List<DocumentLine> Lines
        {
            get { return lines; }
            set { lines = value; }
        }

        public bool ConvertingFromGRV
        {
            get { return convertingFromGRV; }
            set { convertingFromGRV = value; }
        }

        public string ConvertingDocNumberRFQ
        {
            get { return convertingDocNumberRFQ; }
            set { convertingDocNumberRFQ = value; }
        }

        public bool ConvertingFromRFQ
        {
            get { return convertingFromRFQ; }
            set { convertingFromRFQ = value; }
        }

        public bool ConvertingFromPO
        {
            get { return convertingFromPO; }
            set { convertingFromPO = value; }
        }

        public string BuyerName
        {
            get { return buyerName; }
            set { buyerName = value; }
        }

        /// <summary>
        /// The revision number is kept only as data, and nothing in this class compares it or bumps
        /// it.
        /// </summary>
        public int RevisionNumber
        {
            get { return revisionNumber; }
            set { revisionNumber = value; }
        }
        #endregion
    }
}
