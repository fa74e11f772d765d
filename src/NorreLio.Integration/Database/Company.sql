-- The company database that the integration reads and writes: the tables and columns that
-- the SQL in 001 (NorreLio.Classes), 004 (NorreLio.Integration) and 002 uses, in plain T-SQL.
-- The accounting program that owns this database is not part of this repository; this is the
-- plainest schema that its SQL runs on, at the newest database version the code knows (1435,
-- release Update_2), so every version branch takes its newest path.
-- Column order matters where the code inserts without a column list or reads "select *" by
-- ordinal; there it follows those statements. Columns named <type>SpareN stand where such a
-- statement puts a fixed value, or reads nothing, in a column that the code never names.
-- Money amounts are money; quantities, rates, percentages and factors are decimal(19,6).
-- No identity columns: the code takes every ID as MAX + 1.

CREATE TABLE tblAccounts (
    intGLNumber int,
    strDesc nvarchar(500),
    intAccType int,
    intGroupCode int,
    intAccClass int,
    bitInactive bit DEFAULT 0,
    decOpenBalance money DEFAULT 0,
    decBalance money DEFAULT 0,
    decOpenBalanceLY money DEFAULT 0,
    decEndBalanceLY money DEFAULT 0,
    bitBank bit DEFAULT 0,
    bitRecon bit DEFAULT 0,
    bitInventory bit DEFAULT 0,
    bitBudget bit DEFAULT 0,
    bitUsed bit DEFAULT 0,
    bitUsedLY bit DEFAULT 0,
    bitLinkREarnings bit DEFAULT 0,
    bitLinkCEarnings bit DEFAULT 0,
    bitLinkAP bit DEFAULT 0,
    bitLinkPurDisc bit DEFAULT 0,
    bitLinkAR bit DEFAULT 0,
    bitLinkSalesDisc bit DEFAULT 0,
    bitLinkAssCosts bit DEFAULT 0,
    bitLinkAdjWriteOff bit DEFAULT 0,
    bitIsLinkedAccount bit DEFAULT 0,
    bitDefBank bit DEFAULT 0,
    bitLinkDeposit bit DEFAULT 0,
    bitLinkPrePay bit DEFAULT 0,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    bitLinkExc bit DEFAULT 0,
    bitAllowCenterAlloc bit DEFAULT 0,
    intChequeNo int,
    strCurrency nvarchar(100),
    decOpenBalanceF money DEFAULT 0,
    decBalanceF money DEFAULT 0,
    decOpenBalanceLYF money DEFAULT 0,
    decEndBalanceLYF money DEFAULT 0,
    bitLinkGRV bit DEFAULT 0,
    bitLinkAddCost bit DEFAULT 0,
    PRIMARY KEY (intGLNumber)
);

CREATE TABLE tblAccountSets (
    strAcctSet nvarchar(100),
    intGLAsset int,
    intGLRevenue int,
    intGLExpCOGS int,
    intGLVariance int,
    blnService bit DEFAULT 0,
    blnInactive bit DEFAULT 0,
    PRIMARY KEY (strAcctSet)
);

CREATE TABLE tblAccountsHist (
    intGLNumber int,
    strDesc nvarchar(500),
    intAccType int,
    intGroupCode int,
    intAccClass int,
    bitInactive bit DEFAULT 0,
    decOpenBalance money DEFAULT 0,
    decBalance money DEFAULT 0,
    decOpenBalanceLY money DEFAULT 0,
    decEndBalanceLY money DEFAULT 0,
    bitBank bit DEFAULT 0,
    bitRecon bit DEFAULT 0,
    bitInventory bit DEFAULT 0,
    bitBudget bit DEFAULT 0,
    bitUsed bit DEFAULT 0,
    bitUsedLY bit DEFAULT 0,
    bitLinkREarnings bit DEFAULT 0,
    bitLinkCEarnings bit DEFAULT 0,
    bitLinkAP bit DEFAULT 0,
    bitLinkPurDisc bit DEFAULT 0,
    bitLinkAR bit DEFAULT 0,
    bitLinkSalesDisc bit DEFAULT 0,
    bitLinkAssCosts bit DEFAULT 0,
    bitLinkAdjWriteOff bit DEFAULT 0,
    bitIsLinkedAccount bit DEFAULT 0,
    bitDefBank bit DEFAULT 0,
    bitLinkDeposit bit DEFAULT 0,
    bitLinkPrePay bit DEFAULT 0,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    bitLinkExc bit DEFAULT 0,
    bitAllowCenterAlloc bit DEFAULT 0,
    intChequeNo int,
    strCurrency nvarchar(100),
    decOpenBalanceF money DEFAULT 0,
    decBalanceF money DEFAULT 0,
    decOpenBalanceLYF money DEFAULT 0,
    decEndBalanceLYF money DEFAULT 0,
    bitLinkGRV bit DEFAULT 0,
    bitLinkAddCost bit DEFAULT 0,
    PRIMARY KEY (intGLNumber)
);

CREATE TABLE tblAccountsLY (
    intGLNumber int,
    strDesc nvarchar(500),
    intAccType int,
    intGroupCode int,
    intAccClass int,
    bitInactive bit DEFAULT 0,
    decOpenBalance money DEFAULT 0,
    decBalance money DEFAULT 0,
    decOpenBalanceLY money DEFAULT 0,
    decEndBalanceLY money DEFAULT 0,
    bitBank bit DEFAULT 0,
    bitRecon bit DEFAULT 0,
    bitInventory bit DEFAULT 0,
    bitBudget bit DEFAULT 0,
    bitUsed bit DEFAULT 0,
    bitUsedLY bit DEFAULT 0,
    bitLinkREarnings bit DEFAULT 0,
    bitLinkCEarnings bit DEFAULT 0,
    bitLinkAP bit DEFAULT 0,
    bitLinkPurDisc bit DEFAULT 0,
    bitLinkAR bit DEFAULT 0,
    bitLinkSalesDisc bit DEFAULT 0,
    bitLinkAssCosts bit DEFAULT 0,
    bitLinkAdjWriteOff bit DEFAULT 0,
    bitIsLinkedAccount bit DEFAULT 0,
    bitDefBank bit DEFAULT 0,
    bitLinkDeposit bit DEFAULT 0,
    bitLinkPrePay bit DEFAULT 0,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    bitLinkExc bit DEFAULT 0,
    bitAllowCenterAlloc bit DEFAULT 0,
    intChequeNo int,
    strCurrency nvarchar(100),
    decOpenBalanceF money DEFAULT 0,
    decBalanceF money DEFAULT 0,
    decOpenBalanceLYF money DEFAULT 0,
    decEndBalanceLYF money DEFAULT 0,
    bitLinkGRV bit DEFAULT 0,
    bitLinkAddCost bit DEFAULT 0,
    PRIMARY KEY (intGLNumber)
);

CREATE TABLE tblAccountsSec (
    intGLNumber int,
    strUserName nvarchar(100)
);

CREATE TABLE tblBankRecTrans (
    strSource nvarchar(100),
    lngJourID bigint,
    intLineNum int,
    dteJourDate datetime
);

CREATE TABLE tblCenters (
    strLvl1 nvarchar(100),
    strLvl2 nvarchar(100),
    strLvl3 nvarchar(100),
    strLvl4 nvarchar(100),
    strLvl5 nvarchar(100),
    strSpare1 nvarchar(100),
    strSpare2 nvarchar(100),
    strSpare3 nvarchar(100),
    strSpare4 nvarchar(100),
    strSpare5 nvarchar(100),
    strSpare6 nvarchar(100),
    strSpare7 nvarchar(100),
    strSpare8 nvarchar(100),
    strSpare9 nvarchar(100),
    strSpare10 nvarchar(100),
    strSpare11 nvarchar(100),
    strSpare12 nvarchar(100),
    strSpare13 nvarchar(100),
    strSpare14 nvarchar(100),
    strSpare15 nvarchar(100),
    strSpare16 nvarchar(100),
    strSpare17 nvarchar(100),
    strSpare18 nvarchar(100),
    strSpare19 nvarchar(100),
    strSpare20 nvarchar(100),
    strSpare21 nvarchar(100),
    strSpare22 nvarchar(100),
    strSpare23 nvarchar(100),
    strSpare24 nvarchar(100),
    strSpare25 nvarchar(100),
    strSpare26 nvarchar(100),
    strSpare27 nvarchar(100),
    strSpare28 nvarchar(100),
    strSpare29 nvarchar(100),
    bitInactive bit DEFAULT 0,
    uidCenterID uniqueidentifier
);

CREATE TABLE tblCentersT (
    strTemplate nvarchar(100),
    strDesc nvarchar(500),
    bitInactive bit DEFAULT 0
);

CREATE TABLE tblCentersTDT (
    strTemplate nvarchar(100),
    uidCenterID uniqueidentifier,
    decPerc decimal(19,6) DEFAULT 0
);

CREATE TABLE tblCompany (
    strName nvarchar(100),
    strCountry nvarchar(100),
    dteEarliestTran datetime,
    dteYearStarts datetime,
    dteYearEnds datetime,
    dteLYStarted datetime,
    dteLYEnded datetime
);

CREATE TABLE tblCoOpts (
    decBlockOverCreditLimitINV money DEFAULT 0,
    intBlockOverCreditLimitINV int,
    intBlockOnOverdueINV int,
    intBlockOnOverdueORD int,
    bitBlockOnOverdueORDConvert bit DEFAULT 0,
    decCreditBlockSILimit money DEFAULT 0,
    intAPPartDeliveries int,
    intAPOverReceiving int,
    bitGRVBlindReceive bit DEFAULT 0,
    bitAPClearDocs bit DEFAULT 0,
    bitWHAutoPrintInv bit DEFAULT 0,
    bitProjGRV bit DEFAULT 0,
    bitActivateProcessingDocument bit DEFAULT 0,
    bitNegInv bit DEFAULT 0,
    bitNegInvMovingAvg bit DEFAULT 0,
    bitInvImgExcludeAPI bit DEFAULT 0,
    strDimUnitOfMeasure nvarchar(100),
    bitARReceiptsOnSalesOrder bit DEFAULT 0,
    bitAPAllowPayments bit DEFAULT 0,
    intAPCodeConSeg1CharCount int,
    strAPCodeConSeg1CharType nvarchar(100),
    intAPCodeConSeg2CharCount int,
    strAPCodeConSeg2CharType nvarchar(100),
    intAPCodeConvention int,
    intAPDepartmentRequired int,
    intAPReferenceChecking int,
    intAPReferenceRequired int,
    intAPRequiredDays int,
    bitARAllowPayments bit DEFAULT 0,
    intARCodeConSeg1CharCount int,
    strARCodeConSeg1CharType nvarchar(100),
    intARCodeConSeg2CharCount int,
    strARCodeConSeg2CharType nvarchar(100),
    intARCodeConvention int,
    intARDepartmentRequired int,
    intARRequiredDays int,
    bitARSalesPersonLevel bit DEFAULT 0,
    intARSalesPersonRequired int,
    bitCNApprovalsEnable bit DEFAULT 0,
    decCreditInterestRate decimal(19,6) DEFAULT 0,
    decCreditLimit money DEFAULT 0,
    bitDefaultUpdateBankInDetail bit DEFAULT 0,
    bitFHQRequireApproval bit DEFAULT 0,
    strNotes_PI nvarchar(4000),
    strNotes_PO nvarchar(4000),
    strNotes_SI nvarchar(4000),
    bitUseCredit bit DEFAULT 0
);

CREATE TABLE tblCountries (
    strCountryCode nvarchar(100),
    strDisplayName nvarchar(100),
    PRIMARY KEY (strCountryCode)
);

CREATE TABLE tblCurrency (
    strCurrency nvarchar(100),
    strCurrencyName nvarchar(100),
    strSymbol nvarchar(100),
    bitTrailingSymbol bit DEFAULT 0,
    strThousandsSep nvarchar(100),
    strDecimalSymbol nvarchar(100),
    intDecimals int,
    strCentsName nvarchar(100),
    bitHome bit DEFAULT 0,
    PRIMARY KEY (strCurrency)
);

CREATE TABLE tblCurrencyRates (
    strCurrency nvarchar(100),
    dteDate datetime,
    decRate decimal(19,6) DEFAULT 0
);

CREATE TABLE tblCustomerCat (
    strCustCategory nvarchar(100),
    strDesc nvarchar(500),
    bitInactive bit DEFAULT 0,
    bitHP bit DEFAULT 0,
    bitDefDep bit DEFAULT 0,
    bitDefIns bit DEFAULT 0,
    bitDefFinChrge bit DEFAULT 0,
    decInstallSaleFC money DEFAULT 0,
    strInstallSaleTaxCode nvarchar(100),
    decArrPenalty money DEFAULT 0,
    PRIMARY KEY (strCustCategory)
);

CREATE TABLE tblCustomerEx (
    strTaxName nvarchar(100),
    strCustName nvarchar(200)
);

CREATE TABLE tblCustomerLoc (
    strCustName nvarchar(200),
    strLocName nvarchar(100),
    strStreet1 nvarchar(100),
    strStreet2 nvarchar(100),
    strCity nvarchar(100),
    strProvince nvarchar(100),
    strPostal nvarchar(100),
    strCountry nvarchar(100),
    strDelRouteCode nvarchar(100),
    strCountryCode nvarchar(100),
    strSalesName nvarchar(100),
    strDelMethodCode nvarchar(100),
    decDistance money DEFAULT 0,
    strNumber nvarchar(100),
    geoCoord nvarchar(100),
    PRIMARY KEY (strCustName, strLocName)
);

CREATE TABLE tblCustomers (
    strCustName nvarchar(200),
    strStreet1 nvarchar(100),
    strStreet2 nvarchar(100),
    strCity nvarchar(100),
    strProvince nvarchar(100),
    strPostal nvarchar(100),
    strPhone nvarchar(100),
    strCellPhone nvarchar(100),
    strFax nvarchar(100),
    strEmail nvarchar(250),
    strVAT nvarchar(100),
    strCK nvarchar(100),
    decBalDue money DEFAULT 0,
    decYTDPurch money DEFAULT 0,
    decOpenOrders money DEFAULT 0,
    intDelMethod int,
    bitCreditCtrl bit DEFAULT 0,
    decCreditLimit money DEFAULT 0,
    bitCreditHold bit DEFAULT 0,
    bitInactive bit DEFAULT 0,
    dteUpdated datetime,
    strContact nvarchar(100),
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strTaxCode nvarchar(100),
    dteSince datetime,
    strNotes nvarchar(4000),
    strPricelist nvarchar(100),
    uID uniqueidentifier,
    decIntRate decimal(19,6) DEFAULT 0,
    strCustDesc nvarchar(500),
    strCountry nvarchar(100),
    strTerm nvarchar(100),
    intDept int,
    strCurrency nvarchar(100),
    decBalDueF money DEFAULT 0,
    decYTDPurchF money DEFAULT 0,
    decOpenOrdersF money DEFAULT 0,
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strEmailInv nvarchar(250),
    strEmailStat nvarchar(250),
    strCustCategory nvarchar(100),
    strCountryCode nvarchar(100),
    strTenderType nvarchar(100),
    decTradeDiscPerc decimal(19,6) DEFAULT 0,
    decCreditLimitOverride money DEFAULT 0,
    dteCreditLimitExpiryDate datetime,
    intPartialBackorders int,
    bitWithholdTax bit DEFAULT 0,
    strWithholdTaxCode nvarchar(100),
    strINVFormDocName nvarchar(100),
    strORDFormDocName nvarchar(100),
    bitMatrixType bit DEFAULT 0,
    strMatrixType nvarchar(100),
    strParentCust nvarchar(100),
    strValueBased nvarchar(100),
    bitInvWorkflowNew bit DEFAULT 0,
    bitInvWorkflowDA bit DEFAULT 0,
    bitInvWorkflowSO bit DEFAULT 0,
    strWebsite nvarchar(200),
    strRSTTerminalSync nvarchar(100),
    strContact2 nvarchar(100),
    strSuburb nvarchar(100),
    strEmailOso nvarchar(250),
    intNAPrintMethod int,
    strDelMethodCode nvarchar(100),
    strField13 nvarchar(100),
    strField14 nvarchar(100),
    strField15 nvarchar(100),
    strField16 nvarchar(100),
    strFacebook nvarchar(100),
    strLinkedIn nvarchar(100),
    strField17 nvarchar(100),
    strField18 nvarchar(100),
    bitExclCommission bit DEFAULT 0,
    streComPassword nvarchar(50),
    dteRowUpdated datetime,
    geoCoord nvarchar(100),
    intGLNumberAR int,
    intGLNumberDeposit int,
    imgPicture image,
    strDocPassword nvarchar(100),
    PRIMARY KEY (strCustName)
);

CREATE TABLE tblCustomerSales (
    strCustName nvarchar(200),
    strSalesName nvarchar(100)
);

CREATE TABLE tblCustTrans (
    lngCustTrID bigint,
    strCustName nvarchar(200),
    dteSystemDate datetime,
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strInvDocID nvarchar(100),
    strInvDepNumber nvarchar(100),
    strSoNumber nvarchar(100),
    intTransType int,
    decInvAmount money DEFAULT 0,
    decInvAmountF money DEFAULT 0,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    bitDocReRated bit DEFAULT 0,
    dteReRated datetime,
    decReRateCumltveValue decimal(19,6) DEFAULT 0,
    bitSettled bit DEFAULT 0,
    decDiscAvail money DEFAULT 0,
    decDiscAvailF money DEFAULT 0,
    dteDiscExpires datetime,
    dteDueDate datetime,
    strJEDocID nvarchar(100),
    strOrdDocID nvarchar(100)
);

CREATE TABLE tblCustTransDT (
    dteJournalDate datetime,
    lngCustTrID bigint,
    lngCustPayID bigint,
    decAmount money DEFAULT 0,
    intTransType int,
    decAmtOwingAtTime money DEFAULT 0,
    bitReversed bit DEFAULT 0,
    dteIntDate datetime,
    decAmountF money DEFAULT 0,
    decAmtOwingAtTimeF money DEFAULT 0,
    bitIsForeign bit DEFAULT 0
);

CREATE TABLE tblDepartments (
    intDept int,
    strDesc nvarchar(500),
    PRIMARY KEY (intDept)
);

CREATE TABLE tblInv (
    strPartNumber nvarchar(100),
    strDesc nvarchar(500),
    intType int,
    strCategory nvarchar(100),
    intExpAcct int,
    decCostOnPO money DEFAULT 0,
    bitUseLPPOnPO bit DEFAULT 0,
    intReorderQty int,
    strBuyUnit nvarchar(100),
    strStockUnit nvarchar(100),
    decBuyToStock decimal(19,6) DEFAULT 0,
    bitAllowPriceChg bit DEFAULT 0,
    dteDateLastSale datetime,
    dteLastPurchase datetime,
    decLastPPUnit money DEFAULT 0,
    dteLastUpdated datetime,
    bitUseBOM bit DEFAULT 0,
    intBOMQty int,
    strAddInfo nvarchar(4000),
    bitInactive bit DEFAULT 0,
    decSumAvail money DEFAULT 0,
    decSumAlloc money DEFAULT 0,
    decSumOnHand money DEFAULT 0,
    decSumValue money DEFAULT 0,
    decSumOnOrder money DEFAULT 0,
    decSumOpenQty decimal(19,6) DEFAULT 0,
    decSumOpenValue money DEFAULT 0,
    decSumValYearStart money DEFAULT 0,
    decSumQtyYearStart decimal(19,6) DEFAULT 0,
    decSumAmtSoldYTD money DEFAULT 0,
    decSumAmtSoldLY money DEFAULT 0,
    decSumQtySoldYTD decimal(19,6) DEFAULT 0,
    decSumQtySoldLY decimal(19,6) DEFAULT 0,
    decSumCOGSYTD money DEFAULT 0,
    decSumCOGSLY money DEFAULT 0,
    intSumNumTransYTD int,
    intSumNumTransLY int,
    bitAutoBuild bit DEFAULT 0,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strBarCode nvarchar(300),
    decStandardCost money DEFAULT 0,
    bitItemNumConvUsed bit DEFAULT 0,
    strSellUnit nvarchar(100),
    strSellStockUnit nvarchar(100),
    decSellFromStock decimal(19,6) DEFAULT 0,
    strItemSegment1 nvarchar(100),
    strItemSegment2 nvarchar(100),
    strItemSegment3 nvarchar(100),
    strItemSegment4 nvarchar(100),
    strInvNumConv nvarchar(100),
    bitInvSerialType bit DEFAULT 0,
    strInvSerialType nvarchar(100),
    decRepairCharge money DEFAULT 0,
    strBarCode2 nvarchar(300),
    bitVoucherEnabled bit DEFAULT 0,
    strVoucherCode nvarchar(100),
    decDefSaleQty decimal(19,6) DEFAULT 0,
    strExtendedDesc nvarchar(4000),
    bitInvExtDescOnSI bit DEFAULT 0,
    bitInvExtDescOnSO bit DEFAULT 0,
    bitInvExtDescOnSQ bit DEFAULT 0,
    bitInvExtDescOnSFHQ bit DEFAULT 0,
    bitInvExtDescOnCR bit DEFAULT 0,
    bitInvExtDescOnPI bit DEFAULT 0,
    bitInvExtDescOnPO bit DEFAULT 0,
    bitInvExtDescOnPQ bit DEFAULT 0,
    bitWebstoreItem bit DEFAULT 0,
    strDimProCode nvarchar(100),
    strRSTTerminalSync nvarchar(100),
    intDecimalQuantity int,
    strBOMNotes nvarchar(4000),
    bitInvExtDescOnBRQ bit DEFAULT 0,
    decMass decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0,
    strUnitOfMeasure nvarchar(100),
    decW decimal(19,6) DEFAULT 0,
    decH decimal(19,6) DEFAULT 0,
    decD decimal(19,6) DEFAULT 0,
    decCube decimal(19,6) DEFAULT 0,
    decFactor decimal(19,6) DEFAULT 0,
    bitOtherCmp bit DEFAULT 0,
    decSumManuf money DEFAULT 0,
    bitAutoBuildSameLoc bit DEFAULT 0,
    intSpare1 int,
    intSpare2 int,
    intSpare3 int,
    intSpare4 int,
    intSpare5 int,
    intSpare6 int,
    intSpare7 int,
    intSpare8 int,
    intSpare9 int,
    intSpare10 int,
    intSpare11 int,
    strAcctSet nvarchar(100),
    intSpare12 int,
    intSpare13 int,
    strBinLoc nvarchar(100),
    strSpare1 nvarchar(100),
    decSpare1 money DEFAULT 0,
    strSubCategoryGroup nvarchar(100),
    intSpare14 int,
    strSpare2 nvarchar(100),
    intSpare15 int,
    intSpare16 int,
    dteSpare1 datetime,
    intSpare17 int,
    strSpare3 nvarchar(100),
    intSpare18 int,
    strSpare4 nvarchar(100),
    strSpare5 nvarchar(100),
    strSpare6 nvarchar(100),
    strSpare7 nvarchar(100),
    strSpare8 nvarchar(100),
    strSpare9 nvarchar(100),
    strSpare10 nvarchar(100),
    PRIMARY KEY (strPartNumber)
);

CREATE TABLE tblInvAdjDoc (
    strAdjDocID nvarchar(100),
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strLocName nvarchar(100),
    strComment nvarchar(200),
    intAccount int,
    decTotal money DEFAULT 0,
    intDept int
);

CREATE TABLE tblInvAdjDocDT (
    intLineNo int,
    strPartNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    decUnitCost money DEFAULT 0,
    decAmount money DEFAULT 0,
    strAdjDocID nvarchar(100)
);

CREATE TABLE tblInvBOM (
    strPartItemNumber nvarchar(100),
    intQtyToUse int,
    strLocName nvarchar(100),
    strPartNumber nvarchar(100)
);

CREATE TABLE tblInvCat (
    strCategory nvarchar(100),
    strDesc nvarchar(500),
    bitInactive bit DEFAULT 0,
    decMinMarginPerc decimal(19,6) DEFAULT 0,
    bitUseMinMarginPerc bit DEFAULT 0,
    intMinMarginAction int,
    PRIMARY KEY (strCategory)
);

CREATE TABLE tblInvEx (
    strTaxName nvarchar(100),
    strPartNumber nvarchar(100)
);

CREATE TABLE tblInvExt (
    strPartNumber nvarchar(100),
    strLocName nvarchar(100),
    decAvail money DEFAULT 0,
    decAlloc money DEFAULT 0,
    decOnHand money DEFAULT 0,
    decValue money DEFAULT 0,
    decOnOrder money DEFAULT 0,
    decOpenQty decimal(19,6) DEFAULT 0,
    decOpenValue money DEFAULT 0,
    intReorderPoint int,
    strAcctSet nvarchar(100),
    strBinLoc nvarchar(100),
    decMaxLevel money DEFAULT 0,
    decMinLevel money DEFAULT 0,
    decManuf money DEFAULT 0,
    bitDefault bit DEFAULT 0,
    decSpare1 money DEFAULT 0,
    dteRowUpdated datetime,
    PRIMARY KEY (strPartNumber, strLocName)
);

CREATE TABLE tblInvExtBin (
    strPartNumber nvarchar(100),
    strLocName nvarchar(100),
    lngBinID bigint,
    decAvail money DEFAULT 0,
    decAlloc money DEFAULT 0,
    decOnHand money DEFAULT 0,
    decMaximumQty decimal(19,6) DEFAULT 0,
    bitAllowed bit DEFAULT 0,
    bitDefault bit DEFAULT 0,
    dteRowUpdated datetime,
    decOpenQty decimal(19,6) DEFAULT 0,
    decOpenValue money DEFAULT 0
);

CREATE TABLE tblInvImg (
    lngID bigint,
    strPartNumber nvarchar(100),
    imgImage image,
    bitDefault bit DEFAULT 0
);

CREATE TABLE tblInvIntReqDoc (
    strLocName nvarchar(100),
    strInvIntReqDocID nvarchar(100),
    bitCleared bit DEFAULT 0
);

CREATE TABLE tblInvIntReqDocDT (
    strPartNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    strInvIntReqDocID nvarchar(100)
);

CREATE TABLE tblInvLoc (
    strLocName nvarchar(100),
    strDesc nvarchar(500),
    bitDefault bit DEFAULT 0,
    intType int,
    bitCustSales bit DEFAULT 0,
    bitCustReturn bit DEFAULT 0,
    bitVendReceive bit DEFAULT 0,
    bitVendReturn bit DEFAULT 0,
    PRIMARY KEY (strLocName)
);

CREATE TABLE tblInvLocBin (
    lngID bigint,
    strLocName nvarchar(100),
    strBinCode nvarchar(100)
);

CREATE TABLE tblInvLocSec (
    strUserName nvarchar(100),
    strLocName nvarchar(100)
);

CREATE TABLE tblInvoiceDoc (
    strInvDocID nvarchar(100),
    lngInvTrackID bigint,
    lngJourID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    dteRequired datetime,
    strUserName nvarchar(100),
    strCustName nvarchar(200),
    strSoldTo nvarchar(500),
    strShipTo nvarchar(500),
    strReference nvarchar(200),
    decSubTotal money DEFAULT 0,
    decVAT money DEFAULT 0,
    decTotal money DEFAULT 0,
    bitFromSO bit DEFAULT 0,
    strOrdDocID nvarchar(100),
    bitHistoryTrans bit DEFAULT 0,
    strNotes nvarchar(4000),
    bitPrinted bit DEFAULT 0,
    bitEmailed bit DEFAULT 0,
    intPaidBy int,
    intAccount int,
    strSalesName nvarchar(100),
    strAddInfo nvarchar(4000),
    bitReserved bit DEFAULT 0,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decSubTotalF money DEFAULT 0,
    decVATF money DEFAULT 0,
    decTotalF money DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    strTerm nvarchar(100),
    intDept int,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strSubFormated nvarchar(100),
    strVATFormatted nvarchar(100),
    strTotFormatted nvarchar(100),
    dteField13 datetime,
    dteField14 datetime,
    decDiscPerc decimal(19,6) DEFAULT 0,
    decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0,
    strDiscFormatted nvarchar(100),
    strOrdFQDocID nvarchar(100),
    strStatusTypeCode nvarchar(100),
    strCNReasonCode nvarchar(100),
    bitBookmark bit DEFAULT 0,
    dteSystemDateTime datetime,
    strPaidBy nvarchar(100),
    intSentDoc int,
    strVAT nvarchar(100),
    strDelMethodCode nvarchar(100),
    decTotalWeight decimal(19,6) DEFAULT 0,
    decTotalVolWeight decimal(19,6) DEFAULT 0,
    decDeliveryCost money DEFAULT 0,
    decDeliveryCostF money DEFAULT 0,
    strDeliveryCostFormatted nvarchar(100),
    bitShipmentsAuditTrail bit DEFAULT 0,
    intRevisionNumber int,
    strStoreNumber nvarchar(100),
    strEDI nvarchar(100),
    bitNoPODRequired bit DEFAULT 0,
    intSalesAccrualProcess int,
    bitIsFromWorkshop bit DEFAULT 0,
    bitNewsSubscribed bit DEFAULT 0,
    strEmail nvarchar(250),
    intDocumentSourceModules int,
    strLPO nvarchar(100),
    varDocumentSignature image,
    strBuyerName nvarchar(100)
);

CREATE TABLE tblInvoiceDocDT (
    strInvDocID nvarchar(100),
    intLineNo int,
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    strPartDesc nvarchar(500),
    decQty decimal(19,6) DEFAULT 0,
    strUnit nvarchar(100),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decLineTotExc money DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    decPriceEaInc money DEFAULT 0,
    decLineTotInc money DEFAULT 0,
    strTaxCode nvarchar(100),
    imgTaxObj image,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    strInvField1 nvarchar(100),
    strInvField2 nvarchar(100),
    strInvField3 nvarchar(100),
    strInvField4 nvarchar(100),
    strInvField5 nvarchar(100),
    strInvField6 nvarchar(100),
    strLineField1 nvarchar(100),
    strLineField2 nvarchar(100),
    strLineField3 nvarchar(100),
    strLineField4 nvarchar(100),
    strLineField5 nvarchar(100),
    strLineField6 nvarchar(100),
    strLineField7 nvarchar(100),
    strLineField8 nvarchar(100),
    strLineField9 nvarchar(100),
    strLineField10 nvarchar(100),
    strLineField11 nvarchar(100),
    strLineField12 nvarchar(100),
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineDiscAmt money DEFAULT 0,
    decLineDiscAmtF money DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    decStockQty decimal(19,6) DEFAULT 0,
    strStockUnit nvarchar(100),
    decStandardCost money DEFAULT 0,
    decLastPPUnit money DEFAULT 0,
    strSalesName nvarchar(100),
    decCOGS money DEFAULT 0,
    decSOQty decimal(19,6) DEFAULT 0,
    decSOQtyRemain decimal(19,6) DEFAULT 0,
    strPartExtendedDesc nvarchar(4000),
    decItemWeight decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0,
    bitContainerItem bit DEFAULT 0,
    bitDelCost bit DEFAULT 0,
    intSpare1 int,
    uidTransactionFieldID uniqueidentifier,
    uidContainerItem uniqueidentifier,
    decUsedQty decimal(19,6) DEFAULT 0,
    intSpare2 int,
    strSpare1 nvarchar(100),
    strSpare2 nvarchar(100),
    intSpare3 int,
    strSpare3 nvarchar(100),
    strSpare4 nvarchar(100),
    intSpare4 int
);

CREATE TABLE tblInvoiceDocDTBin (
    strInvDocID nvarchar(100),
    intLineNo int,
    lngBinID bigint,
    decQty decimal(19,6) DEFAULT 0
);

CREATE TABLE tblInvoiceDocDTSerial (
    strInvDocID nvarchar(100),
    intLineNo int,
    strSerialNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    strUnit nvarchar(100),
    lngID bigint,
    bitExpiryDate bit DEFAULT 0,
    dteExpiryDate datetime,
    intSerialLotType int,
    lngBinID bigint
);

CREATE TABLE tblInvoiceDocP (
    strInvPDocID nvarchar(100),
    lngInvTrackID bigint,
    lngJourID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    dteRequired datetime,
    strUserName nvarchar(100),
    strVendName nvarchar(200),
    strShipTo nvarchar(500),
    strVendInvNo nvarchar(100),
    decSubTotal money DEFAULT 0,
    decVAT money DEFAULT 0,
    decTotal money DEFAULT 0,
    bitFromPO bit DEFAULT 0,
    strOrdPDocID nvarchar(100),
    strSourceMOP nvarchar(100),
    bitHistoryTrans bit DEFAULT 0,
    strNotes nvarchar(4000),
    bitPrinted bit DEFAULT 0,
    bitEmailed bit DEFAULT 0,
    intPaidBy int,
    intAccount int,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decSubTotalF money DEFAULT 0,
    decVATF money DEFAULT 0,
    decTotalF money DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    strTerm nvarchar(100),
    intDept int,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strSubFormated nvarchar(100),
    strVATFormatted nvarchar(100),
    strTotFormatted nvarchar(100),
    decDiscPerc decimal(19,6) DEFAULT 0,
    decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0,
    strDiscFormatted nvarchar(100),
    strOrdFQDocID nvarchar(100),
    bitFQConvert bit DEFAULT 0,
    bitSOCopy bit DEFAULT 0,
    bitSOCopyMulti bit DEFAULT 0,
    strStatusTypeCode nvarchar(100),
    bitBookmark bit DEFAULT 0,
    strAddInfo nvarchar(4000),
    strReference nvarchar(200),
    strPaidBy nvarchar(100),
    decNetItemWeight decimal(19,6) DEFAULT 0,
    decNetVolumetricWeight decimal(19,6) DEFAULT 0,
    intSpare1 int,
    intSpare2 int,
    strBuyerName nvarchar(50)
);

CREATE TABLE tblInvoiceDocPDT (
    strInvPDocID nvarchar(100),
    intLineNo int,
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    strPartDesc nvarchar(500),
    decBuyQty decimal(19,6) DEFAULT 0,
    strBuyUnit nvarchar(100),
    decStockQty decimal(19,6) DEFAULT 0,
    strStockUnit nvarchar(100),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decLineTotExc money DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    strTaxCode nvarchar(100),
    decEaIncTax money DEFAULT 0,
    decTotIncTax money DEFAULT 0,
    imgTaxObj image,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    strInvField1 nvarchar(100),
    strInvField2 nvarchar(100),
    strInvField3 nvarchar(100),
    strInvField4 nvarchar(100),
    strInvField5 nvarchar(100),
    strInvField6 nvarchar(100),
    strLineField1 nvarchar(100),
    strLineField2 nvarchar(100),
    strLineField3 nvarchar(100),
    strLineField4 nvarchar(100),
    strLineField5 nvarchar(100),
    strLineField6 nvarchar(100),
    strLineField7 nvarchar(100),
    strLineField8 nvarchar(100),
    strLineField9 nvarchar(100),
    strLineField10 nvarchar(100),
    strLineField11 nvarchar(100),
    strLineField12 nvarchar(100),
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineDiscAmt money DEFAULT 0,
    decLineDiscAmtF money DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    strOrdSODocID nvarchar(100),
    strPartExtendedDesc nvarchar(4000),
    decItemWeight decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0,
    uidTransactionFieldID uniqueidentifier,
    intSpare1 int,
    strSpare1 nvarchar(100),
    strSpare2 nvarchar(100)
);

CREATE TABLE tblInvoiceDocPDTBin (
    strInvPDocID nvarchar(100),
    intLineNo int,
    lngBinID bigint,
    decQty decimal(19,6) DEFAULT 0
);

CREATE TABLE tblInvoiceDocPDTSerial (
    strInvPDocID nvarchar(100),
    intLineNo int,
    strSerialNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    strUnit nvarchar(100),
    lngID bigint,
    bitExpiryDate bit DEFAULT 0,
    dteExpiryDate datetime,
    intSerialLotType int,
    lngBinID bigint
);

CREATE TABLE tblInvPrice (
    uidPriceBasedID uniqueidentifier,
    strPartNumber nvarchar(100),
    strPricelist nvarchar(100),
    decSelling money DEFAULT 0,
    decMarkup decimal(19,6) DEFAULT 0,
    decSpare1 money DEFAULT 0,
    strSpare1 nvarchar(100),
    strSpare2 nvarchar(100),
    strSpare3 nvarchar(100),
    strSpare4 nvarchar(100),
    dteRowUpdated datetime,
    strSpare5 nvarchar(100),
    strSpare6 nvarchar(100)
);

CREATE TABLE tblInvPriceTracking (
    lngInvPriceTrackID bigint,
    strPartNumber nvarchar(100),
    dteDate datetime,
    strUserName nvarchar(100),
    strSource nvarchar(100),
    strPricelist nvarchar(100),
    decPriceFrom money DEFAULT 0,
    decPriceTo money DEFAULT 0,
    uidPriceBasedID uniqueidentifier
);

CREATE TABLE tblInvSerialExt (
    intStatus int,
    strDocID nvarchar(100),
    bitDimensionExist bit DEFAULT 0,
    strDimension nvarchar(100),
    strPartNumber nvarchar(100),
    strSerialNumber nvarchar(100),
    strLocName nvarchar(100),
    lngBinID bigint,
    decQty decimal(19,6) DEFAULT 0,
    intSerialLotType int,
    bitExpiryDate bit DEFAULT 0,
    dteExpiryDate datetime
);

CREATE TABLE tblInvSerialTypes (
    intType int,
    strInvSerialType nvarchar(100)
);

CREATE TABLE tblInvTracking (
    lngInvTrackID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    strUserName nvarchar(100),
    lngJourID bigint,
    intModule int,
    strSource nvarchar(100),
    strDesc nvarchar(500)
);

CREATE TABLE tblInvTrackingDT (
    lngInvTrackID bigint,
    strPartNumber nvarchar(100),
    strLocName nvarchar(100),
    intLineNo int,
    strSource nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    decQtyIn decimal(19,6) DEFAULT 0,
    decQtyOut decimal(19,6) DEFAULT 0,
    decValue money DEFAULT 0,
    decValueIn money DEFAULT 0,
    decValueOut money DEFAULT 0,
    decRevenue money DEFAULT 0,
    decCOGS money DEFAULT 0,
    bitService bit DEFAULT 0,
    decVariance money DEFAULT 0,
    decOnHand money DEFAULT 0,
    decNewOnHand money DEFAULT 0,
    bitNegTrans bit DEFAULT 0,
    bitIsOpRev bit DEFAULT 0,
    bitIsOpExpC bit DEFAULT 0,
    bitIsOpExpV bit DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    decStandardCost money DEFAULT 0,
    decLastPPUnit money DEFAULT 0,
    intMainLineNo int
);

CREATE TABLE tblInvTrackingDTBin (
    lngInvTrackID bigint,
    lngBinId bigint,
    intLineNo int,
    decQty decimal(19,6) DEFAULT 0,
    decQtyIn decimal(19,6) DEFAULT 0,
    decQtyOut decimal(19,6) DEFAULT 0,
    decOnHand money DEFAULT 0,
    decNewOnHand money DEFAULT 0,
    bitNegTrans bit DEFAULT 0,
    intMainLineNo int
);

CREATE TABLE tblInvTrfDoc (
    strTrfDocID nvarchar(100),
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strFromLoc nvarchar(100),
    strToLoc nvarchar(100),
    strComment nvarchar(200),
    decTotal money DEFAULT 0,
    intDept int
);

CREATE TABLE tblInvTrfDocDT (
    intLineNo int,
    strPartNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    decUnitCost money DEFAULT 0,
    decAmount money DEFAULT 0,
    strTrfDocID nvarchar(100),
    lngToBinID bigint,
    lngFromBinID bigint,
    strStockUnit nvarchar(100)
);

CREATE TABLE tblInvTrfOrdDoc (
    strLocName nvarchar(100),
    strInvTrfOrdDocID nvarchar(100),
    bitCleared bit DEFAULT 0,
    strToLocName nvarchar(100)
);

CREATE TABLE tblInvTrfOrdDocDT (
    strPartNumber nvarchar(100),
    decQtyRemaining decimal(19,6) DEFAULT 0,
    strInvTrfOrdDocID nvarchar(100)
);

CREATE TABLE tblInvVend (
    strPartNumber nvarchar(100),
    strVendName nvarchar(200),
    strSpare1 nvarchar(100),
    strVendPartNumber nvarchar(100),
    strDesc nvarchar(500),
    intWarrantyDays int,
    decPrice money DEFAULT 0,
    bitPreferred bit DEFAULT 0,
    decDiscPerc decimal(19,6) DEFAULT 0,
    decLocalPrice money DEFAULT 0,
    decLandedCostFactor decimal(19,6) DEFAULT 0
);

CREATE TABLE tblJournal (
    lngJourID bigint,
    dteJournalDate datetime,
    intModule int,
    strComment nvarchar(200),
    strSource nvarchar(100),
    strUserName nvarchar(100)
);

CREATE TABLE tblJournalEnt (
    intGLNumber int,
    decDebits money DEFAULT 0,
    decCredits money DEFAULT 0,
    intDept int,
    decDebitsF money DEFAULT 0,
    decCreditsF money DEFAULT 0,
    strCurrency nvarchar(100),
    decExchange decimal(19,6) DEFAULT 0,
    lngJourID bigint,
    intLineNum int,
    decAmount money DEFAULT 0,
    strComment nvarchar(200),
    decAllocatedAmtToDate money DEFAULT 0,
    decUnAllocatedAmt money DEFAULT 0
);

CREATE TABLE tblJournalEntHist (
    decAmount money DEFAULT 0,
    lngJourID bigint,
    intGLNumber int,
    strComment nvarchar(200),
    decDebits money DEFAULT 0,
    decCredits money DEFAULT 0,
    decAllocatedAmtToDate money DEFAULT 0,
    decUnAllocatedAmt money DEFAULT 0,
    intLineNum int,
    uidYearID uniqueidentifier
);

CREATE TABLE tblJournalEntLY (
    intGLNumber int,
    decDebits money DEFAULT 0,
    decCredits money DEFAULT 0,
    intDept int,
    decDebitsF money DEFAULT 0,
    decCreditsF money DEFAULT 0,
    strCurrency nvarchar(100),
    decExchange decimal(19,6) DEFAULT 0,
    lngJourID bigint,
    intLineNum int,
    decAmount money DEFAULT 0,
    strComment nvarchar(200),
    decAllocatedAmtToDate money DEFAULT 0,
    decUnAllocatedAmt money DEFAULT 0
);

CREATE TABLE tblJournalEntryDoc (
    strJEDocID nvarchar(100),
    lngJourID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strComment nvarchar(200),
    strCurrency nvarchar(100),
    decExchange decimal(19,6) DEFAULT 0
);

CREATE TABLE tblJournalEntryDocDT (
    strJEDocID nvarchar(100),
    intLineNo int,
    dteJournalDate datetime,
    intGLNumber int,
    strSpare1 nvarchar(100),
    strDesc nvarchar(500),
    strLineReference nvarchar(200),
    strComment nvarchar(200),
    strSpare2 nvarchar(100),
    decDebits money DEFAULT 0,
    decCredits money DEFAULT 0,
    strSpare3 nvarchar(100),
    intDept int
);

CREATE TABLE tblJournalHist (
    lngJourID bigint,
    dteJournalDate datetime,
    intModule int,
    strComment nvarchar(200),
    strSource nvarchar(100),
    uidYearID uniqueidentifier
);

CREATE TABLE tblJournalLY (
    lngJourID bigint,
    dteJournalDate datetime,
    intModule int,
    strComment nvarchar(200),
    strSource nvarchar(100),
    strUserName nvarchar(100)
);

CREATE TABLE tblLastIDs (
    lngQuSysNumber bigint,
    lngQuoteNumber bigint,
    lngSONumber bigint,
    lngInvNumber bigint,
    lngCNNumber bigint,
    lngRQNumber bigint,
    lngPONumber bigint,
    lngPINumber bigint,
    lngDNNumber bigint,
    lngCRNumber bigint,
    lngRCNumber bigint,
    lngJENumber bigint,
    lngRFQNumber bigint,
    lngPSNumber bigint,
    lngGVNumber bigint,
    lngPYNumber bigint
);

CREATE TABLE tblOrderDoc (
    strReference nvarchar(200),
    strAddInfo nvarchar(4000),
    strNotes nvarchar(4000),
    strUserName nvarchar(100),
    dteSystemDate datetime,
    bitCleared bit DEFAULT 0,
    strOrdDocID nvarchar(100),
    intDocType int,
    strCustName nvarchar(200),
    decVAT money DEFAULT 0,
    decVATF money DEFAULT 0,
    dteJournalDate datetime,
    decTotal money DEFAULT 0,
    decTotalF money DEFAULT 0,
    bitIsForeign bit DEFAULT 0,
    dteRequired datetime,
    strSoldTo nvarchar(500),
    strShipTo nvarchar(500),
    decSubTotal money DEFAULT 0,
    decSubTotalF money DEFAULT 0,
    bitPrinted bit DEFAULT 0,
    bitEmailed bit DEFAULT 0,
    strSalesName nvarchar(100),
    strCurrency nvarchar(100),
    decExchange decimal(19,6) DEFAULT 0,
    strTerm nvarchar(100),
    intDept int,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strSubFormated nvarchar(100),
    strVATFormatted nvarchar(100),
    strTotFormatted nvarchar(100),
    dteField13 datetime,
    dteField14 datetime,
    decDiscPerc decimal(19,6) DEFAULT 0,
    decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0,
    strDiscFormatted nvarchar(100),
    strOrdFQDocID nvarchar(100),
    strStatusTypeCode nvarchar(100),
    bitBookmark bit DEFAULT 0,
    strDelMethodCode nvarchar(100),
    decDeliveryCost money DEFAULT 0,
    decDeliveryCostF money DEFAULT 0,
    decTotalWeight decimal(19,6) DEFAULT 0,
    decTotalVolWeight decimal(19,6) DEFAULT 0,
    strBuyerName nvarchar(100)
);

CREATE TABLE tblOrderDocDT (
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    intLineNo int,
    decQty decimal(19,6) DEFAULT 0,
    decQtyRemaining decimal(19,6) DEFAULT 0,
    decStockQty decimal(19,6) DEFAULT 0,
    decStockQtyRemain decimal(19,6) DEFAULT 0,
    strPartExtendedDesc nvarchar(4000),
    strOrdDocID nvarchar(100),
    decLineTotExc money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    decQtyPicked decimal(19,6) DEFAULT 0,
    strPartDesc nvarchar(500),
    strUnit nvarchar(100),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    decPriceEaInc money DEFAULT 0,
    decLineTotInc money DEFAULT 0,
    strTaxCode nvarchar(100),
    imgTaxObj image,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    strInvField1 nvarchar(100),
    strInvField2 nvarchar(100),
    strInvField3 nvarchar(100),
    strInvField4 nvarchar(100),
    strInvField5 nvarchar(100),
    strInvField6 nvarchar(100),
    strLineField1 nvarchar(100),
    strLineField2 nvarchar(100),
    strLineField3 nvarchar(100),
    strLineField4 nvarchar(100),
    strLineField5 nvarchar(100),
    strLineField6 nvarchar(100),
    strLineField7 nvarchar(100),
    strLineField8 nvarchar(100),
    strLineField9 nvarchar(100),
    strLineField10 nvarchar(100),
    strLineField11 nvarchar(100),
    strLineField12 nvarchar(100),
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineDiscAmt money DEFAULT 0,
    decLineDiscAmtF money DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    strStockUnit nvarchar(100),
    strSalesName nvarchar(100),
    decItemWeight decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0
);

-- Sales freehand quotes: the quote header and lines, and the sales components of invoices.
CREATE TABLE tblOrderDocFQ (
    strOrdFQDocID nvarchar(100),
    dteSystemDate datetime,
    dteJournalDate datetime,
    dteRequired datetime,
    strUserName nvarchar(100),
    strCustName nvarchar(200),
    strSoldTo nvarchar(500),
    strShipTo nvarchar(500),
    strReference nvarchar(200),
    decSubTotal money DEFAULT 0,
    decVAT money DEFAULT 0,
    decTotal money DEFAULT 0,
    strNotes nvarchar(4000),
    bitPrinted bit DEFAULT 0,
    bitEmailed bit DEFAULT 0,
    bitCleared bit DEFAULT 0,
    strSalesName nvarchar(100),
    strAddInfo nvarchar(4000),
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decSubTotalF money DEFAULT 0,
    decVATF money DEFAULT 0,
    decTotalF money DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    strTerm nvarchar(100),
    intDept int,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strSubFormated nvarchar(100),
    strVATFormatted nvarchar(100),
    strTotFormatted nvarchar(100),
    dteField13 datetime,
    dteField14 datetime,
    decDiscPerc decimal(19,6) DEFAULT 0,
    decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0,
    strDiscFormatted nvarchar(100),
    strStatusTypeCode nvarchar(100),
    bitBookmark bit DEFAULT 0,
    decTotalCost money DEFAULT 0,
    decTotalMarkup money DEFAULT 0,
    bitApproved bit DEFAULT 0,
    strApprovedBy nvarchar(100),
    dteApproved datetime,
    bitDeclined bit DEFAULT 0
);

CREATE TABLE tblOrderDocFQDT (
    strOrdFQDocID nvarchar(100),
    intLineNo int,
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    strPartDesc nvarchar(500),
    decQty decimal(19,6) DEFAULT 0,
    strUnit nvarchar(100),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decLineTotExc money DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    decPriceEaInc money DEFAULT 0,
    decLineTotInc money DEFAULT 0,
    strTaxCode nvarchar(100),
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineDiscAmt money DEFAULT 0,
    decLineDiscAmtF money DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    decStockQty decimal(19,6) DEFAULT 0,
    strStockUnit nvarchar(100),
    decStandardCost money DEFAULT 0,
    strPartExtendedDesc nvarchar(4000)
);

CREATE TABLE tblInvoiceDocDTBOM (
    strInvDocID nvarchar(100),
    strDocType nvarchar(10),
    intLineNo int,
    intMainLineNo int,
    strPartItemNumber nvarchar(100),
    strLocName nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    decBOMQty decimal(19,6) DEFAULT 0,
    decSelling money DEFAULT 0,
    lngBinID bigint
);

CREATE TABLE tblOrderDocDTBOM (
    strPartItemNumber nvarchar(100),
    strLocName nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    strOrdDocID nvarchar(100),
    intMainLineNo int
);

CREATE TABLE tblOrderDocP (
    dteSystemDate datetime,
    strUserName nvarchar(100),
    bitCleared bit DEFAULT 0,
    strReference nvarchar(200),
    strAddInfo nvarchar(4000),
    strNotes nvarchar(4000),
    strVendName nvarchar(200),
    strShipTo nvarchar(500),
    strBoughtFrom nvarchar(500),
    bitIsForeign bit DEFAULT 0,
    dteRequired datetime,
    strTerm nvarchar(100),
    strOrdPDocID nvarchar(100),
    intDocType int,
    dteJournalDate datetime, decSubTotal money DEFAULT 0, decVAT money DEFAULT 0, decTotal money DEFAULT 0, bitPrinted bit DEFAULT 0, bitEmailed bit DEFAULT 0,
    strCurrency nvarchar(100), decSubTotalF money DEFAULT 0, decVATF money DEFAULT 0, decTotalF money DEFAULT 0, decExchange decimal(19,6) DEFAULT 0, intDept int,
    strField1 nvarchar(100), strField2 nvarchar(100), strField3 nvarchar(100), strField4 nvarchar(100), strField5 nvarchar(100), strField6 nvarchar(100),
    strField7 nvarchar(100), strField8 nvarchar(100), strField9 nvarchar(100), strField10 nvarchar(100), strField11 nvarchar(100), strField12 nvarchar(100),
    strSubFormated nvarchar(100), strVATFormatted nvarchar(100), strTotFormatted nvarchar(100), decDiscPerc decimal(19,6) DEFAULT 0, decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0, strDiscFormatted nvarchar(100), strOrdFQDocID nvarchar(100), bitFQConvert bit DEFAULT 0, strStatusTypeCode nvarchar(100),
    bitBookmark bit DEFAULT 0, decTotalWeight decimal(19,6) DEFAULT 0, decTotalVolWeight decimal(19,6) DEFAULT 0, strBuyerName nvarchar(50)
);

CREATE TABLE tblOrderDocPDT (
    bitIsForeign bit DEFAULT 0,
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    intLineNo int,
    strBuyUnit nvarchar(100),
    strStockUnit nvarchar(100),
    decBuyQty decimal(19,6) DEFAULT 0,
    decBuyQtyRemain decimal(19,6) DEFAULT 0,
    decStockQty decimal(19,6) DEFAULT 0,
    decStockQtyRemain decimal(19,6) DEFAULT 0,
    strPartExtendedDesc nvarchar(4000),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decItemWeight decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0,
    strTaxCode nvarchar(100),
    decEaIncTax money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTax money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    strCurrency nvarchar(100),
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    strOrdPDocID nvarchar(100),
    decLineTotExc money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    strPartDesc nvarchar(500), strInvField1 nvarchar(100), strInvField2 nvarchar(100), strInvField3 nvarchar(100), strInvField4 nvarchar(100), strInvField5 nvarchar(100),
    strInvField6 nvarchar(100), strLineField1 nvarchar(100), strLineField2 nvarchar(100), strLineField3 nvarchar(100), strLineField4 nvarchar(100), strLineField5 nvarchar(100),
    strLineField6 nvarchar(100), strLineField7 nvarchar(100), strLineField8 nvarchar(100), strLineField9 nvarchar(100), strLineField10 nvarchar(100), strLineField11 nvarchar(100),
    strLineField12 nvarchar(100), decLineDiscAmt money DEFAULT 0, decLineDiscAmtF money DEFAULT 0, bitDiscountTax bit DEFAULT 0
);

CREATE TABLE tblOrderDocPG (
    strOrdPGDocID nvarchar(100),
    lngInvTrackID bigint,
    lngJourID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    dteRequired datetime,
    strUserName nvarchar(100),
    strVendName nvarchar(200),
    strShipTo nvarchar(500),
    strDelNoteNo nvarchar(100),
    decSubTotal money DEFAULT 0,
    decVAT money DEFAULT 0,
    decTotal money DEFAULT 0,
    bitFromPO bit DEFAULT 0,
    strOrdPDocID nvarchar(100),
    strNotes nvarchar(4000),
    bitPrinted bit DEFAULT 0,
    bitEmailed bit DEFAULT 0,
    bitCleared bit DEFAULT 0,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decSubTotalF money DEFAULT 0,
    decVATF money DEFAULT 0,
    decTotalF money DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    strTerm nvarchar(100),
    intDept int,
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strSubFormated nvarchar(100),
    strVATFormatted nvarchar(100),
    strTotFormatted nvarchar(100),
    strBoughtFrom nvarchar(500),
    decDiscPerc decimal(19,6) DEFAULT 0,
    decDiscAmt money DEFAULT 0,
    decDiscAmtF money DEFAULT 0,
    strDiscFormatted nvarchar(100),
    strOrdFQDocID nvarchar(100),
    bitFQConvert bit DEFAULT 0,
    bitSOCopy bit DEFAULT 0,
    bitSOCopyMulti bit DEFAULT 0,
    strStatusTypeCode nvarchar(100),
    bitBookmark bit DEFAULT 0,
    strAddInfo nvarchar(4000),
    strReference nvarchar(200),
    decTotalWeight decimal(19,6) DEFAULT 0,
    decTotalVolWeight decimal(19,6) DEFAULT 0,
    intSpare1 int,
    bitPutAwayCompleted bit DEFAULT 0
);

CREATE TABLE tblOrderDocPGDT (
    strOrdPGDocID nvarchar(100),
    intLineNo int,
    strPartNumber nvarchar(100),
    strLocation nvarchar(100),
    strPartDesc nvarchar(500),
    decBuyQty decimal(19,6) DEFAULT 0,
    decBuyQtyRemain decimal(19,6) DEFAULT 0,
    strBuyUnit nvarchar(100),
    decStockQty decimal(19,6) DEFAULT 0,
    decStockQtyRemain decimal(19,6) DEFAULT 0,
    strStockUnit nvarchar(100),
    intType int,
    decPriceEaExc money DEFAULT 0,
    decLineTotExc money DEFAULT 0,
    decLineTaxAmt money DEFAULT 0,
    strTaxCode nvarchar(100),
    decEaIncTax money DEFAULT 0,
    decTotIncTax money DEFAULT 0,
    imgTaxObj image,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decPriceEaExcF money DEFAULT 0,
    decLineTotExcF money DEFAULT 0,
    decLineTaxAmtF money DEFAULT 0,
    decEaIncTaxF money DEFAULT 0,
    decTotIncTaxF money DEFAULT 0,
    strInvField1 nvarchar(100),
    strInvField2 nvarchar(100),
    strInvField3 nvarchar(100),
    strInvField4 nvarchar(100),
    strInvField5 nvarchar(100),
    strInvField6 nvarchar(100),
    strLineField1 nvarchar(100),
    strLineField2 nvarchar(100),
    strLineField3 nvarchar(100),
    strLineField4 nvarchar(100),
    strLineField5 nvarchar(100),
    strLineField6 nvarchar(100),
    strLineField7 nvarchar(100),
    strLineField8 nvarchar(100),
    strLineField9 nvarchar(100),
    strLineField10 nvarchar(100),
    strLineField11 nvarchar(100),
    strLineField12 nvarchar(100),
    decLineDiscPerc decimal(19,6) DEFAULT 0,
    decLineDiscAmt money DEFAULT 0,
    decLineDiscAmtF money DEFAULT 0,
    bitDiscountTax bit DEFAULT 0,
    strOrdSODocID nvarchar(100),
    decItemWeight decimal(19,6) DEFAULT 0,
    decVolumetricWeight decimal(19,6) DEFAULT 0,
    uidTransactionFieldID uniqueidentifier,
    strPartExtendedDesc nvarchar(4000),
    decSpare1 money DEFAULT 0,
    decSpare2 money DEFAULT 0,
    decPutAwayQty decimal(19,6) DEFAULT 0,
    intSODocItemLineNo int
);

CREATE TABLE tblOrderDocPGDTBin (
    strOrdPGDocID nvarchar(100),
    intLineNo int,
    lngBinID bigint,
    decQty decimal(19,6) DEFAULT 0
);

CREATE TABLE tblOrderDocPGDTSerial (
    strOrdPGDocID nvarchar(100),
    intLineNo int,
    strSerialNumber nvarchar(100),
    decQty decimal(19,6) DEFAULT 0,
    strUnit nvarchar(100),
    lngID bigint,
    bitExpiryDate bit DEFAULT 0,
    dteExpiryDate datetime,
    intSerialLotType int,
    lngBinID bigint
);

CREATE TABLE tblPaymentPlan (
    strInvDocId nvarchar(100)
);

CREATE TABLE tblPricelists (
    uidPriceBasedID uniqueidentifier,
    strPricelist nvarchar(100),
    intPricelistType int,
    intRoundPrices int,
    bitUpdateSellingPrice bit DEFAULT 0,
    bitOnlySellingPriceIncrease bit DEFAULT 0,
    PRIMARY KEY (strPricelist)
);

CREATE TABLE tblPricelistsCat (
    strPricelist nvarchar(100),
    strCategory nvarchar(100),
    decMarkup decimal(19,6) DEFAULT 0
);

CREATE TABLE tblSalesPersons (
    strSalesName nvarchar(100),
    strStreet1 nvarchar(100),
    strStreet2 nvarchar(100),
    strCity nvarchar(100),
    strProvince nvarchar(100),
    strPostal nvarchar(100),
    strPhone nvarchar(100),
    strCellPhone nvarchar(100),
    strFax nvarchar(100),
    strEmail nvarchar(250),
    decYTDSales money DEFAULT 0,
    bitInactive bit DEFAULT 0,
    dteUpdated datetime,
    dteSince datetime,
    strNotes nvarchar(4000),
    uID uniqueidentifier,
    strCountry nvarchar(100),
    strCountryCode nvarchar(100),
    strFacebook nvarchar(100),
    strLinkedIn nvarchar(100),
    strSkype nvarchar(100),
    imgPicture image,
    intSpare1 int,
    intSpare2 int,
    intSpare3 int,
    dteRowUpdated datetime,
    PRIMARY KEY (strSalesName)
);

CREATE TABLE tblTax (
    lngTaxID bigint,
    dteSystemDate datetime,
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strInvOrPayID nvarchar(100),
    lngJournalID bigint,
    strVendCustName nvarchar(200),
    strDocNumber nvarchar(100),
    decAmount money DEFAULT 0,
    decVAT money DEFAULT 0,
    decTotal money DEFAULT 0,
    intModule int,
    intType int,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decAmountF money DEFAULT 0,
    decVATF money DEFAULT 0,
    decTotalF money DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    intDept int
);

CREATE TABLE tblTaxCodeExt (
    strTaxCode nvarchar(100),
    strTaxName nvarchar(100),
    intStatus int,
    bitIncluded bit DEFAULT 0,
    decRate decimal(19,6) DEFAULT 0,
    bitRefundable bit DEFAULT 0
);

CREATE TABLE tblTaxCodes (
    strTaxCode nvarchar(100),
    intAllowedJournals int,
    bitDefCBPayments bit DEFAULT 0,
    bitDefCBReceipts bit DEFAULT 0,
    bitDefVendors bit DEFAULT 0,
    strDescription nvarchar(500),
    bitDefCustomers bit DEFAULT 0,
    PRIMARY KEY (strTaxCode)
);

CREATE TABLE tblTaxDef (
    strTaxName nvarchar(100),
    intPurchAcct int,
    intSalesAcct int
);

CREATE TABLE tblTaxDT (
    lngTaxID bigint,
    intLine int,
    strTaxCode nvarchar(100),
    strTaxName nvarchar(100),
    intStatus int,
    decRate decimal(19,6) DEFAULT 0,
    bitRefundable bit DEFAULT 0,
    intType int,
    decAmtSubTax money DEFAULT 0,
    decTaxAmt money DEFAULT 0,
    decTotOthTax money DEFAULT 0,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decAmtSubTaxF money DEFAULT 0,
    decTaxAmtF money DEFAULT 0,
    decTotOthTaxF money DEFAULT 0
);

CREATE TABLE tblTenderTypes (
    strName nvarchar(100),
    strDesc nvarchar(500),
    intGLNumber int,
    bitInactive bit DEFAULT 0,
    bitAccount bit DEFAULT 0,
    intDisplayOrder int,
    bitCashbook bit DEFAULT 0,
    strIPAddress nvarchar(100),
    intPort int,
    PRIMARY KEY (strName)
);

CREATE TABLE tblTerms (
    strTerm nvarchar(100),
    intAllowedIn int,
    intNetDays int,
    intNetCalcFrom int,
    decSettleDisc money DEFAULT 0,
    intSettleDays int,
    intSettleCalcFrom int,
    intStatementDateIs int,
    bitCOD bit DEFAULT 0,
    bitDefCustomers bit DEFAULT 0,
    bitDefVendors bit DEFAULT 0,
    intTermType int,
    intCalNetCalcBy int,
    PRIMARY KEY (strTerm)
);

CREATE TABLE tblVendorCat (
    strVendCategory nvarchar(100),
    strDesc nvarchar(500),
    bitInactive bit DEFAULT 0,
    PRIMARY KEY (strVendCategory)
);

CREATE TABLE tblVendorEx (
    strTaxName nvarchar(100),
    strVendName nvarchar(200)
);

CREATE TABLE tblVendors (
    strVendName nvarchar(200),
    strStreet1 nvarchar(100),
    strStreet2 nvarchar(100),
    strCity nvarchar(100),
    strProvince nvarchar(100),
    strPostal nvarchar(100),
    strPhone nvarchar(100),
    strCellPhone nvarchar(100),
    strFax nvarchar(100),
    strEmail nvarchar(250),
    strVAT nvarchar(100),
    strCK nvarchar(100),
    decBalDue money DEFAULT 0,
    decYTDPurch money DEFAULT 0,
    decOpenOrders money DEFAULT 0,
    intDelMethod int,
    bitInventoryVendor bit DEFAULT 0,
    bitExpenseVendor bit DEFAULT 0,
    intExpAcct int,
    bitInactive bit DEFAULT 0,
    dteLastUpdated datetime,
    strContact nvarchar(100),
    strField1 nvarchar(100),
    strField2 nvarchar(100),
    strField3 nvarchar(100),
    strField4 nvarchar(100),
    strField5 nvarchar(100),
    strField6 nvarchar(100),
    strTaxCode nvarchar(100),
    dteSince datetime,
    strNotes nvarchar(4000),
    uID uniqueidentifier,
    strVendDesc nvarchar(500),
    strCountry nvarchar(100),
    strTerm nvarchar(100),
    intDept int,
    strCurrency nvarchar(100),
    decBalDueF money DEFAULT 0,
    decYTDPurchF money DEFAULT 0,
    decOpenOrdersF money DEFAULT 0,
    strField7 nvarchar(100),
    strField8 nvarchar(100),
    strField9 nvarchar(100),
    strField10 nvarchar(100),
    strField11 nvarchar(100),
    strField12 nvarchar(100),
    strVendCategory nvarchar(100),
    strCountryCode nvarchar(100),
    strTenderType nvarchar(100),
    decTradeDiscPerc decimal(19,6) DEFAULT 0,
    bitWithholdTax bit DEFAULT 0,
    strWithholdTaxCode nvarchar(100),
    bitInvWorkflowNew bit DEFAULT 0,
    bitInvWorkflowGRV bit DEFAULT 0,
    bitInvWorkflowPO bit DEFAULT 0,
    strWebsite nvarchar(200),
    strBuyerName nvarchar(50),
    intGLNumberAP int,
    intGLNumberPrePay int,
    strDocPassword nvarchar(100),
    PRIMARY KEY (strVendName)
);

CREATE TABLE tblVendTrans (
    lngVendTrID bigint,
    strVendName nvarchar(200),
    dteSystemDate datetime,
    dteJournalDate datetime,
    strUserName nvarchar(100),
    strInvPDocID nvarchar(100),
    strInvDepNumber nvarchar(100),
    strPoNumber nvarchar(100),
    intTransType int,
    decInvAmount money DEFAULT 0,
    decInvAmountF money DEFAULT 0,
    strCurrency nvarchar(100),
    bitIsForeign bit DEFAULT 0,
    decExchange decimal(19,6) DEFAULT 0,
    bitDocReRated bit DEFAULT 0,
    dteReRated datetime,
    decReRateCumltveValue decimal(19,6) DEFAULT 0,
    bitSettled bit DEFAULT 0,
    decDiscAvail money DEFAULT 0,
    decDiscAvailF money DEFAULT 0,
    dteDiscExpires datetime,
    dteDueDate datetime,
    strJEDocID nvarchar(100)
);

CREATE TABLE tblVendTransDT (
    dteJournalDate datetime,
    lngVendTrID bigint,
    lngVendPayID bigint,
    decAmount money DEFAULT 0,
    intTransType int,
    decAmtOwingAtTime money DEFAULT 0,
    bitReversed bit DEFAULT 0,
    decAmountF money DEFAULT 0,
    decAmtOwingAtTimeF money DEFAULT 0,
    bitIsForeign bit DEFAULT 0
);

CREATE TABLE tblVersion (
    intVersion int,
    intEdition int,
    intRelease int
);

CREATE TABLE tblWSProcessDoc (
    ProcessDocID nvarchar(50),
    Cleared bit DEFAULT 0,
    JobStatusType int
);

CREATE TABLE tblWSProcessDocDT (
    PartNumber nvarchar(50),
    Location nvarchar(50),
    QtyRemaining decimal(19,6) DEFAULT 0,
    ProcessDocID nvarchar(50)
);

-- The account set of an item at a location (clInvEntry, version 1205 and later): the location's
-- own set from tblInvExt.
CREATE FUNCTION dbo.fnAcctSetLocation(@strPartNumber nvarchar(50), @strLocName nvarchar(50)) RETURNS nvarchar(50) AS BEGIN RETURN (SELECT strAcctSet FROM tblInvExt WHERE strPartNumber = @strPartNumber AND strLocName = @strLocName) END;

-- The real database has fnTblInvForLocJoin() as an inline table function; its callers use it
-- as a table, so a view of the same name stands in. One row per item and location it is kept
-- in, and one row with a NULL location for an item kept nowhere (clInvEntry: "strLocName =
-- @loc OR strLocName IS NULL").
CREATE VIEW fnTblInvForLocJoin AS SELECT tblInv.strPartNumber, tblInvExt.strLocName, tblInv.intType, tblInv.bitAutoBuild, tblInv.bitAutoBuildSameLoc FROM tblInv LEFT JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber;

-- Rows a new company needs to be opened.
-- Version 1435, edition 3 (ENT; IND and BUS are refused by the jobs), release 1 (Update_2).
INSERT INTO tblVersion (intVersion, intEdition, intRelease) VALUES (1435, 3, 1);

-- Financial year March to February: the current year 2026-03-01 to 2027-02-28 and the last
-- year before it. clLinkedAccounts refuses transaction dates outside these two years.
INSERT INTO tblCompany (strName, strCountry, dteEarliestTran, dteYearStarts, dteYearEnds, dteLYStarted, dteLYEnded)
VALUES ('NorreLio Company', '', '2025-03-01 00:00:00.000', '2026-03-01 00:00:00.000', '2027-02-28 23:59:59.997', '2025-03-01 00:00:00.000', '2026-02-28 23:59:59.997');

-- Options: everything off, payments allowed, no code convention (0), no days added to required dates.
INSERT INTO tblCoOpts (decBlockOverCreditLimitINV, intBlockOverCreditLimitINV, intBlockOnOverdueINV, intBlockOnOverdueORD, bitBlockOnOverdueORDConvert, decCreditBlockSILimit,
    intAPPartDeliveries, intAPOverReceiving, bitGRVBlindReceive, bitAPClearDocs, bitWHAutoPrintInv, bitProjGRV, bitActivateProcessingDocument, bitNegInv, bitNegInvMovingAvg,
    bitInvImgExcludeAPI, strDimUnitOfMeasure, bitARReceiptsOnSalesOrder, bitAPAllowPayments, intAPCodeConSeg1CharCount, strAPCodeConSeg1CharType, intAPCodeConSeg2CharCount,
    strAPCodeConSeg2CharType, intAPCodeConvention, intAPDepartmentRequired, intAPReferenceChecking, intAPReferenceRequired, intAPRequiredDays, bitARAllowPayments,
    intARCodeConSeg1CharCount, strARCodeConSeg1CharType, intARCodeConSeg2CharCount, strARCodeConSeg2CharType, intARCodeConvention, intARDepartmentRequired, intARRequiredDays,
    bitARSalesPersonLevel, intARSalesPersonRequired, bitCNApprovalsEnable, decCreditInterestRate, decCreditLimit, bitDefaultUpdateBankInDetail, bitFHQRequireApproval,
    strNotes_PI, strNotes_PO, strNotes_SI, bitUseCredit)
VALUES (0, 0, 0, 0, 0, 0,
    0, 0, 0, 0, 0, 0, 0, 0, 0,
    0, 'cm', 0, 1, 0, '', 0,
    '', 0, 0, 0, 0, 0, 1,
    0, '', 0, '', 0, 0, 0,
    0, 0, 0, 0, 0, 0, 0,
    '', '', '', 0);

INSERT INTO tblLastIDs (lngQuSysNumber, lngQuoteNumber, lngSONumber, lngInvNumber, lngCNNumber, lngRQNumber, lngPONumber, lngPINumber, lngDNNumber, lngCRNumber, lngRCNumber,
    lngJENumber, lngRFQNumber, lngPSNumber, lngGVNumber, lngPYNumber)
VALUES (0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0);

-- The home currency (clCurrencyFormat reads every column of every row; none may be NULL).
INSERT INTO tblCurrency (strCurrency, strCurrencyName, strSymbol, bitTrailingSymbol, strThousandsSep, strDecimalSymbol, intDecimals, strCentsName, bitHome)
VALUES ('USD', 'US Dollar', '$', 0, ',', '.', 2, 'Cents', 1);

-- A small chart of accounts with every linked account set (intAccType: 1 asset, 2 liability,
-- 3 equity, 4 revenue, 5 expense; intGroupCode 1: sub account).
INSERT INTO tblAccounts (intGLNumber, strDesc, intAccType, intGroupCode, intAccClass, bitInactive, decOpenBalance, decBalance, decOpenBalanceLY, decEndBalanceLY, bitBank, bitRecon,
    bitInventory, bitBudget, bitUsed, bitUsedLY, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff,
    bitIsLinkedAccount, bitDefBank, bitLinkDeposit, bitLinkPrePay, strField1, strField2, strField3, strField4, strField5, strField6, bitLinkExc, bitAllowCenterAlloc, intChequeNo,
    strCurrency, decOpenBalanceF, decBalanceF, decOpenBalanceLYF, decEndBalanceLYF, bitLinkGRV, bitLinkAddCost)
VALUES
(1000, 'Bank', 1, 1, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(1100, 'Accounts Receivable', 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(1200, 'Inventory', 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(1300, 'Vendor Prepayments', 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 1, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(2000, 'Accounts Payable', 2, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(2100, 'Customer Deposits', 2, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 1, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(2200, 'Goods Received Clearing', 2, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 1, 0),
(2300, 'Sales Tax', 2, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(3000, 'Retained Earnings', 3, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(3100, 'Current Earnings', 3, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(4000, 'Sales', 4, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(4100, 'Sales Discounts', 4, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5000, 'Cost of Sales', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5100, 'Purchase Discounts', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5200, 'Assembly Costs', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5300, 'Inventory Adjustments', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5400, 'Exchange Differences', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 1, 0, 0, 'USD', 0, 0, 0, 0, 0, 0),
(5500, 'Additional Costs', 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0, 0, 0, '', '', '', '', '', '', 0, 0, 0, 'USD', 0, 0, 0, 0, 0, 1);

-- The default inventory account set and location.
INSERT INTO tblAccountSets (strAcctSet, intGLAsset, intGLRevenue, intGLExpCOGS, intGLVariance, blnService, blnInactive) VALUES ('DEFAULT', 1200, 4000, 5000, 5300, 0, 0);
INSERT INTO tblInvLoc (strLocName, strDesc, bitDefault, intType, bitCustSales, bitCustReturn, bitVendReceive, bitVendReturn) VALUES ('MAIN', 'Main Warehouse', 1, 0, 1, 1, 1, 1);
