''' <summary>
''' Enumerations of the enterprise features.
''' </summary>
Public Module mEntEnums

    ''' <summary>
    ''' The statement day of a term: Day1 to Day28 are the combo index (day - 1), LastDay the month's end.
    ''' </summary>
    Public Enum PL_TermsStatementDateIs
        Day1 = 0
        Day2
        Day3
        Day4
        Day5
        Day6
        Day7
        Day8
        Day9
        Day10
        Day11
        Day12
        Day13
        Day14
        Day15
        Day16
        Day17
        Day18
        Day19
        Day20
        Day21
        Day22
        Day23
        Day24
        Day25
        Day26
        Day27
        Day28
        LastDay
    End Enum

    ''' <summary>
    ''' How account numbers of customers and vendors are made (tblCoOpts.intARCodeConvention,
    ''' intAPCodeConvention).
    ''' </summary>
    Public Enum PL_AccountNumberCodeCon
        PL_AccountNumberCodeCon_NotActive = 0
        PL_MANUALCODES = 1
        PL_SYSTEMGENAUTOKEYCODES = 2
        PL_FIRSTCHARNAME = 3
    End Enum

    ''' <summary>
    ''' tblTaxCodes.intAllowedJournals: 0 all journals, 1 sales (receipts), 2 purchases (payments).
    ''' </summary>
    Public Enum PL_AllowedTaxcode
        Purchases = 2
    End Enum

    Public Enum PL_CreateReturn
        PL_CreateReturn_Not_Active = 0
    End Enum

    ''' <summary>
    ''' intSerialLotType of the serial tables: 0 a serial number (it has a tblInvSerialExt row), 1 a lot.
    ''' The sales code names them UsingSerial and UsingLot.
    ''' </summary>
    Public Enum PL_SerialLotType
        SERIAL = 0
        LOT = 1
        UsingSerial = SERIAL
        UsingLot = LOT
    End Enum

    ''' <summary>
    ''' The document that moved a serial or lot number.
    ''' </summary>
    Public Enum PL_SerialNumberTypes
        SalesInvoice = 1
        Purchasing = 2
        GRV = 3
    End Enum

    ''' <summary>
    ''' tblTerms.intTermType: net days, or calendar (the month end that CalNetCalcBy names). The
    ''' sales code names net cdNet.
    ''' </summary>
    Public Enum PL_TermType
        Net = 0
        cdNet = Net
    End Enum

    Public Enum PL_TermsAllowedIn
        PayPeriod = 0
    End Enum

    ''' <summary>
    ''' tblTerms.intNetCalcFrom: the net days count from the document date or from the statement date.
    ''' </summary>
    Public Enum PL_TermsNetCalculatedFrom
        TransactionDate = 0
        DocMonthFromCurrentDocDate = TransactionDate
    End Enum

    ''' <summary>
    ''' The settlement discount days count from the document date or from the statement date.
    ''' </summary>
    Public Enum PL_TermsSettleCalculatedFrom
        TransactionDate = 0
        DocMonthFromCurrentDocDate = TransactionDate
    End Enum

    ''' <summary>
    ''' Calendar terms: the due date is the end of the document's month, of the next month or of the
    ''' month after; Day keeps the document date. The purchase code names them SameMonth,
    ''' GoForward1Month and GoForward2Months.
    ''' </summary>
    Public Enum PL_TermsCalNetCalculatedBy
        Day = 0
        Current = 1
        Following = 2
        [Next] = 3
        SameMonth = Current
        GoForward1Month = Following
        GoForward2Months = [Next]
    End Enum

End Module
