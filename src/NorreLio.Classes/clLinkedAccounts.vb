' Loads, exposes and saves the general-ledger accounts flagged for linked roles (retained and
' current earnings, AP, AR, discounts, bank, prepayments, deposits and others) for either the
' current or the previous financial year. The constructor first reads the company's year
' boundaries through GetDates and decides which year the transaction date belongs to. It then
' reads every flagged row of tblAccounts or tblAccountsLY into paired fields that hold each role's
' GL number and description. Properties return the GL numbers, throwing when a role was never
' found, and let callers reassign them. SaveLinkedAccounts writes the assignments back by clearing
' all flags and then setting one flag per role, with all database work on the caller's connection
' and, when one is given, its transaction.
Imports System.Data.SqlClient

Public Class clLinkedAccounts
    ''' <summary>
    ''' True when the transaction date fell in the current year's range, False for the previous
    ''' year; both the constructor and SaveLinkedAccounts use it to choose between tblAccounts and
    ''' tblAccountsLY.
    ''' </summary>
    Private blnCurrentYear As Boolean
    ''' <summary>
    ''' Holds the caller's transaction when one was passed to the constructor; SaveLinkedAccounts
    ''' may put its own transaction here for the length of one save and clears it afterwards.
    ''' </summary>
    Private Trans As SqlTransaction = Nothing
    ''' <summary>
    ''' Each field ending in Acct holds a role's GL number as text; "" means no row was flagged for
    ''' that role and no value was set, which is the condition the property getters and
    ''' SaveLinkedAccounts test.
    ''' </summary>
    Private strLinkREarningsAcct As String = ""
    Private strLinkCEarningsAcct As String = ""
    Private strLinkAPAcct As String = ""
    Private strLinkPurDiscAcct As String = ""
    Private strLinkARAcct As String = ""
    Private strLinkSalesDiscAcct As String = ""
    Private strLinkAssCostsAcct As String = ""
    Private strLinkAdjWriteOffAcct As String = ""
    Private strDefBankAcct As String = ""
    Private strLinkDepositAcct As String = ""
    Private strLinkPrePayAcct As String = ""
    Private strLinkExchangeAcct As String = ""
    Private strLinkGRVAcct As String = ""
    ''' <summary>
    ''' Despite the int prefix, these fields are Strings like the others.
    ''' </summary>
    Private intLinkAddCostAcct As String = ""
    Private intLinkDelAdviceAcct As String = ""
    Private intLinkWIPAcct As String = ""
    Private intLinkManStandardCostAcct As String = ""
    Private intLinkGoodsInTransitAcct As String = ""
    ''' <summary>
    ''' Description text matching each Acct field above, filled from strDesc in the same row; these
    ''' stay "" when the role is not found.
    ''' </summary>
    Private strLinkREarnings As String = ""
    Private strLinkCEarnings As String = ""
    Private strLinkAP As String = ""
    Private strLinkPurDisc As String = ""
    Private strLinkAR As String = ""
    Private strLinkSalesDisc As String = ""
    Private strLinkAssCosts As String = ""
    Private strLinkAdjWriteOff As String = ""
    Private strDefBank As String = ""
    Private strLinkDeposit As String = ""
    Private strLinkPrePay As String = ""
    Private strLinkExchange As String = ""
    Private strLinkGRV As String = ""
    Private strLinkAddCost As String = ""
    Private strLinkDelAdvice As String = ""
    Private strLinkWIP As String = ""
    Private strLinkManStandardCost As String = ""
    Private strLinkGoodsInTransit As String = ""
    ''' <summary>
    ''' The connection supplied by the caller; every method opens it only if it is not already open
    ''' and closes it only if it opened it.
    ''' </summary>
    Private cn As SqlConnection

    ''' <summary>
    ''' Reads the first row of tblCompany and assigns the earliest allowed date and the start and
    ''' end dates of the current and last year, which the constructor then compares against. When a
    ''' transaction is given, the command is enlisted in it, because SqlClient rejects a command on
    ''' a connection that has a pending transaction but is not enlisted in it. If tblCompany has no
    ''' rows, the dates keep whatever values they held before.
    ''' </summary>
    Private Sub GetDates(ByRef trans As SqlTransaction)
        Dim cmd As SqlCommand
        If IsNothing(trans) Then
            cmd = New SqlCommand("SELECT dteEarliestTran, dteYearEnds, dteYearStarts, dteLYStarted, dteLYEnded, strName, ISNULL(strCountry,'') FROM tblCompany", cn)
        Else
            cmd = New SqlCommand("SELECT dteEarliestTran, dteYearEnds, dteYearStarts, dteLYStarted, dteLYEnded, strName, ISNULL(strCountry,'') FROM tblCompany", cn, trans)
        End If

        ' Remembers whether this method opened the connection, so that Finally restores the
        ' caller's connection state whether or not the read succeeds.
        Dim blnOpened As Boolean = False
        If cn.State <> ConnectionState.Open Then
            cn.Open()
            blnOpened = True
        End If
        Try
            Using reader = cmd.ExecuteReader
                If reader.HasRows = True Then
                    reader.Read()
                    ' Only the first five columns are used here; strName and the country column
                    ' are read but not stored.
                    dteEarliestAllowed = reader.Item(0)
                    dteCurrentYearEnds = reader.Item(1)
                    dteCurrentYearBegan = reader.Item(2)
                    dteLYStarted = reader.Item(3)
                    dteLYEnded = reader.Item(4)
                    reader.Close()
                End If
            End Using
        Finally
            If blnOpened Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fails with DateOutOfRangeException when TransDate fits neither year, or when it is a
    ''' previous-year date and tblAccountsLY is empty. When intEdition is 3 or 9 (3 by default), the
    ''' currency exchange and GRV roles are also loaded.
    ''' </summary>
    Public Sub New(TransDate As Date, connection As SqlConnection, Optional ByRef SQLTrans As SqlTransaction = Nothing, Optional intEdition As Integer = 3)
        cn = connection
        Call GetDates(SQLTrans)
        ' Both ranges include their end dates, and the previous year is tested first, so a date
        ' inside both ranges counts as previous year. A date before dteLYStarted or after
        ' dteCurrentYearEnds throws before any accounts are read.
        If TransDate >= dteLYStarted And TransDate <= dteLYEnded Then
            blnCurrentYear = False
        ElseIf TransDate >= dteCurrentYearBegan And TransDate <= dteCurrentYearEnds Then
            blnCurrentYear = True
        Else
            Throw New DateOutOfRangeException("Transaction date is out of range (Current Year / Previous Year).")
        End If
        ' The transaction is stored only when one was given, which lets SaveLinkedAccounts later
        ' decide whether to start its own.
        If SQLTrans IsNot Nothing Then
            Trans = SQLTrans
        End If
        ' sqlcon becomes True when the connection was already open on entry; Finally then leaves
        ' it open for the caller.
        Dim sqlcon As Boolean = False
        Try
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            Else
                sqlcon = True
            End If
            If blnCurrentYear = False Then '   check if transaction is prev year then does prev year exist
                ' Counts the previous-year account rows; a count of zero means there is no
                ' previous-year chart to take linked accounts from.
                Dim comm As New SqlCommand("SELECT ISNULL(COUNT(intGLNumber),0) FROM tblAccountsLY", cn)
                If Trans IsNot Nothing Then comm.Transaction = Trans
                If CLng(comm.ExecuteScalar) = 0 Then
                    Throw New DateOutOfRangeException("Transaction date is in Previous Year but Previous Year does not exist.")
                End If
            End If

            Dim SQL As New SqlCommand
            SQL.Connection = cn
            If Trans IsNot Nothing Then SQL.Transaction = Trans
            If blnCurrentYear = True Then
                ' Editions 3 and 9 fetch two extra columns, at indices 13 and 14. The loop below
                ' reads those indices under the same test, so the query choice and the loop must
                ' stay in step; reading index 13 from the shorter query would raise
                ' IndexOutOfRangeException.
                If intEdition = 3 Or intEdition = 9 Then
                    SQL.CommandText = "SELECT intGLNumber, strDesc, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff, bitDefBank, bitLinkPrePay, bitLinkDeposit, bitLinkExc, bitLinkGRV FROM tblAccounts WHERE (bitIsLinkedAccount = 1)"
                Else
                    SQL.CommandText = "SELECT intGLNumber, strDesc, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff, bitDefBank, bitLinkPrePay, bitLinkDeposit FROM tblAccounts WHERE (bitIsLinkedAccount = 1)"
                End If
            Else
                If intEdition = 3 Or intEdition = 9 Then
                    SQL.CommandText = "SELECT intGLNumber, strDesc, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff, bitDefBank, bitLinkPrePay, bitLinkDeposit, bitLinkExc, bitLinkGRV FROM tblAccountsLY WHERE (bitIsLinkedAccount = 1)"
                Else
                    SQL.CommandText = "SELECT intGLNumber, strDesc, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff, bitDefBank, bitLinkPrePay, bitLinkDeposit FROM tblAccountsLY WHERE (bitIsLinkedAccount = 1)"
                End If
            End If
            Using reader = SQL.ExecuteReader
                ' A single row may carry several role flags, and each flagged role takes that
                ' row's GL number and description. If two rows share a flag, the row read later
                ' overwrites the earlier one, and roles with no flagged row stay "".
                While reader.Read
                    If CBool(reader.Item(2)) Then
                        ' intGLNumber is converted implicitly to the String field.
                        strLinkREarningsAcct = reader.Item(0)
                        strLinkREarnings = reader.Item(1)
                    End If
                    If CBool(reader.Item(3)) Then
                        strLinkCEarningsAcct = reader.Item(0)
                        strLinkCEarnings = reader.Item(1)
                    End If
                    If CBool(reader.Item(4)) Then
                        strLinkAPAcct = reader.Item(0)
                        strLinkAP = reader.Item(1)
                    End If
                    If CBool(reader.Item(5)) Then
                        strLinkPurDiscAcct = reader.Item(0)
                        strLinkPurDisc = reader.Item(1)
                    End If
                    If CBool(reader.Item(6)) Then
                        strLinkARAcct = reader.Item(0)
                        strLinkAR = reader.Item(1)
                    End If
                    If CBool(reader.Item(7)) Then
                        strLinkSalesDiscAcct = reader.Item(0)
                        strLinkSalesDisc = reader.Item(1)
                    End If
                    If CBool(reader.Item(8)) Then
                        strLinkAssCostsAcct = reader.Item(0)
                        strLinkAssCosts = reader.Item(1)
                    End If
                    If CBool(reader.Item(9)) Then
                        strLinkAdjWriteOffAcct = reader.Item(0)
                        strLinkAdjWriteOff = reader.Item(1)
                    End If
                    If CBool(reader.Item(10)) Then
                        strDefBankAcct = reader.Item(0)
                        strDefBank = reader.Item(1)
                    End If
                    If CBool(reader.Item(11)) Then
                        strLinkPrePayAcct = reader.Item(0)
                        strLinkPrePay = reader.Item(1)
                    End If
                    If CBool(reader.Item(12)) Then
                        strLinkDepositAcct = reader.Item(0)
                        strLinkDeposit = reader.Item(1)
                    End If
                    If intEdition = 3 Or intEdition = 9 Then
                        If CBool(reader.Item(13)) Then
                            strLinkExchangeAcct = reader.Item(0)
                            strLinkExchange = reader.Item(1)
                        End If
                        If CBool(reader.Item(14)) Then
                            strLinkGRVAcct = reader.Item(0)
                            strLinkGRV = reader.Item(1)
                        End If
                    End If
                End While
                reader.Close()
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            Try
                ' The connection is closed only when this constructor opened it, and errors from
                ' Close are swallowed so they cannot replace an exception already being thrown.
                If sqlcon = False Then If cn.State <> ConnectionState.Closed Then cn.Close()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The getter throws LinkedAccountsNotSetupException while the value is "", meaning no flagged
    ''' row was found and nothing was set. The setter takes any value without checking that the
    ''' account exists, and it does not change RetainedEarningsDESC, so the description can disagree
    ''' with the number after a set. Setting "" makes the getter throw and SaveLinkedAccounts reject
    ''' it. Every role property below follows this same pattern.
    ''' </summary>
    Public Property RetainedEarnings As String
        Get
            If strLinkREarningsAcct = "" Then Throw New LinkedAccountsNotSetupException("Retained Earnings Account not found.")
            Return strLinkREarningsAcct
        End Get
        Set(ByVal Value As String)
            strLinkREarningsAcct = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns "" rather than throwing when no row was flagged for this role.
    ''' </summary>
    Public ReadOnly Property RetainedEarningsDESC As String
        Get
            Return strLinkREarnings
        End Get
    End Property

    Public Property CurrentEarnings As String
        Get
            If strLinkCEarningsAcct = "" Then Throw New LinkedAccountsNotSetupException("Current Earnings Account not found.")
            Return strLinkCEarningsAcct
        End Get
        Set(ByVal Value As String)
            strLinkCEarningsAcct = Value
        End Set
    End Property
    Public ReadOnly Property CurrentEarningsDESC As String
        Get
            Return strLinkCEarnings
        End Get
    End Property

    Public Property AP As String
        Get
            If strLinkAPAcct = "" Then Throw New LinkedAccountsNotSetupException("AP Account not found.")
            Return strLinkAPAcct
        End Get
        Set(ByVal Value As String)
            strLinkAPAcct = Value
        End Set
    End Property
    Public ReadOnly Property APDESC As String
        Get
            Return strLinkAP
        End Get
    End Property

    Public Property PurchaseDiscount As String
        Get
            If strLinkPurDiscAcct = "" Then Throw New LinkedAccountsNotSetupException("Purchase Discount Account not found.")
            Return strLinkPurDiscAcct
        End Get
        Set(ByVal Value As String)
            strLinkPurDiscAcct = Value
        End Set
    End Property
    Public ReadOnly Property PurchaseDiscountDESC As String
        Get
            Return strLinkPurDisc
        End Get
    End Property

    Public Property AR As String
        Get
            If strLinkARAcct = "" Then Throw New LinkedAccountsNotSetupException("AR Account not found.")
            Return strLinkARAcct
        End Get
        Set(ByVal Value As String)
            strLinkARAcct = Value
        End Set
    End Property
    Public ReadOnly Property ARDESC As String
        Get
            Return strLinkAR
        End Get
    End Property

    Public Property SalesDiscount As String
        Get
            If strLinkSalesDiscAcct = "" Then Throw New LinkedAccountsNotSetupException("Sales Discount Account not found.")
            Return strLinkSalesDiscAcct
        End Get
        Set(ByVal Value As String)
            strLinkSalesDiscAcct = Value
        End Set
    End Property
    Public ReadOnly Property SalesDiscountDESC As String
        Get
            Return strLinkSalesDisc
        End Get
    End Property

    Public Property AssemblyCosts As String
        Get
            If strLinkAssCostsAcct = "" Then Throw New LinkedAccountsNotSetupException("Assembly Costs Account not found.")
            Return strLinkAssCostsAcct
        End Get
        Set(ByVal Value As String)
            strLinkAssCostsAcct = Value
        End Set
    End Property
    Public ReadOnly Property AssemblyCostsDESC As String
        Get
            Return strLinkAssCosts
        End Get
    End Property

    Public Property AdjustmentWriteoff As String
        Get
            If strLinkAdjWriteOffAcct = "" Then Throw New LinkedAccountsNotSetupException("Adjustment / Writeoff Account not found.")
            Return strLinkAdjWriteOffAcct
        End Get
        Set(ByVal Value As String)
            strLinkAdjWriteOffAcct = Value
        End Set
    End Property
    Public ReadOnly Property AdjustmentWriteoffDESC As String
        Get
            Return strLinkAdjWriteOff
        End Get
    End Property

    Public Property DefaultBank As String
        Get
            If strDefBankAcct = "" Then Throw New LinkedAccountsNotSetupException("Default Bank Account not found.")
            Return strDefBankAcct
        End Get
        Set(ByVal Value As String)
            strDefBankAcct = Value
        End Set
    End Property
    Public ReadOnly Property DefaultBankDESC As String
        Get
            Return strDefBank
        End Get
    End Property

    Public Property Prepayments As String
        Get
            If strLinkPrePayAcct = "" Then Throw New LinkedAccountsNotSetupException("Prepayments Account not found.")
            Return strLinkPrePayAcct
        End Get
        Set(ByVal Value As String)
            strLinkPrePayAcct = Value
        End Set
    End Property
    Public ReadOnly Property PrepaymentsDESC As String
        Get
            Return strLinkPrePay
        End Get
    End Property

    Public Property Deposits As String
        Get
            If strLinkDepositAcct = "" Then Throw New LinkedAccountsNotSetupException("Deposits Account not found.")
            Return strLinkDepositAcct
        End Get
        Set(ByVal Value As String)
            strLinkDepositAcct = Value
        End Set
    End Property
    Public ReadOnly Property DepositsDESC As String
        Get
            Return strLinkDeposit
        End Get
    End Property

    ''' <summary>
    ''' Loaded only for editions 3 and 9; under any other edition the getter throws until a caller
    ''' sets a value.
    ''' </summary>
    Public Property CurrencyExchange As String
        Get
            If strLinkExchangeAcct = "" Then Throw New LinkedAccountsNotSetupException("Currency Exchange Account not found.")
            Return strLinkExchangeAcct
        End Get
        Set(ByVal Value As String)
            strLinkExchangeAcct = Value
        End Set
    End Property
    Public ReadOnly Property CurrencyExchangeDESC As String
        Get
            Return strLinkExchange
        End Get
    End Property

    ''' <summary>
    ''' Like CurrencyExchange, this is loaded only for editions 3 and 9 and otherwise throws until
    ''' set.
    ''' </summary>
    Public Property GRV As String
        Get
            If strLinkGRVAcct = "" Then Throw New LinkedAccountsNotSetupException("GRV Account not found.")
            Return strLinkGRVAcct
        End Get
        Set(ByVal Value As String)
            strLinkGRVAcct = Value
        End Set
    End Property
    Public ReadOnly Property GRVDESC As String
        Get
            Return strLinkGRV
        End Get
    End Property

    ''' <summary>
    ''' Writes all 13 role assignments back to the table for the chosen year. Every role must be
    ''' non-empty, including currency exchange and GRV, so under editions other than 3 or 9 both
    ''' must be set before saving. All checks run before the connection is touched, so a missing
    ''' role throws with the database unchanged.
    ''' </summary>
    Friend Sub SaveLinkedAccounts()
        Dim sqlcon As Boolean = False
        Dim trancreated As Boolean = False
        Try
            If strLinkREarningsAcct = "" Then Throw New LinkedAccountsNotSetupException("Retained Earnings Account not provided.")
            If strLinkCEarningsAcct = "" Then Throw New LinkedAccountsNotSetupException("Current Earnings Account not provided.")
            If strLinkAPAcct = "" Then Throw New LinkedAccountsNotSetupException("AP Account not provided.")
            If strLinkPurDiscAcct = "" Then Throw New LinkedAccountsNotSetupException("Purchase Discount Account not provided.")
            If strLinkARAcct = "" Then Throw New LinkedAccountsNotSetupException("AR Account not provided.")
            If strLinkSalesDiscAcct = "" Then Throw New LinkedAccountsNotSetupException("Sales Discount Account not provided.")
            If strLinkAssCostsAcct = "" Then Throw New LinkedAccountsNotSetupException("Assembly Costs Account not provided.")
            If strLinkAdjWriteOffAcct = "" Then Throw New LinkedAccountsNotSetupException("Adjustment / Writeoff Account not provided.")
            If strDefBankAcct = "" Then Throw New LinkedAccountsNotSetupException("Default Bank Account not provided.")
            If strLinkPrePayAcct = "" Then Throw New LinkedAccountsNotSetupException("Prepayments Account not provided.")
            If strLinkDepositAcct = "" Then Throw New LinkedAccountsNotSetupException("Deposits Account not provided.")
            If strLinkExchangeAcct = "" Then Throw New LinkedAccountsNotSetupException("Currency Exchange Account not provided.")
            If strLinkGRVAcct = "" Then Throw New LinkedAccountsNotSetupException("GRV Account not provided.")
        Catch ex As Exception
            Throw ex
        End Try
        Try
            If cn.State <> ConnectionState.Open Then
                cn.Open()
            Else
                sqlcon = True
            End If
            ' A transaction is begun here only when the constructor received none. In that case
            ' this method commits or rolls back. With a caller's transaction it does neither, and
            ' the caller decides the outcome of these updates.
            If Trans Is Nothing Then
                Trans = cn.BeginTransaction
                trancreated = True
            End If
            ' Clears every role flag and bitIsLinkedAccount on every row. It must run before the
            ' per-role updates; otherwise accounts that held a role earlier would keep it
            ' alongside the newly chosen ones, and the constructor would pick whichever flagged
            ' row it read last.
            Dim cmdResetLinkedAccount As New SqlCommand("UPDATE tblAccounts SET bitLinkREarnings = 0, bitLinkAP = 0, bitLinkCEarnings = 0, bitLinkPurDisc = 0, bitLinkAR = 0, bitLinkSalesDisc = 0, bitLinkAssCosts = 0, bitLinkAdjWriteOff = 0, bitDefBank = 0, bitLinkDeposit = 0, bitLinkPrePay = 0, bitlinkexc = 0, bitLinkGRV = 0, bitIsLinkedAccount = 0", cn, Trans) 'REset flags
            ' Each command sets one role flag plus bitIsLinkedAccount on the matching row. If one
            ' GL number is given for several roles, that row gathers several flags, which is the
            ' shape the constructor reads back. A GL number with no matching row updates zero rows
            ' without error, leaving that role unflagged.
            Dim cmd As New SqlCommand("UPDATE tblAccounts SET bitLinkREarnings = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd2 As New SqlCommand("UPDATE tblAccounts SET bitLinkCEarnings = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd3 As New SqlCommand("UPDATE tblAccounts SET bitLinkAP = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd4 As New SqlCommand("UPDATE tblAccounts SET bitLinkPurDisc = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd5 As New SqlCommand("UPDATE tblAccounts SET bitLinkAR = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd6 As New SqlCommand("UPDATE tblAccounts SET bitLinkSalesDisc = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd7 As New SqlCommand("UPDATE tblAccounts SET bitLinkAssCosts = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd8 As New SqlCommand("UPDATE tblAccounts SET bitLinkAdjWriteOff = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd9 As New SqlCommand("UPDATE tblAccounts SET bitDefBank = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd10 As New SqlCommand("UPDATE tblAccounts SET bitLinkPrePay = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd11 As New SqlCommand("UPDATE tblAccounts SET bitLinkDeposit = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd12 As New SqlCommand("UPDATE tblAccounts SET bitlinkexc = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            Dim cmd13 As New SqlCommand("UPDATE tblAccounts SET bitLinkGRV = 1, bitIsLinkedAccount = 1 WHERE intGLNumber = @SQGLNumber", cn, Trans)
            ' For the previous year, the table name is swapped by text replacement. This works
            ' because "tblAccounts" appears in each command text only as the table name; no column
            ' name contains it.
            If blnCurrentYear = False Then
                cmdResetLinkedAccount.CommandText = cmdResetLinkedAccount.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd.CommandText = cmd.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd2.CommandText = cmd2.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd3.CommandText = cmd3.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd4.CommandText = cmd4.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd5.CommandText = cmd5.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd6.CommandText = cmd6.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd7.CommandText = cmd7.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd8.CommandText = cmd8.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd9.CommandText = cmd9.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd10.CommandText = cmd10.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd11.CommandText = cmd11.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd12.CommandText = cmd12.CommandText.Replace("tblAccounts", "tblAccountsLY")
                cmd13.CommandText = cmd13.CommandText.Replace("tblAccounts", "tblAccountsLY")
            End If
            cmdResetLinkedAccount.ExecuteNonQuery()
            ' Each update receives its role's GL number as an NVarChar parameter, added just
            ' before that update runs.
            cmd.Parameters.AddWithValue("@SQGLNumber", strLinkREarningsAcct).SqlDbType = SqlDbType.NVarChar
            cmd.ExecuteNonQuery()
            cmd2.Parameters.AddWithValue("@SQGLNumber", strLinkCEarningsAcct).SqlDbType = SqlDbType.NVarChar
            cmd2.ExecuteNonQuery()
            cmd3.Parameters.AddWithValue("@SQGLNumber", strLinkAPAcct).SqlDbType = SqlDbType.NVarChar
            cmd3.ExecuteNonQuery()
            cmd4.Parameters.AddWithValue("@SQGLNumber", strLinkPurDiscAcct).SqlDbType = SqlDbType.NVarChar
            cmd4.ExecuteNonQuery()
            cmd5.Parameters.AddWithValue("@SQGLNumber", strLinkARAcct).SqlDbType = SqlDbType.NVarChar
            cmd5.ExecuteNonQuery()
            cmd6.Parameters.AddWithValue("@SQGLNumber", strLinkSalesDiscAcct).SqlDbType = SqlDbType.NVarChar
            cmd6.ExecuteNonQuery()
            cmd7.Parameters.AddWithValue("@SQGLNumber", strLinkAssCostsAcct).SqlDbType = SqlDbType.NVarChar
            cmd7.ExecuteNonQuery()
            cmd8.Parameters.AddWithValue("@SQGLNumber", strLinkAdjWriteOffAcct).SqlDbType = SqlDbType.NVarChar
            cmd8.ExecuteNonQuery()
            cmd9.Parameters.AddWithValue("@SQGLNumber", strDefBankAcct).SqlDbType = SqlDbType.NVarChar
            cmd9.ExecuteNonQuery()
            cmd10.Parameters.AddWithValue("@SQGLNumber", strLinkPrePayAcct).SqlDbType = SqlDbType.NVarChar
            cmd10.ExecuteNonQuery()
            cmd11.Parameters.AddWithValue("@SQGLNumber", strLinkDepositAcct).SqlDbType = SqlDbType.NVarChar
            cmd11.ExecuteNonQuery()
            cmd12.Parameters.AddWithValue("@SQGLNumber", strLinkExchangeAcct).SqlDbType = SqlDbType.NVarChar
            cmd12.ExecuteNonQuery()
            cmd13.Parameters.AddWithValue("@SQGLNumber", strLinkGRVAcct).SqlDbType = SqlDbType.NVarChar
            cmd13.ExecuteNonQuery()
            ' The commit is made only for a transaction started here.
            If trancreated = True Then
                Trans.Commit()
            End If
        Catch ex As Exception
            ' Rollback is attempted only for a transaction started here. Rollback errors are
            ' swallowed so that the original exception is the one rethrown.
            If trancreated = True Then
                Try
                    If Trans IsNot Nothing Then Trans.Rollback()
                Catch oex As Exception
                End Try
            End If
            Throw ex
        Finally
            ' Drops a transaction created by this save so that a later save starts a fresh one; a
            ' caller's transaction stays stored.
            If trancreated = True Then Trans = Nothing
            Try
                If sqlcon = False Then
                    If cn.State <> ConnectionState.Closed Then cn.Close()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored account when it holds non-blank text. A blank or whitespace-only value
    ''' throws only when PL_DAFromSO is True, and otherwise yields Nothing. The constructor never
    ''' fills this field and SaveLinkedAccounts never writes it, so its value comes only from this
    ''' setter.
    ''' </summary>
    Friend Property DeliveryAdvice As String
        Get
            If String.IsNullOrWhiteSpace(intLinkDelAdviceAcct) = True Then
                If PL_DAFromSO = True Then
                    Throw New LinkedAccountsNotSetupException("Delivery Advice Accrual Account not found.")
                End If
            Else
                Return intLinkDelAdviceAcct
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            intLinkDelAdviceAcct = value
        End Set
    End Property
End Class
