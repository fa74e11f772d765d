''' <summary>
''' Enumerations shared by the class library and the integration. Values that are stored in or compared
''' with the database keep the numbers the SQL uses.
''' </summary>
Public Module mEnums

    ''' <summary>
    ''' Account type as stored in tblAccounts.intAccType; the first digit of the account number.
    ''' </summary>
    Public Enum PL_AccountType
        Asset = 1
        Liability = 2
        Equity = 3
        Revenue = 4
        Expense = 5
    End Enum

    Public Enum PL_GroupCode
        GroupAccount = 0
        SubAccount = 1
    End Enum

    Public Enum PL_LedgerConsolidationMode
        ModeOff = 0
        ModeOn = 1
        NoJEEntries = 2
    End Enum

    Public Enum PL_SpellCheckMode
        EnglishAustralia = 0
        EnglishCanada = 1
        EnglishUnitedKingdom = 2
        EnglishUnitedStates = 3
    End Enum

    Public Enum PL_AllocationSource
        OpenOrder = 0
        OpenRequistion = 1
    End Enum

    ''' <summary>
    ''' The module that wrote an inventory tracking row, stored in its module column.
    ''' </summary>
    Public Enum PL_InvTrackingModuleTypes
        AccountsReceivable = 1
        AccountsPayable = 2
        GRV = 3
        Inventory = 4
    End Enum

    ''' <summary>
    ''' Inventory item type as stored in tblInv.intType. No member is 0, since clInvEntry selects with
    ''' Case Member And Flag.
    ''' </summary>
    Public Enum PL_InvItemType
        Item = 1
        Buyout = 2
        ItemBuyout = 3
        Service = 4
        Expense = 5
        ItemServiceBuyout = 6
    End Enum

End Module
