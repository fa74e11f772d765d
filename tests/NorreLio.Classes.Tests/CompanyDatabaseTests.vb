Imports System.Data.SqlClient
Imports NorreLio.Classes

''' <summary>
''' The NorreLio.Classes classes that read and write the company database, on a fresh company in the SQL Server
''' stand-in that build.sh starts (port in NORRELIO_SQL_PORT): every new database name is created
''' from src/NorreLio.Integration/Database/Company.sql on first login.
''' </summary>
Public Class CompanyDatabaseTests

    ''' <summary>
    ''' Each call names a new database from a fresh GUID in its 32-digit N format, so no test sees
    ''' another's rows. The connection comes back closed, and the Assert stops the test at once when
    ''' the port variable is missing or empty.
    ''' </summary>
    Private Shared Function NewCompany() As SqlConnection
        Dim port As String = Environment.GetEnvironmentVariable("NORRELIO_SQL_PORT")
        Assert.False(String.IsNullOrEmpty(port), "NORRELIO_SQL_PORT is not set: run the tests through ./build.sh test")
        Return New SqlConnection(String.Format("Server=127.0.0.1,{0};Database=co{1:N};User ID=sa;Password=x", port, Guid.NewGuid()))
    End Function

    Private Shared Sub Execute(cn As SqlConnection, sql As String, ParamArray values() As Object)
        Dim cmd As New SqlCommand(sql, cn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        cmd.ExecuteNonQuery()
    End Sub

    <Fact>
    Public Sub CurrencyFormatLoadsTblCurrencyAndFormatsPerCurrency()
        Using cn = NewCompany()
            ' The constructor opens the closed connection itself and closes it again.
            Dim formats As New clCurrencyFormat(cn)
            Assert.Equal(ConnectionState.Closed, cn.State)
            ' PL_MulticurrencyEnabled is shared state that the constructor sets; with only the
            ' home currency in tblCurrency it stays off.
            Assert.False(mSystemVariables.PL_MulticurrencyEnabled)
            Assert.Equal("USD", formats.ReturnHomeCurrencyCode())
            Assert.Equal("US Dollar", formats.ReturnHomeCurrencyName())
            ' Worked: -1234567.891 rounds to two decimals as 1,234,567.89, with the minus sign
            ' before the symbol and a space after it.
            Assert.Equal("-$ 1,234,567.89", formats.FormatNumberToCurrency(-1234567.891D, "USD"))
            ' An unknown code: no symbol, and the plain fallback format.
            Assert.Equal("", formats.CurrencySymbol("XXX"))
            Assert.Equal((12.5D).ToString("#,##0.00"), formats.FormatNumberToCurrency(12.5D, "XXX"))

            cn.Open()
            ' EUR is stored with a trailing symbol, '.' for thousands, ',' for decimals and one
            ' decimal place, and it is not the home currency.
            Execute(cn, "INSERT INTO tblCurrency (strCurrency, strCurrencyName, strSymbol, bitTrailingSymbol, strThousandsSep, strDecimalSymbol, intDecimals, strCentsName, bitHome) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                    "EUR", "Euro", "€", True, ".", ",", 1, "Cent", False)
            ' An open connection stays open; a second, non-home currency turns multicurrency on.
            formats = New clCurrencyFormat(cn)
            Assert.Equal(ConnectionState.Open, cn.State)
            Assert.True(mSystemVariables.PL_MulticurrencyEnabled)
            ' Worked: 1234.56 at one decimal is 1234.6, grouped and pointed as 1.234,6, with the
            ' symbol after a space.
            Assert.Equal("1.234,6 €", formats.FormatNumberToCurrency(1234.56D, "EUR"))
            ' Adding a row with bitHome off leaves the home currency as USD.
            Assert.Equal("USD", formats.ReturnHomeCurrencyCode())
        End Using
    End Sub

    <Fact>
    Public Sub LinkedAccountsLoadTheCurrentYearsFlagsInsideTheCallersTransaction()
        Using cn = NewCompany()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' The rename runs inside trans, so seeing it in DefaultBankDESC shows the class reads
            ' through the caller's transaction.
            Dim cmd As New SqlCommand("UPDATE tblAccounts SET strDesc = @desc WHERE intGLNumber = 1000", cn, trans)
            cmd.Parameters.AddWithValue("@desc", "Main Bank")
            cmd.ExecuteNonQuery()
            Dim linked As New clLinkedAccounts(#6/1/2026#, cn, trans)
            Assert.Equal("1000", linked.DefaultBank)
            Assert.Equal("Main Bank", linked.DefaultBankDESC)
            Assert.Equal("2000", linked.AP)
            Assert.Equal("1100", linked.AR)
            Assert.Equal("3000", linked.RetainedEarnings)
            Assert.Equal("5400", linked.CurrencyExchange)
            Assert.Equal("2200", linked.GRV)
            trans.Rollback()
            ' Rolling back the caller's transaction leaves the connection open, so it is reused
            ' below.
            Assert.Equal(ConnectionState.Open, cn.State)

            ' Other editions load neither the exchange nor the GRV account; the bank's rename was rolled back.
            linked = New clLinkedAccounts(#6/1/2026#, cn, Nothing, 1)
            Assert.Equal("Bank", linked.DefaultBankDESC)
            ' Accounts that were not loaded throw on read; the lambdas are needed because a
            ' property read cannot be passed directly.
            Assert.Throws(Of LinkedAccountsNotSetupException)(Function() linked.CurrencyExchange)
            Assert.Throws(Of LinkedAccountsNotSetupException)(Function() linked.GRV)
        End Using
    End Sub

    <Fact>
    Public Sub LinkedAccountsRefuseDatesOutsideBothYears()
        Using cn = NewCompany()
            ' A closed connection is opened to read the year dates.
            Assert.Throws(Of DateOutOfRangeException)(Function() New clLinkedAccounts(#3/1/2027#, cn))
            ' 6/1/2026 lies in the current year, while 3/1/2027 and 2/28/2025 fall beyond either
            ' end of the range a fresh company allows.
            Assert.Throws(Of DateOutOfRangeException)(Function() New clLinkedAccounts(#2/28/2025#, cn))
            ' Last year is in range only when tblAccountsLY holds accounts.
            Assert.Throws(Of DateOutOfRangeException)(Function() New clLinkedAccounts(#6/1/2025#, cn))
            cn.Open()
            ' One row flagged bitIsLinkedAccount and bitDefBank, with every other link flag 0, is
            ' enough to bring last year into range.
            Execute(cn, "INSERT INTO tblAccountsLY (intGLNumber, strDesc, bitLinkREarnings, bitLinkCEarnings, bitLinkAP, bitLinkPurDisc, bitLinkAR, bitLinkSalesDisc, bitLinkAssCosts, bitLinkAdjWriteOff, bitIsLinkedAccount, bitDefBank, bitLinkDeposit, bitLinkPrePay, bitLinkExc, bitLinkGRV) VALUES (@p0, @p1, 0, 0, 0, 0, 0, 0, 0, 0, 1, 1, 0, 0, 0, 0)",
                    900, "Old Bank")
            Dim linked As New clLinkedAccounts(#6/1/2025#, cn)
            Assert.Equal("900", linked.DefaultBank)
            ' AP throws because no last-year row has bitLinkAP set.
            Assert.Throws(Of LinkedAccountsNotSetupException)(Function() linked.AP)
        End Using
    End Sub

    <Fact>
    Public Sub InvEntryFindsItemsThroughTheLocationJoinOnly()
        Using cn = NewCompany()
            cn.Open()
            Execute(cn, "INSERT INTO tblInv (strPartNumber, intType, bitAutoBuild, bitAutoBuildSameLoc, strAcctSet) VALUES (@p0, 1, 0, 0, 'DEFAULT')", "P1")
            Execute(cn, "INSERT INTO tblInvExt (strPartNumber, strLocName, strAcctSet) VALUES (@p0, 'MAIN', 'DEFAULT')", "P1")
            ' The inserts above run before the transaction starts, so they survive both rollbacks
            ' below.
            Dim trans As SqlTransaction = cn.BeginTransaction()
            ' Version 1435, Update_2: the item is read through fnTblInvForLocJoin().
            Dim entry As New clInvEntry(trans, clInvEntry.InvEntryType.Adjustments, #6/1/2026#, cn)
            entry.Add("P1", "MAIN", 2D, 1)
            ' P2 has no tblInv or tblInvExt rows, so the lookup finds nothing.
            Assert.Throws(Of InventoryNotFoundException)(Sub() entry.Add("P2", "MAIN", 2D, 2))
            trans.Rollback()
            ' Below 1205 the query holds no same-location flag, and the item is still added.
            Execute(cn, "UPDATE tblVersion SET intVersion = @p0", 1204)
            trans = cn.BeginTransaction()
            entry = New clInvEntry(trans, clInvEntry.InvEntryType.Adjustments, #6/1/2026#, cn)
            entry.Add("P1", "MAIN", 2D, 1)
            trans.Rollback()
        End Using
    End Sub

    <Fact>
    Public Sub CommonReadsVersionAndReleaseFromTblVersion()
        Using cn = NewCompany()
            cn.Open()
            Dim com As New clCommon(Nothing, cn)
            ' A fresh company starts at version 1435, release Update_2.
            Assert.Equal(1435, com.Version)
            Assert.Equal(clCommon.ReleaseVersions.Update_2, com.Release)
            ' An intRelease of 0 reads back as Main_Release.
            Execute(cn, "UPDATE tblVersion SET intVersion = @p0, intRelease = @p1", 1204, 0)
            com = New clCommon(Nothing, cn)
            Assert.Equal(1204, com.Version)
            Assert.Equal(clCommon.ReleaseVersions.Main_Release, com.Release)
        End Using
    End Sub

End Class
