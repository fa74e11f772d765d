/*
 * Holds one set of configuration options as a flat bag of public properties: flags, counts,
 * amounts, enum choices and text. Almost every property is an auto-property with its own storage.
 * Populated is backed by an explicit field. UserDefinedFinancialCategory stores nothing locally
 * and forwards to a static in mSystemVariables. The DefaultValue attributes are only metadata for
 * designers, property grids and serializers. They never assign a value, so a new instance holds
 * CLR defaults until something fills it.
 */
using NorreLio.Classes;
using System.ComponentModel;
using System.Windows.Forms;

namespace NorreLio.Integration
{
    /// <summary>
    /// No constructor is declared, so new CoOpts() gives false for every bool, 0 for every number,
    /// null for every string and the value 0 for every enum, whatever the attributes say. For
    /// example, ARPeriod1 reads 0, not 30, and TransFuture reads false, not true, until assigned.
    /// </summary>
    internal class CoOpts
    {
        /// <summary>
        /// Storage for Populated; it starts false and nothing in this class changes it, so it turns
        /// true only when something sets it through the property.
        /// </summary>
        bool populated;
        public bool Populated { get { return this.populated; } set { this.populated = value; } }
        /// <summary>
        /// Each attribute states the value a property grid or serializer treats as the default, so
        /// those tools can mark non-default values or skip writing unchanged ones; it has no effect
        /// on the stored value.
        /// </summary>
        [DefaultValue(false)]
        public bool MailReadReceipt { get; set; }
        [DefaultValue(false)]
        public bool MailHighPriority { get; set; }
        [DefaultValue(false)]
        public bool MailSendDirect { get; set; }
        /// <summary>
        /// The three AR periods carry ascending declared defaults of 30, 60 and 90; nothing here
        /// keeps assigned values in that order or in any range.
        /// </summary>
        [DefaultValue(30)]
        public int ARPeriod1 { get; set; }
        [DefaultValue(60)]
        public int ARPeriod2 { get; set; }
        [DefaultValue(90)]
        public int ARPeriod3 { get; set; }
        /// <summary>
        /// The AP periods mirror the AR ones, with the same 30, 60 and 90 defaults and the same
        /// lack of checks.
        /// </summary>
        [DefaultValue(30)]
        public int APPeriod1 { get; set; }
        [DefaultValue(60)]
        public int APPeriod2 { get; set; }
        [DefaultValue(90)]
        public int APPeriod3 { get; set; }
        /// <summary>
        /// The five note texts declare non-empty defaults, yet each property starts as null, so
        /// reading Length on one before it is assigned throws a NullReferenceException.
        /// </summary>
        [DefaultValue("Auto Sales Invoice Notes")]
        public string Notes_SI { get; set; }
        [DefaultValue("Auto Sales Order Notes")]
        public string Notes_SO { get; set; }
        [DefaultValue("Auto Sales Quotes Notes")]
        public string Notes_SQ { get; set; }
        [DefaultValue("Auto Purchase Invoice Notes")]
        public string Notes_PI { get; set; }
        [DefaultValue("Auto Purchase Order Notes")]
        public string Notes_PO { get; set; }
        [DefaultValue(7)]
        public int APRequiredDays { get; set; }
        [DefaultValue(7)]
        public int ARRequiredDays { get; set; }
        [DefaultValue(true)]
        public bool TransFuture { get; set; }
        [DefaultValue(true)]
        public bool SessionFuture { get; set; }
        [DefaultValue(false)]
        public bool SMSAutoSendReceive { get; set; }
        [DefaultValue(false)]
        public bool SMSAuto_SQ { get; set; }
        /// <summary>
        /// The declared default is the empty string, but the stored value starts as null;
        /// string.IsNullOrEmpty treats both alike, while a plain comparison with "" does not.
        /// </summary>
        [DefaultValue("")]
        public string SMSAuto_SQ_Message { get; set; }
        [DefaultValue(false)]
        public bool SMSAuto_SO { get; set; }
        [DefaultValue("")]
        public string SMSAuto_SO_Message { get; set; }
        [DefaultValue(false)]
        public bool SMSAuto_SI { get; set; }
        [DefaultValue("")]
        public string SMSAuto_SI_Message { get; set; }
        /// <summary>
        /// ARAllowPayments and APAllowPayments declare true as their default yet start false, as do
        /// the other true-default bools such as NegativeInventory and SendOutlook.
        /// </summary>
        [DefaultValue(true)]
        public bool ARAllowPayments { get; set; }
        [DefaultValue(true)]
        public bool APAllowPayments { get; set; }
        /// <summary>
        /// Enum-typed options name their declared default from enum members defined elsewhere; the
        /// stored value still starts at the enum's zero value until assigned.
        /// </summary>
        [DefaultValue(mSystemVariables.PL_CashBookStatus.PL_CashBookActive)]
        public mSystemVariables.PL_CashBookStatus CashStatus { get; set; }
        [DefaultValue(true)]
        public bool NegativeInventory { get; set; }
        [DefaultValue(false)]
        public bool NonIntegratedStock { get; set; }
        [DefaultValue(mEnums.PL_RefCheck.PL_RefCheck_Full)]
        public mEnums.PL_RefCheck ARReferenceChecking { get; set; }
        [DefaultValue(mEnums.PL_RefReq.PL_RefReq_InvReq)]
        public mEnums.PL_RefReq ARReferenceRequired { get; set; }
        [DefaultValue(false)]
        public bool SortInvByDesc { get; set; }
        [DefaultValue("Auto Purchase Requisition Notes")]
        public string Notes_PQ { get; set; }
        [DefaultValue(true)]
        public bool UseCredit { get; set; }
        /// <summary>
        /// CreditLimit is a decimal with a declared default of 100000; no validation happens here,
        /// so zero or negative limits can be stored.
        /// </summary>
        [DefaultValue(100000)]
        public decimal CreditLimit { get; set; }
        [DefaultValue(true)]
        public bool SendOutlook { get; set; }
        /// <summary>
        /// The SMTP group holds sender, host and credentials as plain strings, with the auth flag
        /// here and the SSL and port settings further down; nothing here validates the host or
        /// port.
        /// </summary>
        [DefaultValue("")]
        public string EmailFrom { get; set; }
        [DefaultValue("")]
        public string SMTP { get; set; }
        [DefaultValue(true)]
        public bool SMTPAuth { get; set; }
        [DefaultValue("")]
        public string SMTPUser { get; set; }
        [DefaultValue("")]
        public string SMTPPwd { get; set; }
        [DefaultValue(false)]
        public bool PCJournal { get; set; }
        [DefaultValue(false)]
        public bool PCInvAdj { get; set; }
        [DefaultValue(false)]
        public bool PCSales { get; set; }
        [DefaultValue(false)]
        public bool PCPurch { get; set; }
        [DefaultValue(false)]
        public bool JELinked { get; set; }
        [DefaultValue(false)]
        public bool SISessionOnly { get; set; }
        [DefaultValue(22)]
        public decimal CreditInterestRate { get; set; }
        [DefaultValue(false)]
        public bool ARBlockDesc { get; set; }
        [DefaultValue(false)]
        public bool ARBlockUnit { get; set; }
        [DefaultValue(true)]
        public bool ARFHQUseMarkup { get; set; }
        [DefaultValue(30)]
        public decimal ARFHQPercentage { get; set; }
        [DefaultValue(false)]
        public bool APBlockDesc { get; set; }
        [DefaultValue(false)]
        public bool APBlockUnit { get; set; }
        /// <summary>
        /// GLMode, SpellMode and several later options are bare ints rather than enums, so this
        /// class gives no meaning to their numbers and accepts any value.
        /// </summary>
        [DefaultValue(1)]
        public int GLMode { get; set; }
        [DefaultValue(0)]
        public int SpellMode { get; set; }
        [DefaultValue(mEnums.PL_Processing.PL_NoPreProcessing)]
        public mEnums.PL_Processing ARProcessDocs { get; set; }
        [DefaultValue(false)]
        public bool ARCreditRequestActive { get; set; }
        [DefaultValue(mEnums.PL_Processing.PL_NoPreProcessing)]
        public mEnums.PL_Processing APProcessDocs { get; set; }
        [DefaultValue(true)]
        public bool ARAutoApplyCreditNotes { get; set; }
        /// <summary>
        /// Has no storage of its own: get and set go straight to the static
        /// mSystemVariables.PL_UserDefinedFinancialCategory. Every CoOpts instance, and any other
        /// code using that static, therefore shares one value, and setting it on one instance
        /// changes it for all. Its declared default of false does not reset the static when an
        /// instance is created.
        /// </summary>
        [DefaultValue(false)]
        public bool UserDefinedFinancialCategory
        {
            get { return mSystemVariables.PL_UserDefinedFinancialCategory; }
            set { mSystemVariables.PL_UserDefinedFinancialCategory = value; }
        }
        [DefaultValue(mEnums.PL_CreditNoteReasonReq.PL_CreditNoteReasonReq_Mandatory)]
        public mEnums.PL_CreditNoteReasonReq ARCreditNoteReasonRequired { get; set; }
        [DefaultValue(false)]
        public bool APVendStockCodes { get; set; }
        [DefaultValue(mEnums.PL_SalesPersonReq.PL_SalesPersonReq_NotMandatory)]
        public mEnums.PL_SalesPersonReq ARSalesPersonRequired { get; set; }
        [DefaultValue(false)]
        public bool ItemNumConvActive { get; set; }
        [DefaultValue(mEnums.PL_DepartmentReq.PL_DepartmentReq_NotMandatory)]
        public mEnums.PL_DepartmentReq APDepartmentRequired { get; set; }
        [DefaultValue(mEnums.PL_DepartmentReq.PL_DepartmentReq_NotMandatory)]
        public mEnums.PL_DepartmentReq ARDepartmentRequired { get; set; }
        [DefaultValue(false)]
        public bool ARSplitPmtOnCOD { get; set; }
        [DefaultValue(mEnums.PL_APPartDeliveriesReq.PL_APPartDeliveriesReq_NotActive)]
        public mEnums.PL_APPartDeliveriesReq WHPartialDeliveries { get; set; }
        [DefaultValue(mEnums.PL_APOverReceivingReq.PL_APOverReceivingReq_NotActive)]
        public mEnums.PL_APOverReceivingReq WHAPOverReceiving { get; set; }
        [DefaultValue(false)]
        public bool ARBlockOrigInvReprint { get; set; }
        [DefaultValue(false)]
        public bool WHGRVBlindReceive { get; set; }
        [DefaultValue(mEnums.PL_RefCheck.PL_RefCheck_Full)]
        public mEnums.PL_RefCheck APReferenceChecking { get; set; }
        [DefaultValue(mEnums.PL_RefCheck.PL_RefCheck_Full)]
        public mEnums.PL_RefReq APReferenceRequired { get; set; }
        [DefaultValue(false)]
        public bool ARAutoPrintInvoices { get; set; }
        [DefaultValue(mEnums.PL_AuthorizationReq.PL_AuthorizationReq_NotRequired)]
        public mEnums.PL_AuthorizationReq APAuthenticationRequired { get; set; }
        [DefaultValue(mEnums.PL_AuthorizationReq.PL_AuthorizationReq_NotRequired)]
        public mEnums.PL_AuthorizationReq ARAuthenticationRequired { get; set; }
        [DefaultValue(mEnums.PL_AuthorizationReq.PL_AuthorizationReq_NotRequired)]
        public mEnums.PL_AuthorizationReq POSAuthenticationReqquired { get; set; }
        [DefaultValue(false)]
        public bool DSValidateDailySales { get; set; }
        [DefaultValue(false)]
        public bool ARClearDocument { get; set; }
        [DefaultValue(false)]
        public bool APClearDocument { get; set; }
        [DefaultValue(false)]
        public bool APAutoPrintInvoice { get; set; }
        [DefaultValue(false)]
        public bool WHAutoPrintDocument { get; set; }
        [DefaultValue(false)]
        public bool DSAutoPrintDocument { get; set; }
        [DefaultValue(false)]
        public bool StockTakeMethodActual { get; set; }
        [DefaultValue(mEntEnums.PL_CreateReturn.PL_CreateReturn_Not_Active)]
        public mEntEnums.PL_CreateReturn ARCreateReturn { get; set; }
        [DefaultValue(mEntEnums.PL_CreateReturn.PL_CreateReturn_Not_Active)]
        public mEntEnums.PL_CreateReturn APCreateReturn { get; set; }
        [DefaultValue(false)]
        public bool ARAllowProcessTotal { get; set; }
        [DefaultValue(false)]
        public bool APAllowProcessTotal { get; set; }
        [DefaultValue(false)]
        public bool PCRecPayJnl { get; set; }
        [DefaultValue(false)]
        public bool ProjSales { get; set; }
        [DefaultValue(false)]
        public bool ProjFHQuotes { get; set; }
        [DefaultValue(false)]
        public bool ProjPurch { get; set; }
        [DefaultValue(false)]
        public bool ProjGRV { get; set; }
        [DefaultValue(true)]
        public bool ProjAllowPostInactive { get; set; }
        [DefaultValue(true)]
        public bool DefaultUpdateBankInDetail { get; set; }
        [DefaultValue(false)]
        public bool ProjRecPayJnl { get; set; }
        [DefaultValue(false)]
        public bool APPmtRequiresApprovals { get; set; }
        [DefaultValue(false)]
        public bool CurrencyHasDecimal { get; set; }
        [DefaultValue(mEnums.PL_ARCreditBlockOnOverdueINV.PL_ARCreditBlockOnOverdueINV_NoBlock)]
        public mEnums.PL_ARCreditBlockOnOverdueINV BlockOnOverdueINV { get; set; }
        [DefaultValue(false)]
        public bool FHQRequireApproval { get; set; }
        /// <summary>
        /// Each ledger's code convention pairs an enum switch with two segments, each described by
        /// a character count (default 0) and a character-type string (default empty). This class
        /// does not check that counts are non-negative or that the segments agree with the switch.
        /// </summary>
        [DefaultValue(mEntEnums.PL_AccountNumberCodeCon.PL_AccountNumberCodeCon_NotActive)]
        public mEntEnums.PL_AccountNumberCodeCon ARCodeConvention { get; set; }
        [DefaultValue(0)]
        public int ARCodeConSeg1CharCount { get; set; }
        [DefaultValue("")]
        public string ARCodeConSeg1CharType { get; set; }
        [DefaultValue(0)]
        public int ARCodeConSeg2CharCount { get; set; }
        [DefaultValue("")]
        public string ARCodeConSeg2CharType { get; set; }
        [DefaultValue(mEntEnums.PL_AccountNumberCodeCon.PL_AccountNumberCodeCon_NotActive)]
        public mEntEnums.PL_AccountNumberCodeCon APCodeConvention { get; set; }
        [DefaultValue(0)]
        public int APCodeConSeg1CharCount { get; set; }
        [DefaultValue("")]
        public string APCodeConSeg1CharType { get; set; }
        [DefaultValue(0)]
        public int APCodeConSeg2CharCount { get; set; }
        [DefaultValue("")]
        public string APCodeConSeg2CharType { get; set; }
        [DefaultValue("REGULAR")]
        public string FHQPricelist { get; set; }
        [DefaultValue(false)]
        public bool ARWithholdingTax { get; set; }
        [DefaultValue(false)]
        public bool APWithholdingTax { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnSI { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnSO { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnSQ { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnSFHQ { get; set; }
        [DefaultValue(false)]
        public bool InvAdjustWHTransferCost { get; set; }
        [DefaultValue(false)]
        public bool ProjJournal { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnCR { get; set; }
        /// <summary>
        /// Both report timeouts are plain ints whose unit is not fixed here; the declared default
        /// for the VPN variant, 120, is larger than the ordinary one's 90.
        /// </summary>
        [DefaultValue(90)]
        public int ReportTimeout { get; set; }
        [DefaultValue(120)]
        public int ReportTimeoutVPN { get; set; }
        [DefaultValue(false)]
        public bool AutoInvokeGRV { get; set; }
        [DefaultValue(false)]
        public bool PCAllocPerc { get; set; }
        [DefaultValue(true)]
        public bool ARIncludeOpenOrdersInCreditLimit { get; set; }
        [DefaultValue(false)]
        public bool ARSalesPersonLevel { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnPI { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnPO { get; set; }
        [DefaultValue(false)]
        public bool InvImgOnPQ { get; set; }
        [DefaultValue(false)]
        public bool DisableAirtime { get; set; }
        [DefaultValue("")]
        public int AirtimeProvider { get; set; }
        [DefaultValue("")]
        public string AirtimeURL { get; set; }
        [DefaultValue("")]
        public string AirtimeAccountNo { get; set; }
        [DefaultValue("")]
        public string AirtimeUsername { get; set; }
        [DefaultValue("")]
        public string AirtimePassword { get; set; }
        [DefaultValue("")]
        public string AirtimeKey { get; set; }
        [DefaultValue(false)]
        public bool InvLotsOverUnder { get; set; }
        [DefaultValue(false)]
        public bool SMTPRequiresSSL { get; set; }
        /// <summary>
        /// The declared default of 25 is the standard SMTP port; turning on SMTPRequiresSSL does
        /// not change the port here, because the two are independent properties.
        /// </summary>
        [DefaultValue(25)]
        public int SMTPPortNumber { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnSI { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnSO { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnSQ { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnSFHQ { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnCR { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnPI { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnPO { get; set; }
        [DefaultValue(false)]
        public bool ExtDescOnPQ { get; set; }
        [DefaultValue(false)]
        public bool ARDefaultSP { get; set; }
        [DefaultValue(false)]
        public bool ARDefaultDepartment { get; set; }
        [DefaultValue(false)]
        public bool APDefaultDepartment { get; set; }
        [DefaultValue(false)]
        public bool AllowCreditWithVouchers { get; set; }
        [DefaultValue(false)]
        public bool CentersPOS { get; set; }
        [DefaultValue(false)]
        public bool POSEnableCenters { get; set; }
        [DefaultValue(false)]
        public bool POSEnableUDF { get; set; }
        [DefaultValue(false)]
        public bool POSEnableUpsell { get; set; }
        [DefaultValue(false)]
        public bool ARCompoundedInt { get; set; }
        [DefaultValue(0)]
        public int GPCalcInvLevel { get; set; }
        [DefaultValue(0)]
        public int GPCalcLPP { get; set; }
        /// <summary>
        /// OverCreditLimit and BlockOnOverdueORD are ints defaulting to 0, each paired with a bool
        /// Convert flag defaulting to false. The SI and SO credit-block limits below are doubles,
        /// unlike the decimal CreditLimit.
        /// </summary>
        [DefaultValue(0)]
        public int OverCreditLimit { get; set; }
        [DefaultValue(0)]
        public int BlockOnOverdueORD { get; set; }
        [DefaultValue(false)]
        public bool BlockOnOverdueORDConvert { get; set; }
        [DefaultValue(false)]
        public bool OverCreditLimitConvert { get; set; }
        [DefaultValue(0)]
        public double CreditBlockSILimit { get; set; }
        [DefaultValue(0)]
        public double CreditBlockSOLimit { get; set; }
        [DefaultValue(false)]
        public bool WHAutoAssignPT { get; set; }
        [DefaultValue(true)]
        public bool PROApprovalsPR { get; set; }
        [DefaultValue(false)]
        public bool PROApprovalsPO { get; set; }
        [DefaultValue(false)]
        public bool CustStockCodes { get; set; }
        /// <summary>
        /// The SSP group combines a decimal percentage with three int mode values, all defaulting
        /// to 0; no rounding or markup is computed in this class.
        /// </summary>
        [DefaultValue(0)]
        public decimal SSPPercentage { get; set; }
        [DefaultValue(0)]
        public int SSPMargMark { get; set; }
        [DefaultValue(0)]
        public int SSPUpdate { get; set; }
        [DefaultValue(0)]
        public int SSPRound { get; set; }
        [DefaultValue(false)]
        public bool ARReceiptsOnSalesOrder { get; set; }
        [DefaultValue(false)]
        public bool ARDropShipments { get; set; }
        /// <summary>
        /// AccrualProcess declares 1 as its default, but like every int here it starts at 0 until
        /// assigned.
        /// </summary>
        [DefaultValue(1)]
        public int AccrualProcess { get; set; }
        /// <summary>
        /// The three approval switches are independent bools; enabling one does not affect the
        /// others or the PROApprovals flags above.
        /// </summary>
        [DefaultValue(false)]
        public bool POApprovalsEnable { get; set; }
        [DefaultValue(false)]
        public bool CNApprovalsEnable { get; set; }
        [DefaultValue(false)]
        public bool JEApprovalsEnable { get; set; }
    }
}
