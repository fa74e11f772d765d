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

    ''' <summary>
    ''' Account class as stored in tblAccounts.intAccClass.
    ''' </summary>
    Public Enum PL_AccountClass
        TaxAccounts = 1
    End Enum

    ''' <summary>
    ''' The module a tax holding account belongs to; 0 means none. AP is the input (purchase) side
    ''' and AR the output (sales) side.
    ''' </summary>
    Public Enum PL_JournalEntryModules
        AP = 1
        AR = 2
    End Enum

    ''' <summary>
    ''' Company option rules, stored in tblCoOpts. 0 is the option turned off. Where the purchase
    ''' and the sales code name the same rule differently, both names carry one value.
    ''' </summary>
    Public Enum PL_RefCheck
        PL_RefCheck_Full = 0
        ReferenceDoubleCheck = 1
        post_and_pre = ReferenceDoubleCheck
    End Enum

    Public Enum PL_RefReq
        PL_RefReq_InvReq = 0
        ReferenceRequired = 1
        post_and_pre = ReferenceRequired
    End Enum

    Public Enum PL_DepartmentReq
        PL_DepartmentReq_NotMandatory = 0
        DepartmentRequired = 1
        post_and_pre = DepartmentRequired
    End Enum

    Public Enum PL_SalesPersonReq
        PL_SalesPersonReq_NotMandatory = 0
        post_and_pre = 1
    End Enum

    Public Enum PL_CreditNoteReasonReq
        PL_CreditNoteReasonReq_Mandatory = 0
    End Enum

    Public Enum PL_Processing
        PL_NoPreProcessing = 0
    End Enum

    Public Enum PL_AuthorizationReq
        PL_AuthorizationReq_NotRequired = 0
    End Enum

    Public Enum PL_ARCreditBlockOnOverdueINV
        PL_ARCreditBlockOnOverdueINV_NoBlock = 0
    End Enum

    ''' <summary>
    ''' Goods received against a purchase order (tblCoOpts.intAPPartDeliveries).
    ''' </summary>
    Public Enum PL_APPartDeliveriesReq
        PL_APPartDeliveriesReq_NotActive = 0
        AllPartDeliveriesRequired = 1
        NoPartDeliveriesAllowed = 2
    End Enum

    Public Enum PL_APOverReceivingReq
        PL_APOverReceivingReq_NotActive = 0
    End Enum

    ''' <summary>
    ''' What an invoice does to the rest of a partly delivered order (tblCustomers.intPartialBackorders).
    ''' </summary>
    Public Enum PL_ARPartialBackorders
        PartialBackOrderClose = 1
    End Enum

    ''' <summary>
    ''' tblCustTrans.intTransType: 0 an invoice, 1 a sales order (the receipt query gives orders a 1).
    ''' </summary>
    Public Enum PL_CustTransType
        Invoice = 0
        Receipt = 2
    End Enum

    ''' <summary>
    ''' tblCustTransDT.intTransType, read back from tblCustTrans.intTransType for a receipt line.
    ''' </summary>
    Public Enum PL_CustTransDTType
        SI = 0
        CustomerInvoice = SI
        Receipt = 2
        Discount = 3
        Deposit = 4
        CreditNote = 5
    End Enum

    Public Enum PL_VendTransType
        Invoice = 0
        Payment = 1
    End Enum

    Public Enum PL_VendTransDTType
        Invoice = 0
        Payment = 1
        Discount = 2
        Prepayment = 3
    End Enum

    ''' <summary>
    ''' tblOrderDoc.intDocType and tblOrderDocP.intDocType: 1 is an order (the open order sums read 1).
    ''' </summary>
    Public Enum PL_OrderDocType
        Quote = 0
        Sales = 1
    End Enum

    Public Enum PL_PurchaseDocType
        Quote = 0
        Order = 1
    End Enum

    ''' <summary>
    ''' tblInvLoc.intType.
    ''' </summary>
    Public Enum PL_InvLocationTypes
        Standard = 0
    End Enum

    ''' <summary>
    ''' tblCategories: what a sale under the minimum margin does.
    ''' </summary>
    Public Enum PL_InvAlertOnMinMarginPerc
        NotToAlert = 0
    End Enum

    ''' <summary>
    ''' tblPricelists.intPricelistType.
    ''' </summary>
    Public Enum PL_InvPricelistTypes
        Selling = 0
    End Enum

    ''' <summary>
    ''' tblPricelists.intRoundPrices; 0 (none) rounds to 2 decimals.
    ''' </summary>
    Public Enum PL_InvPricelistRoundPrices
        RoundUp = 1
        RoundTo2DecimalPlaces = 2
        To2DecimalPlaces = 3
        ToNoDecimalPlaces = 4
        To4DecimalPlaces = 5
    End Enum

End Module
