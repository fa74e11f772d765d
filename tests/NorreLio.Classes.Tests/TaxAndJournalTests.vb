Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports NorreLio.Classes

''' <summary>
''' Tax lines built from the company's tax codes, and journals posted by clGLEntry.uCommit, on a
''' fresh company in the SQL Server stand-in (port in NORRELIO_SQL_PORT, set by ./build.sh test).
''' </summary>
Public Class TaxAndJournalTests

    ''' <summary>
    ''' Besides naming a fresh tx-prefixed database for each call, this sets the shared home
    ''' currency code to USD, so every test starts from the same value whatever ran before.
    ''' </summary>
    Private Shared Function NewCompany() As SqlConnection
        Dim port As String = Environment.GetEnvironmentVariable("NORRELIO_SQL_PORT")
        Assert.False(String.IsNullOrEmpty(port), "NORRELIO_SQL_PORT is not set: run the tests through ./build.sh test")
        mSystemVariables.PL_HomeCurrencyCode = "USD"
        Return New SqlConnection(String.Format("Server=127.0.0.1,{0};Database=tx{1:N};User ID=sa;Password=x", port, Guid.NewGuid()))
    End Function

    ''' <summary>
    ''' Takes the transaction so that reads can run inside a pending one; pass Nothing once none is
    ''' pending.
    ''' </summary>
    Private Shared Function Query(cn As SqlConnection, trans As SqlTransaction, sql As String) As Object
        Return New SqlCommand(sql, cn, trans).ExecuteScalar
    End Function

    Private Shared Sub Execute(cn As SqlConnection, sql As String)
        Call New SqlCommand(sql, cn).ExecuteNonQuery()
    End Sub

    <Fact>
    Public Sub TaxLineChargesIncludedAndExcludedTaxesAndSkipsExemptOnes()
        Using cn = NewCompany()
            ' With no tax codes the list reports TaxNotSetup; the connection is still closed here,
            ' so the constructor opens it itself.
            Assert.True(New clTaxCodes(modTxFunctions.PL_TaxType.AR, cn).TaxNotSetup)
            cn.Open()
            Execute(cn, "INSERT INTO tblTaxDef (strTaxName, intPurchAcct, intSalesAcct) VALUES ('GST', 1300, 2300), ('PST', 1310, 2310), ('VAT', 1320, 2320)")
            Execute(cn, "INSERT INTO tblTaxCodes (strTaxCode, intAllowedJournals, strDescription) VALUES ('GP', 0, 'GST and PST'), ('IN', 0, 'VAT included')")
            ' GP holds GST at 5% and PST at 7%, both added on top of the price; IN holds VAT at
            ' 15% included in the price.
            Execute(cn, "INSERT INTO tblTaxCodeExt (strTaxCode, strTaxName, intStatus, bitIncluded, decRate, bitRefundable) VALUES " &
                    "('GP', 'GST', 0, 0, 5, 1), ('GP', 'PST', 0, 0, 7, 0), ('IN', 'VAT', 0, 1, 15, 1)")
            ' Closed again so that the constructor below has to open it, and the next assert
            ' checks that it is left closed.
            cn.Close()

            ' OUTPUTTYPE has the same value as AR, so these codes carry the sales accounts.
            Dim codes As New clTaxCodes(modTxFunctions.PL_TaxType.OUTPUTTYPE, cn)
            Assert.Equal(ConnectionState.Closed, cn.State)
            Assert.False(codes.TaxNotSetup)
            Assert.Equal(2, codes.Count)
            Assert.Equal("GST and PST", codes(0).Description)

            ' Excluded: the customer is exempt from PST, so only GST is charged on 100.00.
            Dim custEx As New clTaxExemptions, itemEx As New clTaxExemptions
            ' The lower-case 'pst' still exempts the PST definition, just as the lower-case 'gp'
            ' below still finds GP.
            custEx.Add("pst")
            Dim line As New clTaxLine(codes, custEx, itemEx)
            line.InputTaxCode = "gp"
            line.InputLineAmount = 100D
            Assert.False(line.LineNotValid)
            ' The exempt tax stays on the line with a zero total rate instead of being removed.
            Assert.Equal(2, line.Count)
            Assert.Equal("GST", line(0).DefinitionName)
            Assert.Equal("2300", line(0).LinkedAccount)
            Assert.Equal(5D, line(0).ReturnTaxAmount())
            Assert.Equal(100D, line(0).ReturnAmountSubjectToTax())
            Assert.Equal(7D, line(1).Rate)
            Assert.Equal(0D, line(1).TotalRate)
            ' The stated rate of 7 is kept, but with a total rate of 0 no PST is charged.
            Assert.Equal(0D, line(1).ReturnTaxAmount())
            Assert.Equal(5D, line.ReturnTotalTax())
            Assert.Equal(105D, line.ReturnTotal())

            ' Included: 115.00 holds 15.00 of VAT. Marked excluded on this line only, VAT comes on top.
            line = New clTaxLine(codes, New clTaxExemptions, itemEx)
            line.InputTaxCode = "IN"
            line.InputLineAmount = 115D
            ' Worked: included tax is 115 × 15 / 115 = 15.00, so 100.00 is subject to tax and the
            ' total stays 115.00.
            Assert.Equal(15D, line.ReturnTotalTax())
            Assert.Equal(100D, line(0).ReturnAmountSubjectToTax())
            Assert.Equal(115D, line.ReturnTotal())
            line(0).Included = False
            ' Worked: once excluded, 15% of 115.00 is 17.25, so the total is 115.00 + 17.25 =
            ' 132.25.
            Assert.Equal(17.25D, line.ReturnTotalTax())
            Assert.Equal(132.25D, line.ReturnTotal())
            Assert.True(codes(1).Code = "IN")
            Dim again As New clTaxLine(codes, New clTaxExemptions, itemEx)
            again.InputTaxCode = "IN"
            ' The flag changed on the line did not reach the shared code list, so a new line from
            ' the same codes starts as included again.
            Assert.True(again(0).Included)

            ' The stored tax object reads back with its taxes and amount.
            Dim stored = CType(New BinaryFormatter().Deserialize(New MemoryStream(modTxFunctions.TaxObjectSerialize(line))), clTaxLine)
            ' The serialized line keeps the changed Included flag, so it still totals 17.25 of
            ' tax.
            Assert.Equal(17.25D, stored.ReturnTotalTax())

            ' Input tax posts to the purchase account; an unknown code is not valid.
            Dim purchase As New clTaxLine(New clTaxCodes(modTxFunctions.PL_TaxType.Input, cn), custEx, itemEx)
            purchase.InputTaxCode = "IN"
            ' Input codes carry intPurchAcct, so VAT posts to 1320 instead of 2320.
            Assert.Equal("1320", purchase(0).LinkedAccount)
            purchase.InputTaxCode = "XX"
            Assert.True(purchase.LineNotValid)
            ' An unknown code leaves no taxes, which clears those of the earlier code.
            Assert.Equal(0, purchase.Count)
        End Using
    End Sub

    <Fact>
    Public Sub BalancedJournalIsPostedWithBalancesEarningsAndBankReconciliation()
        Using cn = NewCompany()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim gl As New clGLEntry(trans, #6/1/2026#, "", 1D, False, cn)
            gl.CallingModule = clGLEntry.JournalModule.aecjm_CustomersAndSales
            gl.Source = "IN-1"
            gl.Comment = "Cash sale"
            ' The third argument marks a credit, so the 115 debit is balanced by credits of 100 +
            ' 15.
            gl.AddEntry("1000", 115D, False, "Bank", 0)
            gl.AddEntry("4000", 100D, True, "Sales", 0)
            gl.AddEntry("2300", 15D, True, "Tax", 0)
            gl.uCommit("clerk", False)
            Assert.Equal(1L, gl.RETURNTransJournalNumber)

            ' The long call form posts the next number.
            Dim gl2 As New clGLEntry(trans, #6/2/2026#, "", 1D, False, cn)
            gl2.AddEntry("5000", 40D, False, "", 0)
            gl2.AddEntry("1000", 40D, True, "", 0)
            gl2.uCommit("clerk", False, False, False, 0, 0)
            Assert.Equal(2L, gl2.RETURNTransJournalNumber)
            ' After the commit no transaction is pending, so the reads below pass Nothing.
            trans.Commit()

            ' The header keeps the user name, source and comment, with CustomersAndSales stored as
            ' module 2.
            Assert.Equal("clerk|IN-1|Cash sale|2", Query(cn, Nothing, "SELECT strUserName || '|' || strSource || '|' || strComment || '|' || CAST(intModule AS nvarchar(10)) FROM tblJournal WHERE lngJourID = 1"))
            Assert.Equal(3, CInt(Query(cn, Nothing, "SELECT COUNT(*) FROM tblJournalEnt WHERE lngJourID = 1")))
            Assert.Equal(115D, CDec(Query(cn, Nothing, "SELECT decDebits FROM tblJournalEnt WHERE lngJourID = 1 AND intLineNum = 1")))
            ' A credit line is stored as a negative decAmount and a positive decCredits.
            Assert.Equal(-100D, CDec(Query(cn, Nothing, "SELECT decAmount FROM tblJournalEnt WHERE lngJourID = 1 AND intGLNumber = 4000")))
            Assert.Equal(100D, CDec(Query(cn, Nothing, "SELECT decCredits FROM tblJournalEnt WHERE lngJourID = 1 AND intGLNumber = 4000")))
            ' Balances on each account's natural side; earnings 100 - 40 on current earnings.
            Assert.Equal(75D, CDec(Query(cn, Nothing, "SELECT decBalance FROM tblAccounts WHERE intGLNumber = 1000")))
            ' As with the bank's 115 - 40 = 75, the 15 credit on this liability reads as positive
            ' on its natural side.
            Assert.Equal(15D, CDec(Query(cn, Nothing, "SELECT decBalance FROM tblAccounts WHERE intGLNumber = 2300")))
            Assert.Equal(40D, CDec(Query(cn, Nothing, "SELECT decBalance FROM tblAccounts WHERE intGLNumber = 5000")))
            ' Account 3100 holds current earnings, although neither journal posted to it directly.
            Assert.Equal(60D, CDec(Query(cn, Nothing, "SELECT decBalance FROM tblAccounts WHERE intGLNumber = 3100")))
            ' The bank account is reconciled: one row per bank line.
            Assert.Equal(2, CInt(Query(cn, Nothing, "SELECT COUNT(*) FROM tblBankRecTrans")))
            ' Bank account 1000 appears once in each journal, which gives the two rows, and each
            ' row keeps its journal's source.
            Assert.Equal("IN-1", Query(cn, Nothing, "SELECT strSource FROM tblBankRecTrans WHERE lngJourID = 1 AND intLineNum = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub UnbalancedJournalOrLedgerIsRefused()
        Using cn = NewCompany()
            cn.Open()
            Dim trans As SqlTransaction = cn.BeginTransaction()
            Dim gl As New clGLEntry(trans, #6/1/2026#, "", 1D, False, cn)
            gl.AddEntry("1000", 100D, False, "", 0)
            gl.AddEntry("4000", 99.99D, True, "", 0)
            ' A 100.00 debit against a 99.99 credit is refused at commit, and the message mentions
            ' 100.
            Dim ex = Assert.Throws(Of AccountsUnbalancedException)(Sub() gl.uCommit("clerk", False))
            Assert.Contains("100", ex.Message)
            Assert.Throws(Of InvalidOperationException)(Function() gl.RETURNTransJournalNumber)
            ' This read runs inside trans because that transaction is still pending; nothing
            ' reached tblJournal.
            Assert.Equal(0, CInt(Query(cn, trans, "SELECT COUNT(*) FROM tblJournal")))

            ' A balanced journal on a ledger that was already out of balance is refused after posting.
            Call New SqlCommand("UPDATE tblAccounts SET decBalance = 5 WHERE intGLNumber = 1000", cn, trans).ExecuteNonQuery()
            ' The direct update above left account 1000 at 5 with nothing to offset it.
            gl = New clGLEntry(trans, #6/1/2026#, "", 1D, False, cn)
            gl.AddEntry("1000", 10D, False, "", 0)
            gl.AddEntry("2000", 10D, True, "", 0)
            ex = Assert.Throws(Of AccountsUnbalancedException)(Sub() gl.uCommit("clerk", False))
            ' This check covers the whole current-year ledger, not just the journal itself.
            Assert.Equal("General Ledger Accounts Unbalanced - Current Year", ex.Message)
            ' The rollback undoes the balance change along with anything the refused commit wrote.
            trans.Rollback()
        End Using
    End Sub

End Class
