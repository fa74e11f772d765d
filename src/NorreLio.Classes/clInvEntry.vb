Imports System.Data.SqlClient
''' <summary>
''' Collects the inventory lines of one document and posts them in two steps inside the caller's SQL
''' transaction. Add and AddBinEntries check each line, look up its item type and route it to an
''' adding or a removing list by entry type and quantity sign. uCommitJournal reads balances and
''' accounts, works out the asset, expense, COGS, revenue and variance amounts, and updates the
''' stock tables line by line. uCommitInvTrans then writes tracking rows from those amounts and
''' applies the bin movements. ReturnCOGS, ReturnDACOGS and the indexers read the filled-in lines
''' afterwards.
''' </summary>
Public Class clInvEntry

    ''' <summary>
    ''' The entry type given to the constructor decides which list each line joins, which tblInv
    ''' update runs in uCommitJournal and which tracking insert runs in uCommitInvTrans. Members
    ''' without an explicit value are numbered in order from 0, so Purchases is 0, Sales 1,
    ''' Adjustments 2 and SalesDeliveryAdvice 3.
    ''' </summary>
    Public Enum InvEntryType
        Purchases
        Sales
        Adjustments
        SalesDeliveryAdvice
        ''' <summary>
        ''' GRV and TwoEntry hold the same value as Purchases, so every Select Case branch written
        ''' for Purchases also handles them, and no code in this class can tell the three apart.
        ''' </summary>
        GRV = Purchases
        TwoEntry = Purchases
    End Enum

    ''' <summary>
    ''' Supplied by the caller and attached to every command this class creates. No method here
    ''' commits or rolls it back, so the caller alone decides whether the balance updates and
    ''' tracking rows are kept.
    ''' </summary>
    Private TRANS As SqlClient.SqlTransaction

    ''' <summary>
    ''' Set only in the constructor, so one instance handles one kind of document. Add,
    ''' AddBinEntries, uCommitJournal and uCommitInvTrans all branch on it.
    ''' </summary>
    Private EntryType As InvEntryType
    ''' <summary>
    ''' Written as the last purchase date or last sale date in the tblInv updates and as the journal
    ''' date in the tracking header, while dteLastUpdated comes from GetDate() in the SQL.
    ''' </summary>
    Private dteJournalDate As Date

    ''' <summary>
    ''' Typed list of queued lines, zero-based. It keeps the order lines were added, which is the
    ''' order uCommitJournal processes them.
    ''' </summary>
    Private Class cl_RemovingEntries
        Inherits CollectionBase
        ''' <summary>
        ''' Appends the line object itself, not a copy, so uCommitJournal later fills the same
        ''' instance with balances, accounts and amounts.
        ''' </summary>
        Public Sub Add(ByVal EntryObject As clInvEntryLine)
            InnerList.Add(EntryObject)
        End Sub
        ''' <summary>
        ''' Returns the stored object; assignments made through this indexer, such as OnHandQty in
        ''' uCommitJournal, change the queued line in place. An index outside 0 to Count - 1 throws
        ''' from the inner ArrayList.
        ''' </summary>
        Default Public ReadOnly Property Entry(ByVal Index As Int32) As clInvEntryLine
            Get
                Return CType(InnerList.Item(Index), clInvEntryLine)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the lines that bring stock in: purchase invoices, sales and delivery advice returns,
    ''' and positive adjustments. uCommitJournal and uCommitInvTrans both walk this list before the
    ''' removing list.
    ''' </summary>
    Private Class cl_AddingEntries
        Inherits CollectionBase
        ''' <summary>
        ''' Appends in call order with no check for a repeated part and location; uCommitJournal
        ''' copes with repeats because each line reads the balance the previous line left behind.
        ''' </summary>
        Public Sub Add(ByVal EntryObject As clInvEntryLine)
            InnerList.Add(EntryObject)
        End Sub
        ''' <summary>
        ''' Zero-based typed access over InnerList, used by uCommitJournal, uCommitInvTrans,
        ''' ReturnCOGS, ReturnDACOGS and the public indexers.
        ''' </summary>
        Default Public ReadOnly Property Entry(ByVal Index As Int32) As clInvEntryLine
            Get
                Return CType(InnerList.Item(Index), clInvEntryLine)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Bin lines mirror the stock lines but hold quantity and bin only.
    ''' </summary>
    Private Class cl_RemovingBinEntries
        Inherits CollectionBase
        ''' <summary>
        ''' These bin lists use Friend members where the stock-line lists use Public, but the
        ''' classes are private to clInvEntry either way, so only this class reaches them.
        ''' </summary>
        Friend Sub Add(ByVal EntryObject As clInvBinLine)
            InnerList.Add(EntryObject)
        End Sub
        ''' <summary>
        ''' Returns the stored clInvBinLine, so uCommitInvTrans reads the OnHandQty and BinId that
        ''' were set when the line was queued.
        ''' </summary>
        Default Friend ReadOnly Property Entry(ByVal Index As Int32) As clInvBinLine
            Get
                Return CType(InnerList.Item(Index), clInvBinLine)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Bin lines that raise a bin's quantity; uCommitInvTrans writes their tracking rows and then
    ''' adds their quantities to tblInvExtBin.
    ''' </summary>
    Private Class cl_AddingBinEntries
        Inherits CollectionBase
        ''' <summary>
        ''' Appends in call order, which is also the order in which bin tracking rows are inserted
        ''' and bin balances are updated.
        ''' </summary>
        Friend Sub Add(ByVal EntryObject As clInvBinLine)
            InnerList.Add(EntryObject)
        End Sub
        ''' <summary>
        ''' Zero-based; an index past the end throws from the inner ArrayList.
        ''' </summary>
        Default Friend ReadOnly Property Entry(ByVal Index As Int32) As clInvBinLine
            Get
                Return CType(InnerList.Item(Index), clInvBinLine)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Created empty in the constructor and filled only by Add; nothing removes or reorders lines
    ''' once queued.
    ''' </summary>
    Private RemovingEntries As cl_RemovingEntries
    ''' <summary>
    ''' Processed before RemovingEntries, so when one document both adds and removes the same part
    ''' at the same location, the removal reads the balance after the addition has been written.
    ''' </summary>
    Private AddingEntries As cl_AddingEntries

    ''' <summary>
    ''' Filled only by AddBinEntries and read only by uCommitInvTrans; uCommitJournal does not look
    ''' at bin lines at all.
    ''' </summary>
    Private RemovingBinEntries As cl_RemovingBinEntries
    ''' <summary>
    ''' Additions to tblInvExtBin run only after every bin tracking row for the document has been
    ''' inserted.
    ''' </summary>
    Private AddingBinEntries As cl_AddingBinEntries

    ''' <summary>
    ''' These flags fix the call order: uCommitJournal once, then uCommitInvTrans once.
    ''' </summary>
    Private m_JournalCommitted As Boolean = False
    ''' <summary>
    ''' Set as the last step of uCommitInvTrans; once True, a further call throws
    ''' InvalidOperationException before any insert.
    ''' </summary>
    Private m_InvTransCommitted As Boolean = False

    ''' <summary>
    ''' Filled by the constructor from tblInvTracking and reused for the header row and for every
    ''' detail and bin row, so all rows of one posting share one id.
    ''' </summary>
    Private m_InvTrackID As Int64 = 0
    ''' <summary>
    ''' Placeholders; the constructor replaces both from tblCoOpts.
    ''' </summary>
    Private blnAllowNegInv As Boolean = True
    ''' <summary>
    ''' When True, a removal that takes stock below zero, or an addition while stock is below zero,
    ''' is valued at the running negative average, and the gap to unit cost is posted as variance.
    ''' </summary>
    Private blnNegInvMovingAvg As Boolean = False
    ''' <summary>
    ''' Every command runs on the caller's connection and transaction, so reads see writes already
    ''' made in that transaction. The transaction must stay open until uCommitInvTrans has run.
    ''' </summary>
    Public Sub New(ByRef ActiveTrans As SqlClient.SqlTransaction, ByVal CurrentEntryType As InvEntryType, ByVal JournalDate As Date, ByVal connection As SqlClient.SqlConnection)
        ' Stored for every later command. The constructor runs queries at once, so the connection
        ' must already be open and enlisted in ActiveTrans when the object is built.
        cn = connection
        ' Kept by reference; a rollback by the caller undoes every balance update and tracking row
        ' written through this object.
        TRANS = ActiveTrans
        ' Fixed for the life of the object; there is no setter, so a second document type needs a
        ' second instance.
        EntryType = CurrentEntryType
        ' Both stock-line lists start empty; uCommitJournal on an object with no lines runs no
        ' valuation and only sets its committed flag.
        RemovingEntries = New cl_RemovingEntries
        AddingEntries = New cl_AddingEntries

        ' The bin lists also start empty; with no bin lines, uCommitInvTrans inserts no bin rows
        ' even when DatabaseVersion is 1298 or later.
        RemovingBinEntries = New cl_RemovingBinEntries
        AddingBinEntries = New cl_AddingBinEntries

        ' Copied once; all purchase and sale dates written by uCommitJournal and the journal date
        ' in the tracking header use this value.
        dteJournalDate = JournalDate
        ' The next tracking id is the highest existing id plus one, or 1 when the table is empty.
        ' It is held here and written only by uCommitInvTrans; every detail and bin row reuses it.
        Dim sqcInvID As New SqlCommand("SELECT ISNULL(MAX(lngInvTrackID),0) + 1 FROM tblInvTracking WITH (UPDLOCK, HOLDLOCK)", cn, TRANS)
        ' UPDLOCK with HOLDLOCK keeps the lock on tblInvTracking until the caller's transaction
        ' ends, so another instance running the same query in a different transaction waits rather
        ' than reading the same maximum. Example: existing ids up to 41 give 42.
        m_InvTrackID = CLng(sqcInvID.ExecuteScalar)

        ' Only the first row of tblCoOpts is read. bitNegInv allows removals to take stock below
        ' zero. bitNegInvMovingAvg switches below-zero stock to the moving-average branches of
        ' uCommitJournal.
        Dim cmdGetNegInv As New SqlClient.SqlCommand("SELECT bitNegInv FROM tblCoOpts", cn, TRANS)
        ' ExecuteScalar returns Nothing when tblCoOpts has no rows, and CType turns Nothing into
        ' False; a NULL column value comes back as DBNull, which this cast does not accept.
        blnAllowNegInv = CType(cmdGetNegInv.ExecuteScalar, Boolean)
        Dim cmdGetNegInvMovingAvg As New SqlClient.SqlCommand("SELECT bitNegInvMovingAvg FROM tblCoOpts", cn, TRANS)
        ' A separate query with the same first-row rule. Both settings are read once here and are
        ' not re-read during the commit, so a change to tblCoOpts after construction has no effect
        ' on this object.
        blnNegInvMovingAvg = CType(cmdGetNegInvMovingAvg.ExecuteScalar, Boolean)
    End Sub
    ''' <summary>
    ''' Queues one line for uCommitJournal; nothing is written here. The sign of Quantity chooses
    ''' the adding or removing list, and the queued Qty is turned positive on the removing side and
    ''' on sales returns.
    ''' </summary>
    Public Sub Add(ByVal PartNumber As String, ByVal Location As String, ByVal Quantity As Decimal, _
            ByVal LineNumber As Int32, Optional ByVal SpecifyValue As Boolean = False, Optional ByVal SpecifiedValueWithoutTax As Decimal = 0, _
            Optional ByVal PurchTransBuyUnitCost As Decimal = 0, Optional ByVal SellingPriceWithoutTax As Decimal = 0, _
            Optional ByVal DiscountTax As Boolean = False, Optional ByVal StandardCost As Decimal = 0, _
            Optional ByVal LastReceivedCost As Decimal = 0, Optional ByVal HasPriceChanged As Boolean = False, _
            Optional ByVal AdditionalCost As Decimal = 0.0, Optional ByVal ZeroStockValue As Boolean = False, _
            Optional ByVal ReversingDA As Boolean = False, Optional ByVal StockReturn As Boolean = False, _
            Optional ByVal lstItemBOM As List(Of InvBOM) = Nothing, _
            Optional ByVal StockRevaluation As Boolean = False)

        ' Len returns 0 for Nothing as well as for an empty string, so a missing part number is
        ' refused here too.
        If Len(PartNumber) = 0 Then
            Throw New ArgumentException("Inventory Controller expected Item Number which was not provided.")
        ElseIf Len(Location) = 0 Then
            Throw New ArgumentException("Inventory Controller expected Inventory Location which was not provided.")
        ElseIf Quantity = 0 And Not StockRevaluation Then
            ' StockRevaluation is the only way a zero quantity gets through; such a line then
            ' passes every quantity-sign check below, since each of them needs a non-zero quantity
            ' to fire.
            Throw New ArgumentException("Inventory Controller can't process lines with zero quantity.")
        ElseIf CDec(LineNumber) <= 0 Then
            ' CDec widens the Int32 before the comparison. Zero and negative line numbers are
            ' refused, while repeated positive numbers are accepted.
            Throw New ArgumentException("Inventory Controller can't process lines with line number less than or equal to zero.")
        End If

        ' A specified value must have the same sign as the quantity. Zero passes either way. Sales
        ' may not specify a value, but delivery advice may.
        If SpecifyValue = True Then
            If EntryType = InvEntryType.Sales Then
                ' SpecifyValue is refused for Sales before the value itself is inspected, so every
                ' Sales line reaching uCommitJournal is valued from stock cost.
                Throw New ArgumentException("Inventory Controller Error: Sales module cannot specify value.")
            End If
            If Quantity > 0 And SpecifiedValueWithoutTax < 0 Then
                ' Example: quantity 5 with a specified value of -10.00 throws here, while quantity
                ' 5 with 0.00 passes.
                Throw New ArgumentException("Inventory Controller can't process lines with value less than zero and qty greater than zero.")
            End If
            If Quantity < 0 And SpecifiedValueWithoutTax > 0 Then
                ' Example: quantity -5 with 10.00 throws; -5 with -10.00 passes and is later
                ' flipped to 10.00 by the purchase or adjustment branch.
                Throw New ArgumentException("Inventory Controller can't process lines with value greater than zero and qty less than zero.")
            End If
        End If

        ' A selling price must have the same sign as the quantity, and a non-zero price is allowed
        ' only on sales and delivery advice.
        If Quantity > 0 And SellingPriceWithoutTax < 0 Then
            ' Example: a sale of 2 at -20.00 throws here, while a credit of -2 at -20.00 passes
            ' and becomes 2 at 20.00 in the sales branch below.
            Throw New ArgumentException("Inventory Controller can't process lines with selling price less than zero and qty greater than zero.")
        ElseIf Quantity < 0 And SellingPriceWithoutTax > 0 Then
            Throw New ArgumentException("Inventory Controller can't process lines with selling price greater than zero and qty less than zero.")
        ElseIf SellingPriceWithoutTax <> 0 Then
            ' Reached only when signs agree and the price is non-zero. Example: a purchase line of
            ' 3 with a selling price of 15.00 passes both sign checks and throws here.
            If EntryType <> InvEntryType.Sales And EntryType <> InvEntryType.SalesDeliveryAdvice Then
                Throw New ArgumentException("Inventory Controller can't process lines with selling price in non-sales transaction.")
            End If
        Else
            'Transaction is fine so move on
        End If

        ' A new line object for each call, so each queued line keeps its own balances and amounts
        ' through the commit.
        Dim Entry As New clInvEntryLine

        Entry.PartNumber = PartNumber
        Entry.Location = Location
        ' Stored with the caller's sign for now; the variance step below works from the signed
        ' Quantity argument, and the routing branches flip this property afterwards.
        Entry.Qty = Quantity
        ' LineNo and MainLineNo start equal. AddBinEntries gives package components their own
        ' LineNo, and ReturnCOGS and ReturnDACOGS search by MainLineNo.
        Entry.LineNo = LineNumber
        Entry.SpecifyValue = SpecifyValue
        ' Rounded before the variance and sign flips below, so every later amount starts from the
        ' rounded figure. Math.Round rounds half to even: 2.345 becomes 2.34 and 2.355 becomes
        ' 2.36.
        Entry.SpecifiedValue = Math.Round(SpecifiedValueWithoutTax, 2)
        ' BuyUnitCost feeds the cost variance below and the decLastPPUnit update for purchases in
        ' uCommitJournal, where a value of 0 keeps the stored price.
        Entry.BuyUnitCost = PurchTransBuyUnitCost
        ' Stored with the caller's sign; the sales return branch below negates it along with the
        ' quantity.
        Entry.SellingPrice = SellingPriceWithoutTax
        ' Carried unchanged into bitDiscountTax on each tracking detail row.
        Entry.DiscountTax = DiscountTax
        ' StandardCost values service and buyout sales in uCommitJournal as standard cost times
        ' quantity, and is written to decStandardCost on tracking rows.
        Entry.StandardCost = StandardCost
        ' LastReceivedCost supplies the unit cost when ZeroStockValue is True and is written as
        ' decLastPPUnit on tracking rows.
        Entry.LastReceivedCost = LastReceivedCost
        ' When True, uCommitJournal divides LastReceivedCost by decBuyToStock for LPPPerStockUnit
        ' instead of using the item's stored decLastPPUnit.
        Entry.ZeroStockValue = ZeroStockValue
        ' Read on the adding side when a sales or delivery advice return leaves stock at or below
        ' zero: with this flag the line posts decSale to expense and COGS.
        Entry.ReversingDeliveryAdvice = ReversingDA
        Entry.ReturnStock = StockReturn
        Entry.MainLineNo = LineNumber

        'Calculate the amount variance for single stock transactions.
        If HasPriceChanged = True Then
            Dim decCostVariance As Decimal
            ' Uses the signed Quantity and the already rounded specified value. Example: 10 units
            ' at a buy cost of 5.00 against a specified 48.00 give 2.00, a debit; against 52.00
            ' they give -2.00, kept as 2.00 with the credit flag.
            decCostVariance = Quantity * PurchTransBuyUnitCost - Entry.SpecifiedValue
            Entry.AmountVariance = Math.Abs(decCostVariance)
            ' A difference of exactly 0 is flagged as a credit of 0, which tracking then writes as
            ' a signed variance of 0.
            Entry.AmountVarianceIsCredit = IIf(decCostVariance > 0, False, True)
        ElseIf AdditionalCost > 0 Then
            Dim decCostVariance As Decimal
            ' Tried only when HasPriceChanged is False. Example: an additional cost of 30.00
            ' against a specified 25.00 gives a 5.00 debit variance.
            decCostVariance = AdditionalCost - Entry.SpecifiedValue
            ' A zero difference assigns neither AmountVariance nor its flag, so both keep the
            ' values the new line object started with.
            If decCostVariance <> 0 Then
                Entry.AmountVariance = Math.Abs(decCostVariance)
                Entry.AmountVarianceIsCredit = IIf(decCostVariance > 0, False, True)
            End If
        End If

        'Setup the Item's Dataset.
        Dim cmd As New SqlCommand
        ' Used only for Release and Version, which pick the item lookup query below.
        Dim com As New clCommon(TRANS, cn)

        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless that transaction is set on the command, so both lines are needed before
        ' ExecuteReader.
        cmd.Connection = cn
        cmd.Transaction = TRANS

        ' The query depends on release and database version. Version 1205 and later read account
        ' sets per location through fnTblInvForLocJoin. Columns are read by position, so the order
        ' of type, auto-build flag and revenue account must not change.
        If com.Release = clCommon.ReleaseVersions.Main_Release Then
            ' The ISNULL on strLocName lets a part with no tblInvExt row still match: the LEFT
            ' JOIN leaves strLocName NULL, and ISNULL replaces it with the requested location.
            cmd.CommandText = "SELECT tblInv.intType, bitAutoBuild, ISNULL(intGLRevenue,0) as 'intGLRevenue' " & _
            " FROM tblAccountSets" & _
            " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
            " LEFT JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
            " WHERE (tblInv.strPartNumber = @SQPartNumber) AND (ISNULL(tblInvExt.strLocName, @SQstrLocName)  = @SQstrLocName)"
        ElseIf com.Release = clCommon.ReleaseVersions.Update_2 Then
            'Check if autobuild feature exists...
            If com.Version < 1205 Then
                ' Same text as the main-release query, so databases below version 1205 read the
                ' account set attached to the item rather than to the location.
                cmd.CommandText = "SELECT tblInv.intType, bitAutoBuild, ISNULL(intGLRevenue,0) as 'intGLRevenue' " & _
                " FROM tblAccountSets" & _
                " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                " LEFT JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                " WHERE (tblInv.strPartNumber = @SQPartNumber) AND (ISNULL(tblInvExt.strLocName, @SQstrLocName)  = @SQstrLocName)"
            ElseIf com.Version >= 1205 Then
                ' The fourth column, bitAutoBuildSameLoc, exists only in this query; the
                ' FieldCount test when reading tells which query ran.
                cmd.CommandText = "SELECT intType, bitAutoBuild, ISNULL(intGLRevenue,0), bitAutoBuildSameLoc FROM fnTblInvForLocJoin() tblInv " & _
                "LEFT JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber AND tblInv.strLocName = tblInvExt.strLocName " & _
                "LEFT JOIN tblAccountSets ON  tblInvExt.strAcctSet = tblAccountSets.strAcctSet " & _
                "WHERE tblInv.strPartNumber = @SQPartNumber AND (tblInv.strLocName = @SQstrLocName OR tblInv.strLocName IS NULL)"
            End If
        End If
        ' AddWithValue infers the types from the string values; every query text above uses both
        ' parameters.
        cmd.Parameters.AddWithValue("@SQPartNumber", Entry.PartNumber)
        cmd.Parameters.AddWithValue("@SQstrLocName", Entry.Location)
        ' If neither release branch matched, CommandText is still empty and ExecuteReader throws
        ' before any row is read, so the line is not queued.
        Using DR As SqlDataReader = cmd.ExecuteReader
            If DR.HasRows = False Then
                ' Thrown inside the Using block, so the reader is disposed before the exception
                ' leaves Add.
                Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
            End If

            ' Only the first matching row is used.
            DR.Read()
            ' CType to the enum does not check that the integer is a named member; the Select Case
            ' further down is what refuses unknown types.
            Entry.Type = CType(DR.Item(0), mEnums.PL_InvItemType)
            If Entry.Type = mEnums.PL_InvItemType.Item Then
                ' Only physical stock items can be auto-build packages; every other type has both
                ' flags forced to False, so no bill of materials is expanded for them.
                Entry.AutoBuild = CType(DR.Item(1), Boolean)
                ' FieldCount is 4 only with the version 1205 query; with the three-column queries
                ' the flag defaults to False.
                Entry.AutoBuildSameLoc = If(DR.FieldCount > 3, CType(DR.Item(3), Boolean), False)
            Else
                Entry.AutoBuild = False
                Entry.AutoBuildSameLoc = False
            End If
            ' A missing revenue account comes back as "0", which is not blank. In integrated mode
            ' uCommitJournal keeps any non-blank revenue account set here instead of the account
            ' set's own.
            Entry.RevenueAccount = CStr(DR.Item(2))

            ' The reader is closed before the bill-of-materials and type queries below run on the
            ' same connection.
            DR.Close()
        End Using

        ' Any item type not listed is rejected before the line is queued.
        Select Case Entry.Type
            ' Each accepted type has an empty case; only Case Else does anything.
            Case mEnums.PL_InvItemType.Item 'Physical Stock Item
            Case mEnums.PL_InvItemType.ItemServiceBuyout
            Case mEnums.PL_InvItemType.ItemBuyout
            Case mEnums.PL_InvItemType.Service 'Service Item
            Case mEnums.PL_InvItemType.Expense 'Journal Code
            Case mEnums.PL_InvItemType.Buyout 'Buyout Item
            Case Else
                ' Reached for an integer that matches none of the six accepted types, including
                ' values the enum does not name, so such a line is never queued.
                Throw New ArgumentException("An unknown item type was passed into the inventory transaction.")
        End Select

        ' Routing only: no branch below writes to the database, and nothing posts until
        ' uCommitJournal.
        Select Case EntryType
            ' Sales and delivery advice share this routing; on returns delivery advice also flips
            ' the specified value, since only it may carry one.
            Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice

                ' A negative sales quantity is a credit note: the goods come back, so the line
                ' joins the adding list with quantity and price made positive. Delivery advice
                ' also flips the specified value.
                If Quantity < 0 Then
                    'Sales Credit note

                    Entry.Qty = Entry.Qty * -1
                    ' Example: a credit of -2 at -30.00 becomes 2 at 30.00, so uCommitJournal
                    ' posts a positive revenue debit.
                    Entry.SellingPrice = Entry.SellingPrice * -1
                    If EntryType = InvEntryType.SalesDeliveryAdvice Then
                        ' Only delivery advice can hold a specified value here, because Add
                        ' already refused SpecifyValue for Sales.
                        Entry.SpecifiedValue *= -1
                    End If

                    ' For an auto-build package the package is not queued; each bill-of-materials
                    ' component is queued in its place.
                    If Entry.AutoBuild Then
                        ' Holds the component lines until the bill-of-materials reader is closed,
                        ' after which each component's type can be read.
                        Dim lstAddingBOMEntries As New Collection

                        ' Marks whether the first component has been built yet, so the package
                        ' price lands on exactly one component.
                        Dim firstSale As Boolean = True

                        'IF ITS AN AUTO BUILD PACKAGE
                        Dim cmdBOM As New SqlClient.SqlCommand("SELECT strPartItemNumber, intQtyToUse, strLocName FROM tblInvBOM WHERE strPartNumber = @SQPart", cn, TRANS)
                        ' The query has no ORDER BY, so which component comes first, and so
                        ' receives the price, is the order SQL Server returns the rows in.
                        cmdBOM.Parameters.AddWithValue("@SQPart", Entry.PartNumber)
                        ' All component rows are read into a collection first. The connection
                        ' allows only one open reader, and each component needs its own type
                        ' lookup.
                        Using DR1 As SqlDataReader = cmdBOM.ExecuteReader
                            If DR1.HasRows = False Then
                                ' A package with no bill-of-materials rows cannot be expanded, so
                                ' the whole line is refused rather than queued as a package.
                                Throw New NoBillOfMaterialsException("Part: " & Entry.PartNumber)
                            End If
                            While DR1.Read()
                                ' Only part, location, quantity, line number and selling price are
                                ' set on each component before its type is read below.
                                Dim BOMEntry As New clInvEntryLine

                                ' CStr does not convert a DBNull strPartItemNumber; the text
                                ' becomes the component's part number for every later query.
                                BOMEntry.PartNumber = CStr(DR1.Item(0))
                                ' Components use the sale's location; strLocName from the bill of
                                ' materials is read but not used.
                                BOMEntry.Location = Location '2009.1
                                ' Component quantity is intQtyToUse times package quantity,
                                ' rounded to 2 places and kept positive. Example: 3 per package
                                ' for 2.5 packages gives 7.50.
                                BOMEntry.Qty = Math.Round(CDec(DR1.Item(1)) * Entry.Qty, 2)
                                ' Entry.Qty is already positive here, so the flip matters only
                                ' when intQtyToUse is negative. Example: -3 per package for 2
                                ' packages gives -6.00, stored as 6.00.
                                If BOMEntry.Qty < 0 Then
                                    BOMEntry.Qty *= -1
                                End If

                                ' Components carry the package line in LineNo; MainLineNo is not
                                ' assigned on these stock components.
                                BOMEntry.LineNo = Entry.LineNo

                                ' The whole selling price goes on the first component and the rest
                                ' get 0, so revenue is counted once per package.
                                If firstSale Then
                                    ' Example: a package returned at 90.00 with three components
                                    ' gives them 90.00, 0 and 0.
                                    BOMEntry.SellingPrice = Entry.SellingPrice
                                    firstSale = False
                                Else
                                    BOMEntry.SellingPrice = 0
                                End If

                                ' Components are only collected inside the reader loop; typing and
                                ' queuing happen after it closes.
                                lstAddingBOMEntries.Add(BOMEntry)

                            End While

                            DR1.Close()
                        End Using

                        ' Collection is 1-based, hence the loop from 1.
                        For iIndex1 As Integer = 1 To lstAddingBOMEntries.Count

                            Dim BOMEntry2 As clInvEntryLine

                            ' Collection.Item returns Object, and the assignment converts it back
                            ' to clInvEntryLine.
                            BOMEntry2 = lstAddingBOMEntries.Item(iIndex1)

                            ' The component's type is read from tblInv by part number alone,
                            ' without the location filter used for the package.
                            Dim cmdType As New SqlClient.SqlCommand("SELECT intType" & _
                            " FROM tblInv" & _
                            " WHERE strPartNumber = @SQPartNumber", cn, TRANS)

                            cmdType.Parameters.AddWithValue("@SQPartNumber", BOMEntry2.PartNumber)

                            Using DR2 As SqlDataReader = cmdType.ExecuteReader
                                If DR2.HasRows = False Then
                                    ' A missing component reports the package part number in the
                                    ' message.
                                    Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
                                End If

                                DR2.Read()
                                ' The component's own type decides whether it may be queued;
                                ' nothing is inherited from the package.
                                BOMEntry2.Type = CType(DR2.Item(0), mEnums.PL_InvItemType)

                                DR2.Close()
                            End Using

                            ' Components must be physical stock items and take the package's
                            ' revenue account. Fields such as SpecifyValue are not copied from the
                            ' package, so components are valued from stock.
                            Select Case BOMEntry2.Type
                                Case mEnums.PL_InvItemType.Item 'Physical Stock Item
                                    ' In integrated mode uCommitJournal keeps this non-blank
                                    ' account instead of reading the component's own, so revenue
                                    ' for the whole package posts to the package's revenue
                                    ' account.
                                    BOMEntry2.RevenueAccount = Entry.RevenueAccount
                                Case mEnums.PL_InvItemType.Buyout 'Buyout Item
                                    ' A failing component aborts the Add call, but components
                                    ' already checked in this loop were added to AddingEntries on
                                    ' earlier passes and stay queued.
                                    Throw New ArgumentException("Buyout Items are not allowed in bill of materials lists.")
                                Case Else
                                    ' Every type other than Item and Buyout, including Expense and
                                    ' the combined buyout types, ends here with the service
                                    ' message.
                                    Throw New ArgumentException("Service Items are not allowed in bill of materials lists.")
                            End Select

                            ' Components join the adding list, so each component's stock rises
                            ' rather than the package's.
                            AddingEntries.Add(BOMEntry2)
                        Next
                    Else
                        ' A plain return is queued as one adding line with positive quantity and
                        ' price.
                        AddingEntries.Add(Entry)
                    End If
                Else
                    ' Sales Invoice
                    If Entry.AutoBuild Then
                        ' The invoice side mirrors the credit note branch above, but components
                        ' join the removing list.
                        Dim lstRemovingBOMEntries As New Collection

                        ' Reset for each Add call, so each invoiced package puts its price on its
                        ' own first component.
                        Dim firstSale As Boolean = True

                        'IF ITS AN AUTO BUILD PACKAGE
                        Dim cmdBOM As New SqlClient.SqlCommand("SELECT strPartItemNumber, intQtyToUse, strLocName FROM tblInvBOM WHERE strPartNumber = @SQPart", cn, TRANS)
                        cmdBOM.Parameters.AddWithValue("@SQPart", Entry.PartNumber)
                        Using DR1 As SqlDataReader = cmdBOM.ExecuteReader
                            If DR1.HasRows = False Then
                                Throw New NoBillOfMaterialsException("Part: " & Entry.PartNumber)
                            End If
                            While DR1.Read()

                                Dim BOMEntry As New clInvEntryLine

                                BOMEntry.PartNumber = CStr(DR1.Item(0))
                                BOMEntry.Location = Location '2009.1
                                ' Example: 2 per package on an invoice of 4 packages removes 8.00
                                ' of the component.
                                BOMEntry.Qty = Math.Round(CDec(DR1.Item(1)) * Entry.Qty, 2)
                                If BOMEntry.Qty < 0 Then
                                    BOMEntry.Qty *= -1
                                End If

                                BOMEntry.LineNo = Entry.LineNo

                                If firstSale Then
                                    BOMEntry.SellingPrice = Entry.SellingPrice
                                    firstSale = False
                                Else
                                    BOMEntry.SellingPrice = 0
                                End If

                                lstRemovingBOMEntries.Add(BOMEntry)

                            End While

                            DR1.Close()
                        End Using

                        For iIndex1 As Integer = 1 To lstRemovingBOMEntries.Count

                            Dim BOMEntry2 As clInvEntryLine

                            BOMEntry2 = lstRemovingBOMEntries.Item(iIndex1)

                            Dim cmdType As New SqlClient.SqlCommand("SELECT intType" & _
                            " FROM tblInv" & _
                            " WHERE strPartNumber = @SQPartNumber", cn, TRANS)

                            cmdType.Parameters.AddWithValue("@SQPartNumber", BOMEntry2.PartNumber)

                            Using DR2 As SqlDataReader = cmdType.ExecuteReader
                                If DR2.HasRows = False Then
                                    ' As on the return side, the message names the package, not
                                    ' the component that was not found.
                                    Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
                                End If

                                DR2.Read()
                                BOMEntry2.Type = CType(DR2.Item(0), mEnums.PL_InvItemType)

                                DR2.Close()
                            End Using

                            Select Case BOMEntry2.Type
                                Case mEnums.PL_InvItemType.Item 'Physical Stock Item
                                    BOMEntry2.RevenueAccount = Entry.RevenueAccount
                                Case mEnums.PL_InvItemType.Buyout 'Buyout Item
                                    Throw New ArgumentException("Buyout Items are not allowed in bill of materials lists.")
                                Case Else
                                    Throw New ArgumentException("Service Items are not allowed in bill of materials lists.")
                            End Select

                            ' Components join the removing list, so the sale lowers each
                            ' component's stock and uCommitJournal values it from the component's
                            ' own cost.
                            RemovingEntries.Add(BOMEntry2)
                        Next
                    Else
                        ' A plain sale is queued as one removing line with its positive quantity.
                        RemovingEntries.Add(Entry)
                    End If
                End If

            ' A purchase credit note joins the removing list with quantity and specified value
            ' made positive.
            Case InvEntryType.Purchases
                ' Example: -4 units valued -20.00 are queued as a removal of 4 valued 20.00; a
                ' positive quantity goes unchanged to the adding list.
                If Quantity < 0 Then
                    'Purchase Credit note
                    Entry.Qty = Entry.Qty * -1
                    Entry.SpecifiedValue = Entry.SpecifiedValue * -1
                    RemovingEntries.Add(Entry)
                Else
                    'Purchase Invoice
                    AddingEntries.Add(Entry)
                End If
            ' Adjustments route on quantity sign, and revaluations also on the sign of the
            ' specified value.
            Case InvEntryType.Adjustments '2008.1.3
                ' A revaluation with zero quantity keeps Qty at 0. A negative value sends it to
                ' the removing list as a positive amount; for example, -50.00 becomes a removal of
                ' 50.00 with quantity 0.
                If Quantity < 0 Or (StockRevaluation And Entry.SpecifiedValue < 0) Then
                    Entry.Qty = Entry.Qty * -1
                    Entry.SpecifiedValue *= -1
                    RemovingEntries.Add(Entry)
                Else
                    ' A positive revaluation with quantity 0 joins the adding list; uCommitJournal
                    ' guards its per-unit division for exactly this case.
                    AddingEntries.Add(Entry)
                End If
            Case Else
                ' Reached only for an entry type outside the four distinct enum values.
                Throw New ArgumentException("Inventory Controller was passed unknown entry type.")
        End Select

    End Sub

    ''' <summary>
    ''' Queues a bin-level quantity movement. Bins carry quantities only, no values or ledger
    ''' amounts. Nothing is written until uCommitInvTrans, and only for DatabaseVersion 1298 and
    ''' later.
    ''' </summary>
    Public Sub AddBinEntries(ByVal PartNumber As String, ByVal Location As String, ByVal Quantity As Decimal, _
            ByVal LineNumber As Int32, ByVal lngBinId As Int64, Optional ByVal lstItemBOMBin As List(Of InvBinExt) = Nothing)

        ' The same checks as Add, except that a zero quantity is always refused because bin lines
        ' have no revaluation case.
        If Len(PartNumber) = 0 Then
            Throw New ArgumentException("Inventory Controller expected Item Number which was not provided.")
        ElseIf Len(Location) = 0 Then
            Throw New ArgumentException("Inventory Controller expected Inventory Location which was not provided.")
        ElseIf Quantity = 0 Then
            ' Zero bin quantities are refused outright, with no revaluation exception.
            Throw New ArgumentException("Inventory Controller can't process lines with zero quantity.")
        ElseIf CDec(LineNumber) <= 0 Then
            Throw New ArgumentException("Inventory Controller can't process lines with line number less than or equal to zero.")
        Else
            'Transaction is fine so move on
        End If

        ' Bin lines hold part, location, quantity, bin and type only; no price or specified value
        ' is checked.
        Dim Entry As New clInvBinLine

        Entry.PartNumber = PartNumber
        Entry.Location = Location
        Entry.Qty = Quantity
        Entry.LineNo = LineNumber
        ' The bin id is used by the on-hand read below and by both bin updates in uCommitInvTrans.
        Entry.BinId = lngBinId
        ' MainLineNo keeps the caller's line number even when package components get their own
        ' LineNo below.
        Entry.MainLineNo = LineNumber
        'Setup the Item's Dataset.
        Dim cmd As New SqlClient.SqlCommand("SELECT intType , bitAutoBuild" & _
        " FROM fnTblInvForLocJoin() tblInv" & _
        " LEFT JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber AND tblInv.strLocName = tblInvExt.strLocName" & _
        " LEFT JOIN tblAccountSets ON tblInvExt.strAcctSet = tblAccountSets.strAcctSet" & _
        " WHERE tblInv.strPartNumber = @SQPartNumber AND (tblInv.strLocName = @SQstrLocName OR tblInv.strLocName IS NULL)", cn, TRANS)

        ' The bin-line lookup always uses the version 1205 join through fnTblInvForLocJoin, with
        ' no release or version branch.
        cmd.Parameters.AddWithValue("@SQPartNumber", Entry.PartNumber)
        cmd.Parameters.AddWithValue("@SQstrLocName", Entry.Location)

        Using DR As SqlClient.SqlDataReader = cmd.ExecuteReader

            If DR.HasRows = False Then
                Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
            End If

            DR.Read()
            ' Converted without checking; the Select Case below refuses types it does not list.
            Entry.Type = CType(DR.Item(0), mEnums.PL_InvItemType)
            ' The auto-build flag is read for every item type here, not only for physical stock
            ' items.
            Entry.AutoBuild = CType(DR.Item(1), Boolean)

            DR.Close()
        End Using

        ' Reads the current on-hand for this part, location and bin within the caller's
        ' transaction.
        Dim cmdGetBinId As New SqlClient.SqlCommand("SELECT ISNULL(tblInvExtBin.decOnHand,0)" & _
        " FROM tblInvExtBin" & _
        " WHERE (tblInvExtBin.strPartNumber = @SQNumber)" & _
        " AND (tblInvExtBin.strLocName = @SQLocation)" & _
        " AND (tblInvExtBin.lngBinID = @SQlngBinId) ", cn, TRANS)
        cmdGetBinId.Parameters.Add("@SQNumber", SqlDbType.NVarChar)
        cmdGetBinId.Parameters.Add("@SQLocation", SqlDbType.NVarChar)
        cmdGetBinId.Parameters.Add("@SQlngBinId", SqlDbType.NVarChar)
        cmdGetBinId.Parameters("@SQNumber").Value = PartNumber
        cmdGetBinId.Parameters("@SQLocation").Value = Location
        cmdGetBinId.Parameters("@SQlngBinId").Value = lngBinId

        ' The bin on-hand is read now, not at commit. Two bin lines for the same bin in one
        ' transaction both record the same starting on-hand. A missing bin row reads as 0.
        Dim decOnHandQty As Decimal = CDec(cmdGetBinId.ExecuteScalar)

        ' Used by uCommitInvTrans for decOnHand, decNewOnHand and bitNegTrans; it is not read
        ' again at commit time.
        Entry.OnHandQty = decOnHandQty

        ' This list is narrower than in Add: ItemServiceBuyout and ItemBuyout are rejected here.
        Select Case Entry.Type
            ' The accepted bin-line types; each empty case lets the line through.
            Case mEnums.PL_InvItemType.Item 'Physical Stock Item
            Case mEnums.PL_InvItemType.Service 'Service Item
            Case mEnums.PL_InvItemType.Expense 'Journal Code
            Case mEnums.PL_InvItemType.Buyout 'Buyout Item
            Case Else
                Throw New ArgumentException("An unknown item type was passed into the inventory transaction.")
        End Select

        ' Routing by entry type and quantity sign, as in Add, with bin lines going to the bin
        ' lists.
        Select Case EntryType
            Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice

                ' For bin lines, a negative sales quantity is made positive and queued on the
                ' removing bin list, and a positive one on the adding bin list.
                If Quantity < 0 Then
                    'Sales Credit note
                    Entry.Qty *= -1

                    ' An auto-build package is split into component bin lines, all moved in the
                    ' same bin as the package.
                    If Entry.AutoBuild Then
                        Dim lstRemovingBOMEntries As New Collection

                        ' Numbers components from 1, so each gets its own LineNo in the bin
                        ' tracking rows.
                        Dim iCounter As Integer = 1
                        'IF ITS AN AUTO BUILD PACKAGE
                        Dim cmdBOM As New SqlClient.SqlCommand("SELECT strPartItemNumber, intQtyToUse, strLocName FROM tblInvBOM WHERE strPartNumber = @SQPart", cn, TRANS)
                        cmdBOM.Parameters.AddWithValue("@SQPart", Entry.PartNumber)
                        Using DR1 As SqlDataReader = cmdBOM.ExecuteReader

                            If DR1.HasRows = False Then
                                Throw New NoBillOfMaterialsException("Part: " & Entry.PartNumber)
                            End If
                            While DR1.Read()

                                Dim BOMEntry As New clInvBinLine

                                BOMEntry.PartNumber = CStr(DR1.Item(0))
                                BOMEntry.Location = Location '2009.1
                                ' Example: 3 per package for 2 packages gives 6.00 of the
                                ' component in this bin.
                                BOMEntry.Qty = Math.Round(CDec(DR1.Item(1)) * Entry.Qty, 2)
                                If BOMEntry.Qty < 0 Then
                                    BOMEntry.Qty *= -1
                                End If

                                ' Bin components keep the package line in MainLineNo and are
                                ' numbered 1, 2, 3 in LineNo in the order the bill of materials
                                ' returns them.
                                BOMEntry.MainLineNo = Entry.LineNo
                                BOMEntry.LineNo = iCounter
                                ' Only one bin id is passed in, so every component uses the
                                ' package's bin.
                                BOMEntry.BinId = lngBinId

                                lstRemovingBOMEntries.Add(BOMEntry)

                                iCounter += 1

                            End While

                            DR1.Close()
                        End Using

                        For iIndex1 As Integer = 1 To lstRemovingBOMEntries.Count

                            ' Collection.Item returns Object; CType converts it explicitly here.
                            Dim BOMEntry2 As clInvBinLine = CType(lstRemovingBOMEntries.Item(iIndex1), clInvBinLine)

                            Dim cmdType As New SqlClient.SqlCommand("SELECT intType" & _
                            " FROM tblInv" & _
                            " WHERE strPartNumber = @SQPartNumber", cn, TRANS)

                            cmdType.Parameters.AddWithValue("@SQPartNumber", BOMEntry2.PartNumber)

                            Using DR2 As SqlDataReader = cmdType.ExecuteReader

                                If DR2.HasRows = False Then
                                    ' The message names the package part number, not the missing
                                    ' component.
                                    Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
                                End If

                                DR2.Read()

                                BOMEntry2.Type = CType(DR2.Item(0), mEnums.PL_InvItemType)

                                DR2.Close()
                            End Using

                            Select Case BOMEntry2.Type
                                ' Stock components are accepted with no account lookup, because
                                ' bin lines carry no ledger amounts.
                                Case mEnums.PL_InvItemType.Item 'Physical Stock Item
                                Case mEnums.PL_InvItemType.Buyout 'Buyout Item
                                    Throw New ArgumentException("Buyout Items are not allowed in bill of materials lists.")
                                Case Else
                                    Throw New ArgumentException("Service Items are not allowed in bill of materials lists.")
                            End Select

                            ' On a sales credit note, the components join the removing bin list.
                            RemovingBinEntries.Add(BOMEntry2)

                        Next
                    Else
                        ' A plain sales credit note is queued on the removing bin list.
                        RemovingBinEntries.Add(Entry)
                    End If
                Else
                    ' Sales Invoice

                    If Entry.AutoBuild Then
                        Dim lstAddingBOMEntries As New Collection

                        ' Restarts at 1 for each package line.
                        Dim iCounter As Integer = 1
                        'IF ITS AN AUTO BUILD PACKAGE
                        Dim cmdBOM As New SqlClient.SqlCommand("SELECT strPartItemNumber, intQtyToUse, strLocName FROM tblInvBOM WHERE strPartNumber = @SQPart", cn, TRANS)
                        cmdBOM.Parameters.AddWithValue("@SQPart", Entry.PartNumber)
                        Using DR1 As SqlDataReader = cmdBOM.ExecuteReader

                            If DR1.HasRows = False Then
                                Throw New NoBillOfMaterialsException("Part: " & Entry.PartNumber)
                            End If
                            While DR1.Read()
                                Dim BOMEntry As New clInvBinLine

                                BOMEntry.PartNumber = CStr(DR1.Item(0))
                                BOMEntry.Location = Location '2009.1
                                BOMEntry.Qty = Math.Round(CDec(DR1.Item(1)) * Entry.Qty, 2)
                                If BOMEntry.Qty < 0 Then
                                    BOMEntry.Qty *= -1
                                End If

                                BOMEntry.MainLineNo = Entry.LineNo
                                BOMEntry.LineNo = iCounter
                                BOMEntry.BinId = lngBinId

                                lstAddingBOMEntries.Add(BOMEntry)

                                iCounter += 1

                            End While

                            DR1.Close()
                        End Using

                        For iIndex1 As Integer = 1 To lstAddingBOMEntries.Count

                            Dim BOMEntry2 As clInvBinLine
                            BOMEntry2 = CType(lstAddingBOMEntries.Item(iIndex1), clInvBinLine)

                            Dim cmdType As New SqlClient.SqlCommand("SELECT intType" & _
                            " FROM tblInv" & _
                            " WHERE strPartNumber = @SQPartNumber", cn, TRANS)

                            cmdType.Parameters.AddWithValue("@SQPartNumber", BOMEntry2.PartNumber)

                            Using DR2 As SqlDataReader = cmdType.ExecuteReader

                                If DR2.HasRows = False Then
                                    Throw New InventoryNotFoundException("Part: " & Entry.PartNumber)
                                End If

                                DR2.Read()

                                BOMEntry2.Type = CType(DR2.Item(0), mEnums.PL_InvItemType)

                                DR2.Close()
                            End Using

                            Select Case BOMEntry2.Type
                                Case mEnums.PL_InvItemType.Item 'Physical Stock Item
                                Case mEnums.PL_InvItemType.Buyout 'Buyout Item
                                    Throw New ArgumentException("Buyout Items are not allowed in bill of materials lists.")
                                Case Else
                                    Throw New ArgumentException("Service Items are not allowed in bill of materials lists.")
                            End Select

                            ' On a sales invoice, the components join the adding bin list.
                            AddingBinEntries.Add(BOMEntry2)
                        Next
                    Else
                        ' A plain sales invoice line is queued on the adding bin list.
                        AddingBinEntries.Add(Entry)
                    End If
                End If

            ' Purchase bin lines follow the stock-line rule: negative quantities become positive
            ' removals.
            Case InvEntryType.Purchases
                If Quantity < 0 Then
                    'Purchase Credit note
                    Entry.Qty *= -1
                    RemovingBinEntries.Add(Entry)
                Else
                    'Purchase Invoice
                    AddingBinEntries.Add(Entry)
                End If

            ' Adjustment bin lines split on sign alone, since zero was refused above.
            Case InvEntryType.Adjustments '2008.1.3

                If Quantity < 0 Then
                    'Stock adjust out
                    Entry.Qty *= -1
                    RemovingBinEntries.Add(Entry)
                Else
                    'Adjust in
                    AddingBinEntries.Add(Entry)
                End If

            Case Else
                Throw New ArgumentException("Inventory Controller was passed unknown entry type.")
        End Select

    End Sub

    ''' <summary>
    ''' Valuation and balance updates happen line by line inside the caller's transaction: adding
    ''' lines first, then removing lines. Each line reads the on-hand balance left by the lines
    ''' before it. If a later line throws, earlier updates stay in the transaction until the caller
    ''' rolls back. The flag is set only at the end, so a completed run cannot be repeated.
    ''' </summary>
    Public Sub uCommitJournal()
        'Committing the journal balances the transaction, and calculates what the post balance was for each line, this information
        'must be used for the subsequent Inventory Tracking.

        If m_JournalCommitted = True Then
            ' Thrown before any query runs, so a second call leaves every balance as it was.
            Throw New InvalidOperationException("Inventory Journal has already been committed.")
        Else

            'Retrieve the latest balance information.
            Dim cmdGetLatest As New SqlCommand
            ' Release and Version pick the query texts below; the object is created once for the
            ' whole run.
            Dim comGetLatest As New clCommon(TRANS, cn)

            If comGetLatest.Release = clCommon.ReleaseVersions.Main_Release Then
                ' Columns are read by position: 0 on-hand, 1 value, 2 asset account, 3 revenue
                ' account, 4 COGS account, 5 variance account, 6 decLastPPUnit and 7
                ' decBuyToStock. Reordering them breaks every read in the adding loop.
                cmdGetLatest = New SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                " FROM tblAccountSets" & _
                " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                " WHERE (tblInv.strPartNumber = @SQNumber)" & _
                " AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
            ElseIf comGetLatest.Release = clCommon.ReleaseVersions.Update_2 Then
                If comGetLatest.Version < 1205 Then
                    ' Below version 1205 the account set comes from tblInv, so all locations of an
                    ' item share one set.
                    cmdGetLatest = New SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                    " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                    " FROM tblAccountSets" & _
                    " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                    " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                    " WHERE (tblInv.strPartNumber = @SQNumber)" & _
                    " AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                ElseIf comGetLatest.Version >= 1205 Then
                    ' From version 1205 the account set is joined through tblInvExt, so each
                    ' location can carry its own accounts.
                    cmdGetLatest = New SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                    " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                    " FROM tblAccountSets" & _
                    " INNER JOIN tblInvExt ON tblAccountSets.strAcctSet = tblInvExt.strAcctSet" & _
                    " LEFT JOIN tblInv ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                    " WHERE (tblInv.strPartNumber = @SQNumber)" & _
                    " AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                End If
            End If
            ' Declared once and given a new Value for each line, so no value from an earlier line
            ' is carried over.
            cmdGetLatest.Parameters.Add("@SQNumber", SqlDbType.NVarChar)
            cmdGetLatest.Parameters.Add("@SQLocation", SqlDbType.NVarChar)

            Dim cmdGetRevenueAndCOGS As New SqlCommand
            If comGetLatest.Release = clCommon.ReleaseVersions.Update_2 Then
                If comGetLatest.Version < 1205 Then
                    ' Returns only revenue and COGS; reads of a third column below are guarded by
                    ' a version check for this reason.
                    cmdGetRevenueAndCOGS = New SqlCommand("SELECT intGLRevenue,intGLExpCOGS FROM tblAccountSets WHERE strAcctSet IN (SELECT strAcctSet FROM tblInv WHERE strPartNumber = @SQPart)", cn, TRANS)
                ElseIf comGetLatest.Version >= 1205 Then
                    ' fnAcctSetLocation chooses the account set for the part at the line's
                    ' location; the third column is the asset account.
                    cmdGetRevenueAndCOGS = New SqlCommand("SELECT intGLRevenue,intGLExpCOGS,intGLAsset FROM tblAccountSets WHERE strAcctSet = dbo.fnAcctSetLocation(@SQPart,@SQLocation)", cn, TRANS)
                End If
            End If
            ' Both parameters are declared for either text; the text below version 1205 does not
            ' reference @SQLocation.
            cmdGetRevenueAndCOGS.Parameters.Add("@SQLocation", SqlDbType.NVarChar)
            cmdGetRevenueAndCOGS.Parameters.Add("@SQPart", SqlDbType.NVarChar)

            ' Reused for every expense line on the adding side; the removing side builds its own
            ' command for each line.
            Dim cmdGetExpenseAcct As New SqlCommand("SELECT ISNULL(intExpAcct,0)" & _
            " FROM tblInv" & _
            " WHERE strPartNumber = @SQPartNumber", cn, TRANS)
            cmdGetExpenseAcct.Parameters.Add("@SQPartNumber", SqlDbType.NVarChar)

            'Update the item updating statement.
            Dim cmdUpdtExt As New SqlCommand("UPDATE tblInvExt SET decAvail = decAvail + @SQAvail, decOnHand = decOnHand + @SQOH," & _
            "decValue = decValue + @SQVal" & _
            " WHERE strPartNumber = @SQPart AND strLocName = @SQLoc", cn, TRANS)

            ' A zero buy unit cost leaves the stored last purchase price unchanged instead of
            ' clearing it.
            Dim cmdUpdtPurchase As New SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate, decLastPPUnit = CASE WHEN @SQLPP = 0 THEN decLastPPUnit ELSE @SQLPP END," & _
            " decSumAvail = decSumAvail + @SQAvail, decSumOnHand = decSumOnHand + @SQOH," & _
            " decSumValue = decSumValue + @SQVal, decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Used for sales returns, so the year-to-date sold amount, quantity and COGS go down.
            ' The removing side uses a matching statement that adds.
            Dim cmdUpdtSale As New SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
            " decSumAvail = decSumAvail + @SQAvail, decSumOnHand = decSumOnHand + @SQOH," & _
            " decSumValue = decSumValue + @SQVal, decSumAmtSoldYTD = decSumAmtSoldYTD - @SQSumAmtSold," & _
            " decSumQtySoldYTD = decSumQtySoldYTD - @SQSumQtySold," & _
            " decSumCOGSYTD = decSumCOGSYTD - @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Delivery advice changes stock and COGS but not the sold amount or quantity.
            Dim cmdUpdtSaleDA As New SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
            " decSumAvail = decSumAvail + @SQAvail, decSumOnHand = decSumOnHand + @SQOH," & _
            " decSumValue = decSumValue + @SQVal," & _
            " decSumCOGSYTD = decSumCOGSYTD - @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Adjustments do not count toward intSumNumTransYTD.
            Dim cmdUpdtAdj As New SqlCommand("UPDATE tblInv SET" & _
            " decSumAvail = decSumAvail + @SQAvail, decSumOnHand = decSumOnHand + @SQOH," & _
            " decSumValue = decSumValue + @SQVal," & _
            " decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Used for service sales returns: it lowers the sold amount and sold quantity and
            ' changes no stock or value totals.
            Dim cmdUpdtSaleBuyout As New SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
            " decSumAmtSoldYTD = decSumAmtSoldYTD - @SQSumAmtSold," & _
            " decSumQtySoldYTD = decSumQtySoldYTD - @SQSumQtySold," & _
            " intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Used for service purchases: it adds AmountExp to COGS year to date and keeps
            ' decLastPPUnit when the buy cost is 0.
            Dim cmdUpdtPurchaseBuyout As New SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate," & _
            " decLastPPUnit = CASE WHEN @SQLPP = 0 THEN decLastPPUnit ELSE @SQLPP END," & _
            " decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)

            ' Used for buyout sales returns: it lowers the sold amount, sold quantity and COGS
            ' year to date without touching stock totals.
            Dim cmdUpdtSaleBuyOutDA As New SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
            " decSumAmtSoldYTD = decSumAmtSoldYTD - @SQSumAmtSold," & _
            " decSumQtySoldYTD = decSumQtySoldYTD - @SQSumQtySold," & _
            " decSumCOGSYTD = decSumCOGSYTD - @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
            " WHERE strPartNumber = @SQPart", cn, TRANS)
            ' Used for buyout purchases: it adds the asset amount to COGS year to date and sets
            ' the purchase date, leaving decLastPPUnit as it is.
            Dim cmdUpdtPurchaseBuyoutDA As New SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate," & _
           " decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
           " WHERE strPartNumber = @SQPart", cn, TRANS)

            'Populate the account numbers and current on hand balances.

            'Adding Entries Retrieval.
            For iIndex1 As Integer = 0 To AddingEntries.Count - 1

                ' For each line the first Select fills balances and accounts and the second
                ' computes amounts and writes the updates, both before the next line starts.
                Select Case AddingEntries.Entry(iIndex1).Type
                    Case mEnums.PL_InvItemType.Item  'Physical Stock Item 

                        ' On-hand quantity and value are read per line, after the updates of
                        ' earlier lines in this run.
                        cmdGetLatest.Parameters("@SQNumber").Value = AddingEntries.Entry(iIndex1).PartNumber

                        ' Only Value is replaced for each line, so no parameter from the previous
                        ' line remains.
                        cmdGetLatest.Parameters("@SQLocation").Value = AddingEntries.Entry(iIndex1).Location

                        ' SingleRow declares that one row is expected; if several rows match, only
                        ' the first is read.
                        Using DR As SqlClient.SqlDataReader = cmdGetLatest.ExecuteReader(CommandBehavior.SingleRow)

                            If DR.HasRows = False Then
                                ' A stock line with no tblInvExt row at its location stops the
                                ' whole commit, while earlier lines' updates stay in the
                                ' transaction.
                                Throw New InventoryNotFoundException("Part: " & AddingEntries.Entry(iIndex1).PartNumber)
                            End If

                            DR.Read()

                            ' The balances before this line; uCommitInvTrans later works out the
                            ' new balance from them and the quantity.
                            AddingEntries.Entry(iIndex1).OnHandQty = CType(DR.Item(0), Decimal)
                            AddingEntries.Entry(iIndex1).OnHandValue = CType(DR.Item(1), Decimal)

                            'if financial entry is Integration there is no asset account for the SO - the asset account is an expense
                            If mSystemVariables.PL_NonIntegratedStock = True Then
                                ' In non-integrated mode, revenue and expense accounts always come
                                ' from the account set, replacing any account Add copied from a
                                ' package.
                                AddingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(3))
                                AddingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(4))
                            Else
                                ' The asset account is read only in integrated mode.
                                AddingEntries.Entry(iIndex1).AssetAccount = CStr(DR.Item(2))

                                If String.IsNullOrWhiteSpace(AddingEntries.Entry(iIndex1).RevenueAccount) Then
                                    AddingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(3))
                                End If
                                ' The expense account comes from the account set in both modes.
                                AddingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(4))
                            End If

                            AddingEntries.Entry(iIndex1).VarianceAccount = CStr(DR.Item(5))

                            'GL Cashdrawer specific - enter all items into the stock at their last purchase cost
                            If AddEntries(iIndex1).ZeroStockValue = True Then
                                ' Example: LastReceivedCost 24.00 with decBuyToStock 12 gives 2.00
                                ' per stock unit. A decBuyToStock of 0 makes the Decimal division
                                ' throw DivideByZeroException.
                                AddingEntries.Entry(iIndex1).LPPPerStockUnit = Math.Round(AddingEntries.Entry(iIndex1).LastReceivedCost / CType(DR.Item(7), Decimal), 2)
                            Else
                                ' Example: decLastPPUnit 10.00 with decBuyToStock 4 gives 2.50 per
                                ' stock unit; a decBuyToStock of 0 throws here as well.
                                AddingEntries.Entry(iIndex1).LPPPerStockUnit = Math.Round(CType(DR.Item(6), Decimal) / CType(DR.Item(7), Decimal), 2)
                            End If

                            DR.Close()
                        End Using

                        ' Each IsOperating call runs its own query on the connection; the reader
                        ' has already been closed, so these can run.
                        AddingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).RevenueAccount)
                        AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).ExpenseAccount)
                        AddingEntries.Entry(iIndex1).VarianceAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).VarianceAccount)

                    Case mEnums.PL_InvItemType.Service And EntryType <> InvEntryType.SalesDeliveryAdvice

                        ' Service accounts come from cmdGetRevenueAndCOGS, chosen by part and,
                        ' from version 1205, by location too.
                        cmdGetRevenueAndCOGS.Parameters("@SQPart").Value = AddingEntries.Entry(iIndex1).PartNumber
                        cmdGetRevenueAndCOGS.Parameters("@SQLocation").Value = AddingEntries.Entry(iIndex1).Location

                        Using DR As SqlClient.SqlDataReader = cmdGetRevenueAndCOGS.ExecuteReader(CommandBehavior.SingleRow)
                            If DR.HasRows = False Then
                                Throw New InventoryNotFoundException("Part: " & AddingEntries.Entry(iIndex1).PartNumber)
                            End If

                            DR.Read()
                            ' Revenue and expense are always assigned here, replacing any revenue
                            ' account set in Add.
                            AddingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(0))
                            AddingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(1))
                            ' Only the version 1205 text returns a third column, so the asset
                            ' account is read only there.
                            If comGetLatest.Version >= 1205 Then
                                AddingEntries.Entry(iIndex1).AssetAccount = CStr(DR.Item(2))
                            End If

                            DR.Close()
                        End Using
                        AddingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).RevenueAccount)
                        AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).ExpenseAccount)

                    ' Accounts for buyout lines are read only for purchases and sales. A delivery
                    ' advice buyout line posts nothing, and an adjustment throws further down.
                    Case mEnums.PL_InvItemType.Buyout

                        ' Only Purchases and Sales read accounts for buyouts; other entry types
                        ' leave the accounts as queued.
                        Select Case EntryType
                            Case InvEntryType.Purchases
                                cmdGetRevenueAndCOGS.Parameters("@SQPart").Value = AddingEntries.Entry(iIndex1).PartNumber
                                cmdGetRevenueAndCOGS.Parameters("@SQLocation").Value = AddingEntries.Entry(iIndex1).Location

                                Using DR As SqlClient.SqlDataReader = cmdGetRevenueAndCOGS.ExecuteReader(CommandBehavior.SingleRow)
                                    If DR.HasRows = False Then
                                        Throw New InventoryNotFoundException("Part: " & AddingEntries.Entry(iIndex1).PartNumber)
                                    End If

                                    DR.Read()
                                    AddingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(0))
                                    AddingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(1))
                                    If comGetLatest.Version >= 1205 Then
                                        AddingEntries.Entry(iIndex1).AssetAccount = CStr(DR.Item(2))
                                    End If

                                    DR.Close()
                                End Using
                                AddingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).RevenueAccount)
                                AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).ExpenseAccount)

                            Case InvEntryType.Sales
                                cmdGetRevenueAndCOGS.Parameters("@SQPart").Value = AddingEntries.Entry(iIndex1).PartNumber
                                cmdGetRevenueAndCOGS.Parameters("@SQLocation").Value = AddingEntries.Entry(iIndex1).Location

                                Using DR As SqlClient.SqlDataReader = cmdGetRevenueAndCOGS.ExecuteReader(CommandBehavior.SingleRow)
                                    If DR.HasRows = False Then
                                        Throw New InventoryNotFoundException("Part: " & AddingEntries.Entry(iIndex1).PartNumber)
                                    End If

                                    DR.Read()
                                    AddingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(0))
                                    AddingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(1))
                                    If comGetLatest.Version >= 1205 Then
                                        AddingEntries.Entry(iIndex1).AssetAccount = CStr(DR.Item(2))
                                    End If

                                    DR.Close()
                                End Using
                                AddingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).RevenueAccount)
                                AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).ExpenseAccount)
                        End Select

                    Case mEnums.PL_InvItemType.Expense And EntryType <> InvEntryType.SalesDeliveryAdvice

                        Dim invtypeExpenseAcct As String

                        ' The part number alone selects the expense account; location plays no
                        ' part for journal codes.
                        cmdGetExpenseAcct.Parameters("@SQPartNumber").Value = AddingEntries.Entry(iIndex1).PartNumber
                        ' ISNULL turns a missing account into "0", so this check throws only when
                        ' the part has no tblInv row.
                        invtypeExpenseAcct = CStr(cmdGetExpenseAcct.ExecuteScalar)

                        If String.IsNullOrWhiteSpace(invtypeExpenseAcct) Then
                            Throw New InventoryNotFoundException("Expense Account not found for item: " & AddingEntries.Entry(iIndex1).PartNumber)
                        End If

                        ' Both accounts are the same, so the two IsOperating results below are
                        ' equal.
                        AddingEntries.Entry(iIndex1).RevenueAccount = invtypeExpenseAcct
                        AddingEntries.Entry(iIndex1).ExpenseAccount = invtypeExpenseAcct

                        AddingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).RevenueAccount)
                        AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(AddingEntries.Entry(iIndex1).ExpenseAccount)

                End Select

                'Actual journal domain logic to generate lines.

                Select Case AddingEntries.Entry(iIndex1).Type
                    ' Physical stock lines run the full valuation; every other type has its own
                    ' case further down.
                    Case mEnums.PL_InvItemType.Item 'Physical Stock Item

                        'Logic to prevent nonsensical balances and disallow transaction.
                        If AddingEntries.Entry(iIndex1).OnHandQty < 0 And AddingEntries.Entry(iIndex1).OnHandValue < 0 And blnNegInvMovingAvg = False And blnAllowNegInv = False Then
                            ' Example: with both flags off, adding to stock at -2 valued -8.00
                            ' throws, while -2 valued 0 passes because the value is not negative.
                            Throw New InventoryUnbalancedException("Cannot adjust stock while stock VALUE is in the negatives. Item Number: " & AddingEntries.Entry(iIndex1).PartNumber)
                        End If

                        'GL output logic.  And Calculate Value.
                        Dim decSale As Decimal
                        If EntryType = InvEntryType.Sales Then
                            ' A sales return debits revenue with the positive returned price,
                            ' reversing the credit made at sale.
                            AddingEntries.Entry(iIndex1).AmountRevenue = AddingEntries.Entry(iIndex1).SellingPrice
                            AddingEntries.Entry(iIndex1).AmountRevenueIsCredit = False
                        End If


                        Dim decAvgPerUnit As Decimal
                        ' decAvgPerUnit stays 0 unless stock is already below zero and
                        ' blnNegInvMovingAvg is on. Only the moving-average branches read it.
                        If AddingEntries.Entry(iIndex1).OnHandQty < 0 And blnNegInvMovingAvg = True Then
                            'If adding entry before purchase, use the avgCostPrice
                            'this is used for a return after a full sale.
                            'Stock value is negative when item is returned after a sale.
                            'Revaluate with average before incrementing to determine value.
                            decAvgPerUnit = AddingEntries.Entry(iIndex1).OnHandValue / AddingEntries.Entry(iIndex1).OnHandQty
                        End If

                        ' Unit cost comes from one of three sources. A specified value is divided
                        ' by quantity. Without one, the current average cost is used when stock is
                        ' above zero, and otherwise the last purchase cost per stock unit.
                        Dim decPPPerUnit As Decimal
                        ' Example: a specified 30.00 for 4 units gives 7.50 per unit and a decSale
                        ' of 30.00.
                        If AddingEntries.Entry(iIndex1).SpecifyValue = True Then
                            ' The guard spares a zero-quantity revaluation from dividing by zero:
                            ' its unit cost is 0 while decSale keeps the whole specified value.
                            decPPPerUnit = If(AddingEntries.Entry(iIndex1).Qty <> 0, AddingEntries.Entry(iIndex1).SpecifiedValue / AddingEntries.Entry(iIndex1).Qty, 0D)
                            decSale = AddingEntries.Entry(iIndex1).SpecifiedValue
                        Else
                            If AddingEntries.Entry(iIndex1).OnHandQty > 0 Then
                                ' Example: 10 on hand valued 45.00 gives an average of 4.50, so
                                ' adding 2 gives decSale 9.00 after rounding.
                                decPPPerUnit = AddingEntries.Entry(iIndex1).OnHandValue / AddingEntries.Entry(iIndex1).OnHandQty
                            Else
                                ' Covers stock at zero or below; LPPPerStockUnit was set in the
                                ' first pass for this line.
                                decPPPerUnit = AddingEntries.Entry(iIndex1).LPPPerStockUnit
                            End If

                            ' Quantity is positive here, so decSale has the sign of the unit cost.
                            decSale = decPPPerUnit * AddingEntries.Entry(iIndex1).Qty
                        End If

                        ' Rounded once; every branch below posts this figure or parts of it.
                        decSale = Math.Round(decSale, 2)

                        ' Example: on hand -3 adding 10 gives 7; on hand -10 adding 4 gives -6.
                        Dim decNewOnHandQty As Decimal

                        ' On-hand quantity after this line.
                        decNewOnHandQty = AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty

                        ' Without moving average there are three cases: stock still at or below
                        ' zero after the line, stock starting at zero or above, and stock crossing
                        ' from below zero to above.
                        If blnNegInvMovingAvg = False Then
                            ' Without moving average, a line that still leaves stock at or below
                            ' zero posts no asset amount. Other entry types, and lines flagged as
                            ' reversing a delivery advice, post the whole value to expense and
                            ' COGS. Sales and delivery advice returns post nothing here.
                            If decNewOnHandQty <= 0 Then
                                'A Purchase always goes to expense if not auto-build.
                                If (EntryType <> InvEntryType.Sales And EntryType <> InvEntryType.SalesDeliveryAdvice) Or AddingEntries.Entry(iIndex1).ReversingDeliveryAdvice = True Then
                                    ' Example: on hand -5, purchase of 2 at 4.00: decSale 8.00
                                    ' goes to expense and COGS and no asset amount is assigned, so
                                    ' the location value is unchanged while quantity becomes -3.
                                    AddingEntries.Entry(iIndex1).AmountExp = decSale
                                    AddingEntries.Entry(iIndex1).AmountExpIsCredit = False

                                    'GL Cashdrawer specific - for returns add the COGS to reverse
                                    AddingEntries.Entry(iIndex1).AmountCOGS = decSale
                                End If
                            ElseIf AddingEntries.Entry(iIndex1).OnHandQty >= 0 Then
                                ' Stock starts at zero or above and ends above zero, so decSale is
                                ' an ordinary asset increase.
                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        ' Non-integrated mode also debits expense with the same
                                        ' amount.
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If
                                    ' Example: on hand 0 with a last cost per stock unit of 3.00;
                                    ' adding 5 gives a 15.00 asset debit.
                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False

                                Else

                                    ' On a sales return the asset is debited and, in integrated
                                    ' mode, expense is credited with the same amount, reversing
                                    ' the cost of the sale.
                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False

                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If

                                    ' AmountCOGS is stored positive; tracking and ReturnCOGS
                                    ' negate it for adding lines.
                                    AddingEntries.Entry(iIndex1).AmountCOGS = decSale
                                End If
                            Else 'On-Hand < 0,  'This transaction brings stock levels from negative to positive.  Need to count sale value and purch value.

                                ' Example: on hand -3, adding 10 at 4.00. decSale is 40.00,
                                ' decSaleOnNeg is 3 * 4.00 = 12.00 and decPurchOnPos is 28.00.
                                ' Integrated mode posts 12.00 to expense and 28.00 to asset;
                                ' non-integrated mode posts the full 40.00 to expense.
                                Dim decSaleOnNeg As Decimal = Math.Round(AddingEntries.Entry(iIndex1).OnHandQty * -1 * decPPPerUnit, 2)
                                Dim decPurchOnPos As Decimal = decSale - decSaleOnNeg

                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        ' decPurchOnPos plus decSaleOnNeg equals decSale, so
                                        ' non-integrated mode expenses the whole line.
                                        AddingEntries.Entry(iIndex1).AmountExp = decPurchOnPos + decSaleOnNeg
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    Else
                                        'Non integrated mode. We have the cogs for the neg value.
                                        AddingEntries.Entry(iIndex1).AmountExp = decSaleOnNeg
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If
                                    AddingEntries.Entry(iIndex1).AmountAsset = decPurchOnPos
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                Else
                                    ' On a sales return that crosses zero, only decPurchOnPos is
                                    ' posted, to asset, expense and COGS; the units that fill the
                                    ' negative carry no amount.
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decPurchOnPos
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If

                                    AddingEntries.Entry(iIndex1).AmountAsset = decPurchOnPos
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False

                                    AddingEntries.Entry(iIndex1).AmountCOGS = decPurchOnPos
                                End If
                            End If
                        Else 'blnNegInvMovingAvg = True

                            ' These branches mirror the three cases above, but negative stock is
                            ' valued at decAvgPerUnit.
                            If decNewOnHandQty <= 0 Then

                                ' If adding still leaves stock at or below zero, the line is
                                ' valued at the existing negative average so the average per unit
                                ' does not change. Delivery advice lines use unit cost instead and
                                ' carry no variance.
                                Dim AmountVariance As Decimal
                                AmountVariance = 0

                                If EntryType = InvEntryType.SalesDeliveryAdvice Then
                                    ' Delivery advice values the units at decPPPerUnit, so its
                                    ' variance stays 0.
                                    decSale = Math.Round(decPPPerUnit * AddingEntries.Entry(iIndex1).Qty, 2)
                                Else
                                    ' Example: on hand -10 valued -50.00 gives an average of 5.00.
                                    ' Adding 4 at a last cost of 6.00 gives decSale 20.00 and a
                                    ' variance of 24.00 - 20.00 = 4.00, posted as a debit. The
                                    ' value becomes -30.00 for -6 units, still 5.00 each.
                                    decSale = Math.Round(decAvgPerUnit * AddingEntries.Entry(iIndex1).Qty, 2)
                                    AmountVariance = Math.Round(decPPPerUnit * AddingEntries.Entry(iIndex1).Qty, 2) - decSale
                                End If

                                ' Non-sales lines post the average value with a variance; sales
                                ' returns post decSale to asset, expense and COGS with no
                                ' variance.
                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If

                                    ' Delivery advice lines skip this block, so AmountVariance
                                    ' keeps any amount set in Add.
                                    If EntryType <> InvEntryType.SalesDeliveryAdvice Then
                                        'A Purchase always goes to expense if not auto-build.
                                        If AmountVariance < 0 Then
                                            ' A negative result means the average valued the units
                                            ' above unit cost; it is kept positive with the credit
                                            ' flag.
                                            AddingEntries.Entry(iIndex1).AmountVariance = AmountVariance * -1
                                            AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = True
                                        Else
                                            AddingEntries.Entry(iIndex1).AmountVariance = AmountVariance
                                            AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = False
                                        End If

                                    End If

                                    ' AmountAsset is the average-based decSale, not unit cost
                                    ' times quantity.
                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                Else
                                    'GL Cashdrawer specific
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If

                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False

                                    AddingEntries.Entry(iIndex1).AmountCOGS = decSale
                                End If

                            ElseIf AddingEntries.Entry(iIndex1).OnHandQty >= 0 Then
                                ' Stock starts at zero or above, so these postings match the
                                ' branch without moving average.
                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If
                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                Else
                                    AddingEntries.Entry(iIndex1).AmountAsset = decSale
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decSale
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If
                                    AddingEntries.Entry(iIndex1).AmountCOGS = decSale
                                End If

                            Else 'On-Hand < 0,  'This transaction brings stock levels from negative to positive.  Need to count sale value and purch value.


                                ' Here stock goes from below zero to above it while
                                ' blnNegInvMovingAvg is on. The asset amount clears the whole
                                ' negative value and values the remaining units at unit cost. Any
                                ' gap from the line's own value goes to variance.
                                Dim decOnhand As Decimal = AddingEntries.Entry(iIndex1).OnHandQty
                                Dim decValue As Decimal = AddingEntries.Entry(iIndex1).OnHandValue
                                ' Units and value needed to bring stock back to zero, as positive
                                ' numbers.
                                Dim decSaleOnNeg As Decimal = decOnhand * -1
                                Dim decPurchOnNeg As Decimal = decValue * -1
                                Dim decPurchOnPos As Decimal = Math.Round(((AddingEntries.Entry(iIndex1).Qty - decSaleOnNeg) * decPPPerUnit), 2) + decPurchOnNeg
                                ' Example: on hand -3 valued -15.00; add 10 at 4.00, so decSale is
                                ' 40.00. The asset amount is 7 * 4.00 + 15.00 = 43.00, and the
                                ' value ends at 28.00, exactly 7 * 4.00. The difference of 40.00 -
                                ' 43.00 = -3.00 is posted as a 3.00 variance credit.
                                Dim decTotalDiff As Decimal = decSale - decPurchOnPos

                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        ' In non-integrated mode the expense debit equals the
                                        ' asset amount, not decSale.
                                        AddingEntries.Entry(iIndex1).AmountExp = decPurchOnPos
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If

                                    If decTotalDiff < 0 Then
                                        AddingEntries.Entry(iIndex1).AmountVariance = decTotalDiff * -1
                                        AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = True
                                    Else
                                        AddingEntries.Entry(iIndex1).AmountVariance = decTotalDiff
                                        AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = False
                                    End If
                                    AddingEntries.Entry(iIndex1).AmountAsset = decPurchOnPos
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                Else
                                    ' On a sales return that crosses zero, decPurchOnPos goes to
                                    ' asset, expense and COGS, and no variance is posted.
                                    AddingEntries.Entry(iIndex1).AmountAsset = decPurchOnPos
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        AddingEntries.Entry(iIndex1).AmountExp = decPurchOnPos
                                        AddingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If

                                    AddingEntries.Entry(iIndex1).AmountCOGS = decPurchOnPos
                                End If

                            End If
                        End If

                        ' The location row is updated before the next line is read, so a repeated
                        ' part sees this line's result.
                        cmdUpdtExt.Parameters.Clear()
                        ' Avail and on-hand both rise by the line quantity; value rises by
                        ' AmountAsset, which some branches leave unassigned.
                        cmdUpdtExt.Parameters.AddWithValue("@SQAvail", AddingEntries.Entry(iIndex1).Qty)
                        cmdUpdtExt.Parameters.AddWithValue("@SQOH", AddingEntries.Entry(iIndex1).Qty)
                        cmdUpdtExt.Parameters.AddWithValue("@SQVal", AddingEntries.Entry(iIndex1).AmountAsset)
                        cmdUpdtExt.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)
                        cmdUpdtExt.Parameters.AddWithValue("@SQLoc", AddingEntries.Entry(iIndex1).Location)

                        cmdUpdtExt.ExecuteNonQuery()

                        ' Item totals by entry type: purchases add expense to COGS year to date,
                        ' sales returns reduce sold totals, and adjustments update stock and value
                        ' only.
                        Select Case EntryType
                            ' Only purchases update the last purchase date and price; sales
                            ' returns and adjustments do not.
                            Case InvEntryType.Purchases
                                cmdUpdtPurchase.Parameters.Clear()
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)
                                ' BuyUnitCost is passed, not the per-stock-unit cost, and a value
                                ' of 0 keeps decLastPPUnit in the SQL.
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQLPP", AddingEntries.Entry(iIndex1).BuyUnitCost)
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQAvail", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQOH", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQVal", AddingEntries.Entry(iIndex1).AmountAsset)
                                ' In integrated mode AmountExp is assigned only by the branches
                                ' without moving average that end at or below zero or cross zero,
                                ' so most integrated purchases add nothing to COGS here.
                                cmdUpdtPurchase.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtPurchase.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchase.ExecuteNonQuery()
                            Case InvEntryType.Sales
                                cmdUpdtSale.Parameters.Clear()
                                cmdUpdtSale.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSale.Parameters.AddWithValue("@SQAvail", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSale.Parameters.AddWithValue("@SQOH", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSale.Parameters.AddWithValue("@SQVal", AddingEntries.Entry(iIndex1).AmountAsset)
                                ' AmountRevenue is positive and the SQL subtracts it, so the
                                ' return lowers the sold amount.
                                cmdUpdtSale.Parameters.AddWithValue("@SQSumAmtSold", AddingEntries.Entry(iIndex1).AmountRevenue)
                                ' The sold quantity drops by the returned quantity.
                                cmdUpdtSale.Parameters.AddWithValue("@SQSumQtySold", AddingEntries.Entry(iIndex1).Qty)
                                ' On a sales return AmountExp is the credited expense, and the SQL
                                ' subtracts it from COGS year to date.
                                cmdUpdtSale.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtSale.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSale.ExecuteNonQuery()
                            Case InvEntryType.SalesDeliveryAdvice
                                cmdUpdtSaleDA.Parameters.Clear()
                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQAvail", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQOH", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQVal", AddingEntries.Entry(iIndex1).AmountAsset)
                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtSaleDA.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleDA.ExecuteNonQuery()
                            Case InvEntryType.Adjustments '2008.1.3
                                cmdUpdtAdj.Parameters.Clear()
                                cmdUpdtAdj.Parameters.AddWithValue("@SQAvail", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtAdj.Parameters.AddWithValue("@SQOH", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtAdj.Parameters.AddWithValue("@SQVal", AddingEntries.Entry(iIndex1).AmountAsset)
                                ' In integrated mode with moving average, no branch assigns
                                ' AmountExp for adjustments.
                                cmdUpdtAdj.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtAdj.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtAdj.ExecuteNonQuery() '2008.1.3  end

                        End Select

                    Case mEnums.PL_InvItemType.Service And EntryType <> InvEntryType.SalesDeliveryAdvice

                        ' Service lines change no stock; only totals and amounts are set.
                        Select Case EntryType
                            Case InvEntryType.Sales
                                AddingEntries.Entry(iIndex1).AmountRevenue = AddingEntries.Entry(iIndex1).SellingPrice
                                AddingEntries.Entry(iIndex1).AmountRevenueIsCredit = False

                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                    ' Services and buyouts are valued at standard cost times
                                    ' quantity, and only in integrated mode.
                                    AddingEntries.Entry(iIndex1).AmountExp = AddingEntries.Entry(iIndex1).StandardCost * AddingEntries.Entry(iIndex1).Qty
                                    ' Expense is credited and asset debited with the same
                                    ' standard-cost amount, the reverse of the postings for a
                                    ' service sale on the removing side.
                                    AddingEntries.Entry(iIndex1).AmountExpIsCredit = True

                                    AddingEntries.Entry(iIndex1).AmountAsset = AddingEntries.Entry(iIndex1).StandardCost * AddingEntries.Entry(iIndex1).Qty
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                End If

                                ' Service sales returns use the statement that lowers only the
                                ' sold amount and sold quantity.
                                cmdUpdtSaleBuyout.Parameters.Clear()
                                cmdUpdtSaleBuyout.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleBuyout.Parameters.AddWithValue("@SQSumAmtSold", AddingEntries.Entry(iIndex1).AmountRevenue)
                                cmdUpdtSaleBuyout.Parameters.AddWithValue("@SQSumQtySold", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleBuyout.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleBuyout.ExecuteNonQuery()
                            Case InvEntryType.Purchases
                                ' A service purchase is expensed at its specified value; any
                                ' variance set in Add is kept.
                                AddingEntries.Entry(iIndex1).AmountExp = AddingEntries.Entry(iIndex1).SpecifiedValue
                                AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                cmdUpdtPurchaseBuyout.Parameters.Clear()
                                cmdUpdtPurchaseBuyout.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)
                                cmdUpdtPurchaseBuyout.Parameters.AddWithValue("@SQLPP", AddingEntries.Entry(iIndex1).BuyUnitCost)
                                cmdUpdtPurchaseBuyout.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)
                                cmdUpdtPurchaseBuyout.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchaseBuyout.ExecuteNonQuery()
                            Case InvEntryType.Adjustments '2008.1.3
                                ' Thrown at commit time, after earlier lines in this run have
                                ' already been written.
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Service Items.")
                        End Select

                    Case mEnums.PL_InvItemType.Buyout

                        Select Case EntryType
                            Case InvEntryType.Sales
                                AddingEntries.Entry(iIndex1).AmountRevenue = AddingEntries.Entry(iIndex1).SellingPrice
                                AddingEntries.Entry(iIndex1).AmountRevenueIsCredit = False

                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                    AddingEntries.Entry(iIndex1).AmountExp = AddingEntries.Entry(iIndex1).StandardCost * AddingEntries.Entry(iIndex1).Qty
                                    AddingEntries.Entry(iIndex1).AmountExpIsCredit = True

                                    AddingEntries.Entry(iIndex1).AmountAsset = AddingEntries.Entry(iIndex1).StandardCost * AddingEntries.Entry(iIndex1).Qty
                                    AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                End If

                                ' Buyout sales returns also reduce COGS year to date by AmountExp,
                                ' which is assigned only in integrated mode.
                                cmdUpdtSaleBuyOutDA.Parameters.Clear()
                                cmdUpdtSaleBuyOutDA.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleBuyOutDA.Parameters.AddWithValue("@SQSumAmtSold", AddingEntries.Entry(iIndex1).AmountRevenue)
                                cmdUpdtSaleBuyOutDA.Parameters.AddWithValue("@SQSumQtySold", AddingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleBuyOutDA.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountExp)
                                cmdUpdtSaleBuyOutDA.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleBuyOutDA.ExecuteNonQuery()
                            Case InvEntryType.Purchases
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    AddingEntries.Entry(iIndex1).AmountExp = AddingEntries.Entry(iIndex1).SpecifiedValue
                                    AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                End If
                                ' The buyout purchase amount goes to both asset and the item's
                                ' COGS total.
                                AddingEntries.Entry(iIndex1).AmountAsset = AddingEntries.Entry(iIndex1).SpecifiedValue
                                AddingEntries.Entry(iIndex1).AmountAssetIsCredit = False

                                cmdUpdtPurchaseBuyoutDA.Parameters.Clear()
                                cmdUpdtPurchaseBuyoutDA.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)
                                ' For buyout purchases the asset amount, not AmountExp, is added
                                ' to COGS year to date.
                                cmdUpdtPurchaseBuyoutDA.Parameters.AddWithValue("@SQSumCOGS", AddingEntries.Entry(iIndex1).AmountAsset)
                                cmdUpdtPurchaseBuyoutDA.Parameters.AddWithValue("@SQPart", AddingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchaseBuyoutDA.ExecuteNonQuery()
                            Case InvEntryType.Adjustments
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Buyout Items.")
                        End Select

                    Case mEnums.PL_InvItemType.Expense And EntryType <> InvEntryType.SalesDeliveryAdvice

                        Select Case EntryType
                            Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice
                                ' Journal-code sales returns debit revenue with the price; no
                                ' stock table is updated for them.
                                AddingEntries.Entry(iIndex1).AmountRevenue = AddingEntries.Entry(iIndex1).SellingPrice
                                AddingEntries.Entry(iIndex1).AmountRevenueIsCredit = False
                            Case InvEntryType.Purchases
                                ' Journal-code purchases are expensed at the specified value; no
                                ' tblInv totals change.
                                AddingEntries.Entry(iIndex1).AmountExp = AddingEntries.Entry(iIndex1).SpecifiedValue
                                AddingEntries.Entry(iIndex1).AmountExpIsCredit = False
                            Case InvEntryType.Adjustments
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Journal Codes.")
                        End Select

                End Select 'Select Item Type 
            Next


            'Removing Entries Retrieval.
            For iIndex1 As Integer = 0 To RemovingEntries.Count - 1

                ' Same two-pass pattern as the adding loop: balances and accounts first, then
                ' amounts and updates for the same line.
                Select Case RemovingEntries.Entry(iIndex1).Type
                    ' The removing side reads the same balances and accounts as the adding side.
                    ' The asset account is always taken here, whatever the mode.
                    Case mEnums.PL_InvItemType.Item
                        'Physical Stock Item
                        Dim cmdMainGet As New SqlClient.SqlCommand
                        ' Here the lookup command is built anew for each removing line instead of
                        ' being shared.
                        If comGetLatest.Release = clCommon.ReleaseVersions.Main_Release Then
                            cmdMainGet = New SqlClient.SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                            " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                            " FROM tblAccountSets" & _
                            " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                            " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                            " WHERE (tblInv.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                        ElseIf comGetLatest.Release = clCommon.ReleaseVersions.Update_2 Then
                            If comGetLatest.Version < 1205 Then
                                cmdMainGet = New SqlClient.SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                                " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                                " FROM tblAccountSets" & _
                                " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                                " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                                " WHERE (tblInv.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                            ElseIf comGetLatest.Version >= 1205 Then
                                ' Both the filter and the account set come from tblInvExt, for the
                                ' line's own location.
                                cmdMainGet = New SqlClient.SqlCommand("SELECT tblInvExt.decOnHand, tblInvExt.decValue, tblAccountSets.intGLAsset," & _
                                " tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblInv.decLastPPUnit, tblInv.decBuyToStock" & _
                                " FROM tblAccountSets" & _
                                " INNER JOIN tblInvExt ON tblAccountSets.strAcctSet = tblInvExt.strAcctSet" & _
                                " LEFT JOIN tblInv ON tblInv.strPartNumber = tblinvExt.strPartNumber" & _
                                " WHERE (tblInvExt.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                            End If
                        End If
                        ' AddWithValue supplies the value, then SqlDbType fixes the type as
                        ' NVarChar.
                        cmdMainGet.Parameters.AddWithValue("@SQNumber", RemovingEntries.Entry(iIndex1).PartNumber).SqlDbType = SqlDbType.NVarChar
                        cmdMainGet.Parameters.AddWithValue("@SQLocation", RemovingEntries.Entry(iIndex1).Location).SqlDbType = SqlDbType.NVarChar
                        Using DR As SqlDataReader = cmdMainGet.ExecuteReader(CommandBehavior.SingleRow)

                            If DR.HasRows = False Then
                                Throw New InventoryNotFoundException("Part: " & RemovingEntries.Entry(iIndex1).PartNumber)
                            End If

                            DR.Read()
                            ' The balance before this removal, after all adding lines and earlier
                            ' removing lines have been applied.
                            RemovingEntries.Entry(iIndex1).OnHandQty = CType(DR.Item(0), Decimal)
                            RemovingEntries.Entry(iIndex1).OnHandValue = CType(DR.Item(1), Decimal)
                            RemovingEntries.Entry(iIndex1).AssetAccount = CStr(DR.Item(2))
                            'if financial entry is Integration there is no asset account for the SO - the asset account is an expense
                            If mSystemVariables.PL_NonIntegratedStock = True Then
                                RemovingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(3))
                                RemovingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(4))
                            Else
                                ' In integrated mode a revenue account copied from a package in
                                ' Add is kept.
                                If String.IsNullOrWhiteSpace(RemovingEntries.Entry(iIndex1).RevenueAccount) Then
                                    RemovingEntries.Entry(iIndex1).RevenueAccount = CStr(DR.Item(3))
                                End If
                                RemovingEntries.Entry(iIndex1).ExpenseAccount = CStr(DR.Item(4))

                            End If
                            RemovingEntries.Entry(iIndex1).VarianceAccount = CStr(DR.Item(5))

                            'GL Cashdrawer specific - enter all items into the stock at their last purchase cost
                            If RemoveEntries(iIndex1).ZeroStockValue = True Then
                                ' RemoveEntries is the public indexer over the same list, so this
                                ' reads the line being processed.
                                RemovingEntries.Entry(iIndex1).LPPPerStockUnit = Math.Round(RemoveEntries(iIndex1).LastReceivedCost / CType(DR.Item(7), Decimal), 2)
                            Else
                                RemovingEntries.Entry(iIndex1).LPPPerStockUnit = Math.Round(CType(DR.Item(6), Decimal) / CType(DR.Item(7), Decimal), 2)
                            End If
                            DR.Close()
                        End Using

                        RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).RevenueAccount)
                        RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).ExpenseAccount)
                        RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).VarianceAccount)

                    Case mEnums.PL_InvItemType.Service And EntryType <> InvEntryType.SalesDeliveryAdvice
                        Dim cmdServiceGet As New SqlClient.SqlCommand
                        If comGetLatest.Release = clCommon.ReleaseVersions.Main_Release Then
                            cmdServiceGet = New SqlClient.SqlCommand("SELECT tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblAccountSets.intGLAsset" & _
                            " FROM tblAccountSets" & _
                            " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                            " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                            " WHERE (tblInv.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                        ElseIf comGetLatest.Release = clCommon.ReleaseVersions.Update_2 Then
                            If comGetLatest.Version < 1205 Then
                                cmdServiceGet = New SqlClient.SqlCommand("SELECT tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance, tblAccountSets.intGLAsset" & _
                                " FROM tblAccountSets" & _
                                " INNER JOIN tblInv ON tblAccountSets.strAcctSet = tblInv.strAcctSet" & _
                                " INNER JOIN tblInvExt ON tblInv.strPartNumber = tblInvExt.strPartNumber" & _
                                " WHERE (tblInv.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                            ElseIf comGetLatest.Version >= 1205 Then
                                cmdServiceGet = New SqlClient.SqlCommand("SELECT tblAccountSets.intGLRevenue, tblAccountSets.intGLExpCOGS, tblAccountSets.intGLVariance,tblAccountSets.intGLAsset" & _
                                " FROM tblAccountSets" & _
                                " INNER JOIN tblInvExt ON tblAccountSets.strAcctSet = tblInvExt.strAcctSet" & _
                                " LEFT JOIN tblInv ON tblInv.strPartNumber = tblinvExt.strPartNumber" & _
                                " WHERE (tblInvExt.strPartNumber = @SQNumber) AND (tblInvExt.strLocName = @SQLocation)", cn, TRANS)
                            End If
                        End If
                        cmdServiceGet.Parameters.AddWithValue("@SQNumber", RemovingEntries.Entry(iIndex1).PartNumber).SqlDbType = SqlDbType.NVarChar
                        cmdServiceGet.Parameters.AddWithValue("@SQLocation", RemovingEntries.Entry(iIndex1).Location).SqlDbType = SqlDbType.NVarChar
                        Using DRServiceGet As SqlDataReader = cmdServiceGet.ExecuteReader(CommandBehavior.SingleRow)
                            If DRServiceGet.HasRows = False Then
                                Throw New InventoryNotFoundException("Part: " & RemovingEntries.Entry(iIndex1).PartNumber)
                            End If

                            DRServiceGet.Read()
                            ' Services take revenue, expense and asset accounts from columns 0, 1
                            ' and 3.
                            RemovingEntries.Entry(iIndex1).RevenueAccount = CStr(DRServiceGet.Item(0))
                            RemovingEntries.Entry(iIndex1).ExpenseAccount = CStr(DRServiceGet.Item(1))
                            RemovingEntries.Entry(iIndex1).AssetAccount = CStr(DRServiceGet.Item(3))
                            DRServiceGet.Close()
                        End Using
                        RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).RevenueAccount)
                        RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).ExpenseAccount)

                    Case mEnums.PL_InvItemType.Buyout
                        Dim comMainGet As New SqlClient.SqlCommand

                        ' Buyout accounts depend on the version as on the adding side, but the
                        ' command is built for each line.
                        If comGetLatest.Release = clCommon.ReleaseVersions.Update_2 Then
                            If comGetLatest.Version < 1205 Then
                                comMainGet = New SqlClient.SqlCommand("SELECT intGLRevenue,intGLExpCOGS FROM tblAccountSets WHERE strAcctSet IN (SELECT strAcctSet FROM tblInv WHERE strPartNumber = @SQPart)", cn, TRANS)
                            ElseIf comGetLatest.Version >= 1205 Then
                                comMainGet = New SqlClient.SqlCommand("SELECT intGLRevenue,intGLExpCOGS,intGLAsset FROM tblAccountSets WHERE strAcctSet = dbo.fnAcctSetLocation(@SQPart,@SQLocation)", cn, TRANS)
                            End If
                        End If

                        comMainGet.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber).SqlDbType = SqlDbType.NVarChar
                        comMainGet.Parameters.AddWithValue("@SQLocation", RemovingEntries.Entry(iIndex1).Location).SqlDbType = SqlDbType.NVarChar
                        Using DRMainGet As SqlDataReader = comMainGet.ExecuteReader(CommandBehavior.SingleRow)
                            If DRMainGet.HasRows = False Then
                                Throw New InventoryNotFoundException("Part: " & RemovingEntries.Entry(iIndex1).PartNumber)
                            End If

                            DRMainGet.Read()
                            RemovingEntries.Entry(iIndex1).RevenueAccount = CStr(DRMainGet.Item(0))
                            RemovingEntries.Entry(iIndex1).ExpenseAccount = CStr(DRMainGet.Item(1))
                            If comGetLatest.Version >= 1205 Then
                                RemovingEntries.Entry(iIndex1).AssetAccount = CStr(DRMainGet.Item(2))
                            End If
                            DRMainGet.Close()
                        End Using
                        RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).RevenueAccount)
                        RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).ExpenseAccount)

                    Case mEnums.PL_InvItemType.Expense
                        ' Built for each line, with the same ISNULL rule as the adding side.
                        Dim cmdGetExpenseAcctRemove As New SqlClient.SqlCommand("SELECT ISNULL(intExpAcct,0)" & _
                        " FROM tblInv" & _
                        " WHERE strPartNumber = @SQPartNumber", cn, TRANS)
                        cmdGetExpenseAcctRemove.Parameters.AddWithValue("@SQPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                        Dim invtypeExpenseAcct As String = CStr(cmdGetExpenseAcctRemove.ExecuteScalar)
                        If String.IsNullOrWhiteSpace(invtypeExpenseAcct) Then
                            Throw New InventoryNotFoundException("Expense Account not found for item: " & RemovingEntries.Entry(iIndex1).PartNumber)
                        End If
                        RemovingEntries.Entry(iIndex1).RevenueAccount = invtypeExpenseAcct
                        RemovingEntries.Entry(iIndex1).ExpenseAccount = invtypeExpenseAcct

                        RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).RevenueAccount)
                        RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating = IsOperating(RemovingEntries.Entry(iIndex1).ExpenseAccount)

                End Select

                Select Case RemovingEntries.Entry(iIndex1).Type
                    Case mEnums.PL_InvItemType.Item 'Physical Stock Item
                        'Logic to prevent nonsensical balances and disallow transaction.
                        If RemovingEntries.Entry(iIndex1).OnHandQty < 0 And RemovingEntries.Entry(iIndex1).OnHandValue < 0 And blnNegInvMovingAvg = False Then
                            ' This check does not look at blnAllowNegInv: with moving average off,
                            ' removing from stock that is negative in both quantity and value
                            ' always fails.
                            Throw New InventoryUnbalancedException("Cannot adjust stock while stock VALUE is in the negatives. Item Number: " & RemovingEntries.Entry(iIndex1).PartNumber)
                        End If

                        'GL output logic.  And Calculate Value.
                        Dim decSale As Decimal
                        ' The sale price is credited to revenue as it stands.
                        If EntryType = InvEntryType.Sales Then
                            ' Sales credit revenue with the positive selling price, and the tblInv
                            ' update adds it to the sold totals.
                            RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).SellingPrice
                            RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                        End If

                        Dim decAvgPerUnit As Decimal
                        If RemovingEntries.Entry(iIndex1).OnHandQty < 0 And blnNegInvMovingAvg = True Then
                            'If adding entry before purchase, use the avgCostPrice
                            'this is used for a return after a full sale.
                            'Stock value is negative when item is returned after a sale.
                            'Revaluate with average before incrementing to determine value.
                            decAvgPerUnit = RemovingEntries.Entry(iIndex1).OnHandValue / RemovingEntries.Entry(iIndex1).OnHandQty
                        End If

                        Dim decPPPerUnit As Decimal
                        If RemovingEntries.Entry(iIndex1).SpecifyValue = True Then
                            ' The guard covers a zero-quantity revaluation that joined the
                            ' removing list.
                            decPPPerUnit = If(RemovingEntries.Entry(iIndex1).Qty <> 0, RemovingEntries.Entry(iIndex1).SpecifiedValue / RemovingEntries.Entry(iIndex1).Qty, 0D)
                            decSale = RemovingEntries.Entry(iIndex1).SpecifiedValue
                        Else
                            If RemovingEntries.Entry(iIndex1).OnHandQty > 0 Then
                                ' Example: on hand 20 valued 90.00 gives 4.50 per unit, so
                                ' removing 6 gives a decSale of 27.00.
                                decPPPerUnit = RemovingEntries.Entry(iIndex1).OnHandValue / RemovingEntries.Entry(iIndex1).OnHandQty
                            Else
                                decPPPerUnit = RemovingEntries.Entry(iIndex1).LPPPerStockUnit
                            End If

                            decSale = decPPPerUnit * RemovingEntries.Entry(iIndex1).Qty
                        End If

                        decSale = Math.Round(decSale, 2)
                        ' Example: on hand 5 removing 5 leaves 0; removing 7 leaves -2.
                        Dim decRemainingOnHandQty As Decimal

                        ' On-hand quantity after this removal.
                        decRemainingOnHandQty = RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty

                        ' Stock stays above zero. Without a specified value, the asset is credited
                        ' at average cost times quantity. With one, the credit is capped at the
                        ' current on-hand value and any excess goes to a variance credit.
                        If decRemainingOnHandQty > 0 Then
                            ' Sales lines never reach the specified-value branches below, because
                            ' Add rejects SpecifyValue for Sales. Delivery advice lines can reach
                            ' them.
                            If RemovingEntries.Entry(iIndex1).SpecifyValue = False Then
                                ' Without a specified value, non-sales removals credit the asset
                                ' with decSale, and non-integrated mode also credits expense.
                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If

                                    RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                Else
                                    ' Sales debit expense in integrated mode and credit the asset
                                    ' and record COGS, all at decSale.
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If
                                    RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    RemovingEntries.Entry(iIndex1).AmountCOGS = decSale
                                End If
                            ElseIf RemovingEntries.Entry(iIndex1).OnHandValue >= RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                ' A specified value no greater than the on-hand value is credited
                                ' in full to the asset.
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = decSale
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If

                                End If
                                RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            Else

                                ' The specified value exceeds the on-hand value here; in
                                ' non-integrated mode expense or revenue takes the on-hand value.
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If

                                End If

                                ' Example: on-hand value 80.00 and specified value 100.00 credit
                                ' 80.00 to asset and 20.00 to variance, so the location value
                                ' cannot drop below zero while units remain.
                                RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).SpecifiedValue - RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True

                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            End If
                        ElseIf decRemainingOnHandQty = 0 Then
                            ' Stock ends at exactly zero, so the whole on-hand value leaves
                            ' whatever decSale was, and the value ends at 0 too.
                            If RemovingEntries.Entry(iIndex1).SpecifyValue = False Then
                                If EntryType <> InvEntryType.Sales Then
                                    If mSystemVariables.PL_NonIntegratedStock = True Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    End If
                                    ' Example: removing all 5 units valued 22.37 credits 22.37 to
                                    ' the asset, so both quantity and value end at 0.
                                    RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                Else
                                    ' Sales use the on-hand value for expense, asset and COGS
                                    ' alike.
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If
                                    RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    RemovingEntries.Entry(iIndex1).AmountCOGS = RemovingEntries.Entry(iIndex1).OnHandValue


                                End If
                            ElseIf RemovingEntries.Entry(iIndex1).OnHandValue = RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                ' A specified value equal to the on-hand value gives the same
                                ' amount on both sides and no variance.
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then

                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If
                                End If
                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            ElseIf RemovingEntries.Entry(iIndex1).OnHandValue < RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then

                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If
                                End If
                                ' Example: on-hand value 40.00 with a specified 46.00 gives a 6.00
                                ' variance credit, and the asset credit stays at 40.00.
                                RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).SpecifiedValue - RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True

                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            Else
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue

                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If
                                End If
                                ' Here the specified value is below the on-hand value. The full
                                ' on-hand value still leaves the asset and the shortfall is a
                                ' variance debit. Example: value 50.00 and specified 45.00 credit
                                ' 50.00 to asset and debit 5.00 to variance.
                                RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).OnHandValue - RemovingEntries.Entry(iIndex1).SpecifiedValue
                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False

                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            End If
                        Else 'decRemainingOnHandQty < 0

                            'Warn if negative inventory is not allowed.
                            If blnAllowNegInv = False Then
                                ' Raised before any amount is set for this line; earlier lines'
                                ' updates stay in the transaction. Example: on hand 2, removing 5
                                ' with negative stock disallowed throws.
                                Throw New NoNegativeInventoryException("Item Number: " & RemovingEntries.Entry(iIndex1).PartNumber & " On Hand: " & RemovingEntries.Entry(iIndex1).OnHandQty)
                            End If

                            If blnNegInvMovingAvg = False Then
                                'This handles old school Pos neg inv.
                                'Hases on hand increments row by row.
                                'Hashes on hand sets same entry as on hand before and after entry, taking the value as the result.
                                'This is the old algorithm, preserved for cases where people prefer the old algorithm.

                                If RemovingEntries.Entry(iIndex1).SpecifyValue = False Then
                                    If EntryType <> InvEntryType.Sales Then
                                        'If last was positive and now we are negative, the sale value is on hand value, and asset is increased.
                                        If RemovingEntries.Entry(iIndex1).OnHandQty > 0 Then

                                            If mSystemVariables.PL_NonIntegratedStock = True Then
                                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                            End If

                                            ' Example: on hand 2 valued 9.00, removing 5: the
                                            ' asset is credited 9.00 and the location ends at -3
                                            ' units valued 0. Stock already at or below zero gets
                                            ' no amounts in this non-sales branch.
                                            RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                            RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                        End If
                                    ElseIf RemovingEntries.Entry(iIndex1).OnHandQty > 0 Then
                                        ' A sale that takes positive stock below zero posts the
                                        ' on-hand value to expense, asset and COGS; a sale from
                                        ' stock already at or below zero posts nothing here.
                                        If mSystemVariables.PL_NonIntegratedStock = False Then
                                            RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                            RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                        End If

                                        RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True

                                        'GL Cashdrawer specific - for sales add the COGS to reverse
                                        RemovingEntries.Entry(iIndex1).AmountCOGS = RemovingEntries.Entry(iIndex1).OnHandValue

                                    End If
                                ElseIf RemovingEntries.Entry(iIndex1).OnHandQty <= 0 Then
                                    ' With a specified value and stock already at or below zero,
                                    ' the whole specified value goes to a variance credit and no
                                    ' asset amount is set.
                                    RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).SpecifiedValue
                                    RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True
                                Else
                                    'If last was posotove and now we are negative, the 
                                    'sale value is on hand value, and asset is increased.

                                    If RemovingEntries.Entry(iIndex1).OnHandValue = RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                        ' Stock goes from positive to negative with a specified
                                        ' value: the on-hand value leaves the asset, and any gap
                                        ' to the specified value goes to variance.
                                        If mSystemVariables.PL_NonIntegratedStock = True Then
                                            If EntryType <> InvEntryType.Sales Then
                                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue

                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                            End If

                                        End If
                                        RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    ElseIf RemovingEntries.Entry(iIndex1).OnHandValue < RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                        If mSystemVariables.PL_NonIntegratedStock = True Then
                                            If EntryType <> InvEntryType.Sales Then

                                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                            End If

                                        End If
                                        RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).SpecifiedValue - RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True

                                        RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True

                                    Else
                                        If mSystemVariables.PL_NonIntegratedStock = True Then
                                            If EntryType <> InvEntryType.Sales Then

                                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                            End If
                                        End If
                                        ' Example: on-hand value 30.00 and specified 25.00 give a
                                        ' 5.00 variance debit with 30.00 credited to the asset.
                                        RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).OnHandValue - RemovingEntries.Entry(iIndex1).SpecifiedValue
                                        RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False

                                        RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    End If
                                End If
                            ElseIf RemovingEntries.Entry(iIndex1).SpecifyValue = False Or blnNegInvMovingAvg = True Then
                                'If the user specified the value, we can't hash and go into variances, to customers own adjustment (issue it?)
                                'If blnNegInvMovingAvg = True we will need a normal adjustment to reset the value to pre-negative value.
                                If EntryType <> InvEntryType.Sales Then

                                    ' Stock already at or below zero: the removal is valued at the
                                    ' negative average, or at unit cost for delivery advice or for
                                    ' stock at exactly zero.
                                    If RemovingEntries.Entry(iIndex1).OnHandQty <= 0 Then

                                        Dim decVariance1 As Decimal = 0
                                        ' At exactly zero decAvgPerUnit is still 0, so unit cost
                                        ' is used to avoid a zero valuation.
                                        If EntryType = InvEntryType.SalesDeliveryAdvice Or RemovingEntries.Entry(iIndex1).OnHandQty = 0 Then
                                            decSale = Math.Round(decPPPerUnit * RemovingEntries.Entry(iIndex1).Qty, 2)
                                        Else
                                            ' Example: on hand -2 valued -9.00 gives an average of
                                            ' 4.50. Removing 3 at a last cost of 5.00 gives
                                            ' decSale 13.50 and a variance of 15.00 - 13.50 =
                                            ' 1.50, posted as a credit. The value becomes -22.50
                                            ' for -5 units, still 4.50 each.
                                            decSale = Math.Round(decAvgPerUnit * RemovingEntries.Entry(iIndex1).Qty, 2)
                                            decVariance1 = Math.Round(decPPPerUnit * RemovingEntries.Entry(iIndex1).Qty, 2) - decSale
                                        End If

                                        If mSystemVariables.PL_NonIntegratedStock = True Then
                                            ' decSale can be negative when negative stock carries
                                            ' a positive value. Example: on hand -2 valued 4.00
                                            ' gives an average of -2.00, and removing 3 gives
                                            ' -6.00, posted as a 6.00 debit.
                                            If decSale < 0 Then
                                                RemovingEntries.Entry(iIndex1).AmountExp = decSale * -1
                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                            End If
                                        End If

                                        ' A positive variance is a credit here, the reverse of the
                                        ' adding side.
                                        If decVariance1 < 0 Then
                                            RemovingEntries.Entry(iIndex1).AmountVariance = decVariance1 * -1
                                            RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False
                                        Else
                                            RemovingEntries.Entry(iIndex1).AmountVariance = decVariance1
                                            RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True
                                        End If

                                        ' The asset follows decSale's sign: a negative decSale
                                        ' becomes a debit that raises the location value.
                                        If decSale < 0 Then
                                            RemovingEntries.Entry(iIndex1).AmountAsset = decSale * -1
                                            RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                        Else
                                            RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                            RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                        End If
                                    Else
                                        ' Stock starts above zero and ends below it under moving
                                        ' average.
                                        Dim decOnhand As Decimal = RemovingEntries.Entry(iIndex1).OnHandQty
                                        Dim decValue As Decimal = RemovingEntries.Entry(iIndex1).OnHandValue
                                        ' This is the asset movement that leaves the location
                                        ' valued at the units below zero times last purchase cost.
                                        ' Example: on hand 2 valued 9.00, remove 5, last cost
                                        ' 5.00. The result is (2 - 5) * 5.00 - 9.00 = -24.00, so
                                        ' 24.00 is credited and the value ends at -15.00, which is
                                        ' -3 * 5.00.
                                        Dim decSaleOnNeg As Decimal = Math.Round(((decOnhand - RemovingEntries.Entry(iIndex1).Qty) * RemovingEntries.Entry(iIndex1).LPPPerStockUnit), 2) - decValue
                                        ' The gap between the line's own value and the asset
                                        ' movement goes to variance. With an average of 4.50,
                                        ' decSale is 22.50, and 22.50 + (-24.00) = -1.50 becomes a
                                        ' 1.50 debit.
                                        Dim decTotalDiff As Decimal = decSale + decSaleOnNeg

                                        If EntryType <> InvEntryType.Sales Then


                                            If mSystemVariables.PL_NonIntegratedStock = True Then
                                                ' The expense side follows decSaleOnNeg's sign; in
                                                ' the example above, -24.00 becomes a 24.00 credit.
                                                If decSaleOnNeg < 0 Then
                                                    RemovingEntries.Entry(iIndex1).AmountExp = (decSaleOnNeg * -1)
                                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                                Else
                                                    RemovingEntries.Entry(iIndex1).AmountExp = (decSaleOnNeg)
                                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                                End If
                                            End If

                                            If decTotalDiff < 0 Then
                                                RemovingEntries.Entry(iIndex1).AmountVariance = decTotalDiff * -1
                                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountVariance = decTotalDiff
                                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True
                                            End If

                                            If decSaleOnNeg < 0 Then
                                                RemovingEntries.Entry(iIndex1).AmountAsset = decSaleOnNeg * -1
                                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountAsset = decSaleOnNeg
                                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                            End If
                                        Else
                                            If decSaleOnNeg < 0 Then
                                                RemovingEntries.Entry(iIndex1).AmountAsset = decSaleOnNeg * -1
                                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                                    RemovingEntries.Entry(iIndex1).AmountExp = decSaleOnNeg * -1
                                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                                End If
                                                RemovingEntries.Entry(iIndex1).AmountCOGS = decSaleOnNeg * -1
                                            Else
                                                RemovingEntries.Entry(iIndex1).AmountAsset = decSaleOnNeg
                                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = False
                                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                                    RemovingEntries.Entry(iIndex1).AmountExp = decSaleOnNeg
                                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                                End If
                                                RemovingEntries.Entry(iIndex1).AmountCOGS = decSaleOnNeg
                                            End If
                                        End If

                                    End If
                                Else
                                    ' Sales removal under moving average. decSale is quantity
                                    ' times average cost when stock starts above zero, and times
                                    ' last purchase cost per stock unit otherwise. In integrated
                                    ' mode the same amount is debited to expense and recorded as
                                    ' COGS.
                                    If mSystemVariables.PL_NonIntegratedStock = False Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                    End If

                                    RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True

                                    RemovingEntries.Entry(iIndex1).AmountCOGS = decSale

                                End If
                            ElseIf RemovingEntries.Entry(iIndex1).OnHandValue >= RemovingEntries.Entry(iIndex1).SpecifiedValue Then
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = decSale
                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = decSale
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If

                                End If
                                RemovingEntries.Entry(iIndex1).AmountAsset = decSale
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            Else

                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    If EntryType <> InvEntryType.Sales Then
                                        RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).OnHandValue

                                        RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                    Else
                                        RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).OnHandValue
                                        RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                                    End If

                                End If

                                RemovingEntries.Entry(iIndex1).AmountVariance = RemovingEntries.Entry(iIndex1).SpecifiedValue - RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = True

                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).OnHandValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                            End If
                        End If

                        ' Removal amounts are kept positive and subtracted here. The UPDATE runs
                        ' before the next line is read, so a later line for the same part and
                        ' location starts from this result.
                        Dim cmdUpdtExtRemove As New SqlClient.SqlCommand("UPDATE tblInvExt SET decAvail = decAvail - @SQAvail," & _
                        " decOnHand = decOnHand - @SQOH,decValue = decValue - @SQVal" & _
                        " WHERE strPartNumber = @SQPart AND strLocName = @SQLoc", cn, TRANS)
                        cmdUpdtExtRemove.Parameters.Clear()
                        ' Avail and on-hand both drop by the removed quantity.
                        cmdUpdtExtRemove.Parameters.AddWithValue("@SQAvail", RemovingEntries.Entry(iIndex1).Qty)
                        cmdUpdtExtRemove.Parameters.AddWithValue("@SQOH", RemovingEntries.Entry(iIndex1).Qty)
                        cmdUpdtExtRemove.Parameters.AddWithValue("@SQVal", RemovingEntries.Entry(iIndex1).AmountAsset)
                        cmdUpdtExtRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)
                        cmdUpdtExtRemove.Parameters.AddWithValue("@SQLoc", RemovingEntries.Entry(iIndex1).Location)

                        cmdUpdtExtRemove.ExecuteNonQuery()

                        ' Item totals by entry type: sales add to sold totals and COGS, delivery
                        ' advice adds COGS only, and purchase returns and adjustments change stock
                        ' and value only.
                        Select Case EntryType
                            ' Purchase returns lower stock totals and set the purchase date;
                            ' decLastPPUnit and COGS year to date stay as they are.
                            Case InvEntryType.Purchases
                                Dim cmdUpdtPurchaseRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate," & _
                                " decSumAvail = decSumAvail - @SQAvail, decSumOnHand = decSumOnHand - @SQOH," & _
                                " decSumValue = decSumValue - @SQVal, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)
                                cmdUpdtPurchaseRemove.Parameters.Clear()
                                cmdUpdtPurchaseRemove.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)
                                cmdUpdtPurchaseRemove.Parameters.AddWithValue("@SQAvail", RemovingEntries.Entry(iIndex1).Qty)
                                cmdUpdtPurchaseRemove.Parameters.AddWithValue("@SQOH", RemovingEntries.Entry(iIndex1).Qty)
                                cmdUpdtPurchaseRemove.Parameters.AddWithValue("@SQVal", RemovingEntries.Entry(iIndex1).AmountAsset)

                                cmdUpdtPurchaseRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchaseRemove.ExecuteNonQuery()
                            Case InvEntryType.Sales
                                ' Built for each line; sales add revenue, quantity and COGS to the
                                ' year-to-date totals.
                                Dim cmdUpdtSaleRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
                                " decSumAvail = decSumAvail - @SQAvail, decSumOnHand = decSumOnHand - @SQOH," & _
                                " decSumValue = decSumValue - @SQVal, decSumAmtSoldYTD = decSumAmtSoldYTD + @SQSumAmtSold," & _
                                " decSumQtySoldYTD = decSumQtySoldYTD + @SQSumQtySold," & _
                                " decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)

                                cmdUpdtSaleRemove.Parameters.Clear()
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQAvail", RemovingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQOH", RemovingEntries.Entry(iIndex1).Qty)
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQVal", RemovingEntries.Entry(iIndex1).AmountAsset)
                                ' AmountRevenue is the positive selling price credited above.
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQSumAmtSold", RemovingEntries.Entry(iIndex1).AmountRevenue)
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQSumQtySold", RemovingEntries.Entry(iIndex1).Qty)
                                ' In non-integrated mode no sales branch assigns AmountExp.
                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQSumCOGS", RemovingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtSaleRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleRemove.ExecuteNonQuery()
                            Case InvEntryType.SalesDeliveryAdvice
                                Dim comUpdSalesDeliveryAdviceRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
                                " decSumAvail = decSumAvail - @SQAvail, decSumOnHand = decSumOnHand - @SQOH," & _
                                " decSumValue = decSumValue - @SQVal, decSumCOGSYTD = decSumCOGSYTD + @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)

                                comUpdSalesDeliveryAdviceRemove.Parameters.Clear()
                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQAvail", RemovingEntries.Entry(iIndex1).Qty)
                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQOH", RemovingEntries.Entry(iIndex1).Qty)
                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQVal", RemovingEntries.Entry(iIndex1).AmountAsset)
                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQSumCOGS", RemovingEntries.Entry(iIndex1).AmountExp)

                                comUpdSalesDeliveryAdviceRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                comUpdSalesDeliveryAdviceRemove.ExecuteNonQuery()

                            Case InvEntryType.Adjustments '2008.1.3
                                ' Built new for each line, so no Parameters.Clear is needed.
                                Dim comUpdItmBalRem As New SqlClient.SqlCommand("UPDATE tblInv SET" & _
                                 " decSumAvail = decSumAvail - @SQAvail, decSumOnHand = decSumOnHand - @SQOH," & _
                                 " decSumValue = decSumValue - @SQVal, dteLastUpdated = GetDate()" & _
                                 " WHERE strPartNumber = @SQPart", cn, TRANS)

                                comUpdItmBalRem.Parameters.AddWithValue("@SQAvail", RemovingEntries.Entry(iIndex1).Qty)
                                comUpdItmBalRem.Parameters.AddWithValue("@SQOH", RemovingEntries.Entry(iIndex1).Qty)
                                ' Adjustments change only stock and value totals, with no dates or
                                ' transaction count.
                                comUpdItmBalRem.Parameters.AddWithValue("@SQVal", RemovingEntries.Entry(iIndex1).AmountAsset)

                                comUpdItmBalRem.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                comUpdItmBalRem.ExecuteNonQuery() '2008.1.3    end

                        End Select

                    Case mEnums.PL_InvItemType.Service And EntryType <> InvEntryType.SalesDeliveryAdvice
                        Select Case EntryType
                            Case InvEntryType.Sales
                                ' A service sale credits revenue with the selling price; no stock
                                ' table changes.
                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).SellingPrice
                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True

                                Dim cmdUpdtSaleBuyoutRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
                                " decSumAmtSoldYTD = decSumAmtSoldYTD + @SQSumAmtSold," & _
                                " decSumQtySoldYTD = decSumQtySoldYTD + @SQSumQtySold," & _
                                " intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)

                                ' Integrated mode moves standard cost times quantity from asset to
                                ' expense.
                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                    ' In integrated mode the service cost is standard cost times
                                    ' quantity, moved from asset to expense.
                                    RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).StandardCost * RemovingEntries.Entry(iIndex1).Qty
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).StandardCost * RemovingEntries.Entry(iIndex1).Qty
                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                End If
                                cmdUpdtSaleBuyoutRemove.Parameters.Clear()
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSumAmtSold", RemovingEntries.Entry(iIndex1).AmountRevenue)
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSumQtySold", RemovingEntries.Entry(iIndex1).Qty)

                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleBuyoutRemove.ExecuteNonQuery()
                            Case InvEntryType.Purchases
                                ' A service purchase return credits expense with the specified
                                ' value and lowers COGS year to date by the same amount.
                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).SpecifiedValue
                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True

                                Dim cmdUpdtPurchaseServiceRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate," & _
                                " decSumCOGSYTD = decSumCOGSYTD - @SQSumCOGS, intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)
                                cmdUpdtPurchaseServiceRemove.Parameters.Clear()
                                cmdUpdtPurchaseServiceRemove.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)
                                cmdUpdtPurchaseServiceRemove.Parameters.AddWithValue("@SQSumCOGS", RemovingEntries.Entry(iIndex1).AmountExp)

                                cmdUpdtPurchaseServiceRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchaseServiceRemove.ExecuteNonQuery()
                            Case InvEntryType.Adjustments '2008.1.3
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Service Items.")
                        End Select

                    Case mEnums.PL_InvItemType.Buyout
                        Select Case EntryType
                            Case InvEntryType.Sales
                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).SellingPrice
                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True

                                If mSystemVariables.PL_NonIntegratedStock = False Then
                                    ' Buyout sales move standard cost times quantity from asset to
                                    ' expense in integrated mode.
                                    RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).StandardCost * RemovingEntries.Entry(iIndex1).Qty
                                    RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True
                                    RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).StandardCost * RemovingEntries.Entry(iIndex1).Qty
                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = False
                                End If

                                Dim cmdUpdtSaleBuyoutRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteDateLastSale = @SQSaleDate," & _
                                " decSumAmtSoldYTD = decSumAmtSoldYTD + @SQSumAmtSold," & _
                                " decSumQtySoldYTD = decSumQtySoldYTD + @SQSumQtySold," & _
                                " intSumNumTransYTD = intSumNumTransYTD + 1, dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)
                                cmdUpdtSaleBuyoutRemove.Parameters.Clear()
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSaleDate", dteJournalDate)
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSumAmtSold", RemovingEntries.Entry(iIndex1).AmountRevenue)
                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQSumQtySold", RemovingEntries.Entry(iIndex1).Qty)

                                cmdUpdtSaleBuyoutRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtSaleBuyoutRemove.ExecuteNonQuery()
                            Case InvEntryType.Purchases
                                If mSystemVariables.PL_NonIntegratedStock = True Then
                                    RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).SpecifiedValue
                                    RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                                End If
                                ' A buyout purchase return credits the asset with the specified
                                ' value; only the purchase date changes in tblInv.
                                RemovingEntries.Entry(iIndex1).AmountAsset = RemovingEntries.Entry(iIndex1).SpecifiedValue
                                RemovingEntries.Entry(iIndex1).AmountAssetIsCredit = True

                                Dim cmdUpdtPurchaseBuyoutRemove As New SqlClient.SqlCommand("UPDATE tblInv SET dteLastPurchase = @SQPurchDate," & _
                                " dteLastUpdated = GetDate()" & _
                                " WHERE strPartNumber = @SQPart", cn, TRANS)
                                cmdUpdtPurchaseBuyoutRemove.Parameters.Clear()
                                cmdUpdtPurchaseBuyoutRemove.Parameters.AddWithValue("@SQPurchDate", dteJournalDate)

                                cmdUpdtPurchaseBuyoutRemove.Parameters.AddWithValue("@SQPart", RemovingEntries.Entry(iIndex1).PartNumber)

                                cmdUpdtPurchaseBuyoutRemove.ExecuteNonQuery()
                            Case InvEntryType.Adjustments '2008.1.3
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Service Items.")
                        End Select

                    Case mEnums.PL_InvItemType.Expense And EntryType <> InvEntryType.SalesDeliveryAdvice
                        Select Case EntryType
                            Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice
                                ' Journal-code sales credit revenue with the price; no tblInv
                                ' update runs for them.
                                RemovingEntries.Entry(iIndex1).AmountRevenue = RemovingEntries.Entry(iIndex1).SellingPrice
                                RemovingEntries.Entry(iIndex1).AmountRevenueIsCredit = True
                            Case InvEntryType.Purchases
                                ' Journal-code purchase returns credit expense with the specified
                                ' value.
                                RemovingEntries.Entry(iIndex1).AmountExp = RemovingEntries.Entry(iIndex1).SpecifiedValue
                                RemovingEntries.Entry(iIndex1).AmountExpIsCredit = True
                            Case InvEntryType.Adjustments
                                Throw New ArgumentException("Inventory Controller does not allow adjustments to Service Items.")
                        End Select

                End Select 'Select Item Type
            Next

            ' Reached only when every line succeeded. After an exception the flag stays False, and
            ' calling again would reapply lines whose updates are still in the transaction.
            m_JournalCommitted = True

        End If 'Already committed.

    End Sub

    ''' <summary>
    ''' Writes one tracking header and one detail row per queued line, all under the same id. It
    ''' depends on OnHandQty and the amounts that uCommitJournal filled in, so it must run after it,
    ''' and only once.
    ''' </summary>
    Public Sub uCommitInvTrans(ByVal JournalNumber As Int64, ByVal CallingModule As mEnums.PL_InvTrackingModuleTypes, ByVal Source As String, ByVal Comment As String, ByVal UserName As String, Optional ByVal DatabaseVersion As Int64 = 0)
        'Committing the inventory tracking rows...requires information returned from the journal.

        If m_JournalCommitted = False Then
            ' Checked first, so no tracking row is written before the journal amounts exist.
            Throw New InvalidOperationException("Journal Transaction must be committed before Inventory Transactions.")
        ElseIf m_InvTransCommitted = True Then
            ' A second call throws before inserting, so the header is not duplicated.
            Throw New InvalidOperationException("Inventory transaction has already been committed.")
        End If

        ' The INSERT has no column list, so it relies on tblInvTracking having exactly these eight
        ' columns in this order.
        Dim comTrack As New SqlClient.SqlCommand("INSERT INTO tblInvTracking" & _
        " VALUES (@SQID,@SQSysDate,@SQJourDate,@SQUser,@SQJourID,@SQModule,@SQSource,@SQDesc)", cn, TRANS)

        ' The id read under lock in the constructor; the header and every detail row use it.
        comTrack.Parameters.AddWithValue("@SQID", m_InvTrackID)
        ' Today has no time part, so the system date records the day only.
        comTrack.Parameters.AddWithValue("@SQSysDate", System.DateTime.Today)
        ' The document date, as opposed to the system date above.
        comTrack.Parameters.AddWithValue("@SQJourDate", dteJournalDate)
        comTrack.Parameters.AddWithValue("@SQUser", UserName)
        comTrack.Parameters.AddWithValue("@SQJourID", JournalNumber)
        ' The module enum is passed as its underlying value.
        comTrack.Parameters.AddWithValue("@SQModule", CallingModule)
        comTrack.Parameters.AddWithValue("@SQSource", Source)
        comTrack.Parameters.AddWithValue("@SQDesc", Comment)

        ' The header is inserted before any detail row.
        comTrack.ExecuteNonQuery()

        ' Used for adjustments: revenue and bitService are literal 0, and COGS comes from
        ' @SQdecCOGS.
        Dim comTrackDT As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
        " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut," & _
        "decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC," & _
        "bitIsOpExpV,bitDiscountTax,decStandardCost,decLastPPUnit) VALUES" & _
        " (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
        ",0,@SQdecCOGS,0,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
        ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit)", cn, TRANS)
        ' Used for sales and delivery advice: revenue, COGS and the service flag are all
        ' parameters.
        Dim comTrackDTService As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
        " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut," & _
        "decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC,bitIsOpExpV," & _
        "bitDiscountTax,decStandardCost,decLastPPUnit) VALUES" & _
        " (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
        ",@SQRevenue,@SQCOGS,@SQService,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
        ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit)", cn, TRANS)

        ' Used for purchases: revenue is literal 0 and the service flag is a parameter.
        Dim comTrackDTExpense As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
        " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut" & _
        ",decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC" & _
        ",bitIsOpExpV,bitDiscountTax,decStandardCost,decLastPPUnit)" & _
        " VALUES (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
        ",0,@SQCOGS,@SQbitService,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
        ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit)", cn, TRANS)

        ' DatabaseVersion 1325 and later also fill intMainLineNo. The sales form stores the line
        ' number there and the other forms store NULL. The default DatabaseVersion of 0 keeps the
        ' older column list.
        If DatabaseVersion >= 1325 Then
            'Save the main line number.
            comTrackDT = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
             " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut" & _
             ",decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC" & _
             ",bitIsOpExpV,bitDiscountTax,decStandardCost,decLastPPUnit,intMainLineNo)" & _
             " VALUES (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
             ",0,@SQdecCOGS,0,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
             ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit,NULL)", cn, TRANS)

            ' For sales and delivery advice the line number is also written to intMainLineNo
            ' through the same @intLineNo parameter.
            comTrackDTService = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
             " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut," & _
             "decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC,bitIsOpExpV," & _
             "bitDiscountTax,decStandardCost,decLastPPUnit,intMainLineNo) VALUES" & _
             " (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
             ",@SQRevenue,@SQCOGS,@SQService,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
             ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit,@intLineNo)", cn, TRANS)

            comTrackDTExpense = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDT" & _
             " (lngInvTrackID,strPartNumber,strLocName,intLineNo,strSource,decQty,decQtyIn,decQtyOut,decValue,decValueIn,decValueOut" & _
             ",decRevenue,decCOGS,bitService,decVariance,decOnHand,decNewOnHand,bitNegTrans,bitIsOpRev,bitIsOpExpC" & _
             ",bitIsOpExpV,bitDiscountTax,decStandardCost,decLastPPUnit,intMainLineNo)" & _
             " VALUES (@lngInvTrackID,@strPartNumber,@strLocName,@intLineNo,@SQSource,@decQty,@decQtyIn,@decQtyOut,@decValue,@decValueIn,@decValueOut" & _
             ",0,@SQCOGS,@SQbitService,@SQdecVariance,@SQdecOnHand,@SQdecNewOnHand,@SQbitNegTrans,@SQbitIsOpRev,@SQbitIsOpExpC" & _
             ",@SQbitIsOpExpV,@SQbitDiscountTax,@SQdecStandardCost,@SQdecLastPPUnit,NULL)", cn, TRANS)
        End If

        ' Each entry type uses its own insert. Sales and delivery advice rows carry revenue;
        ' purchase rows write 0 revenue. Adjustment rows write 0 revenue and 0 for bitService.
        Select Case EntryType
            ' Adding rows are written before removing rows, the same order as uCommitJournal.
            Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice
                'COGS calculated
                'Watch out for sales delivery advice COGs

                'For the actual tracking use the new moving average.
                For iIndex1 As Integer = 0 To AddingEntries.Count - 1

                    ' Non-service rows record location, quantities, values and balances; service
                    ' rows below record only quantity and revenue.
                    If AddingEntries.Entry(iIndex1).IsService = False Then
                        ' One command object is reused, so its parameters are cleared and added
                        ' again for each row.
                        comTrackDTService.Parameters.Clear()
                        comTrackDTService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTService.Parameters.AddWithValue("@strPartNumber", AddingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTService.Parameters.AddWithValue("@strLocName", AddingEntries.Entry(iIndex1).Location)
                        ' LineNo, not MainLineNo, goes into intLineNo.
                        comTrackDTService.Parameters.AddWithValue("@intLineNo", AddingEntries.Entry(iIndex1).LineNo)
                        comTrackDTService.Parameters.AddWithValue("@SQSource", Source)
                        ' Adding rows store a positive quantity in decQty and decQtyIn.
                        comTrackDTService.Parameters.AddWithValue("@decQty", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@decQtyIn", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        ' Sign convention in tracking: incoming rows store positive quantity and
                        ' value. Outgoing rows store negative decQty and decValue, with decQtyOut
                        ' and decValueOut positive.
                        comTrackDTService.Parameters.AddWithValue("@decValue", AddingEntries.Entry(iIndex1).AmountAsset) ' a Tracking value of vaule out is always + value.
                        comTrackDTService.Parameters.AddWithValue("@decValueIn", AddingEntries.Entry(iIndex1).AmountAsset)
                        comTrackDTService.Parameters.AddWithValue("@decValueOut", Decimal.Zero)
                        ' Revenue and COGS are stored with the opposite sign on returns, so a
                        ' credit note's revenue is negative and a sale's is positive.
                        comTrackDTService.Parameters.AddWithValue("@SQRevenue", AddingEntries.Entry(iIndex1).AmountRevenue * -1)
                        ' Example: a returned sale with AmountCOGS 9.00 is written as -9.00.
                        comTrackDTService.Parameters.AddWithValue("@SQCOGS", AddingEntries.Entry(iIndex1).AmountCOGS * -1)
                        comTrackDTService.Parameters.AddWithValue("@SQService", False)

                        ' Variance is stored signed: debit amounts positive, credit amounts
                        ' negative.
                        Dim decReportVar As Decimal
                        If AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                            decReportVar = AddingEntries.Entry(iIndex1).AmountVariance
                        Else
                            decReportVar = AddingEntries.Entry(iIndex1).AmountVariance * -1
                        End If
                        comTrackDTService.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                        ' The balance before this line as read in uCommitJournal; tracking does
                        ' not read the table again.
                        comTrackDTService.Parameters.AddWithValue("@SQdecOnHand", AddingEntries.Entry(iIndex1).OnHandQty)
                        ' Example: on hand -3 adding 10 records decOnHand -3 and decNewOnHand 7,
                        ' with bitNegTrans True because the starting balance was negative.
                        comTrackDTService.Parameters.AddWithValue("@SQdecNewOnHand", AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(AddingEntries.Entry(iIndex1).OnHandQty, AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty))
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpRev", AddingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpC", AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpV", AddingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitDiscountTax", AddingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTService.Parameters.AddWithValue("@SQdecStandardCost", AddingEntries.Entry(iIndex1).StandardCost)
                        ' The caller's LastReceivedCost is written, not the computed
                        ' LPPPerStockUnit.
                        comTrackDTService.Parameters.AddWithValue("@SQdecLastPPUnit", AddingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTService.ExecuteNonQuery()
                    Else
                        comTrackDTService.Parameters.Clear()
                        comTrackDTService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTService.Parameters.AddWithValue("@strPartNumber", AddingEntries.Entry(iIndex1).PartNumber)
                        ' Service rows store a NULL location and zero balances and values.
                        comTrackDTService.Parameters.AddWithValue("@strLocName", DBNull.Value)
                        comTrackDTService.Parameters.AddWithValue("@intLineNo", AddingEntries.Entry(iIndex1).LineNo)
                        comTrackDTService.Parameters.AddWithValue("@SQSource", Source)
                        comTrackDTService.Parameters.AddWithValue("@decQty", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@decQtyIn", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValue", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValueOut", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQRevenue", AddingEntries.Entry(iIndex1).AmountRevenue * -1)
                        comTrackDTService.Parameters.AddWithValue("@SQCOGS", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQService", True)
                        comTrackDTService.Parameters.AddWithValue("@SQdecVariance", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQdecOnHand", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQdecNewOnHand", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQbitNegTrans", False)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpRev", AddingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpC", AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpV", AddingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitDiscountTax", AddingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTService.Parameters.AddWithValue("@SQdecStandardCost", AddingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTService.Parameters.AddWithValue("@SQdecLastPPUnit", AddingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTService.ExecuteNonQuery()

                        'COGS is not calculated for service items
                    End If
                Next

                For iIndex1 As Integer = 0 To RemovingEntries.Count - 1
                    If RemovingEntries.Entry(iIndex1).IsService = False Then
                        comTrackDTService.Parameters.Clear()
                        comTrackDTService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTService.Parameters.AddWithValue("@strPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTService.Parameters.AddWithValue("@strLocName", RemovingEntries.Entry(iIndex1).Location)
                        comTrackDTService.Parameters.AddWithValue("@intLineNo", RemovingEntries.Entry(iIndex1).LineNo)
                        comTrackDTService.Parameters.AddWithValue("@SQSource", Source)
                        ' Removing rows store a negative decQty and a positive decQtyOut.
                        comTrackDTService.Parameters.AddWithValue("@decQty", RemovingEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTService.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decQtyOut", RemovingEntries.Entry(iIndex1).Qty)
                        ' Example: a removal valued 27.00 records decValue -27.00 and decValueOut
                        ' 27.00.
                        comTrackDTService.Parameters.AddWithValue("@decValue", RemovingEntries.Entry(iIndex1).AmountAsset * -1) ' a Tracking value of vaule out is always + value.
                        comTrackDTService.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValueOut", RemovingEntries.Entry(iIndex1).AmountAsset)
                        ' A sale's revenue is written as the positive price, while an adding-side
                        ' return was negated above.
                        comTrackDTService.Parameters.AddWithValue("@SQRevenue", RemovingEntries.Entry(iIndex1).AmountRevenue)
                        ' COGS on a sale is written positive, as stored.
                        comTrackDTService.Parameters.AddWithValue("@SQCOGS", RemovingEntries.Entry(iIndex1).AmountCOGS)
                        comTrackDTService.Parameters.AddWithValue("@SQService", False)

                        Dim decReportVar As Decimal
                        If RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                            decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance
                        Else
                            decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance * -1
                        End If
                        comTrackDTService.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                        comTrackDTService.Parameters.AddWithValue("@SQdecOnHand", RemovingEntries.Entry(iIndex1).OnHandQty)
                        ' Example: on hand 2 removing 5 records decNewOnHand -3 and bitNegTrans
                        ' True.
                        comTrackDTService.Parameters.AddWithValue("@SQdecNewOnHand", RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(RemovingEntries.Entry(iIndex1).OnHandQty, RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty))
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpRev", RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpC", RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpV", RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitDiscountTax", RemovingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTService.Parameters.AddWithValue("@SQdecStandardCost", RemovingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTService.Parameters.AddWithValue("@SQdecLastPPUnit", RemovingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTService.ExecuteNonQuery()
                    Else
                        'COGS is not calculated for service items

                        comTrackDTService.Parameters.Clear()
                        comTrackDTService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTService.Parameters.AddWithValue("@strPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTService.Parameters.AddWithValue("@strLocName", DBNull.Value)
                        comTrackDTService.Parameters.AddWithValue("@intLineNo", RemovingEntries.Entry(iIndex1).LineNo)
                        comTrackDTService.Parameters.AddWithValue("@SQSource", Source)
                        comTrackDTService.Parameters.AddWithValue("@decQty", RemovingEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTService.Parameters.AddWithValue("@decQtyIn", 0)
                        comTrackDTService.Parameters.AddWithValue("@decQtyOut", RemovingEntries.Entry(iIndex1).Qty)
                        comTrackDTService.Parameters.AddWithValue("@decValue", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@decValueOut", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQRevenue", RemovingEntries.Entry(iIndex1).AmountRevenue)
                        comTrackDTService.Parameters.AddWithValue("@SQCOGS", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQService", True)
                        comTrackDTService.Parameters.AddWithValue("@SQdecVariance", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQdecOnHand", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQdecNewOnHand", Decimal.Zero)
                        comTrackDTService.Parameters.AddWithValue("@SQbitNegTrans", False)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpRev", RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpC", RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitIsOpExpV", RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTService.Parameters.AddWithValue("@SQbitDiscountTax", RemovingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTService.Parameters.AddWithValue("@SQdecStandardCost", RemovingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTService.Parameters.AddWithValue("@SQdecLastPPUnit", RemovingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTService.ExecuteNonQuery()
                    End If
                Next
            Case InvEntryType.Purchases
                'No COGS calculated
                For iIndex1 As Integer = 0 To AddingEntries.Count - 1
                    If AddingEntries.Entry(iIndex1).IsService = False Then
                        comTrackDTExpense.Parameters.Clear()
                        comTrackDTExpense.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTExpense.Parameters.AddWithValue("@strPartNumber", AddingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTExpense.Parameters.AddWithValue("@strLocName", AddingEntries.Entry(iIndex1).Location)
                        comTrackDTExpense.Parameters.AddWithValue("@intLineNo", AddingEntries.Entry(iIndex1).LineNo)
                        comTrackDTExpense.Parameters.AddWithValue("@SQSource", Source)
                        comTrackDTExpense.Parameters.AddWithValue("@decQty", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyIn", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValue", AddingEntries.Entry(iIndex1).AmountAsset) ' a Tracking value of vaule out is always + value.
                        comTrackDTExpense.Parameters.AddWithValue("@decValueIn", AddingEntries.Entry(iIndex1).AmountAsset)
                        comTrackDTExpense.Parameters.AddWithValue("@decValueOut", Decimal.Zero)

                        ' On purchase and adjustment rows the COGS sign is the reverse of sales:
                        ' incoming rows store AmountCOGS as is and outgoing rows store it negated.
                        comTrackDTExpense.Parameters.AddWithValue("@SQCOGS", AddingEntries.Entry(iIndex1).AmountCOGS)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitService", False)

                        Dim decReportVar As Decimal
                        If AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                            decReportVar = AddingEntries.Entry(iIndex1).AmountVariance
                        Else
                            decReportVar = AddingEntries.Entry(iIndex1).AmountVariance * -1
                        End If
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecOnHand", AddingEntries.Entry(iIndex1).OnHandQty)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecNewOnHand", AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(AddingEntries.Entry(iIndex1).OnHandQty, AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty))
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpRev", AddingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpC", AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpV", AddingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitDiscountTax", AddingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecStandardCost", AddingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecLastPPUnit", AddingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTExpense.ExecuteNonQuery()
                    Else
                        comTrackDTExpense.Parameters.Clear()
                        comTrackDTExpense.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTExpense.Parameters.AddWithValue("@strPartNumber", AddingEntries.Entry(iIndex1).PartNumber)
                        ' Service purchase rows store a NULL location and zero balances, as on the
                        ' sales side.
                        comTrackDTExpense.Parameters.AddWithValue("@strLocName", DBNull.Value)
                        comTrackDTExpense.Parameters.AddWithValue("@intLineNo", AddingEntries.Entry(iIndex1).LineNo)
                        comTrackDTExpense.Parameters.AddWithValue("@SQSource", Source)
                        comTrackDTExpense.Parameters.AddWithValue("@decQty", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyIn", AddingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValue", Decimal.Zero) ' a Tracking value of vaule out is always + value.
                        comTrackDTExpense.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValueOut", Decimal.Zero)

                        ' Purchase rows for services have no asset value, so the expense amount is
                        ' recorded in the COGS column.
                        comTrackDTExpense.Parameters.AddWithValue("@SQCOGS", AddingEntries.Entry(iIndex1).AmountExp)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitService", True)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecVariance", Decimal.Zero)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecOnHand", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecNewOnHand", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitNegTrans", False)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpRev", AddingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpC", AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpV", AddingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitDiscountTax", AddingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecStandardCost", AddingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecLastPPUnit", AddingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTExpense.ExecuteNonQuery()
                    End If
                Next

                For iIndex1 As Integer = 0 To RemovingEntries.Count - 1
                    If RemovingEntries.Entry(iIndex1).IsService = False Then
                        comTrackDTExpense.Parameters.Clear()
                        comTrackDTExpense.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTExpense.Parameters.AddWithValue("@strPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTExpense.Parameters.AddWithValue("@strLocName", RemovingEntries.Entry(iIndex1).Location)
                        comTrackDTExpense.Parameters.AddWithValue("@intLineNo", RemovingEntries.Entry(iIndex1).LineNo)
                        comTrackDTExpense.Parameters.AddWithValue("@SQSource", Source)
                        ' Purchase returns store a negative decQty and a positive decQtyOut, like
                        ' sales removals.
                        comTrackDTExpense.Parameters.AddWithValue("@decQty", RemovingEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyOut", RemovingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decValue", RemovingEntries.Entry(iIndex1).AmountAsset * -1) ' a Tracking value of vaule out is always + value.
                        comTrackDTExpense.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValueOut", RemovingEntries.Entry(iIndex1).AmountAsset)

                        comTrackDTExpense.Parameters.AddWithValue("@SQCOGS", RemovingEntries.Entry(iIndex1).AmountCOGS * -1)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitService", False)

                        Dim decReportVar As Decimal
                        If RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                            decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance
                        Else
                            decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance * -1
                        End If
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecOnHand", RemovingEntries.Entry(iIndex1).OnHandQty)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecNewOnHand", RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(RemovingEntries.Entry(iIndex1).OnHandQty, RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty))
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpRev", RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpC", RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpV", RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitDiscountTax", RemovingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecStandardCost", RemovingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecLastPPUnit", RemovingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTExpense.ExecuteNonQuery()
                    Else
                        comTrackDTExpense.Parameters.Clear()
                        comTrackDTExpense.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTExpense.Parameters.AddWithValue("@strPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                        comTrackDTExpense.Parameters.AddWithValue("@strLocName", DBNull.Value)
                        comTrackDTExpense.Parameters.AddWithValue("@intLineNo", RemovingEntries.Entry(iIndex1).LineNo)
                        comTrackDTExpense.Parameters.AddWithValue("@SQSource", Source)
                        comTrackDTExpense.Parameters.AddWithValue("@decQty", RemovingEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decQtyOut", RemovingEntries.Entry(iIndex1).Qty)
                        comTrackDTExpense.Parameters.AddWithValue("@decValue", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@decValueOut", Decimal.Zero)

                        ' A service purchase return's expense credit is written negated in the
                        ' COGS column.
                        comTrackDTExpense.Parameters.AddWithValue("@SQCOGS", RemovingEntries.Entry(iIndex1).AmountExp * -1)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitService", True)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecVariance", Decimal.Zero)

                        comTrackDTExpense.Parameters.AddWithValue("@SQdecOnHand", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecNewOnHand", Decimal.Zero)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitNegTrans", False)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpRev", RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpC", RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitIsOpExpV", RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                        comTrackDTExpense.Parameters.AddWithValue("@SQbitDiscountTax", RemovingEntries.Entry(iIndex1).DiscountTax)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecStandardCost", RemovingEntries.Entry(iIndex1).StandardCost)
                        comTrackDTExpense.Parameters.AddWithValue("@SQdecLastPPUnit", RemovingEntries.Entry(iIndex1).LastReceivedCost)

                        comTrackDTExpense.ExecuteNonQuery()
                    End If
                Next
            ' Adjustments use comTrackDT for every line, with no service split.
            Case InvEntryType.Adjustments '2008.1.3 Handles neg inv asset adjust but no 'cogs'
                For iIndex1 As Integer = 0 To AddingEntries.Count - 1
                    comTrackDT.Parameters.Clear()
                    comTrackDT.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                    comTrackDT.Parameters.AddWithValue("@strPartNumber", AddingEntries.Entry(iIndex1).PartNumber)
                    comTrackDT.Parameters.AddWithValue("@strLocName", AddingEntries.Entry(iIndex1).Location)
                    comTrackDT.Parameters.AddWithValue("@intLineNo", AddingEntries.Entry(iIndex1).LineNo)
                    comTrackDT.Parameters.AddWithValue("@SQSource", Source)
                    comTrackDT.Parameters.AddWithValue("@decQty", AddingEntries.Entry(iIndex1).Qty)
                    comTrackDT.Parameters.AddWithValue("@decQtyIn", AddingEntries.Entry(iIndex1).Qty)
                    comTrackDT.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                    comTrackDT.Parameters.AddWithValue("@decValue", AddingEntries.Entry(iIndex1).AmountAsset) ' a Tracking value of vaule out is always + value.
                    comTrackDT.Parameters.AddWithValue("@decValueIn", AddingEntries.Entry(iIndex1).AmountAsset)
                    comTrackDT.Parameters.AddWithValue("@decValueOut", Decimal.Zero)

                    ' Adding rows store COGS as it is; removing rows negate it below.
                    comTrackDT.Parameters.AddWithValue("@SQdecCOGS", AddingEntries.Entry(iIndex1).AmountCOGS)
                    Dim decReportVar As Decimal
                    If AddingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                        decReportVar = AddingEntries.Entry(iIndex1).AmountVariance
                    Else
                        decReportVar = AddingEntries.Entry(iIndex1).AmountVariance * -1
                    End If
                    comTrackDT.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                    comTrackDT.Parameters.AddWithValue("@SQdecOnHand", AddingEntries.Entry(iIndex1).OnHandQty)
                    comTrackDT.Parameters.AddWithValue("@SQdecNewOnHand", AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty)
                    comTrackDT.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(AddingEntries.Entry(iIndex1).OnHandQty, AddingEntries.Entry(iIndex1).OnHandQty + AddingEntries.Entry(iIndex1).Qty))
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpRev", AddingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpExpC", AddingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpExpV", AddingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitDiscountTax", AddingEntries.Entry(iIndex1).DiscountTax)
                    comTrackDT.Parameters.AddWithValue("@SQdecStandardCost", AddingEntries.Entry(iIndex1).StandardCost)
                    comTrackDT.Parameters.AddWithValue("@SQdecLastPPUnit", AddingEntries.Entry(iIndex1).LastReceivedCost)

                    comTrackDT.ExecuteNonQuery()
                Next
                For iIndex1 As Integer = 0 To RemovingEntries.Count - 1
                    comTrackDT.Parameters.Clear()
                    comTrackDT.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                    comTrackDT.Parameters.AddWithValue("@strPartNumber", RemovingEntries.Entry(iIndex1).PartNumber)
                    comTrackDT.Parameters.AddWithValue("@strLocName", RemovingEntries.Entry(iIndex1).Location)
                    comTrackDT.Parameters.AddWithValue("@intLineNo", RemovingEntries.Entry(iIndex1).LineNo)
                    comTrackDT.Parameters.AddWithValue("@SQSource", Source)
                    comTrackDT.Parameters.AddWithValue("@decQty", RemovingEntries.Entry(iIndex1).Qty * -1)
                    comTrackDT.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                    comTrackDT.Parameters.AddWithValue("@decQtyOut", RemovingEntries.Entry(iIndex1).Qty)
                    comTrackDT.Parameters.AddWithValue("@decValue", RemovingEntries.Entry(iIndex1).AmountAsset * -1) ' a Tracking value of vaule out is always + value.
                    comTrackDT.Parameters.AddWithValue("@decValueIn", Decimal.Zero)
                    comTrackDT.Parameters.AddWithValue("@decValueOut", RemovingEntries.Entry(iIndex1).AmountAsset)
                    comTrackDT.Parameters.AddWithValue("@SQdecCOGS", RemovingEntries.Entry(iIndex1).AmountCOGS * -1)
                    Dim decReportVar As Decimal
                    If RemovingEntries.Entry(iIndex1).AmountVarianceIsCredit = False Then
                        decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance
                    Else
                        decReportVar = RemovingEntries.Entry(iIndex1).AmountVariance * -1
                    End If
                    comTrackDT.Parameters.AddWithValue("@SQdecVariance", decReportVar)

                    comTrackDT.Parameters.AddWithValue("@SQdecOnHand", RemovingEntries.Entry(iIndex1).OnHandQty)
                    comTrackDT.Parameters.AddWithValue("@SQdecNewOnHand", RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty)
                    comTrackDT.Parameters.AddWithValue("@SQbitNegTrans", IsNegTrans(RemovingEntries.Entry(iIndex1).OnHandQty, RemovingEntries.Entry(iIndex1).OnHandQty - RemovingEntries.Entry(iIndex1).Qty))
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpRev", RemovingEntries.Entry(iIndex1).RevenueAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpExpC", RemovingEntries.Entry(iIndex1).ExpenseAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitIsOpExpV", RemovingEntries.Entry(iIndex1).VarianceAccountIsOperating)
                    comTrackDT.Parameters.AddWithValue("@SQbitDiscountTax", RemovingEntries.Entry(iIndex1).DiscountTax)
                    comTrackDT.Parameters.AddWithValue("@SQdecStandardCost", RemovingEntries.Entry(iIndex1).StandardCost)
                    comTrackDT.Parameters.AddWithValue("@SQdecLastPPUnit", RemovingEntries.Entry(iIndex1).LastReceivedCost)

                    comTrackDT.ExecuteNonQuery()
                Next
        End Select

        'Add the tracking rows for bin entries 
        If DatabaseVersion >= 1298 Then
            ' Below version 1325 the three commands share the same text; only the 1325 texts
            ' differ.
            Dim comTrackDTBin As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
            " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans)" & _
            " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans)", cn, TRANS)
            Dim comTrackDTBinService As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
            " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans)" & _
            " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans)", cn, TRANS)
            Dim comTrackDTBinItem As New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
            " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans)" & _
            " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans)", cn, TRANS)
            ' From version 1325, delivery rows copy intLineNo into intMainLineNo, while purchase
            ' and adjustment rows write NULL.
            If DatabaseVersion >= 1325 Then
                comTrackDTBin = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
                " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans,intMainLineNo)" & _
                " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans,NULL)", cn, TRANS)
                comTrackDTBinService = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
                " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans,intMainLineNo)" & _
                " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans,@intLineNo)", cn, TRANS)
                comTrackDTBinItem = New SqlClient.SqlCommand("INSERT INTO tblInvTrackingDTBin" & _
                " (lngInvTrackID,lngBinId,intLineNo,decQty,decQtyIn,decQtyOut,decOnHand,decNewOnHand,bitNegTrans,intMainLineNo)" & _
                " VALUES (@lngInvTrackID,@lngBinId,@intLineNo,@decQty,@decQtyIn,@decQtyOut,@decOnHand,@decNewOnHand,@bitNegTrans,NULL)", cn, TRANS)
            End If

            ' Avail and on-hand rise by the same quantity; no value is kept per bin.
            Dim comUpdtExtBin As New SqlClient.SqlCommand("UPDATE tblInvExtBin SET decAvail = decAvail + @Qty" & _
            " ,decOnHand = decOnHand + @Qty" & _
            " WHERE tblInvExtBin.lngBinId = @BinId AND tblInvExtBin.strLocName = @LocName" & _
            " AND tblInvExtBin.strPartNumber = @PartNumber", cn, TRANS)

            ' Subtracts the positive queued quantity.
            Dim comUpdtExtBinRemove As New SqlClient.SqlCommand("UPDATE tblInvExtBin SET decAvail = decAvail - @Qty" & _
             " ,decOnHand = decOnHand - @Qty" & _
             " WHERE tblInvExtBin.lngBinId = @BinId AND tblInvExtBin.strLocName = @LocName" & _
             " AND tblInvExtBin.strPartNumber = @PartNumber", cn, TRANS)

            ' Tracking rows are written before the bin balances change. Their on-hand figures come
            ' from AddBinEntries, not from a fresh read.
            Select Case EntryType
                ' Sales and delivery advice insert all tracking rows first, then apply adding bin
                ' updates, then removing ones.
                Case InvEntryType.Sales, InvEntryType.SalesDeliveryAdvice
                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        comTrackDTBinService.Parameters.Clear()
                        comTrackDTBinService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTBinService.Parameters.AddWithValue("@lngBinId", AddingBinEntries.Entry(iIndex1).BinId)
                        comTrackDTBinService.Parameters.AddWithValue("@intLineNo", AddingBinEntries.Entry(iIndex1).LineNo)
                        comTrackDTBinService.Parameters.AddWithValue("@decQty", AddingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBinService.Parameters.AddWithValue("@decQtyIn", AddingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBinService.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        comTrackDTBinService.Parameters.AddWithValue("@decOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty)
                        ' Example: a bin holding 4 with 6 coming in records decNewOnHand 10 and
                        ' bitNegTrans 0.
                        comTrackDTBinService.Parameters.AddWithValue("@decNewOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty)
                        ' Flagged as a negative transaction when the bin is below zero before or
                        ' after the line, the same rule as IsNegTrans.
                        comTrackDTBinService.Parameters.AddWithValue("@bitNegTrans", If(AddingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))

                        ' Service and buyout bin lines get their parameters built, but no row is
                        ' inserted for them.
                        If AddingBinEntries.Entry(iIndex1).IsService = False And AddingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comTrackDTBinService.ExecuteNonQuery()
                        End If
                    Next


                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1

                        comTrackDTBinService.Parameters.Clear()
                        comTrackDTBinService.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTBinService.Parameters.AddWithValue("@lngBinId", RemovingBinEntries.Entry(iIndex1).BinId)
                        comTrackDTBinService.Parameters.AddWithValue("@intLineNo", RemovingBinEntries.Entry(iIndex1).LineNo)
                        ' Example: removing 3 from a bin holding 2 records decQty -3, decNewOnHand
                        ' -1 and bitNegTrans 1.
                        comTrackDTBinService.Parameters.AddWithValue("@decQty", RemovingBinEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTBinService.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                        comTrackDTBinService.Parameters.AddWithValue("@decQtyOut", RemovingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBinService.Parameters.AddWithValue("@decOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty)
                        comTrackDTBinService.Parameters.AddWithValue("@decNewOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBinService.Parameters.AddWithValue("@bitNegTrans", If(RemovingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))
                        If RemovingBinEntries.Entry(iIndex1).IsService = False And RemovingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comTrackDTBinService.ExecuteNonQuery()
                        End If
                    Next
                    ' Bin balances change only after every bin tracking row for the document has
                    ' been inserted.
                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        comUpdtExtBin.Parameters.Clear()
                        comUpdtExtBin.Parameters.AddWithValue("@PartNumber", AddingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBin.Parameters.AddWithValue("@Qty", AddingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBin.Parameters.AddWithValue("@BinId", AddingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBin.Parameters.AddWithValue("@LocName", AddingBinEntries.Entry(iIndex1).Location)
                        If AddingBinEntries.Entry(iIndex1).IsService = False And AddingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBin.ExecuteNonQuery()
                        End If
                    Next iIndex1

                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1
                        comUpdtExtBinRemove.Parameters.Clear()
                        comUpdtExtBinRemove.Parameters.AddWithValue("@PartNumber", RemovingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@Qty", RemovingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@BinId", RemovingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@LocName", RemovingBinEntries.Entry(iIndex1).Location)
                        If RemovingBinEntries.Entry(iIndex1).IsService = False And RemovingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBinRemove.ExecuteNonQuery()
                        End If
                    Next iIndex1
                ' Purchases test the service and buyout flags before building parameters.
                Case InvEntryType.Purchases
                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        If AddingBinEntries.Entry(iIndex1).IsService = False And AddingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comTrackDTBinItem.Parameters.Clear()
                            comTrackDTBinItem.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                            comTrackDTBinItem.Parameters.AddWithValue("@lngBinId", AddingBinEntries.Entry(iIndex1).BinId)
                            comTrackDTBinItem.Parameters.AddWithValue("@intLineNo", AddingBinEntries.Entry(iIndex1).LineNo)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQty", AddingBinEntries.Entry(iIndex1).Qty)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQtyIn", AddingBinEntries.Entry(iIndex1).Qty)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                            comTrackDTBinItem.Parameters.AddWithValue("@decOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty)
                            comTrackDTBinItem.Parameters.AddWithValue("@decNewOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty)
                            comTrackDTBinItem.Parameters.AddWithValue("@bitNegTrans", If(AddingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))
                            comTrackDTBinItem.ExecuteNonQuery()
                        End If
                    Next

                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1
                        If RemovingBinEntries.Entry(iIndex1).IsService = False And RemovingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comTrackDTBinItem.Parameters.Clear()
                            comTrackDTBinItem.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                            comTrackDTBinItem.Parameters.AddWithValue("@lngBinId", RemovingBinEntries.Entry(iIndex1).BinId)
                            comTrackDTBinItem.Parameters.AddWithValue("@intLineNo", RemovingBinEntries.Entry(iIndex1).LineNo)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQty", RemovingBinEntries.Entry(iIndex1).Qty * -1)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                            comTrackDTBinItem.Parameters.AddWithValue("@decQtyOut", RemovingBinEntries.Entry(iIndex1).Qty)
                            comTrackDTBinItem.Parameters.AddWithValue("@decOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty)
                            comTrackDTBinItem.Parameters.AddWithValue("@decNewOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty)
                            comTrackDTBinItem.Parameters.AddWithValue("@bitNegTrans", If(RemovingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))
                            comTrackDTBinItem.ExecuteNonQuery()
                        End If
                    Next

                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        comUpdtExtBin.Parameters.Clear()
                        comUpdtExtBin.Parameters.AddWithValue("@PartNumber", AddingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBin.Parameters.AddWithValue("@Qty", AddingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBin.Parameters.AddWithValue("@BinId", AddingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBin.Parameters.AddWithValue("@LocName", AddingBinEntries.Entry(iIndex1).Location)
                        If AddingBinEntries.Entry(iIndex1).IsService = False And AddingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBin.ExecuteNonQuery()
                        End If
                    Next
                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1
                        comUpdtExtBinRemove.Parameters.Clear()
                        comUpdtExtBinRemove.Parameters.AddWithValue("@PartNumber", RemovingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@Qty", RemovingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@BinId", RemovingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@LocName", RemovingBinEntries.Entry(iIndex1).Location)
                        If RemovingBinEntries.Entry(iIndex1).IsService = False And RemovingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBinRemove.ExecuteNonQuery()
                        End If
                    Next

                ' Adjustments insert a tracking row for every bin line, service and buyout
                ' included, but update only the other bins.
                Case InvEntryType.Adjustments '2008.1.3 (no cogs depends on positive neg inv)
                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        comTrackDTBin.Parameters.Clear()
                        comTrackDTBin.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTBin.Parameters.AddWithValue("@lngBinId", AddingBinEntries.Entry(iIndex1).BinId)
                        comTrackDTBin.Parameters.AddWithValue("@intLineNo", AddingBinEntries.Entry(iIndex1).LineNo)
                        comTrackDTBin.Parameters.AddWithValue("@decQty", AddingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBin.Parameters.AddWithValue("@decQtyIn", AddingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBin.Parameters.AddWithValue("@decQtyOut", Decimal.Zero)
                        comTrackDTBin.Parameters.AddWithValue("@decOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty)
                        comTrackDTBin.Parameters.AddWithValue("@decNewOnHand", AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBin.Parameters.AddWithValue("@bitNegTrans", If(AddingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (AddingBinEntries.Entry(iIndex1).OnHandQty + AddingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))
                        comTrackDTBin.ExecuteNonQuery()
                    Next

                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1
                        comTrackDTBin.Parameters.Clear()
                        comTrackDTBin.Parameters.AddWithValue("@lngInvTrackID", m_InvTrackID)
                        comTrackDTBin.Parameters.AddWithValue("@lngBinId", RemovingBinEntries.Entry(iIndex1).BinId)
                        comTrackDTBin.Parameters.AddWithValue("@intLineNo", RemovingBinEntries.Entry(iIndex1).LineNo)
                        comTrackDTBin.Parameters.AddWithValue("@decQty", RemovingBinEntries.Entry(iIndex1).Qty * -1)
                        comTrackDTBin.Parameters.AddWithValue("@decQtyIn", Decimal.Zero)
                        comTrackDTBin.Parameters.AddWithValue("@decQtyOut", RemovingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBin.Parameters.AddWithValue("@decOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty)
                        comTrackDTBin.Parameters.AddWithValue("@decNewOnHand", RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty)
                        comTrackDTBin.Parameters.AddWithValue("@bitNegTrans", If(RemovingBinEntries.Entry(iIndex1).OnHandQty < 0 Or (RemovingBinEntries.Entry(iIndex1).OnHandQty - RemovingBinEntries.Entry(iIndex1).Qty) < 0, 1, 0))
                        comTrackDTBin.ExecuteNonQuery()
                    Next
                    For iIndex1 As Integer = 0 To AddingBinEntries.Count - 1
                        comUpdtExtBin.Parameters.Clear()
                        comUpdtExtBin.Parameters.AddWithValue("@PartNumber", AddingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBin.Parameters.AddWithValue("@Qty", AddingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBin.Parameters.AddWithValue("@BinId", AddingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBin.Parameters.AddWithValue("@LocName", AddingBinEntries.Entry(iIndex1).Location)
                        If AddingBinEntries.Entry(iIndex1).IsService = False And AddingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBin.ExecuteNonQuery()
                        End If


                    Next iIndex1

                    For iIndex1 As Integer = 0 To RemovingBinEntries.Count - 1

                        comUpdtExtBinRemove.Parameters.Clear()
                        comUpdtExtBinRemove.Parameters.AddWithValue("@PartNumber", RemovingBinEntries.Entry(iIndex1).PartNumber)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@Qty", RemovingBinEntries.Entry(iIndex1).Qty)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@BinId", RemovingBinEntries.Entry(iIndex1).BinId)
                        comUpdtExtBinRemove.Parameters.AddWithValue("@LocName", RemovingBinEntries.Entry(iIndex1).Location)

                        If RemovingBinEntries.Entry(iIndex1).IsService = False And RemovingBinEntries.Entry(iIndex1).IsBuyout = False Then
                            comUpdtExtBinRemove.ExecuteNonQuery()
                        End If
                    Next iIndex1

            End Select

        End If
        ' Set only after every insert and update succeeded, so an exception leaves this false.
        m_InvTransCommitted = True
    End Sub

    ''' <summary>
    ''' True when the balance is below zero before or after. Example: 2 to -1 is true, -3 to 1 is
    ''' true, 0 to 5 is false.
    ''' </summary>
    Private Function IsNegTrans(ByVal Onhand As Decimal, ByVal NewOnHand As Decimal) As Boolean
        ' The starting balance is tested first; a balance of zero on either side does not count as
        ' negative.
        If Onhand < 0 Then
            IsNegTrans = True
        ElseIf NewOnHand < 0 Then
            IsNegTrans = True
        Else
            IsNegTrans = False
        End If

    End Function
    ''' <summary>
    ''' Only the listed account classes count as operating. An account with no tblAccounts row reads
    ''' as class 0 and returns False.
    ''' </summary>
    Private Function IsOperating(ByVal AccountNumber As String) As Boolean
        'Get Reporting Values from GL Account

        Dim cmd As New SqlClient.SqlCommand("SELECT intAccClass FROM tblAccounts WHERE intGLNumber = @SQGlNumber", cn, TRANS)

        ' AccountNumber is passed as the text read from the account set or the expense account
        ' query.
        cmd.Parameters.AddWithValue("@SQGlNumber", AccountNumber)

        ' A NULL intAccClass comes back as DBNull, which CInt does not convert.
        Dim intAccClass As Integer = CInt(cmd.ExecuteScalar)

        ' Only the four listed classes return True; every other class falls through to Return
        ' False.
        Select Case intAccClass
            Case 29 'Operating Revenue
                Return True
            Case 30 'Operating Expense
                Return True
            Case 35 'Purchases
                Return True
            Case 36 'Purchases
                Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Returns the COGS of the first non-service line whose MainLineNo matches, with adding lines
    ''' checked before removing lines. Later matches are ignored, and no match gives 0.
    ''' </summary>
    Public Function ReturnCOGS(ByVal LineNumber As Integer) As Decimal
        ' Meaningful only after uCommitJournal has set AmountCOGS. Example: an adding line for
        ' MainLineNo 3 with AmountCOGS 12.00 returns -12.00.
        For iEntriesIndex As Integer = 0 To AddingEntries.Count - 1
            If AddingEntries.Entry(iEntriesIndex).MainLineNo = LineNumber Then
                'If service COGS will be zero anyway by default.
                If AddingEntries.Entry(iEntriesIndex).IsService = False Then
                    'Increasing COGS (positive value) comes in as negative COGS Value.
                    Return AddingEntries.Entry(iEntriesIndex).AmountCOGS * -1
                End If
            End If
        Next

        For iEntriesIndex As Integer = 0 To RemovingEntries.Count - 1
            If RemovingEntries.Entry(iEntriesIndex).MainLineNo = LineNumber Then
                'If service COGS will be zero anyway by default.
                If RemovingEntries.Entry(iEntriesIndex).IsService = False Then
                    'Decreasing COGS (negative value) comes in as positiveCOGS Value.
                    Return RemovingEntries.Entry(iEntriesIndex).AmountCOGS
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Same lookup as ReturnCOGS but returns the asset amount. Incoming stock is negated and
    ''' outgoing stock is returned as is.
    ''' </summary>
    Public Function ReturnDACOGS(ByVal LineNumber As Integer) As Decimal
        'v1325 updates tblInvTracking table with Asset value as COGS value.
        'No new variables are holding on to cogs seperately so stock values are reported here
        'to handle report.
        For iEntriesIndex As Integer = 0 To AddingEntries.Count - 1
            If AddingEntries.Entry(iEntriesIndex).MainLineNo = LineNumber Then
                'If service COGS will be zero anyway by default.
                If AddingEntries.Entry(iEntriesIndex).IsService = False Then
                    'Increasing asset is negative value.
                    'invtracking reports COGs as a negative value. (Increasing COGs = increasing asset = negative value).
                    'Old COGs reporting Asset*-1
                    Return AddingEntries.Entry(iEntriesIndex).AmountAsset * -1
                End If
            End If
        Next

        For iEntriesIndex As Integer = 0 To RemovingEntries.Count - 1
            If RemovingEntries.Entry(iEntriesIndex).MainLineNo = LineNumber Then
                'If service COGS will be zero anyway by default.
                If RemovingEntries.Entry(iEntriesIndex).IsService = False Then
                    'Decreasing asset is positive value
                    'Old COGs reporting Asset
                    Return RemovingEntries.Entry(iEntriesIndex).AmountAsset
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' One index range spans both lists, adding lines first. Example: with 3 adding and 2 removing
    ''' lines, index 3 is the first removing line and index 5 throws.
    ''' </summary>
    Default Public ReadOnly Property Entries(ByVal Index As Int32) As clInvEntryLine
        Get
            If Index <= AddingEntries.Count - 1 Then
                Return AddingEntries.Entry(Index)
            Else 'RemovingEntries
                ' A negative Index passes the first test and throws from the adding list.
                Dim FixedIndex As Integer = Index - AddingEntries.Count
                Return RemovingEntries.Entry(FixedIndex)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bin lines are not counted; they have no public accessors.
    ''' </summary>
    Public ReadOnly Property EntriesCount() As Integer
        Get
            Return AddingEntries.Count + RemovingEntries.Count
        End Get
    End Property

    ''' <summary>
    ''' Also used inside uCommitJournal to read ZeroStockValue for the line being valued.
    ''' </summary>
    Public ReadOnly Property AddEntries(ByVal Index As Int32) As clInvEntryLine
        Get
            Return AddingEntries.Entry(Index)
        End Get
    End Property

    Public ReadOnly Property AddEntriesCount() As Integer
        Get
            Return AddingEntries.Count
        End Get
    End Property
    ''' <summary>
    ''' Also used inside uCommitJournal for ZeroStockValue and LastReceivedCost on removing lines.
    ''' </summary>
    Public ReadOnly Property RemoveEntries(ByVal Index As Int32) As clInvEntryLine
        Get
            Return RemovingEntries.Entry(Index)
        End Get
    End Property

    Public ReadOnly Property RemoveEntriesCount() As Integer
        Get
            Return RemovingEntries.Count
        End Get
    End Property
    ''' <summary>
    ''' Set when the object is built; the tracking row exists only after uCommitInvTrans.
    ''' </summary>
    Public ReadOnly Property InvTrackingID() As Int64
        Get
            Return m_InvTrackID
        End Get
    End Property

End Class
