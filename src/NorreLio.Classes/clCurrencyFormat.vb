' Loads every row of tblCurrency into an in-memory list of currency formats and turns decimal
' amounts into display strings in each currency's style. The constructor stores the connection and
' calls ReLoadObject at once. That call also publishes the home currency and whether multicurrency
' is on through mSystemVariables. ReturnHomeCurrencyName and ReturnHomeCurrencyCode then look up
' that home code in the loaded list. Lookups only read the cached list, so ReLoadObject must run
' again after tblCurrency changes.
Option Strict On
Option Explicit On
Imports System.Data.SqlClient
Public Class clCurrencyFormat
    ''' <summary>
    ''' Cache filled by ReLoadObject; every lookup reads only this list and never queries the
    ''' database.
    ''' </summary>
    Private oCurrency As clFormats
    ''' <summary>
    ''' Connection supplied by the caller; ReLoadObject opens it only when it is not already open,
    ''' and in that case closes it again afterwards.
    ''' </summary>
    Private cn As SqlConnection

    ''' <summary>
    ''' Typed list searched linearly. The string indexer matches codes with =, which follows the
    ''' project's Option Compare setting, while HasCurrency always ignores case.
    ''' </summary>
    Private Class clFormats
        Inherits CollectionBase
        Friend Sub Add(ByVal Entry As clFormat)
            Me.InnerList.Add(Entry)
        End Sub
        Default Friend ReadOnly Property Format(ByVal Index As Integer) As clFormat
            Get
                Return CType(Me.InnerList(Index), clFormat)
            End Get
        End Property
        Default Friend ReadOnly Property Format(ByVal Currency As String) As clFormat
            Get
                For i As Integer = 0 To Me.InnerList.Count - 1
                    Dim Entry As clFormat
                    Entry = CType(Me.InnerList(i), clFormat)
                    If Entry.Currency = Currency Then
                        Return Entry
                    End If
                Next
                ' On no match the indexer returns Nothing, so a caller reading a field gets a
                ' NullReferenceException. CurrencySymbol and FormatNumberToCurrency catch it; the
                ' home-currency functions do not.
                Return Nothing
            End Get
        End Property
        Friend Function HasCurrency(ByVal Currency As String) As Boolean
            For i As Integer = 0 To Me.InnerList.Count - 1
                If StrComp(CType(Me.InnerList(i), clFormat).Currency, Currency, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class
    ''' <summary>
    ''' One row of tblCurrency; ReLoadObject fills the fields in declaration order from columns 0 to
    ''' 8.
    ''' </summary>
    Private Class clFormat
        Friend Currency As String
        Friend CurrencyName As String
        Friend CurrencySymbol As String
        Friend TrailingSymbol As Boolean
        Friend ThousandsSep As String
        Friend DecimalSymbol As String
        Friend Decimals As Integer
        Friend CentsName As String
        Friend HomeCurrency As Boolean
    End Class
    Public Sub New(ByVal connection As SqlClient.SqlConnection)
        cn = connection
        oCurrency = New clFormats()
        ReLoadObject()
    End Sub
    Friend Sub ReLoadObject()
        Dim InternalConnection As Boolean = False
        Try
            ' Both statements after Then belong to the single-line If, so InternalConnection is
            ' set only when this method opened the connection. A connection the caller already had
            ' open is left open.
            If cn.State <> ConnectionState.Open Then cn.Open() : InternalConnection = True
            ' Clearing first makes a reload replace the list rather than append to it, so currency
            ' codes are not duplicated.
            oCurrency.Clear()
            ' Multicurrency counts as enabled when at least one row is not the home currency. For
            ' example, a home row plus two foreign rows gives a count of 2, so the flag becomes
            ' True.
            Dim count As Integer = CInt(New SqlCommand("SELECT COUNT(strCurrency) FROM tblCurrency WHERE bitHome = 0", cn).ExecuteScalar())
            If count > 0 Then mSystemVariables.PL_MulticurrencyEnabled = True Else mSystemVariables.PL_MulticurrencyEnabled = False
            ' Columns are read by position, so the table's column order must match the clFormat
            ' fields. A NULL in any column makes its conversion throw, which aborts the reload and
            ' leaves the list partly filled.
            Dim comm As New SqlCommand("SELECT * FROM tblCurrency", cn)
            Using ds As SqlDataReader = comm.ExecuteReader
                While ds.Read
                    Dim clF As New clFormat
                    clF.Currency = CStr(ds.Item(0))
                    clF.CurrencyName = CStr(ds.Item(1))
                    clF.CurrencySymbol = CStr(ds.Item(2))
                    clF.TrailingSymbol = CBool(ds.Item(3))
                    clF.ThousandsSep = CStr(ds.Item(4))
                    clF.DecimalSymbol = CStr(ds.Item(5))
                    clF.Decimals = CInt(ds.Item(6))
                    clF.CentsName = CStr(ds.Item(7))
                    clF.HomeCurrency = CBool(ds.Item(8))
                    ' If several rows are flagged as home, the last one read sets the home code
                    ' and name.
                    If clF.HomeCurrency Then
                        mSystemVariables.PL_HomeCurrencyCode = clF.Currency
                        mSystemVariables.PL_HomeCurrencyName = clF.CurrencyName
                    End If
                    oCurrency.Add(clF)
                End While
                ds.Close()
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            If InternalConnection Then
                ' Errors from closing are swallowed so they cannot replace an exception raised in
                ' the Try block.
                Try : If cn.State <> ConnectionState.Closed Then cn.Close()
                Catch : End Try
            End If
        End Try
    End Sub
    Public Function CurrencySymbol(ByVal Currency As String) As String
        Try
            ' An unknown code makes the indexer return Nothing; the resulting exception is caught
            ' and an empty symbol is returned instead.
            Return oCurrency.Format(Currency).CurrencySymbol
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the string by hand. It rounds, strips the sign, groups the whole part in threes from
    ''' the right, appends 0 to 2 decimal digits, attaches the symbol with a space, then prefixes
    ''' the minus sign. For example, -1234567.891 with 2 decimals, ',' and '.' and a leading '$'
    ''' gives '-$ 1,234,567.89'. An unknown currency or a decimals setting outside 0 to 2 falls to
    ''' the Catch.
    ''' </summary>
    Public Function FormatNumberToCurrency(ByVal NumberToFormat As Decimal, ByVal Currency As String) As String
        Try
            Dim clF As clFormat = oCurrency.Format(Currency)
            'If Number of Decimals is invalid, raise error
            If clF.Decimals > 2 Or clF.Decimals < 0 Then Throw New ArgumentException("Number of decimals in currency format is invalid.")
            ' The amount is rounded with Math.Round's default round-half-to-even mode for Decimal,
            ' so 2.125 at two decimals becomes 2.12, not 2.13.
            Dim strReturn As String = ""
            Dim bolNegative As Boolean = False
            'If thousands separator or decimal symbol invalid set them to default
            If Len(clF.ThousandsSep) = 0 Then clF.ThousandsSep = ","
            If Len(clF.DecimalSymbol) = 0 Then clF.DecimalSymbol = "."
            'Initialize cell variable to number to format
            Dim cellEntry As Decimal = NumberToFormat
            'Round to the number of decimals specified
            cellEntry = Math.Round(cellEntry, clF.Decimals)
            'Check if negative number
            'If it is negative, make it positive
            If cellEntry < 0 Then
                ' The sign test comes after rounding, so a value such as -0.004 at two decimals
                ' rounds to zero and is shown without a minus sign.
                cellEntry = cellEntry * -1
                'Set negative number
                bolNegative = True
            End If
            'Calculate and set entire dollar amount
            Dim varWhole As Decimal = Math.Truncate(cellEntry)
            'Calculate and set cents amount
            Dim varCent As Decimal = (cellEntry - varWhole) * 100
            'Set temporary variable to whole amount
            Dim TempNumber As String = CStr(varWhole)
            'Format whole dollar amount with thousands separators
            Do While Len(TempNumber) <> 0
                ' Peels three digits at a time off the right. For '1234567' this gives '567', then
                ' '234,567', and the last branch adds the remaining '1' to make '1,234,567'. A
                ' number of three digits or fewer takes the middle branch alone.
                If Len(TempNumber) > 3 Then
                    If Len(strReturn) = 0 Then
                        strReturn = CStr(Mid$(TempNumber, Len(TempNumber) - 2, 3))
                        TempNumber = Mid$(TempNumber, 1, Len(TempNumber) - 3)
                    Else
                        strReturn = CStr(Mid$(TempNumber, Len(TempNumber) - 2, 3)) & clF.ThousandsSep & strReturn
                        TempNumber = Mid$(TempNumber, 1, Len(TempNumber) - 3)
                    End If
                ElseIf Len(TempNumber) < 4 And Len(TempNumber) > 0 And Len(strReturn) = 0 Then
                    strReturn = TempNumber
                    TempNumber = ""
                ElseIf Len(TempNumber) > 0 Then
                    strReturn = TempNumber & clF.ThousandsSep & strReturn
                    TempNumber = ""
                End If
            Loop
            'Format and set decimal amount
            Dim varCents As String = Format(varCent, "00")
            ' Cents are always two digits because of the earlier rounding. With one decimal only
            ' the first digit is kept, so 5.7 gives cents '70' and shows '5.7'. With zero decimals
            ' nothing is appended, since rounding has already removed the fraction.
            Select Case clF.Decimals
                Case 2
                    strReturn = strReturn & clF.DecimalSymbol & varCents
                Case 1
                    strReturn = strReturn & clF.DecimalSymbol & Mid$(varCents, 1, 1)
                Case 0
            End Select
            'Set currency symbol on return if enabled
            If Not clF.TrailingSymbol Then
                ' The symbol is always separated by a space, and the minus sign is added
                ' afterwards, so it precedes the symbol or the digits, as in '-$ 5.00' or '-5.00
                ' $'.
                strReturn = clF.CurrencySymbol & " " & strReturn
            Else
                strReturn = strReturn & " " & clF.CurrencySymbol
            End If
            'If negative amount set pre-sign
            If bolNegative Then strReturn = "-" & strReturn
            'Set return value
            Return strReturn
        Catch ex As Exception
            ' The fallback uses the current culture's separators and no currency symbol, so its
            ' output can differ from the currency's own format.
            Return Format(NumberToFormat, "#,##0.00")
        End Try
    End Function
    Public Function ReturnHomeCurrencyName() As String
        ' There is no Try here, so if the stored home code matches no loaded row, the Nothing
        ' result raises a NullReferenceException to the caller.
        Return oCurrency.Format(mSystemVariables.PL_HomeCurrencyCode).CurrencyName
    End Function
    Public Function ReturnHomeCurrencyCode() As String
        ' Returns the code stored on the matching cached entry and fails the same way as
        ' ReturnHomeCurrencyName when no row matches.
        Return oCurrency.Format(mSystemVariables.PL_HomeCurrencyCode).Currency
    End Function
End Class
