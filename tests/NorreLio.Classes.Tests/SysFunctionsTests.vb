Imports NorreLio.Classes

''' <summary>
''' The rules in mSysFunctions that need no database.
''' </summary>
Public Class SysFunctionsTests

    <Fact>
    Public Sub StatementDateFollowsTermsDayAndMonthEnd()
        ' Day 15 on or after the document date stays in the month; a later document moves to next month.
        Assert.Equal(#3/15/2026#, GetStatementDate(#3/10/2026#, mEntEnums.PL_TermsStatementDateIs.Day15))
        ' Worked: 20 March is past the 15th, so the date rolls on to 15 April.
        Assert.Equal(#4/15/2026#, GetStatementDate(#3/20/2026#, mEntEnums.PL_TermsStatementDateIs.Day15))
        ' The last day is recomputed for the next month: 30 April moves to 31 May.
        Assert.Equal(#4/30/2026#, GetStatementDate(#4/1/2026#, mEntEnums.PL_TermsStatementDateIs.LastDay))
        ' Even on the last day itself, with a time of day, the date moves on, and the result
        ' carries no time part.
        Assert.Equal(#5/31/2026#, GetStatementDate(#4/30/2026 10:00:00 AM#, mEntEnums.PL_TermsStatementDateIs.LastDay))
        ' February 2026 is not a leap year, so its last day is the 28th.
        Assert.Equal(#2/28/2026#, GetStatementDate(#2/1/2026#, mEntEnums.PL_TermsStatementDateIs.LastDay))
    End Sub

    <Fact>
    Public Sub AccountTypeFollowsTheFirstDigit()
        ' These account numbers have eight digits; a leading 1 marks an asset and a leading 2 a
        ' liability, up to 29999999.
        Assert.Equal(mEnums.PL_AccountType.Asset, AccountType(10000000))
        Assert.Equal(mEnums.PL_AccountType.Liability, AccountType(29999999))
        Assert.Equal(mEnums.PL_AccountType.Equity, AccountType(30000000))
        Assert.Equal(mEnums.PL_AccountType.Revenue, AccountType(40000000))
        Assert.Equal(mEnums.PL_AccountType.Expense, AccountType(50000000))
        ' Liabilities sit on the credit side and assets do not.
        Assert.True(IsCreditAccountType(20000000))
        Assert.False(IsCreditAccountType(10000000))
    End Sub

    <Fact>
    Public Sub AccountAndDepartmentNumbersSplitAndJoin()
        Assert.Equal("10000000/1234", GetAccountNumberForDisplay("10000000", 1234))
        Assert.Equal("10000000", GetAccountNumberForDisplay("10000000"))
        ' A department must have four digits; two are refused.
        Assert.Throws(Of ArgumentException)(Function() GetAccountNumberForDisplay("10000000", 12))
        ' The hyphen is dropped, which joins the parts as 10001000, and trailing spaces are
        ' trimmed.
        Assert.Equal(10001000, GetAccountNumber("1000-1000"))
        Assert.Equal(10000000, GetAccountNumber("10000000    "))
        Assert.Throws(Of ArgumentException)(Function() GetAccountNumber("123"))
        Assert.Equal(1234, GetDepartmentNumber("10000000/1234"))
        Assert.Equal(0, GetDepartmentNumber("10000000"))
        Assert.Throws(Of ArgumentException)(Function() GetDepartmentNumber("10000000/12"))
        ' Twelve characters mean eight account digits plus a four-digit department; eight alone
        ' mean none.
        Assert.True(DepartmentNumberExists("100000001234"))
        Assert.False(DepartmentNumberExists("10000000"))
    End Sub

    <Fact>
    Public Sub TextHelpersKeepOnlyWhatTheyShould()
        ' Only digits are kept, and Nothing yields an empty string.
        Assert.Equal("0215550100", StripCharsFromNumber("(021) 555-0100"))
        Assert.Equal("", StripCharsFromNumber(Nothing))
        Assert.True(IsEmailAddress("a.b@example.com"))
        ' Without a dot in the domain the address fails, and so does too short a string.
        Assert.False(IsEmailAddress("ab@examplecom"))
        Assert.False(IsEmailAddress("short"))
    End Sub

End Class
