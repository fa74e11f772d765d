' Shared helpers that rely on mSysVariables for the spell-check setting and the fiscal-year start
' dates. General-ledger accounts are eight-digit numbers whose first digit gives the type: 1
' asset, 2 liability, 3 equity, 4 revenue, 5 expense. Several functions build, split or check
' account numbers that carry an optional four-digit department. Other helpers strip non-digits
' from text, work out fiscal periods and statement dates, test an email address loosely, and copy
' any list of objects into a DataTable. The fiscal and spell-check functions give sensible results
' only after the shared variables have been set.
Imports System.Data.SqlClient
Imports System.Collections
Imports System.ComponentModel
Imports System.Collections.Generic
Public Module mSysFunctions

 ''' <summary>
 ''' Maps the global dictionary setting to a file name; any enum value not listed returns an empty
 ''' string.
 ''' </summary>
 Function GetCurrentDictionaryFileName() As String

  Select Case PL_CurrentSpellCheckDictionary

   Case mEnums.PL_SpellCheckMode.EnglishAustralia

    Return "Spell_en-AU.dct"

   Case mEnums.PL_SpellCheckMode.EnglishCanada

    Return "Spell_en-CA.dct"

   Case mEnums.PL_SpellCheckMode.EnglishUnitedKingdom

    Return "Spell_en-GB.dct"

   Case mEnums.PL_SpellCheckMode.EnglishUnitedStates

    Return "Spell_en-US.dct"

   Case Else

    Return ""

  End Select

 End Function

 ''' <summary>
 ''' Checks whether the current Windows identity belongs to the built-in Administrators group. If
 ''' the check throws, the function returns True, so a failed check counts as administrator.
 ''' </summary>
 Public Function IsWindowsAdministrator() As Boolean

  Try

   Dim identity As System.Security.Principal.WindowsIdentity

   Dim principal As System.Security.Principal.WindowsPrincipal

   identity = System.Security.Principal.WindowsIdentity.GetCurrent()

   principal = New System.Security.Principal.WindowsPrincipal(identity)

   IsWindowsAdministrator = principal.IsInRole("BUILTIN\Administrators")

  Catch ex As Exception

   Return True

  End Try

  ' Returns the value that was assigned to the function name inside the Try.
  Return IsWindowsAdministrator

 End Function


 ''' <summary>
 ''' Returns True for liability, equity and revenue numbers (20,000,000 to 49,999,999) and False for
 ''' asset and expense numbers. Anything below 10,000,000 or at 60,000,000 and above throws
 ''' ArgumentException. For example, 25000000 gives True and 55000000 gives False.
 ''' </summary>
 Public Function IsCreditAccountType(ByVal AccountNumber As Integer) As Boolean

  Try

   If AccountNumber < 10000000 Then

    Throw New ArgumentException("GL Account class type could not be found.")

   ElseIf AccountNumber < 20000000 Then

    Return False

   ElseIf AccountNumber < 30000000 Then

    Return True

   ElseIf AccountNumber < 40000000 Then

    Return True

   ElseIf AccountNumber < 50000000 Then

    Return True

   ElseIf AccountNumber < 60000000 Then

    Return False

   Else

    Throw New ArgumentException("GL Account class type could not be found.")

   End If

  Catch ex As Exception

   Throw ex

  End Try

 End Function

 ''' <summary>
 ''' Each of the five Is...Account checks tests one half-open range of ten million, the same ranges
 ''' AccountType uses. A number outside 10,000,000 to 59,999,999 gives False from all five.
 ''' </summary>
 Public Function IsAssetAccount(ByVal AccountNumber As Integer) As Boolean

  If AccountNumber >= 10000000 And AccountNumber < 20000000 Then

   Return True

  Else

   Return False

  End If

 End Function

 Public Function IsLiabilityAccount(ByVal AccountNumber As Integer) As Boolean

  If AccountNumber >= 20000000 And AccountNumber < 30000000 Then

   Return True

  Else

   Return False

  End If

 End Function

 Public Function IsEquityAccount(ByVal AccountNumber As Integer) As Boolean

  If AccountNumber >= 30000000 And AccountNumber < 40000000 Then

   Return True

  Else

   Return False

  End If

 End Function

 Public Function IsRevenueAccount(ByVal AccountNumber As Integer) As Boolean

  If AccountNumber >= 40000000 And AccountNumber < 50000000 Then

   Return True

  Else

   Return False

  End If

 End Function

 Public Function IsExpenseAccount(ByVal AccountNumber As Integer) As Boolean

  If AccountNumber >= 50000000 And AccountNumber < 60000000 Then

   Return True

  Else

   Return False

  End If

 End Function

 ''' <summary>
 ''' A number outside every range leaves objAccountType at the enum's default value 0 and returns it
 ''' rather than throwing.
 ''' </summary>
 Public Function AccountType(ByVal AccountNumber As Integer) As mEnums.PL_AccountType

  Dim objAccountType As mEnums.PL_AccountType

  If AccountNumber >= 10000000 And AccountNumber < 20000000 Then

   objAccountType = mEnums.PL_AccountType.Asset

  ElseIf AccountNumber >= 20000000 And AccountNumber < 30000000 Then

   objAccountType = mEnums.PL_AccountType.Liability

  ElseIf AccountNumber >= 30000000 And AccountNumber < 40000000 Then

   objAccountType = mEnums.PL_AccountType.Equity

  ElseIf AccountNumber >= 40000000 And AccountNumber < 50000000 Then

   objAccountType = mEnums.PL_AccountType.Revenue

  ElseIf AccountNumber >= 50000000 And AccountNumber < 60000000 Then

   objAccountType = mEnums.PL_AccountType.Expense

  End If

  Return objAccountType

 End Function

 ''' <summary>
 ''' Codes 1 to 5 follow the same type order as the first digit of an account number; any other code
 ''' returns an empty string.
 ''' </summary>
 Public Function AccountLegend(AccountType As Integer) As String

  Select Case AccountType

   Case 1

    Return "Assets"

   Case 2

    Return "Liability"

   Case 3

    Return "Equity"

   Case 4

    Return "Revenue"

   Case 5

    Return "Expense"

   Case Else

    Return ""

  End Select

 End Function

 ''' <summary>
 ''' Judging by the labels, codes 0–9 are asset sub-classes, 10–20 liability, 21–28 equity, 29–33
 ''' revenue and 34–45 expense. Codes 1 and 11 both read "Cash", and unknown codes return an empty
 ''' string.
 ''' </summary>
 Public Function AccountClass(ByVal AccClass As Integer) As String

  Select Case AccClass

   Case 0

    Return "Asset"

   Case 1

    Return "Cash"

   Case 2

    Return "Bank"

   Case 3

    Return "Accounts Receivable"

   Case 4

    Return "Allowance For Bad Debts"

   Case 5

    Return "Inventory"

   Case 6

    Return "Investments"

   Case 7

    Return "Fixed Asset"

   Case 8

    Return "Accum. Amort. & Depreciation"

   Case 9

    Return "Other Asset"

   Case 10

    Return "Liability"

   Case 11

    Return "Cash"

   Case 12

    Return "Credit Card"

   Case 13

    Return "Accounts Payable"

   Case 14

    Return "Other Payable"

   Case 15

    Return "Sales Tax Payable"

   Case 16

    Return "Payroll Tax Payable"

   Case 17

    Return "Employee Deductions Payable"

   Case 18

    Return "Income Tax Payable"

   Case 19

    Return "Short Term Debt"

   Case 20

    Return "Long Term Debt"

   Case 21

    Return "Equity"

   Case 22

    Return "Equity Cash"

   Case 23

    Return "Owner/Partner Contributions"

   Case 24

    Return "Owner/Partner Withdrawls"

   Case 25

    Return "Share Capital"

   Case 26

    Return "Dividends"

   Case 27

    Return "Retained Earnings"

   Case 28

    Return "Current Earnings"

   Case 29

    Return "Revenue (GP)"

   Case 30

    Return "Operating Revenue (GP)"

   Case 31

    Return "Non-Operating Revenue"

   Case 32

    Return "Other Revenue"

   Case 33

    Return "Gain"

   Case 34

    Return "Expense"

   Case 35

    Return "Cost Of Goods Sold (GP)"

   Case 36

    Return "Operating Expense (GP)"

   Case 37

    Return "General & Admin Expense"

   Case 38

    Return "Amort. / Depreciation Expense"

   Case 39

    Return "Bad Debt Expense"

   Case 40

    Return "Employee Benefits"

   Case 41

    Return "Payroll Expense"

   Case 42

    Return "Interest Expense"

   Case 43

    Return "Income Tax Expense"

   Case 44

    Return "Non-Operating Expense"

   Case 45

    Return "Loss"

   Case Else

    Return ""

  End Select

 End Function

 ''' <summary>
 ''' A department of 0 returns the account unchanged; 1000 to 9999 appends it after a slash, so
 ''' "10000000" with 1234 gives "10000000/1234". Any other department value throws.
 ''' </summary>
 Public Function GetAccountNumberForDisplay(ByVal AccountNumber As String, Optional ByVal DepartmentNumber As Integer = 0) As String

  Dim strAccountAndDeptNo As String


  If DepartmentNumber = 0 Then '0 = No dept number

   strAccountAndDeptNo = AccountNumber

  ElseIf DepartmentNumber >= 1000 And DepartmentNumber < 10000 Then

   strAccountAndDeptNo = AccountNumber & "/" & DepartmentNumber

  Else

   Throw New ArgumentException("Department number passed cannot be converted for display.")

  End If

  Return strAccountAndDeptNo

 End Function

 ''' <summary>
 ''' Chooses how to extract the eight account digits by the total length of the input. For length 9
 ''' or 14, characters 1–4 and 6–9 are joined and the fifth character is skipped, so
 ''' "1000-1000/1234" gives "10000000". Length 12 keeps the first eight characters, and any other
 ''' length throws.
 ''' </summary>
 Public Function GetAccountNumber(ByVal AccountWithOrWithoutDeptNumber As String) As Integer

  Dim strAccountNumber As String

  If Len(AccountWithOrWithoutDeptNumber) = 8 Then 'Normal account number "10000000"

   strAccountNumber = AccountWithOrWithoutDeptNumber

  ElseIf Len(AccountWithOrWithoutDeptNumber) = 9 Then ' Number with department number "1000-1000"

   strAccountNumber = Mid(AccountWithOrWithoutDeptNumber, 1, 4) & Mid(AccountWithOrWithoutDeptNumber, 6, 4)

  ElseIf Len(AccountWithOrWithoutDeptNumber) = 12 Then 'Normal account number "10000000    "

   strAccountNumber = Mid(AccountWithOrWithoutDeptNumber, 1, 8)

  ElseIf Len(AccountWithOrWithoutDeptNumber) = 14 Then

   strAccountNumber = Mid(AccountWithOrWithoutDeptNumber, 1, 4) & Mid(AccountWithOrWithoutDeptNumber, 6, 4)

  Else

   Throw New ArgumentException("Account / Department number passed cannot be converted for display.")

  End If

  ' The string is compared with numbers through implicit conversion, so text that is not numeric
  ' throws here. A result outside 10,000,000 to 99,999,999 throws ArgumentException.
  If strAccountNumber < 10000000 Or strAccountNumber >= 100000000 Then

   Throw New ArgumentException("Account / Department number passed cannot be converted for display.")

  Else

   Return strAccountNumber

  End If

 End Function

 ''' <summary>
 ''' Takes the text after the first slash, so "10000000/1234" gives 1234, and input with no slash
 ''' gives 0. A department of 1 to 999 or 10000 and above throws, while an explicit "/0" returns 0
 ''' without error.
 ''' </summary>
 Public Function GetDepartmentNumber(ByVal AccountAndDeptNumber As String) As Integer

  Dim intDepartmentNumber As Integer

  If AccountAndDeptNumber.Contains("/") Then

   intDepartmentNumber = CInt(AccountAndDeptNumber.Split("/"c)(1))

  Else

   intDepartmentNumber = 0

  End If

  If (intDepartmentNumber < 1000 Or intDepartmentNumber >= 10000) AndAlso intDepartmentNumber <> 0 Then

   Throw New ArgumentException("Account / Department number passed cannot be converted for display.")

  Else

   Return intDepartmentNumber

  End If

 End Function

 ''' <summary>
 ''' Lengths 8 and 9 mean there is no department. Length 12 reads characters 9–12, so "100000001234"
 ''' gives 1234 and True. Length 14 reads characters 11–14, so "1000-1000/1234" also gives True. A
 ''' department of 0 gives False, any other value outside 1000–9999 throws, and so does any other
 ''' length.
 ''' </summary>
 Public Function DepartmentNumberExists(ByVal AccountAndDeptNumber As String) As Boolean

  Dim intDepartmentNumber As Integer

  If Len(AccountAndDeptNumber) = 8 Then 'Standard account number "10000000"

   intDepartmentNumber = 0

  ElseIf Len(AccountAndDeptNumber) = 9 Then

   intDepartmentNumber = 0

  ElseIf Len(AccountAndDeptNumber) = 12 Then

   intDepartmentNumber = Mid(AccountAndDeptNumber, 9, 4)

  ElseIf Len(AccountAndDeptNumber) = 14 Then

   intDepartmentNumber = Mid(AccountAndDeptNumber, 11, 4)

  Else

   Throw New ArgumentException("Account / Department number passed cannot be converted for display.")

  End If

  If (intDepartmentNumber < 1000 Or intDepartmentNumber >= 10000) Then

   If intDepartmentNumber = 0 Then

    Return False

   Else

    Throw New ArgumentException("Account / Department number passed cannot be converted for display.")

   End If

  Else

   Return True

  End If

 End Function


 ''' <summary>
 ''' Nothing and the empty string both return an empty string; otherwise only the ASCII digits 0 to
 ''' 9 are kept. For example, "(011) 555-12" gives "01155512".
 ''' </summary>
 Public Function StripCharsFromNumber(ByVal Number As String) As String

  If Number Is Nothing Then

   Return ""

  Else

   Dim strPhone As String

   strPhone = Number

   ' The loop walks from the end so that each removal shifts only characters already checked. X
   ' counts from 1 for Mid, so Remove, which counts from 0, uses X - 1.
   For X As Integer = Number.Length To 1 Step -1

    If Not (Asc(Mid(strPhone, X, 1)) >= Asc("0") And Asc(Mid(strPhone, X, 1)) <= Asc("9")) Then

     strPhone = strPhone.Remove(X - 1, 1)

    End If

   Next X

   Return strPhone

  End If

 End Function

 ''' <summary>
 ''' Counts months from the month in which the current fiscal year began, ignoring year and day, so
 ''' the result is always 1 to 12. With a March start, March gives 1, July gives 5, and February
 ''' gives 2 + 12 - 3 + 1 = 12.
 ''' </summary>
 Public Function FiscalPeriod(ByVal InputDate As Date) As Integer

  Dim FiscalMonth As Integer

  Dim ServerMonth As Integer

  Dim FiscalYear As Integer

  FiscalMonth = mSysVariables.dteCurrentYearBegan.Month

  ServerMonth = InputDate.Month

  If ServerMonth = FiscalMonth Then

   FiscalYear = 1

  ElseIf ServerMonth > FiscalMonth Then

   FiscalYear = ServerMonth - FiscalMonth + 1

  Else

   FiscalYear = ServerMonth + 12 - FiscalMonth + 1

  End If

  Return FiscalYear

 End Function

 ''' <summary>
 ''' Uses the same arithmetic as FiscalPeriod, but counts from the month in which last year began.
 ''' </summary>
 Public Function FiscalPeriodLY(ByVal InputDate As Date) As Integer

  Dim FiscalMonth As Integer

  Dim ServerMonth As Integer

  Dim FiscalYear As Integer

  FiscalMonth = mSysVariables.dteLYStarted.Month

  ServerMonth = InputDate.Month

  If ServerMonth = FiscalMonth Then

   FiscalYear = 1

  ElseIf ServerMonth > FiscalMonth Then

   FiscalYear = ServerMonth - FiscalMonth + 1

  Else

   FiscalYear = ServerMonth + 12 - FiscalMonth + 1

  End If

  Return FiscalYear

 End Function

 ''' <summary>
 ''' The statement day is the last day of the month for LastDay; otherwise it is the enum's numeric
 ''' value plus 1. If that date in the document's month falls before DocDate, the date moves to the
 ''' same day next month. For example, value 14 with a doc date of 20 May gives 15 May, which rolls
 ''' to 15 June. The new date is built at midnight, so a DocDate carrying a time on the statement
 ''' day itself also rolls forward. A day beyond the month's length makes the Date constructor
 ''' throw.
 ''' </summary>
 Public Function GetStatementDate(ByVal DocDate As Date, ByVal Method As mEntEnums.PL_TermsStatementDateIs) As Date

  Dim intDay As Integer = 0

  Dim intDay2 As Integer = 0

  Dim objReturn As Date

  Select Case Method

   Case mEntEnums.PL_TermsStatementDateIs.LastDay

    intDay = Date.DaysInMonth(DocDate.Year, DocDate.Month)

   Case Else

    intDay = Method + 1 'comboindex starts from 0

  End Select

  objReturn = New Date(DocDate.Year, DocDate.Month, intDay)

  If objReturn < DocDate Then

   objReturn = DateAdd(DateInterval.Month, 1, objReturn)

   Select Case Method

    Case mEntEnums.PL_TermsStatementDateIs.LastDay

     intDay2 = Date.DaysInMonth(objReturn.Year, objReturn.Month)

    Case Else

     intDay2 = Method + 1 'comboindex starts from 0

   End Select

   objReturn = New Date(objReturn.Year, objReturn.Month, intDay2)

  End If

  Return objReturn

 End Function

 Public Function IsEmailAddress(ByVal EmailAddress As String) As Boolean

  If Len(EmailAddress) < 8 Then

   Return False

  ElseIf InStr(EmailAddress, "@") = 0 Then

   Return False

  ElseIf InStr(Mid(EmailAddress, InStr(EmailAddress, "@") + 1), ".") = 0 Then

   Return False

  Else

   Return True

  End If

 End Function

 ''' <summary>
 ''' CreateTable builds the columns first, then each item adds one row, with every property copied
 ''' into the column of the same name. An empty list gives a table with columns but no rows.
 ''' </summary>
 Public Function ConvertTo(Of T)(ByVal List As IList(Of T)) As DataTable

  Dim Table As DataTable = mSysFunctions.CreateTable(Of T)()

  Dim PropInfo As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))

  For Each item As T In List

   Dim Row As DataRow = Table.NewRow()

   For Each Column As PropertyDescriptor In PropInfo

    Row(Column.Name) = Column.GetValue(item)

   Next

   Table.Rows.Add(Row)

  Next

  Return Table

 End Function


 ''' <summary>
 ''' The table is named after the type, with one column per property in descriptor order. Columns
 ''' are added by name only, so each one gets the DataColumn default type, String, and row values
 ''' are stored as text. For InvSerialLot this gives a table "InvSerialLot" with columns such as
 ''' SerialNumber and Location.
 ''' </summary>
 Public Function CreateTable(Of T)() As DataTable

  Dim Type As Type = GetType(T)

  Dim Table As New DataTable(Type.Name)

  Dim Properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Type)

  For Each Prop As PropertyDescriptor In Properties

   Table.Columns.Add(Prop.Name)

  Next

  Return Table

 End Function

End Module
