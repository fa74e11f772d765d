' Builds one double-entry general-ledger journal in memory and posts it inside a transaction that
' the caller opened and owns. The constructor fixes the date, currency and exchange rate, and
' decides whether lines for the same account and department are merged. AddEntry, AddEntryPI and
' the two LoadReversalEntryIntoObject overloads validate lines and feed them into the private
' cJournalEntries list; the reversal loaders read an existing journal's lines and add each one on
' the opposite side. uCommit is called once at the end: it checks that the lines balance, writes
' the journal rows and account balances through the shared connection and transaction, then
' verifies the whole ledger. RETURNTransJournalNumber can be read only after a successful uCommit.
Option Explicit On

Imports System.Data.SqlClient

Public Class clGLEntry

#Region "Classes & Objects"
    ''' <summary>
    ''' Every SQL command here is enlisted in this transaction. Nothing in this class commits or
    ''' rolls it back, so the caller decides whether the posted rows stay.
    ''' </summary>
    Private Trans As SqlTransaction
    ''' <summary>
    ''' Lines waiting to be posted. The Add and Load methods fill it, and the balance checks and
    ''' uCommit read it.
    ''' </summary>
    Private oJournalEntries As cJournalEntries
#End Region

#Region "Options"
    ''' <summary>
    ''' Set by uCommit when it succeeds or finds nothing to post. It blocks a second commit and
    ''' gates RETURNTransJournalNumber.
    ''' </summary>
    Private blnCommitted As Boolean

    ''' <summary>
    ''' Stays 0 until uCommit actually writes rows, so a journal with no non-zero lines reports 0.
    ''' </summary>
    Private m_JournalNumber As Long = 0

    ''' <summary>
    ''' Chooses between the current-year and LY tables in uCommit, and is the default lookup date
    ''' for the second reversal loader.
    ''' </summary>
    Private TransDate As Date

    Private m_CurrencyCode As String = ""
    Private m_ExchangeRate As Decimal = 1

    ''' <summary>
    ''' Written to the journal header and to each bank reconciliation row; Nothing is stored as an
    ''' empty string.
    ''' </summary>
    Public Source As String
    Public Comment As String

    ''' <summary>
    ''' Stored in the header's intModule column as its integer value.
    ''' </summary>
    Public CallingModule As JournalModule
    Public EntryType As JournalEntryType
    Public CustVendGenInvID As String    'User invoice Numbers shown on screen

    Public PayType As JournalEntryPayType 'For Receipts and Payments Only
    Public BankReconType As BankReconTransModuleTypes 'For Bank Recon Only
    Public BankReconTransType As BankReconTransTransactionTypes 'For Bank Recon Only

    ''' <summary>
    ''' Holds the last non-null department read by either reversal loader; stays 0 if every line
    ''' read had no department.
    ''' </summary>
    Public ReversingEntryDepartment As Object = 0
    Public IsReversed As Object = False
    Public ReverseDate As Date

    Public DBVersion As Integer
    ''' <summary>
    ''' Built in the constructor on the same date, connection and transaction as this journal.
    ''' </summary>
    Public LinkedAccounts As clLinkedAccounts

    Private intDatabaseEdition As Integer
    Private blnIsUpdate2 As Boolean = False
    Private cn As SqlConnection
#End Region

    ''' <summary>
    ''' Journal-level currency. uCommit uses it for any line with no currency of its own, and
    ''' AddEntry compares it with the home code when validating foreign amounts.
    ''' </summary>
    Public Property CurrencyCode() As String
        Get
            Return m_CurrencyCode
        End Get
        Set(ByVal value As String)
            m_CurrencyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as String while the backing field is Decimal, so values convert implicitly in both
    ''' directions. A set skips the constructor's positivity check and six-place rounding, and a
    ''' non-numeric string fails on conversion.
    ''' </summary>
    Public Property ExchangeRate() As String
        Get
            Return m_ExchangeRate
        End Get
        Set(ByVal value As String)
            m_ExchangeRate = value
        End Set
    End Property

#Region "Classes"
    ''' <summary>
    ''' Ordered list of journal lines that can merge lines for the same GL number and department.
    ''' Merging is decided once at construction; when it is off, each Add appends a new line and
    ''' Entry and Remove throw.
    ''' </summary>
    Private Class cJournalEntries
        Inherits CollectionBase

        Private mi_JETypeForConsolidation As Boolean
        Private blnConsolidateEntry As Boolean

        Public Sub New(ByVal iJETypeForConsolidation As Boolean)
            MyBase.New()
            mi_JETypeForConsolidation = iJETypeForConsolidation

            ' ModeOn always merges and ModeOff never does. NoJEEntries merges unless the caller
            ' passed True for this journal. Any other setting makes construction fail.
            Select Case mSysVariables.PL_JournalConsolidation
                Case PL_LedgerConsolidationMode.ModeOff
                    blnConsolidateEntry = False
                Case PL_LedgerConsolidationMode.ModeOn
                    blnConsolidateEntry = True
                Case PL_LedgerConsolidationMode.NoJEEntries
                    blnConsolidateEntry = Not mi_JETypeForConsolidation
                Case Else
                    Throw New ArgumentException("Unknown consolidation parameter passed to Journal Entry Object")
            End Select

        End Sub
        ''' <summary>
        ''' With merging on and a line already present for the pair, the new amount is folded into
        ''' that line instead of being appended. Example with an existing debit of 100 and no
        ''' foreign amount: adding a credit of 30 leaves a debit of 70; adding a credit of 120 turns
        ''' it into a credit of 20; adding a credit of exactly 100 removes the line.
        ''' </summary>
        Public Sub Add(ByVal GLNumber As String, ByVal Amount As Decimal, ByVal IsCredit As Boolean, ByVal Comment As String, ByVal Department As Integer, ByVal ForeignAmount As Decimal, ByVal Source As String, Optional ByVal Currency As String = "", Optional ByVal Exchange As Decimal = 0, Optional ByVal IsVerified As Boolean = False, Optional ByVal Formula As String = "", Optional ByVal IsRevaluated As Boolean = False)
            If Me.Contains(GLNumber, Department) And blnConsolidateEntry Then
                ' Same side: both the home and the foreign amounts simply accumulate.
                If Entry(GLNumber, Department).AmountIsCredit = IsCredit Then
                    Entry(GLNumber, Department).AmountHome += Amount
                    Entry(GLNumber, Department).AmountForeign += ForeignAmount
                    Exit Sub
                End If
                ' Opposite side with a smaller new amount: subtract, but only when the existing
                ' foreign amount is at least the new one. Otherwise control falls through and a
                ' separate line is appended.
                If Entry(GLNumber, Department).AmountHome > Amount Then         'Don't worry about Forex Amounts if Home less than amount
                    If Entry(GLNumber, Department).AmountForeign >= ForeignAmount Then
                        Entry(GLNumber, Department).AmountHome -= Amount
                        Entry(GLNumber, Department).AmountForeign -= ForeignAmount
                        Exit Sub
                    End If
                ElseIf Entry(GLNumber, Department).AmountHome < Amount Then
                    If Entry(GLNumber, Department).AmountForeign <= ForeignAmount Then
                        Entry(GLNumber, Department).AmountIsCredit = IsCredit
                        Entry(GLNumber, Department).AmountHome = Amount - Entry(GLNumber, Department).AmountHome
                        Entry(GLNumber, Department).AmountForeign = ForeignAmount - Entry(GLNumber, Department).AmountForeign
                        Exit Sub
                    End If
                ElseIf Entry(GLNumber, Department).AmountForeign = ForeignAmount Then  'Completely nets to nothing
                    Entry(GLNumber, Department).AmountHome = 0
                    Entry(GLNumber, Department).AmountForeign = 0
                    Me.Remove(GLNumber, Department)
                    Exit Sub
                End If  'Continue in Add procedure if Amount is bigger than Consolidated Amount
            End If

            ' Reached when merging is off, when the pair is new, or when the netting above could
            ' not be done consistently. The line is appended in arrival order, which becomes its
            ' posted line order.
            Dim cx As New cJournalEntry
            cx.GLNumber = GLNumber
            cx.Department = Department
            cx.AmountHome = Amount
            cx.AmountForeign = ForeignAmount
            cx.CurrencyCode = Currency
            cx.ExchangeRate = Exchange
            cx.AmountIsCredit = IsCredit
            cx.Comment = Comment
            cx.Source = Source
            cx.IsVerified = IsVerified
            cx.Formula = Formula
            cx.m_IsRevaluated = IsRevaluated
            MyBase.InnerList.Add(cx)
        End Sub

        ''' <summary>
        ''' Default property doing a linear search. It returns the first line for the GL number and
        ''' department, or Nothing, and is allowed only when merging is on.
        ''' </summary>
        Default Public ReadOnly Property Entry(ByVal GLNumber As String, ByVal Department As Integer) As cJournalEntry
            Get
                If Not blnConsolidateEntry Then Throw New InvalidOperationException("Non-Consolidated Entry cannot access consolidated methods.")
                For i As Integer = 0 To MyBase.InnerList.Count - 1
                    Dim cx As cJournalEntry = CType(MyBase.InnerList.Item(i), cJournalEntry)
                    If cx.GLNumber = GLNumber And cx.Department = Department Then
                        Return cx
                    End If
                Next i
                Return Nothing
            End Get
        End Property
        Private Sub Remove(ByVal GLNumber As String, ByVal Department As Integer)
            If Not blnConsolidateEntry Then Throw New InvalidOperationException("Non-Consolidated Entry cannot access consolidated methods.")
            ' The scan runs from the start. If a pair holds more than one line, the first one is
            ' removed, matching the line Entry returns.
            For i As Integer = 0 To MyBase.InnerList.Count - 1
                With CType(MyBase.InnerList.Item(i), cJournalEntry)
                    If .GLNumber = GLNumber And .Department = Department Then
                        MyBase.InnerList.Remove(CType(MyBase.InnerList.Item(i), cJournalEntry))
                        Exit Sub
                    End If
                End With
            Next i
        End Sub
        ''' <summary>
        ''' Linear search that, unlike Entry and Remove, works whether or not merging is on.
        ''' </summary>
        Private Function Contains(ByVal GLNumber As String, ByVal Department As Integer) As Boolean
            For i As Integer = 0 To MyBase.InnerList.Count - 1
                With CType(MyBase.InnerList.Item(i), cJournalEntry)
                    If .GLNumber = GLNumber And .Department = Department Then
                        Return True
                    End If
                End With
            Next i
            Return False
        End Function
    End Class
    ''' <summary>
    ''' One journal line. Amounts are stored unsigned, with a credit flag. The account fields (type,
    ''' group, reconciliation flag, account currency) are filled only by uCommit from the accounts
    ''' table, before the effective-amount functions are used.
    ''' </summary>
    Private Class cJournalEntry
        Public GLNumber As String
        Public Department As Integer
        Public AmountHome As Decimal
        Public AmountForeign As Decimal
        Public CurrencyCode As String
        Public ExchangeRate As Decimal
        Public AmountIsCredit As Boolean
        Public Comment As String
        Public IsVerified As Boolean
        Public Formula As String

        ''' <summary>
        ''' Set by uCommit from intAccType; the sign rules below depend on it.
        ''' </summary>
        Public m_AccType As PL_AccountType
        Private i_GroupCode As PL_GroupCode
        Public m_IsRecon As Boolean
        Public m_DoForeignBalanceInAccount As Boolean = False
        Public m_AccountCurrencyType As String
        Public Source As String

        ''' <summary>
        ''' Only group accounts and sub-accounts accept postings. uCommit assigns the group code
        ''' read from the database, so posting to a header, total or subtotal makes the commit throw
        ''' here.
        ''' </summary>
        Public Property m_GroupCode() As PL_GroupCode
            Get
                Return i_GroupCode
            End Get
            Set(ByVal Value As PL_GroupCode)
                Select Case Value
                    Case PL_GroupCode.GroupAccount
                        i_GroupCode = Value
                    Case PL_GroupCode.SubAccount
                        i_GroupCode = Value
                    Case Else
                        Throw New ArgumentException("Can't Post GL Entries to Non-Account Group Types (Group Header, Group Total, Subtotal)", "Group Code")
                End Select
            End Set
        End Property
        ''' <summary>
        ''' This line's share of current earnings: revenue counts as is, expense with its sign
        ''' reversed, and every other type as zero. Example: crediting revenue 500 gives +500 and
        ''' debiting expense 200 gives -200, so the journal earns 300.
        ''' </summary>
        Public Function m_CurrentEarningsEffectiveAmount() As Decimal
            Select Case m_AccType
                Case PL_AccountType.Revenue
                    m_CurrentEarningsEffectiveAmount = Me.m_EffectiveAmount
                Case PL_AccountType.Expense
                    m_CurrentEarningsEffectiveAmount = -Me.m_EffectiveAmount
                Case Else
                    m_CurrentEarningsEffectiveAmount = 0
            End Select
        End Function
        ''' <summary>
        ''' Asset and expense accounts are debit-normal; every other account type is treated as
        ''' credit-normal.
        ''' </summary>
        Public Function m_AccountIsCreditType() As Boolean
            Select Case m_AccType
                Case PL_AccountType.Asset
                    m_AccountIsCreditType = False
                Case PL_AccountType.Expense
                    m_AccountIsCreditType = False
                Case Else
                    m_AccountIsCreditType = True
            End Select
        End Function

        ''' <summary>
        ''' Signed change to the account's own balance, positive when the line is on the account's
        ''' normal side. Example: a debit of 100 to an asset gives +100, a credit of 100 to an asset
        ''' gives -100, and a credit of 100 to a credit-normal account gives +100.
        ''' </summary>
        Public Function m_EffectiveAmount() As Decimal
            'Balance = Asset - (Liab + Equity)

            If m_AccountIsCreditType() Then
                If Me.AmountIsCredit Then
                    m_EffectiveAmount = Me.AmountHome
                Else
                    m_EffectiveAmount = -Me.AmountHome
                End If
            Else
                If Me.AmountIsCredit Then
                    m_EffectiveAmount = -Me.AmountHome
                Else
                    m_EffectiveAmount = Me.AmountHome
                End If
            End If
        End Function
        ''' <summary>
        ''' Applies the same sign rule to the foreign amount. uCommit uses it on decBalanceF only
        ''' for accounts kept in a non-home currency.
        ''' </summary>
        Public Function m_EffectiveAmountForeign() As Decimal
            'Balance = Asset - (Liab + Equity)

            If m_AccountIsCreditType() Then
                If Me.AmountIsCredit Then
                    m_EffectiveAmountForeign = Me.AmountForeign
                Else
                    m_EffectiveAmountForeign = -Me.AmountForeign
                End If
            Else
                If Me.AmountIsCredit Then
                    m_EffectiveAmountForeign = -Me.AmountForeign
                Else
                    m_EffectiveAmountForeign = Me.AmountForeign
                End If
            End If
        End Function
        Friend m_IsReversed As Boolean = False
        Friend m_IsRevaluated As Boolean = False
    End Class
#End Region 'Classes

#Region "Enumerations"
    ''' <summary>
    ''' Several members are aliases that reuse another member's value; for example, Invoice and
    ''' APAccountsPayable both equal Purchases. Code working from the value cannot tell such names
    ''' apart.
    ''' </summary>
    Public Enum BankReconTransTransactionTypes
        Misc = 0
        Purchases = 1
        Sales = 2
        Payroll = 3
        Transfers = 4
        Payments = 5
        Receipts = 6
        Adjustments = 7
        APAccountsPayable = Purchases
        Invoice = Purchases
    End Enum
    Public Enum BankReconTransModuleTypes
        General = 0
        Vendor = 1
        Customer = 2
        Inventory = 3
        MCAP = Vendor
        AccountsPayable = Vendor
    End Enum

    Public Enum BankReconJETypes
        Income = 0
        Expense = 1
        Adjustment = 2
        SetupAdjustment = 3
    End Enum
    ''' <summary>
    ''' Value 7 is not defined. cjet_APGeneralInvoice and DoubleEntry both carry the
    ''' purchase-invoice value.
    ''' </summary>
    Public Enum JournalEntryType
        aecjet_General = 0
        aecjet_SalesInvoices = 1
        aecjet_PurchaseInvoices = 2
        aecjet_InventoryAdjustments = 3
        aecjet_BankReconEntries = 4
        aecjet_Receipts = 5
        aecjet_Payments = 6
        aecjet_ReceiptPaymentJournal = 8
        cjet_APGeneralInvoice = aecjet_PurchaseInvoices
        DoubleEntry = aecjet_PurchaseInvoices
    End Enum
    Public Enum JournalEntryPayType
        Unclassifed = 0
        InvoicePayment = 1
        MiscBillPayment = 2
        CreditCardPayment = 3
        PayNow = Unclassifed
        Amount = Unclassifed
    End Enum
    ''' <summary>
    ''' Converted with CInt into the header's intModule. The alias names store the same number as
    ''' the module they repeat.
    ''' </summary>
    Public Enum JournalModule
        aecjm_GeneralJournal = 0
        aecjm_VendorsAndPurchases = 1
        aecjm_CustomersAndSales = 2
        aecjm_InventoryAndServices = 3
        aecjm_BankReconciliation = 4
        Main = aecjm_GeneralJournal
        Purchasing = aecjm_VendorsAndPurchases
        AccountsPayable = aecjm_VendorsAndPurchases
    End Enum
#End Region

    ''' <summary>
    ''' The transaction and connection passed here serve every later query, including those of
    ''' LinkedAccounts. JETypeForConsolidation matters only when the system consolidation mode is
    ''' NoJEEntries. The date is kept as given and is checked only at commit.
    ''' </summary>
    Public Sub New(ByRef ACTIVETRNS As SqlTransaction, ByVal TransactionDate As Date, ByVal CurrencyCode As String, ByVal ExchangeRate As Decimal, ByVal JETypeForConsolidation As Boolean, ByVal connection As SqlConnection, Optional ByVal intEdition As Integer = 3, Optional ByVal isUpdate2 As Boolean = False)

        intDatabaseEdition = intEdition
        blnIsUpdate2 = isUpdate2
        cn = connection

        Trans = ACTIVETRNS

        oJournalEntries = New cJournalEntries(JETypeForConsolidation)
        blnCommitted = False

        LinkedAccounts = New clLinkedAccounts(TransactionDate, cn, ACTIVETRNS, intEdition)

        TransDate = TransactionDate
        If Not mSystemVariables.PL_MulticurrencyEnabled Then
            m_CurrencyCode = mSystemVariables.PL_HomeCurrencyCode
        End If

        ' An empty code falls back to the home currency; a non-empty code is kept as passed.
        If Len(CurrencyCode) = 0 Then
            m_CurrencyCode = mSystemVariables.PL_HomeCurrencyCode
        Else
            m_CurrencyCode = CurrencyCode
        End If

        ' The rate must be positive even when multicurrency is disabled, in which case it is then
        ' stored as 1. Otherwise it is rounded to six places, so 1.23456789 becomes 1.234568.
        If ExchangeRate <= 0 Then
            Throw New ArgumentException("Journal Entry Exchange Rate cannot be negative or zero")
        End If
        If Not mSystemVariables.PL_MulticurrencyEnabled Then
            m_ExchangeRate = 1
        Else
            m_ExchangeRate = Math.Round(ExchangeRate, 6)
        End If

    End Sub

    ''' <summary>
    ''' Validates one line and hands it to the list, where it may merge with an earlier line for the
    ''' same account and department. Currency and Exchange are per-line overrides; left empty or
    ''' zero, uCommit falls back to the journal's own currency and rate.
    ''' </summary>
    Public Sub AddEntry(ByVal GLNumber As String, ByVal HomeAmount As Decimal, ByVal AmountIsCredit As Boolean, ByVal Comment As String, ByVal Department As Integer, Optional ByVal ForeignAmount As Decimal = 0, _
    Optional ByVal Source As String = "", Optional ByVal ForeignBank As Boolean = False, Optional ByVal Currency As String = "", Optional ByVal Exchange As Decimal = 0, Optional ByVal Journal As Boolean = False, Optional ByVal IsVerified As Boolean = False, Optional ByVal Formula As String = "", Optional ByVal IsRevaluated As Boolean = False)
        '   GLNumber: The GL Account the amount is to be posted against
        'HomeAmount: Credit or Debit amount in Home Currency


        'Do not post to the given account... the gl number is empty
        If String.IsNullOrWhiteSpace(GLNumber) And HomeAmount <> 0 Then
            Throw New AccountNotFoundException("Journal Account Number not provided")
        End If
        ' A blank account with a zero amount is skipped without error, so callers can pass
        ' optional lines unconditionally. A zero amount on a real account is still added.
        If String.IsNullOrWhiteSpace(GLNumber) And HomeAmount = 0 Then
            Exit Sub
        End If

        If HomeAmount < 0 Then
            Throw New ArgumentException("Journal Entry Amount (Home Currency) cannot be negative")
        Else
            ' Rounded to cents with Math.Round's default banker's rounding: 10.125 becomes 10.12
            ' and 10.135 becomes 10.14.
            HomeAmount = Math.Round(HomeAmount, 2)
        End If

        Dim Dept As Integer = Department
        If Not mSystemVariables.PL_DepartmentsEnabled Then Dept = 0    'If Departments Are Disabled - Amende Dept To "0"
        ' With departments enabled the number must be 0 (no department) or lie between 1000 and
        ' 9999, so 500 and 10000 are both rejected.
        If Dept <> 0 And Dept < 1000 Then
            Throw New ArgumentException("Journal Entry Department Number is Invalid")
        ElseIf Dept > 9999 Then
            Throw New ArgumentException("Journal Entry Department Number is Invalid")
        End If

        ' A foreign amount must be zero or positive. A positive one needs multicurrency enabled.
        ' When the journal is in the home currency (compared case-insensitively), it is accepted
        ' only with the exact comment "Bank Transfer" or when ForeignBank or Journal is set.
        If ForeignAmount < 0 Then
            Throw New ArgumentException("Journal Entry Amount (Foreign Currency) cannot be negative")
        ElseIf ForeignAmount > 0 Then
            If Not mSystemVariables.PL_MulticurrencyEnabled Then
                Throw New ArgumentException("Journal Entry Multicurrency is disabled but foreign currency amount was passed")
            End If

            'Allow if GL is a Foreign Account (Even Though JE currency code would be Home, JE amount would use foreign (USD) value
            If StrComp(m_CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, CompareMethod.Text) = 0 And _
            Comment <> "Bank Transfer" And Not ForeignBank And Not Journal Then

                Throw New ArgumentException("Journal Entry foreign currency amount was passed with home currency type")

            End If

        End If
        ' Rounded after validation, so a positive amount below half a cent, such as 0.004, passes
        ' the checks above and is stored as 0.
        ForeignAmount = Math.Round(ForeignAmount, 2)

        ' The adjusted Dept is passed, so with departments disabled every line posts without a
        ' department.
        oJournalEntries.Add(GLNumber, HomeAmount, AmountIsCredit, Comment, Dept, ForeignAmount, Source, Currency, Exchange, IsVerified, Formula, IsRevaluated)

    End Sub

    ''' <summary>
    ''' Applies the same validation as AddEntry, except that the home amount is not rounded, and the
    ''' verified flag, formula and revaluation flag are always stored as their defaults.
    ''' </summary>
    Public Sub AddEntryPI(ByVal GLNumber As String, ByVal HomeAmount As Decimal, ByVal AmountIsCredit As Boolean, ByVal Comment As String, ByVal Department As Integer, Optional ByVal ForeignAmount As Decimal = 0, Optional ByVal Source As String = "", Optional ByVal ForeignBank As Boolean = False, Optional ByVal Currency As String = "", Optional ByVal Exchange As Decimal = 0, Optional ByVal Journal As Boolean = False)
        'Do not post to the given account... the gl number is empty
        If String.IsNullOrWhiteSpace(GLNumber) And HomeAmount <> 0 Then
            Throw New AccountNotFoundException("Journal Account Number not provided")
        End If
        If String.IsNullOrWhiteSpace(GLNumber) And HomeAmount = 0 Then
            Exit Sub
        End If

        If HomeAmount < 0 Then
            Throw New ArgumentException("Journal Entry Amount (Home Currency) cannot be negative")
        Else
            ' The home amount keeps all its decimals. uCheckIfEntryIsBalanced compares such
            ' amounts exactly, so the caller's debits and credits must agree to the last decimal.
            HomeAmount = HomeAmount
        End If

        Dim Dept As Integer = Department
        If Not mSystemVariables.PL_DepartmentsEnabled Then Dept = 0    'If Departments Are Disabled - Amende Dept To "0"
        If Dept <> 0 And Dept < 1000 Then
            Throw New ArgumentException("Journal Entry Department Number is Invalid")
        ElseIf Dept > 9999 Then
            Throw New ArgumentException("Journal Entry Department Number is Invalid")
        End If

        If ForeignAmount < 0 Then
            Throw New ArgumentException("Journal Entry Amount (Foreign Currency) cannot be negative")
        ElseIf ForeignAmount > 0 Then
            If Not mSystemVariables.PL_MulticurrencyEnabled Then
                Throw New ArgumentException("Journal Entry Multicurrency is disabled but foreign currency amount was passed")
            End If

            'Allow if GL is a Foreign Account (Even Though JE currency code would be Home, JE amount would use foreign (USD) value
            If StrComp(m_CurrencyCode, mSystemVariables.PL_HomeCurrencyCode, CompareMethod.Text) = 0 And _
                            Comment <> "Bank Transfer" And Not ForeignBank And Not Journal Then
                Throw New ArgumentException("Journal Entry foreign currency amount was passed with home currency type")
            End If
        End If
        ForeignAmount = Math.Round(ForeignAmount, 2)

        oJournalEntries.Add(GLNumber, HomeAmount, AmountIsCredit, Comment, Dept, ForeignAmount, Source, Currency, Exchange, False, "", False)

    End Sub

    ''' <summary>
    ''' A line counts only if it has a non-zero home or foreign amount. A journal whose lines all
    ''' netted out or were added as zero is therefore treated as empty.
    ''' </summary>
    Private Function HasEntries() As Boolean
        'Checks if the Journal Entry contains any elements at all
        For Each item As cJournalEntry In oJournalEntries
            If item.AmountHome <> 0 Or item.AmountForeign <> 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Relies on uCommit having set each posted line's account type first; skipped zero lines add
    ''' nothing.
    ''' </summary>
    Private Function ReturnEffectiveCurrEarnAmount() As Decimal
        'Adds up the effective amounts of all Revenue and Expense Accounts in the Journal to provide the
        '   earnings of the journal entry
        Dim Amount As Decimal
        For Each Item As cJournalEntry In oJournalEntries
            Amount += Item.m_CurrentEarningsEffectiveAmount()
        Next
        Return Amount
    End Function

    ''' <summary>
    ''' Throws until uCommit has finished. After a commit that had nothing to post, it returns 0.
    ''' </summary>
    Public ReadOnly Property RETURNTransJournalNumber() As Long
        Get
            If blnCommitted = False Then
                Throw New InvalidOperationException("Invalid attempt to read Journal Number when transaction has not been committed.")
            Else
                Return m_JournalNumber
            End If
        End Get
    End Property

    ''' <summary>
    ''' Adds the reverse of each line of journal JournalNumber. It leaves out accounts named in
    ''' tblAccountSets' asset, revenue, COGS and variance columns, and the expense accounts of
    ''' tblInv rows with intType 5. GRVDate only selects which year's lines table is read; this
    ''' overload has no earliest-allowed-date check.
    ''' </summary>
    Public Sub LoadReversalEntryIntoObject(ByVal JournalNumber As Long, ByVal GRVDate As Date)

        Dim year As Boolean

        ' Dates from the start of the current year read tblJournalEnt, dates from the start of
        ' last year read tblJournalEntLY, and anything older is refused.
        If GRVDate >= mSysVariables.dteCurrentYearBegan Then
            year = True
        ElseIf GRVDate >= mSysVariables.dteLYStarted Then
            year = False
        Else
            Throw New InvalidUserOperationException("Cannot adjust transactions that took place in historical periods.")
        End If

        Dim cmdReturnJournal As New SqlClient.SqlCommand
        cmdReturnJournal.Connection = cn
        cmdReturnJournal.Transaction = Trans

        If year Then
            cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEnt" _
                                        & " WHERE (lngJourID = @SQJourID) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLAsset FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLRevenue FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLExpCOGS FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLVariance FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT tblAccounts.intGLNumber FROM tblInv INNER JOIN tblAccounts ON tblInv.intExpAcct = tblAccounts.intGLNumber WHERE tblInv.intType = 5)) " _
                                        & "ORDER BY intLineNum"
        Else
            cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEntLY" _
                                        & " WHERE (lngJourID = @SQJourID) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLAsset FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLRevenue FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLExpCOGS FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT intGLVariance FROM tblAccountSets)) AND " _
                                        & "(intGLNumber NOT IN (SELECT tblAccounts.intGLNumber FROM tblInv INNER JOIN tblAccounts ON tblInv.intExpAcct = tblAccounts.intGLNumber WHERE tblInv.intType = 5)) " _
                                        & "ORDER BY intLineNum"
        End If

        cmdReturnJournal.Parameters.AddWithValue("@SQJourID", JournalNumber)

        Using reader As SqlDataReader = cmdReturnJournal.ExecuteReader

            Dim GL As Integer
            Dim Debit As Decimal
            Dim Credit As Decimal
            Dim Dept As Integer
            Dim DebitF As Decimal
            Dim CreditF As Decimal
            Dim CurrCode As String
            Dim Exchange As Decimal

            While reader.Read
                ' GL is an Integer here and is converted to a string when passed to AddEntry.
                GL = reader.Item(0)
                Debit = reader.Item(1)
                Credit = reader.Item(2)
                'Set the Department Objects
                If Not reader.IsDBNull(3) Then
                    Dept = reader.Item(3)
                    ReversingEntryDepartment = Dept
                Else
                    Dept = 0
                End If

                DebitF = reader.Item(4)
                CreditF = reader.Item(5)
                CurrCode = CStr(reader.Item(6))
                Exchange = CDec(reader.Item(7))

                ' Each original debit is added as a credit and each credit as a debit, with its
                ' foreign amount, so posting this journal cancels the original lines. A line with
                ' neither side positive is skipped. Because no override flag is passed, a positive
                ' foreign amount passes AddEntry only when this journal's currency is not the home
                ' currency.
                If Debit > 0 Then
                    Me.AddEntry(GL, Debit, True, "GRV Conversion, Reversing J" & JournalNumber, Dept, DebitF)
                ElseIf Credit > 0 Then
                    Me.AddEntry(GL, Credit, False, "GRV Conversion, Reversing J" & JournalNumber, Dept, CreditF)
                End If

            End While

        End Using

    End Sub

    ''' <summary>
    ''' Performs the same reversal as the other overload, with a choice of lookup date and of
    ''' filters. It also passes the stored currency, rate and override flags on to AddEntry.
    ''' </summary>
    Public Sub LoadReversalEntryIntoObject(ByVal JournalNumber As Long, ByVal NoInventory As Boolean, Optional ByVal UseSpecificDateForLookup As Boolean = False, Optional ByVal ReversalDateToUse As Date = Nothing, Optional ByVal ForeignBank As Boolean = False, Optional ByVal blnJournal As Boolean = False, Optional ByVal blnAdjustPIGRVAccrualProcess As Boolean = False)

        Dim dteDateCheck As Date
        ' The lookup date picks the year table that the original journal is read from. By default
        ' it is this journal's own date, so pass the original date when the two fall in different
        ' years. Dates before the earliest allowed date are refused first.
        If Not UseSpecificDateForLookup Then
            dteDateCheck = TransDate
        Else
            dteDateCheck = ReversalDateToUse
        End If

        If dteDateCheck < mSysVariables.dteEarliestAllowed Then 'Check if we can reverse this transaction
            Throw New InvalidUserOperationException("This transaction occurred in a closed or historical period and therefore cannot be reversed.")
        End If

        Dim year As Boolean
        If dteDateCheck >= mSysVariables.dteCurrentYearBegan Then
            year = True
        ElseIf dteDateCheck >= mSysVariables.dteLYStarted Then
            year = False
        Else
            Throw New InvalidUserOperationException("Cannot adjust transactions that took place in historical periods.")
        End If
        Dim cmdReturnJournal As New SqlClient.SqlCommand
        cmdReturnJournal.Connection = cn
        cmdReturnJournal.Transaction = Trans

        ' All lines are read unless NoInventory is set without blnAdjustPIGRVAccrualProcess. Only
        ' in that case are the tblAccountSets asset, revenue, COGS and variance accounts left out.
        If Not NoInventory Then
            If year Then
                cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEnt" _
                                            & " WHERE (lngJourID = @SQJourID) ORDER BY intLineNum"
            Else
                cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEntLY" _
                            & " WHERE (lngJourID = @SQJourID) ORDER BY intLineNum"

            End If
        Else
            If blnAdjustPIGRVAccrualProcess Then
                If year Then
                    cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEnt" _
                                                & " WHERE (lngJourID = @SQJourID) ORDER BY intLineNum"
                Else
                    cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEntLY" _
                                                & " WHERE (lngJourID = @SQJourID) ORDER BY intLineNum"

                End If
            Else
                If year Then
                    cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEnt" _
                                                & " WHERE (lngJourID = @SQJourID) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLAsset FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLRevenue FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLExpCOGS FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLVariance FROM tblAccountSets)) ORDER BY intLineNum"
                Else
                    cmdReturnJournal.CommandText = "SELECT intGLNumber, decDebits, decCredits, intDept, decDebitsF, decCreditsF, strCurrency, decExchange FROM tblJournalEntLY" _
                                                & " WHERE (lngJourID = @SQJourID) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLAsset FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLRevenue FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLExpCOGS FROM tblAccountSets)) AND " _
                                                & "(intGLNumber NOT IN (SELECT intGLVariance FROM tblAccountSets)) ORDER BY intLineNum"
                End If
            End If

        End If
        cmdReturnJournal.Parameters.AddWithValue("@SQJourID", JournalNumber)

        Using reader As SqlDataReader = cmdReturnJournal.ExecuteReader

            Dim GL As String
            Dim Debit As Decimal
            Dim Credit As Decimal
            Dim Dept As Integer
            Dim DebitF As Decimal
            Dim CreditF As Decimal
            Dim CurrCode As String
            Dim Exchange As Decimal

            While reader.Read
                GL = reader.Item(0)
                Debit = reader.Item(1)
                Credit = reader.Item(2)
                'Set the Department Objects
                If Not reader.IsDBNull(3) Then
                    Dept = reader.Item(3)
                    ReversingEntryDepartment = Dept
                Else
                    Dept = 0
                End If

                DebitF = reader.Item(4)
                CreditF = reader.Item(5)
                CurrCode = CStr(reader.Item(6))
                Exchange = CDec(reader.Item(7))

                ' Sides are swapped as in the other overload. Passing ForeignBank or blnJournal
                ' lets foreign amounts through AddEntry even when this journal is in home
                ' currency, and each line keeps the original currency and rate.
                If Debit > 0 Then
                    Me.AddEntry(GL, Debit, True, "Correcting J" & JournalNumber, Dept, DebitF, , ForeignBank, CurrCode, Exchange, blnJournal)
                ElseIf Credit > 0 Then
                    Me.AddEntry(GL, Credit, False, "Correcting J" & JournalNumber, Dept, CreditF, , ForeignBank, CurrCode, Exchange, blnJournal)
                End If

            End While

        End Using

    End Sub

    ''' <summary>
    ''' Posts the entries as one journal inside the caller's transaction: a header row, one row per
    ''' line, the account balances (decBalance, and decBalanceF for accounts in another currency),
    ''' the journal's earnings on the current-earnings account, and a bank reconciliation row for
    ''' lines on reconciled accounts. A date in the previous year posts to the LY tables. The
    ''' journal must balance before anything is written, and the whole ledger after. A journal
    ''' whose lines all net to nothing writes nothing and keeps journal number 0.
    ''' The callers pass False and 0 for the other arguments; their meaning is not known here and
    ''' they are not used.
    ''' </summary>
    Public Sub uCommit(ByVal UserName As String, ByVal Unused1 As Boolean, Optional ByVal Unused2 As Boolean = False, Optional ByVal Unused3 As Boolean = False, Optional ByVal Unused4 As Integer = 0, Optional ByVal Unused5 As Integer = 0)

        ' A second call throws, including after a commit that posted nothing.
        If blnCommitted Then Throw New InvalidOperationException("Journal Entry has already been committed.")

        ' The debit/credit check runs before the empty check, so an unbalanced journal throws even
        ' when nothing would be written. An empty journal is marked committed without any database
        ' access or date check.
        uCheckIfEntryIsBalanced()
        If Not HasEntries() Then
            blnCommitted = True
            Exit Sub
        End If

        Dim ly As String
        ' Current-year dates post to the plain tables and last-year dates to the LY tables, which
        ' must hold at least one account. Dates before the earliest allowed date, and anything
        ' older than last year, are refused.
        If TransDate < mSysVariables.dteEarliestAllowed Then
            Throw New InvalidUserOperationException("This transaction occurs in a closed or historical period and therefore cannot be posted.")
        ElseIf TransDate >= mSysVariables.dteCurrentYearBegan Then
            ly = ""
        ElseIf TransDate >= mSysVariables.dteLYStarted Then
            If Not CheckLastYearExists() Then Throw New DateOutOfRangeException("Transaction date is in Previous Year but Previous Year does not exist.")
            ly = "LY"
        Else
            Throw New InvalidUserOperationException("Cannot post transactions to historical periods.")
        End If

        ' The number follows the highest in either year, so it is unique across both.
        Dim JournalNumber As Long = 0
        For Each tbl As String In New String() {"tblJournal", "tblJournalLY"}
            JournalNumber = Math.Max(JournalNumber, CLng(New SqlCommand("SELECT ISNULL(MAX(lngJourID),0) FROM " & tbl, cn, Trans).ExecuteScalar))
        Next
        ' Example: a highest number of 120 in tblJournal and 135 in tblJournalLY gives 136.
        JournalNumber += 1

        ' The header is written before the lines, in the table for the chosen year.
        Dim cmd As New SqlCommand("INSERT INTO tblJournal" & ly & " (lngJourID, dteJournalDate, intModule, strComment, strSource, strUserName) VALUES (@SQJourID, @SQDate, @SQModule, @SQComment, @SQSource, @SQUser)", cn, Trans)
        cmd.Parameters.AddWithValue("@SQJourID", JournalNumber)
        cmd.Parameters.AddWithValue("@SQDate", TransDate)
        cmd.Parameters.AddWithValue("@SQModule", CInt(CallingModule))
        cmd.Parameters.AddWithValue("@SQComment", If(Comment, ""))
        cmd.Parameters.AddWithValue("@SQSource", If(Source, ""))
        cmd.Parameters.AddWithValue("@SQUser", If(UserName, ""))
        cmd.ExecuteNonQuery()

        Dim LineNumber As Integer = 0
        For Each e As cJournalEntry In oJournalEntries
            ' Lines that netted to nothing are not posted, as HasEntries does not count them.
            If e.AmountHome = 0 And e.AmountForeign = 0 Then Continue For
            ' Account data comes from the same year's accounts table. An unknown number throws,
            ' and a non-posting group code throws in the m_GroupCode setter. A NULL reconciliation
            ' flag counts as not reconciled, and a NULL currency as none.
            Dim acct As New SqlCommand("SELECT intAccType, intGroupCode, bitRecon, strCurrency FROM tblAccounts" & ly & " WHERE intGLNumber = @SQGL", cn, Trans)
            acct.Parameters.AddWithValue("@SQGL", e.GLNumber)
            Using reader As SqlDataReader = acct.ExecuteReader
                If Not reader.Read Then Throw New AccountNotFoundException("General Ledger Account " & e.GLNumber & " not found.")
                e.m_AccType = CInt(reader.Item(0))
                e.m_GroupCode = CInt(reader.Item(1))
                e.m_IsRecon = Not reader.IsDBNull(2) AndAlso CBool(reader.Item(2))
                e.m_AccountCurrencyType = If(reader.IsDBNull(3), "", CStr(reader.Item(3)))
            End Using
            ' The foreign balance is kept only for accounts whose currency is set and differs from
            ' home, compared case-insensitively.
            e.m_DoForeignBalanceInAccount = e.m_AccountCurrencyType <> "" And StrComp(e.m_AccountCurrencyType, mSystemVariables.PL_HomeCurrencyCode, CompareMethod.Text) <> 0

            ' Incremented only for lines actually posted, so line numbers run 1, 2, 3 without gaps
            ' even when netted lines are skipped.
            LineNumber += 1
            ' decAmount is signed debit-positive, as the ledger enquiries read it; a new line is
            ' unallocated in full. Department 0 is stored as NULL.
            Dim ent As New SqlCommand("INSERT INTO tblJournalEnt" & ly & " (lngJourID, intLineNum, intGLNumber, decDebits, decCredits, decAmount, decUnAllocatedAmt, intDept, decDebitsF, decCreditsF, strCurrency, decExchange, strComment) " _
                                    & "VALUES (@SQJourID, @SQLine, @SQGL, @SQDebit, @SQCredit, @SQAmount, @SQAmount, @SQDept, @SQDebitF, @SQCreditF, @SQCurr, @SQExchange, @SQComment)", cn, Trans)
            ent.Parameters.AddWithValue("@SQJourID", JournalNumber)
            ent.Parameters.AddWithValue("@SQLine", LineNumber)
            ent.Parameters.AddWithValue("@SQGL", e.GLNumber)
            ent.Parameters.AddWithValue("@SQDebit", If(e.AmountIsCredit, 0D, e.AmountHome))
            ent.Parameters.AddWithValue("@SQCredit", If(e.AmountIsCredit, e.AmountHome, 0D))
            ent.Parameters.AddWithValue("@SQAmount", If(e.AmountIsCredit, -e.AmountHome, e.AmountHome))
            ent.Parameters.AddWithValue("@SQDept", If(e.Department = 0, CObj(DBNull.Value), e.Department))
            ent.Parameters.AddWithValue("@SQDebitF", If(e.AmountIsCredit, 0D, e.AmountForeign))
            ent.Parameters.AddWithValue("@SQCreditF", If(e.AmountIsCredit, e.AmountForeign, 0D))
            ' A line's own currency and rate take precedence. An empty code or a zero rate falls
            ' back to the journal's values from the constructor.
            ent.Parameters.AddWithValue("@SQCurr", If(String.IsNullOrEmpty(e.CurrencyCode), m_CurrencyCode, e.CurrencyCode))
            ent.Parameters.AddWithValue("@SQExchange", If(e.ExchangeRate = 0, m_ExchangeRate, e.ExchangeRate))
            ent.Parameters.AddWithValue("@SQComment", If(e.Comment, ""))
            ent.ExecuteNonQuery()

            ' decBalance moves by the effective amount; for example, a credit of 100 to a
            ' debit-normal account subtracts 100. decBalanceF moves the same way for foreign
            ' accounts.
            Dim bal As New SqlCommand("UPDATE tblAccounts" & ly & " SET decBalance = decBalance + @SQAmount" & If(e.m_DoForeignBalanceInAccount, ", decBalanceF = decBalanceF + @SQAmountF", "") & " WHERE intGLNumber = @SQGL", cn, Trans)
            bal.Parameters.AddWithValue("@SQAmount", e.m_EffectiveAmount())
            bal.Parameters.AddWithValue("@SQAmountF", e.m_EffectiveAmountForeign())
            bal.Parameters.AddWithValue("@SQGL", e.GLNumber)
            bal.ExecuteNonQuery()

            ' The reconciliation row points back to the journal and line number just written, so
            ' the two must stay in step.
            If e.m_IsRecon Then
                Dim rec As New SqlCommand("INSERT INTO tblBankRecTrans (strSource, lngJourID, intLineNum, dteJourDate) VALUES (@SQSource, @SQJourID, @SQLine, @SQDate)", cn, Trans)
                rec.Parameters.AddWithValue("@SQSource", If(Source, ""))
                rec.Parameters.AddWithValue("@SQJourID", JournalNumber)
                rec.Parameters.AddWithValue("@SQLine", LineNumber)
                rec.Parameters.AddWithValue("@SQDate", TransDate)
                rec.ExecuteNonQuery()
            End If
        Next

        ' After all lines, the journal's net earnings are added to every account flagged
        ' bitLinkCEarnings. A journal that touches no revenue or expense account adds 0.
        Dim earnings As New SqlCommand("UPDATE tblAccounts" & ly & " SET decBalance = decBalance + @SQAmount WHERE bitLinkCEarnings = 1", cn, Trans)
        earnings.Parameters.AddWithValue("@SQAmount", ReturnEffectiveCurrEarnAmount())
        earnings.ExecuteNonQuery()

        ' The ledger-wide check runs against the year just posted to. If it throws, the rows
        ' written above stay pending in the caller's transaction and this object stays
        ' uncommitted.
        If ly = "" Then
            uCheckGLBalanced()
        Else
            uCheckGLBalancedLastYear()
        End If

        ' Set only after every write and check has succeeded.
        m_JournalNumber = JournalNumber
        blnCommitted = True

    End Sub

    ''' <summary>
    ''' Compares total home debits with total home credits exactly; foreign amounts are not checked.
    ''' Example: debits of 100.00 and 50.00 against one credit of 150.00 pass, while a credit of
    ''' 150.01 throws with both totals in the message.
    ''' </summary>
    Private Sub uCheckIfEntryIsBalanced()

        Dim lngCredits As Decimal
        Dim lngDebits As Decimal
        For Each i As cJournalEntry In oJournalEntries
            If i.AmountIsCredit Then
                lngCredits = lngCredits + i.AmountHome
            Else
                lngDebits = lngDebits + i.AmountHome
            End If
        Next

        If lngDebits <> lngCredits Then
            Throw New AccountsUnbalancedException("Total debits: " & lngDebits & " does not match credits: " & lngCredits)
        End If

    End Sub

    ''' <summary>
    ''' Treats an accounts table with no rows, or any failure while counting, as meaning there is no
    ''' previous year.
    ''' </summary>
    Private Function CheckLastYearExists() As Boolean

        Try
            Dim check As New SqlCommand("SELECT ISNULL(COUNT(intGLNumber),0) FROM tblAccountsLY", cn, Trans)
            Dim lngResult As Long = check.ExecuteScalar

            If lngResult = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Combines the balance sums for account type codes 1 to 5 with the current-earnings account's
    ''' balance into one figure that must be exactly zero. Empty type sums count as zero here, so a
    ''' NULL result, reported as missing accounts, comes only from having no flagged
    ''' current-earnings account. With more than one flagged account, the scalar subquery fails on
    ''' the server.
    ''' </summary>
    Private Function uCheckGLBalancedLastYear() As Boolean

        Try
            Dim check As New SqlCommand("SELECT (((SELECT ISNULL(SUM(decBalance),0) FROM tblAccountsLY WHERE intAccType = 1) - (SELECT ISNULL(SUM(decBalance),0) FROM tblAccountsLY WHERE intAccType = 2)) - " _
            & "(SELECT ISNULL(SUM(decBalance),0) FROM tblAccountsLY WHERE intAccType = 3)) + (((SELECT ISNULL(SUM(decBalance),0) FROM tblAccountsLY WHERE intAccType = 4) - " _
            & "(SELECT ISNULL(SUM(decBalance),0) FROM tblAccountsLY WHERE intAccType = 5)) - (SELECT decBalance FROM tblAccountsLY WHERE bitLinkCEarnings = 1))", cn, Trans)

            Dim ok As Object = check.ExecuteScalar 'This checks if there are no "Unbalanced" Items on the Ledger

            If ok Is DBNull.Value Then 'No Ledger Accounts?
                Throw New AccountNotFoundException("General Ledger Accounts Not Found - Previous Year")
            End If
            If CDec(ok) <> 0 Then 'Why Not Zero ???
                Throw New AccountsUnbalancedException("General Ledger Accounts Unbalanced - Previous Year")
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses the same formula on the current-year table, but without ISNULL. If any account type
    ''' code from 1 to 5 has no accounts, or no account is flagged for current earnings, the result
    ''' is NULL and is reported as missing accounts.
    ''' </summary>
    Private Function uCheckGLBalanced() As Boolean

        Try
            Dim check As New SqlCommand("SELECT (((SELECT SUM(decBalance) FROM tblAccounts WHERE intAccType = 1) - (SELECT SUM(decBalance) FROM tblAccounts WHERE intAccType = 2)) - " _
            & "(SELECT SUM(decBalance) FROM tblAccounts WHERE intAccType = 3)) + (((SELECT SUM(decBalance) FROM tblAccounts WHERE intAccType = 4) - " _
            & "(SELECT SUM(decBalance) FROM tblAccounts WHERE intAccType = 5)) - (SELECT decBalance FROM tblAccounts WHERE bitLinkCEarnings = 1))", cn, Trans)

            Dim ok As Object = check.ExecuteScalar 'This checks if there are no "Unbalanced" Items on the Ledger

            If ok Is DBNull.Value Then 'No Ledger Accounts?
                Throw New AccountNotFoundException("General Ledger Accounts Not Found - Current Year")
            End If
            If CDec(ok) <> 0 Then 'Why Not Zero ???
                Throw New AccountsUnbalancedException("General Ledger Accounts Unbalanced - Current Year")
            End If

            Return True

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
