''' <summary>
''' Public fields with no checks. Nothing on a Decimal field means 0, so an unset cost or amount
''' reads as 0.
''' </summary>
Public Class clInvEntryLine
    '*****************************************************
    'Misc
    '*****************************************************
    Public PartNumber As String                                         'This holds the unique number for a product stocked by the organisation
    Public Location As String                                           'This holds the location for the PartNumber
    Public Qty As Decimal                                               'Quantity of PartNumber, in the primary unit
    Public LineNo As Integer                                            'Line no in the entry
    Public MainLineNo As Integer                                        'Line number in the entry in which the single line can appear multiple times in the entry
    '*****************************************************
    'Fields used in purchase and sales entries
    '*****************************************************
    Public SpecifyValue As Boolean = False                              'Do Not Disc/Tax this line
    Public SpecifiedValue As Decimal = Nothing                          'Specified value
    Public BuyUnitCost As Decimal = Nothing                             'Unit price
    Public SellingPrice As Decimal = Nothing                            'Sale unit price
    Public DiscountTax As Boolean = False                               'Discount tax?
    '*****************************************************
    'Fields used in inventory entries
    '*****************************************************
    Public StandardCost As Decimal = Nothing                            'Standard cost
    Public LastReceivedCost As Decimal = Nothing                          'Last cost
    Public ZeroStockValue As Boolean = False                              'Zero stock value, even if in stock
    ''' <summary>
    ''' Declared without As, so these two fields are Object holding a boxed False, not Boolean.
    ''' </summary>
    Public ReversingDeliveryAdvice = False
    Public ReturnStock = False
    ''' <summary>
    ''' Holds the enum member whose value is 0 until set.
    ''' </summary>
    Public Type As PL_InvItemType                                       'Inventory type
    Public AutoBuild As Boolean = False                                 'Element of a Kit?
    Public AutoBuildSameLoc As Boolean = False
    Public OnHandQty As Decimal = Nothing                               'On hand QTY
    Public OnHandValue As Decimal = Nothing                             'OnHandValue
    '*****************************************************
    'Journal Data
    '*****************************************************
    Public AssetAccount As String = ""                                  'Assetaccount
    Public RevenueAccount As String = ""                                'Revenueaccount
    Public RevenueAccountIsOperating As Boolean = False                  'Is operating account in AccountCode?
    Public ExpenseAccount As String = ""                                'Expenseaccount
    Public ExpenseAccountIsOperating As Boolean = False                  'Is operating account in ExpenseCode?
    Public VarianceAccount As String = ""                               'Varianceaccount
    Public VarianceAccountIsOperating As Boolean = False                'Is operating account in AccountCodeVar?
    Public LPPPerStockUnit As Decimal = Nothing                         'LinePrime price
    Public AmountAsset As Decimal = Nothing                             'Inventory amount
    ''' <summary>
    ''' All four IsCredit flags start True, so every amount posts as a credit unless set to False.
    ''' </summary>
    Public AmountAssetIsCredit As Boolean = True                                'Is the current store a debtor of Inv?
    Public AmountRevenue As Decimal = Nothing                           'Revenue amount
    Public AmountRevenueIsCredit As Boolean = True                               'Is the revenue account a credit?
    Public AmountExp As Decimal = Nothing                               'Expense amount
    Public AmountExpIsCredit As Boolean = True                                  'Is the expense account a credit?
    Public AmountVariance As Decimal = Nothing                          'Variance amount
    Public AmountVarianceIsCredit As Boolean = True                             'Is the variance account a credit?
    Public AmountCOGS As Decimal = Nothing                              'COGS
    ''' <summary>
    ''' Any type other than Item and Buyout counts as a service, including enum values added later.
    ''' Item is neither a service nor a buyout.
    ''' </summary>
    Public Function IsService() As Boolean
        If Type <> PL_InvItemType.Item And Type <> PL_InvItemType.Buyout Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsBuyout() As Boolean
        If Type = PL_InvItemType.Buyout Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
''' <summary>
''' Visible only inside this assembly. It repeats the part fields of clInvEntryLine for a single
''' bin.
''' </summary>
Friend Class clInvBinLine
    Friend PartNumber As String             'This holds the unique number for a product stocked by the organisation
    Friend Location As String               'This holds the location for the PartNumber
    Friend Qty As Decimal                   'Quantity of PartNumber, in the primary unit
    Friend LineNo As Integer                'Line no in the entry
    Friend BinId As Long = 0                'The id of the bin
    Friend OnHandQty As Decimal = Nothing   'OHQ on the bin
    Friend AutoBuild As Boolean = False     'Auto build?
    Friend MainLineNo As Integer            'Line number in the entry in which the single line can appear multiple times in the entry
    Friend Type As PL_InvItemType
    ''' <summary>
    ''' Same rule as clInvEntryLine.IsService. The two must change together, or lines and bins will
    ''' classify an item differently.
    ''' </summary>
    Friend Function IsService() As Boolean
        If Type <> PL_InvItemType.Item And Type <> PL_InvItemType.Buyout Then
            Return True
        Else
            Return False
        End If
    End Function
    Friend Function IsBuyout() As Boolean
        If Type = PL_InvItemType.Buyout Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
