' Two modules of program-wide shared state that any code can read and write without qualification.
' The first holds fiscal-year boundary dates, session and licensing values, the spell-check choice
' and the per-document logo flags. The second holds the open SQL connection, the currency format,
' feature switches, and the customisable labels used in place of fixed words. Module fields with
' initializers get their defaults when the module is first touched; the rest start at their type's
' default until some caller fills them. The fiscal helpers in mSysFunctions read these dates, so
' the dates must be set before those helpers are called.
Imports System.Data.SqlClient
Public Module mSysVariables

 Public blnPopulated As Boolean = False

 ''' <summary>
 ''' FiscalPeriod reads only the month of this date to number the periods. Left unset, it is the
 ''' default Date, which is January 1 of year 1, so periods would count from January.
 ''' </summary>
 Public dteCurrentYearBegan As Date

 Public dteEarliestAllowed As Date

 Public dteMaximumAllowed As Date

 Public dteCurrentYearEnds As Date
 ''' <summary>
 ''' FiscalPeriodLY reads only the month of this date, in the same way FiscalPeriod uses
 ''' dteCurrentYearBegan.
 ''' </summary>
 Public dteLYStarted As Date

 Public dteLYEnded As Date

 Public dteSessionDate As Date

 Public blnInvAdjDisallowed As Boolean

 Public PL_InstallKey As String = ""

 Public PL_CurrentCompanyName As String

 Public PL_RegisteredCompanyName As String

 ''' <summary>
 ''' Declared without an As clause, so it is typed Object and can hold any value.
 ''' </summary>
 Public PL_CompanyDBGUID

 Public Const PL_DemoTransCount As Integer = 250

 Public PL_JournalConsolidation As mEnums.PL_LedgerConsolidationMode

 Public PL_VPNModeOn As Boolean 'This can only be changed in the xxxIntegrator for VFP



 'MS FORMS

 Public PL_CurrentSpellCheckDictionary As mEnums.PL_SpellCheckMode = mEnums.PL_SpellCheckMode.EnglishUnitedKingdom

 'Logo variables start here

 Public PL_LogoAPOrders As Boolean

 Public PL_LogoAPQuotes As Boolean

 Public PL_LogoAPBulkRFQs As Boolean

 Public PL_LogoAPPayments As Boolean

 Public PL_LogoARInvoices As Boolean

 Public PL_LogoAROrders As Boolean

 Public PL_LogoARQuotes As Boolean

 Public PL_LogoARFreehandQuotes As Boolean

 Public PL_LogoARReceipts As Boolean

 Public PL_LogoARCollectionLetters As Boolean

 Public PL_LogoARCustomerStatements As Boolean

 Public PL_LogoARSalesStatements As Boolean

 Public PL_LogoAPPaymentApprovals As Boolean

 Public PL_CurrentConnectionString As String

End Module

''' <summary>
''' Holds session and option state; most fields carry defaults that later code can overwrite at run
''' time.
''' </summary>
Public Module mSystemVariables

 'SESSION

 Public cn As SqlConnection


 Public oCurrencyFormat As clCurrencyFormat


 'SYSTEM OPTIONS

 Public PL_IsDemoMode As Boolean = False

 Public PL_POSDisabled As Boolean = True

 Public PL_DepartmentsEnabled As Boolean = False

 Public PL_SMSDisabled As Boolean


 'MULTICURRENCY

 Public PL_MulticurrencyEnabled As Boolean

 Public PL_HomeCurrencyCode As String

 Public PL_HomeCurrencyName As String

 ''' <summary>
 ''' Declared without an As clause, so it is typed Object like PL_CompanyDBGUID.
 ''' </summary>
 Public PL_HomeCurrencySymbol


 'CASHBOOK

 Public Enum PL_CashBookStatus
  EnableBoth = 0
  CashBookOnly = 1
  CashBookDisabled = 2
  ''' <summary>
  ''' This member shares value 0 with EnableBoth, so a stored 0 matches both names, and a Select
  ''' Case listing both takes whichever case comes first.
  ''' </summary>
  PL_CashBookActive = EnableBoth
 End Enum

 ''' <summary>
 ''' With no initializer this starts at 0, which is EnableBoth.
 ''' </summary>
 Public PL_CashBookEnabled As PL_CashBookStatus


 Public PL_ARCreateReturn As Integer = 0 'Hidden

 Public PL_APCreateReturn As Integer = 0 'Hidden


 'SYSTEM SETTINGS

 Public PL_NameStateProv As String = "Province"

 Public PL_StateProvMandatory As Boolean = False


 Public PL_NamePostal As String = "Postal"

 Public PL_PostalMandatory As Boolean = False


 Public PL_NameBusinessNo As String = "Reg No."

 Public PL_BusinessNoMandatory As Boolean = False

 Public PL_NameCheque As String = "Cheque"

 Public PL_NameCustomer As String = "Customer"

 Public PL_NameVendors As String = "Vendor"

 Public PL_NameRecord As String = "Record"

 Public PL_NameOpen As String = "Open"

 Public PL_NameVendInv As String = "Vend Inv #"

 Public PL_NameVoucher As String = "Voucher"

 Public PL_NameDepMethod1 As String = "Book Value"

 Public PL_NameDepMethod2 As String = "Tax Value"

 Public PL_NameDepMethod3 As String = "Depreciation Method 3"

 Public PL_NameDepMethod4 As String = "Depreciation Method 4"

 Public PL_NameDepMethod5 As String = "Depreciation Method 5"


 Public PL_HistoryOn As Boolean


 ''' <summary>
 ''' Defaults to two decimal places until some caller overwrites it.
 ''' </summary>
 Public PL_CurrencyDecimal As Integer = 2

 Public PL_VoucherIntegrationDisabled As Boolean = True


 Public PL_InvSortDescription As Boolean

 Public PL_AutoApplyCreditNotes As Boolean

 Public PL_UserDefinedFinancialCategory As Boolean

 Public PL_CreditRequestActive As Boolean


 Public PL_ItemNumConvention As Boolean 'False = Numeric on screen but stored as alphanumeric in database
 'True = Alphanumeric on screen and stored as alphanumeric in database

 Public PL_CompoundedInterest As Boolean

 Public PL_DAFromSO As Boolean

 Public PL_NonIntegratedStock As Boolean = False


 Public PL_ReportFooter As String = "Powered by Contoso Systems Ltd® - ©2014 (www.contoso.example)"

 Public PL_ReportTimeout As Integer = 90 '(seconds)


 Public PL_ProductVersion As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision

End Module
