Imports System.Data.SqlClient
''' <summary>
''' Recalculates the allocated and available stock figures stored per part and location in tblInvExt
''' and per part in tblInv, working from the open document lines that reserve stock, all inside a
''' transaction the caller owns. SyncAllocated runs one of three schema-specific paths chosen by
''' DatabaseVersion. Each path builds a part filter from either one document ID or the rows of a
''' DataSet. It reads per-location totals into a clInvOnOrderHeader list, writes them to tblInvExt
''' and recomputes available there, then repeats with part-level totals against tblInv. The list
''' classes only carry rows from a closed reader to the later UPDATE loops, because all commands
''' share the one connection held in cn.
''' </summary>
Public Class clInvAllocated
    ''' <summary>
    ''' Set from the connection argument at the start of whichever version branch runs; every
    ''' command below uses it.
    ''' </summary>
    Private cn As SqlConnection
    ''' <summary>
    ''' Ordered list of totals read back from the database. Add appends without checking for an
    ''' existing part or location.
    ''' </summary>
    Private Class clInvOnOrderHeader
        Inherits CollectionBase

        ''' <summary>
        ''' Keeps rows in the order the reader returned them, so the UPDATE loops that enumerate the
        ''' header issue one statement per entry in that order. Two entries for the same part and
        ''' location would simply produce two UPDATEs, and the later one would win.
        ''' </summary>
        Public Sub Add(ByVal Entry As clInvOnOrderDet)
            InnerList.Add(Entry)
        End Sub

        ''' <summary>
        ''' Returns the entry at a zero-based position, cast back from the untyped InnerList. A
        ''' position below zero, or at or above Count, throws ArgumentOutOfRangeException from the
        ''' underlying list.
        ''' </summary>
        Default Public ReadOnly Property Entry(ByVal Index As Integer) As clInvOnOrderDet
            Get
                Return CType(InnerList.Item(Index), clInvOnOrderDet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One total per part and location in the first pass of each branch, or per part only in
    ''' the second pass, where Location stays Nothing.
    ''' </summary>
    Private Class clInvOnOrderDet
        Public PartNumber As String
        Public Location As String
        ''' <summary>
        ''' Converted with CDec from the SUM column and written as-is into decAlloc or decSumAlloc,
        ''' so its scale is whatever the server returned for the sum.
        ''' </summary>
        Public AllocatedQty As Decimal
    End Class

    ''' <summary>
    ''' Recomputes allocated and available stock inside TRANS, either for the parts of one
    ''' document (UseDataSet False, DocNumber) or for the parts listed in myDataSet (UseDataSet
    ''' True). myDataSet must be supplied when UseDataSet is True. DatabaseVersion selects
    ''' exactly one of three paths: below 1324, exactly 1324, or 1325 and above; the default 0
    ''' takes the first. allocationSource and IsFromIBT only shape the single-document SQL of
    ''' the later paths. connection must be open and TRANS must belong to it. Nothing is
    ''' committed or rolled back here.
    ''' </summary>
    Public Sub SyncAllocated(ByRef connection As SqlConnection, ByRef TRANS As SqlTransaction, UseDataSet As Boolean, Optional DocNumber As String = "", Optional myDataSet As DataSet = Nothing, Optional DatabaseVersion As Integer = 0, Optional IsFromIBT As Boolean = False, Optional allocationSource As mEnums.PL_AllocationSource = mEnums.PL_AllocationSource.OpenOrder)
        ' Holds the per-location totals during the first half of a branch. It is then replaced,
        ' not cleared, by a new instance for the part-level totals, so the final dataset pass in
        ' each branch only sees the second list.
        Dim objInvOnOrderHead As clInvOnOrderHeader

        Dim SQL As String
        Dim strWhere As String
        Dim strWhereIRD As String
        Dim strWhereITOD As String
        Dim strWhereWSP As String
        ' Each of these strings is the text of one statement and goes to the command with the
        ' matching role: SQLZero to cmdZero, SQLZeroAvail to cmdZeroAvail, SQLAlloc to
        ' cmdAllocated, SQLZero1 to cmdAllocateOO and SQLZeroAvail1 to cmdZeroAvailOO.
        Dim SQLZero As String
        Dim SQLAlloc As String
        Dim SQLZero1 As String
        Dim SQLZeroAvail As String
        Dim SQLZeroAvail1 As String
        ' There are six commands, one per statement role, and each carries its own parameter
        ' collection. A SqlParameter cannot belong to two collections at once, which is why every
        ' numbered part parameter is added six times rather than shared.
        Dim cmdOOLS As SqlCommand
        Dim cmdZero As SqlCommand
        Dim cmdAllocated As SqlCommand
        Dim cmdAllocateOO As SqlCommand
        Dim cmdZeroAvail As SqlCommand
        Dim cmdZeroAvailOO As SqlCommand

        ' Schema before 1324. Only open lines of order documents with intDocType 1 count, and
        ' only for tblInv parts with intType 1. Available is on hand minus allocated.
        If DatabaseVersion < 1324 Then
            ' Stored in the class field so that the per-entry commands created inside the loops
            ' below reach the same connection. The field still refers to this connection after the
            ' call returns.
            cn = connection

            ' A fresh list for each call, so entries from an earlier call on the same instance
            ' never reach the UPDATE loops of this one.
            objInvOnOrderHead = New clInvOnOrderHeader


            ' The strings start empty and are filled only by the path that matches UseDataSet.
            ' Every statement that executes is fully assigned before its command runs.
            SQL = ""
            strWhere = ""
            SQLZero = ""
            SQLAlloc = ""
            SQLZero1 = ""
            SQLZeroAvail = ""
            SQLZeroAvail1 = ""
            ' New command objects on each call mean the numbered parameters added below always
            ' start from an empty collection.
            cmdOOLS = New SqlCommand
            cmdZero = New SqlCommand
            cmdAllocated = New SqlCommand
            cmdAllocateOO = New SqlCommand
            cmdZeroAvail = New SqlCommand
            cmdZeroAvailOO = New SqlCommand

            ' Connection and Transaction must pair up. SqlCommand checks at execution that TRANS
            ' was started on this same connection and is still active, and throws
            ' InvalidOperationException otherwise.
            cmdOOLS.Connection = cn
            cmdZero.Connection = cn
            cmdAllocated.Connection = cn
            cmdAllocateOO.Connection = cn
            cmdZeroAvail.Connection = cn
            cmdZeroAvailOO.Connection = cn

            ' Every command must carry TRANS. When the connection has a pending local
            ' transaction, SqlCommand throws InvalidOperationException on execute if its
            ' Transaction is not set. Setting it also means every write here commits or rolls
            ' back with the caller's transaction.
            cmdOOLS.Transaction = TRANS
            cmdZero.Transaction = TRANS
            cmdAllocated.Transaction = TRANS
            cmdAllocateOO.Transaction = TRANS
            cmdZeroAvail.Transaction = TRANS
            cmdZeroAvailOO.Transaction = TRANS


            ' Part-set mode: every statement filters on the list of parts built from the dataset
            ' rather than on a document, and DocNumber is not read anywhere on this path of this
            ' branch.
            If UseDataSet = True Then
                ' Numbers the parameters. A table of n rows yields @SQstrPartNumber0 through
                ' @SQstrPartNumber(n-1), and every command receives the full set whether or not
                ' its statement uses them all.
                Dim intCounter As Integer = 0
                ' Only the first table of myDataSet is read, because DataTableReader.Read does
                ' not move into later tables without NextResult. Column 0 must hold the part
                ' number. The reset pass at the end also reads column 1 as the location.
                Dim TDR As DataTableReader = myDataSet.CreateDataReader

                ' Opens a parenthesised OR group so that the AND conditions appended later apply
                ' to the whole group. Without the parentheses, "A OR B AND cleared" would bind as
                ' "A OR (B AND cleared)".
                strWhere = "("
                ' HasRows is false for an empty first table. The Else branch then yields "(1 = 0)
                ' ", which is false for every row, so the select returns nothing and the reset and
                ' recompute statements match no parts, while the SQL still parses.
                If TDR.HasRows Then
                    Do While (TDR.Read() = True)
                        ' Adds one equality test per dataset row, each with its own numbered
                        ' parameter: @SQstrPartNumber0, @SQstrPartNumber1 and so on. The same
                        ' numbered parameters go onto all six commands because each of their
                        ' statements embeds strWhere.
                        strWhere = strWhere & "tblOrderDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "

                        ' CStr on a DBNull in column 0 throws InvalidCastException here, before
                        ' any statement has run. SQL Server accepts at most 2100 parameters per
                        ' request, so a table with more rows than that makes the statements built
                        ' from this loop fail when executed.
                        cmdOOLS.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZero.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocated.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocateOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvail.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvailOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))

                        intCounter = intCounter + 1
                    Loop
                    ' Mid removes the four characters of the trailing " OR " left by the last
                    ' row. With two parts the text ends in "= @SQstrPartNumber1", and the
                    ' closing ") " is appended after the reader is closed.
                    strWhere = Mid(strWhere, 1, Len(strWhere) - 4)
                Else
                    strWhere = strWhere & "1 = 0"
                End If
                ' Only the reader is closed. The dataset itself is unchanged, and the last pass
                ' reads it again from its first row.
                TDR.Close()
                strWhere = strWhere & ") "

                ' Per-location open quantity: decStockQtyRemain is summed over lines of uncleared
                ' documents with intDocType 1, for listed parts whose tblInv row has intType 1.
                ' Example: two open lines for one part with 2 and 5 remaining give one row of 7
                ' when they share a location, and two rows when they do not. The sum is read by
                ' position, so its alias plays no part.
                SQL = "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS Expr1 FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE "
                ' strWhere ends in ") ", so the AND appended next needs no leading space.
                SQL = SQL & strWhere
                SQL = SQL & "AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType = 1) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation"
            Else

                ' The IN subquery only picks which parts to total. The total itself runs over
                ' every uncleared intDocType 1 document holding those parts, not just DocNumber.
                ' Example: if DocNumber holds part P and another open order holds 3 more of P at
                ' the same location, the row for P includes both. The subquery does not check
                ' bitCleared, so a cleared DocNumber still selects its parts.
                SQL = "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS Expr1 FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblOrderDocDT " & _
                        "WHERE strOrdDocID = @SQstrOrdDocID)) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType = 1) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation"
                ' Bound only on cmdOOLS here. Each later command that uses @SQstrOrdDocID binds
                ' its own copy in its own Else branch.
                cmdOOLS.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
            End If
            cmdOOLS.CommandText = SQL
            ' The reader is drained into objInvOnOrderHead and closed before any UPDATE runs.
            ' All commands share cn, and a SqlConnection without MARS enabled cannot run
            ' another command while a reader is open. That is why the writes happen in a
            ' separate loop after this block.
            Using drOOLS As SqlDataReader = cmdOOLS.ExecuteReader()
                Do While drOOLS.Read
                    Dim objInvOnOrderDet As New clInvOnOrderDet
                    ' Columns are read by position: 0 is the part, 1 the location and 2 the sum,
                    ' matching the order of the SELECT list.
                    objInvOnOrderDet.PartNumber = CStr(drOOLS(0))
                    objInvOnOrderDet.Location = CStr(drOOLS(1))
                    ' There is no Try here. A NULL part, location or sum makes CStr or CDec
                    ' throw InvalidCastException out of SyncAllocated, and what happens to
                    ' TRANS is up to the caller.
                    objInvOnOrderDet.AllocatedQty = CDec(drOOLS(2))
                    objInvOnOrderHead.Add(objInvOnOrderDet)
                Loop
                ' Using disposes the reader even when a conversion throws out of the loop, which
                ' frees the connection before the exception reaches the caller.
                drOOLS.Close()
            End Using


            ' Resets decAlloc at every location of the affected parts before the per-location
            ' sums are written. A location with no open quantity returns no row from the query
            ' above, so without this reset it would keep its earlier figure.
            If UseDataSet = True Then
                ' The reset scope is every part that appears on any tblOrderDocDT line matching
                ' the list, with no doc-type, cleared or intType filter. Every location of each
                ' such part is reset. It can therefore reach more locations than the read above
                ' returned, and that is what leaves locations with no open quantity at zero.
                SQLZero = "UPDATE tblInvExt SET decAlloc = 0 WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE "
                SQLZero = SQLZero & strWhere
                ' The closing parenthesis ends the IN subquery; strWhere has already closed its
                ' own OR group.
                SQLZero = SQLZero & ")"
            Else

                ' Resets every location of each part on the document's lines. This includes parts
                ' the read skipped because their tblInv intType is not 1, and those stay at zero
                ' because no total is written for them.
                SQLZero = "UPDATE tblInvExt SET decAlloc = 0 WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID)"
                cmdZero.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
            End If

            cmdZero.CommandText = SQLZero

            ' The order of steps matters: zero first, then write the per-location sums, then
            ' recompute decAvail from the new decAlloc.
            cmdZero.ExecuteNonQuery()

            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                ' One UPDATE per part and location. If tblInvExt has no row for the pair,
                ' nothing changes and no row is inserted, so that quantity is not recorded
                ' anywhere.
                Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                ' AddWithValue infers the SQL type from the Decimal value, so the quantity reaches
                ' decAlloc as a number, with no text conversion.
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                ' Comes from tblOrderDocDT.strLocation and must equal tblInvExt.strLocName exactly
                ' for the row to match. With no match, nothing is updated.
                cmdInner.Parameters.AddWithValue("@SQLocation", objInvOnOrderDet.Location)
                cmdInner.ExecuteNonQuery()
            Next


            If UseDataSet = True Then
                ' Runs after the decAlloc writes so that decAvail uses the new values.
                ' Example: decOnHand 10 and decAlloc 3 give decAvail 7.
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = decOnHand - decAlloc WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE "
                ' Uses the same scope as the reset statement, so every location that was reset or
                ' rewritten gets decAvail recomputed. decOnHand itself is not changed.
                SQLZeroAvail = SQLZeroAvail & strWhere
                SQLZeroAvail = SQLZeroAvail & ")"
            Else

                ' Recomputes every location row of the document's parts from decOnHand and the new
                ' decAlloc. A location whose decAlloc was reset to 0 ends with decAvail equal to
                ' decOnHand.
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = decOnHand - decAlloc WHERE strPartNumber IN " & _
                                        "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                        "WHERE strOrdDocID = @SQstrOrdDocID)"
                cmdZeroAvail.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvail.CommandText = SQLZeroAvail


            cmdZeroAvail.ExecuteNonQuery()

            ' The per-location totals are written. A new list now collects part-level totals,
            ' in which Location stays Nothing.
            objInvOnOrderHead = New clInvOnOrderHeader

            ' Part-level pass: the same sources and filters as the per-location read, summed
            ' without the location column.
            If UseDataSet = True Then
                ' Grouping by part alone totals across locations. Example: open remaining
                ' quantities of 4 at one location and 6 at another give a single row of 10 for the
                ' part.
                SQLAlloc = "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS Expr1 FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE "
                SQLAlloc = SQLAlloc & strWhere
                SQLAlloc = SQLAlloc & " AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType = 1) " & _
                                        "AND (tblOrderDocDT.strPartNumber IN " & _
                                        "(SELECT strPartNumber FROM tblInv " & _
                                        "WHERE intType = 1)) " & _
                                        "GROUP BY tblOrderDocDT.strPartNumber"
            Else

                ' As in the per-location read, the document only selects the parts, and the sums
                ' cover every open intDocType 1 document that holds them.
                SQLAlloc = "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS Expr1 FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE (tblOrderDocDT.strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID)) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType = 1) " & _
                                    "AND (tblOrderDocDT.strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblInv " & _
                                    "WHERE intType = 1)) " & _
                                    "GROUP BY tblOrderDocDT.strPartNumber"
                cmdAllocated.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdAllocated.CommandText = SQLAlloc

            ' Runs after cmdZeroAvail has finished, so no other reader is open on cn, which a
            ' connection without MARS requires.
            Using drOO As SqlDataReader = cmdAllocated.ExecuteReader
                Do While drOO.Read
                    Dim objInvOnOrderDet As New clInvOnOrderDet
                    objInvOnOrderDet.PartNumber = CStr(drOO(0))
                    ' Only two columns come back here: 0 is the part and 1 the sum. Location stays
                    ' Nothing.
                    objInvOnOrderDet.AllocatedQty = CDec(drOO(1))
                    objInvOnOrderHead.Add(objInvOnOrderDet)
                Loop
                drOO.Close()
            End Using


            ' The same zero-then-set order, applied to the part-level columns in tblInv.
            If UseDataSet = True Then
                ' Resets decSumAlloc for the same part scope as the tblInvExt reset, before the
                ' part-level totals are written.
                SQLZero1 = "UPDATE tblInv SET decSumAlloc = 0 WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE "
                SQLZero1 = SQLZero1 & strWhere
                SQLZero1 = SQLZero1 & ")"
            Else

                ' Covers the document's parts regardless of intType. A part the read did not count
                ' keeps decSumAlloc at zero.
                SQLZero1 = "UPDATE tblInv SET decSumAlloc = 0 WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID)"
                cmdAllocateOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdAllocateOO.CommandText = SQLZero1

            cmdAllocateOO.ExecuteNonQuery()


            ' One UPDATE per part total. A part with no tblInv row simply matches nothing, and no
            ' error is raised.
            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                Dim cmdInner As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO WHERE strPartNumber = @SQPart", cn, TRANS)
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                cmdInner.ExecuteNonQuery()
            Next

            If UseDataSet = True Then
                ' Example: decSumOnHand 20 and a new decSumAlloc of 10 give decSumAvail 10. This
                ' must run after the loop above, or it would use the zero just written.
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = decSumOnHand - decSumAlloc WHERE strPartNumber IN " & _
                                    "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE "
                SQLZeroAvail1 = SQLZeroAvail1 & strWhere
                SQLZeroAvail1 = SQLZeroAvail1 & ")"
            Else

                ' Recomputes the document's parts in tblInv from decSumOnHand and the decSumAlloc
                ' written above.
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = decSumOnHand - decSumAlloc WHERE strPartNumber IN " & _
                                        "(SELECT strPartNumber FROM tblOrderDocDT " & _
                                        "WHERE strOrdDocID = @SQstrOrdDocID)"
                cmdZeroAvailOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvailOO.CommandText = SQLZeroAvail1

            cmdZeroAvailOO.ExecuteNonQuery()

            ' Covers parts in the dataset that got no part-level row from the query above. The
            ' set loops gave them no value. The zeroing statements only reach parts that
            ' appear in the detail tables they select from. This pass writes zero allocation,
            ' with available equal to on hand, for the location given in column 1.
            If UseDataSet = True Then
                ' A second reader starts again at the first row of the first table, independent of
                ' the reader closed earlier.
                Dim TDRFullSet As DataTableReader = myDataSet.CreateDataReader
                Dim blPresent As Boolean
                If TDRFullSet.HasRows Then
                    Do While (TDRFullSet.Read() = True)
                        ' Reset for every dataset row; without it, one match would mark all later
                        ' rows as present.
                        blPresent = False
                        ' Compares against the part-level list, so a part with an open total at
                        ' any location counts as present, and then neither its location row nor
                        ' its part row is touched here. Each dataset row scans the whole list, so
                        ' the work grows with rows times entries.
                        For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                            ' Matching is by part number only; the location is used just for
                            ' the tblInvExt update. The loop keeps scanning after a match,
                            ' which does not change the outcome.
                            If CStr(TDRFullSet(0)) = objInvOnOrderDet.PartNumber Then
                                blPresent = True
                            End If
                        Next
                        ' Reached only for a part with no part-level total, for example a part
                        ' with no open intDocType 1 line at all.
                        If blPresent = False Then
                            ' Sets both columns in one statement. With decOnHand 8 the row ends
                            ' with decAlloc 0 and decAvail 8, whatever the earlier recompute
                            ' wrote.
                            Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO, decAvail = decOnHand WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                            cmdInner.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            ' Column 1 must exist and hold a value. A one-column table makes
                            ' TDRFullSet(1) throw, and a DBNull makes CStr throw
                            ' InvalidCastException.
                            cmdInner.Parameters.AddWithValue("@SQLocation", CStr(TDRFullSet(1)))
                            cmdInner.ExecuteNonQuery()

                            ' Runs once per dataset row of the part. A part listed at several
                            ' locations therefore gets the same part-level reset several times,
                            ' each with the same result.
                            Dim cmdInner1 As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO, decSumAvail = decSumOnHand WHERE strPartNumber = @SQPart", cn, TRANS)
                            cmdInner1.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner1.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            cmdInner1.ExecuteNonQuery()
                        End If
                    Loop
                End If
                TDRFullSet.Close()
            End If
        End If

        ' Schema 1324. Open order lines of intDocType 1 or 3 count, for parts with intType 1
        ' and bitOtherCmp 0. Open internal requisitions and workshop jobs with JobStatusType 2
        ' also count. Available additionally subtracts decManuf, and every tblInv write stamps
        ' dteLastUpdated.
        If DatabaseVersion >= 1324 And DatabaseVersion < 1325 Then
            ' Same step sequence as the earlier branch. Only the sources, filters and formulas
            ' differ, as noted where each first appears.
            cn = connection

            objInvOnOrderHead = New clInvOnOrderHeader


            SQL = ""
            strWhere = ""
            strWhereIRD = ""
            strWhereWSP = ""
            SQLZero = ""
            SQLAlloc = ""
            SQLZero1 = ""
            SQLZeroAvail = ""
            SQLZeroAvail1 = ""
            cmdOOLS = New SqlCommand
            cmdZero = New SqlCommand
            cmdAllocated = New SqlCommand
            cmdAllocateOO = New SqlCommand
            cmdZeroAvail = New SqlCommand
            cmdZeroAvailOO = New SqlCommand

            cmdOOLS.Connection = cn
            cmdZero.Connection = cn
            cmdAllocated.Connection = cn
            cmdAllocateOO.Connection = cn
            cmdZeroAvail.Connection = cn
            cmdZeroAvailOO.Connection = cn

            cmdOOLS.Transaction = TRANS
            cmdZero.Transaction = TRANS
            cmdAllocated.Transaction = TRANS
            cmdAllocateOO.Transaction = TRANS
            cmdZeroAvail.Transaction = TRANS
            cmdZeroAvailOO.Transaction = TRANS

            ' Part-set mode. DocNumber plays no part in the SQL of this path; the binding of
            ' @SQstrOrdDocID on cmdAllocated further down is not referenced by that SQL.
            If UseDataSet = True Then
                Dim intCounter As Integer = 0
                Dim TDR As DataTableReader = myDataSet.CreateDataReader

                ' Each string opens its own parenthesised OR group. All three carry the same
                ' number of tests and the same parameter names.
                strWhere = "("
                strWhereIRD = "("
                strWhereWSP = "("
                If TDR.HasRows Then
                    Do While (TDR.Read() = True)
                        ' Example with two rows: strWhere becomes "(tblOrderDocDT.strPartNumber =
                        ' @SQstrPartNumber0 OR tblOrderDocDT.strPartNumber = @SQstrPartNumber1) ",
                        ' and strWhereIRD and strWhereWSP differ only in the column before each
                        ' equals sign.
                        strWhere = strWhere & "tblOrderDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "
                        ' The same numbered parameters are reused against the requisition
                        ' detail table. Only the column prefix differs.
                        strWhereIRD = strWhereIRD & "tblInvIntReqDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "
                        ' tblWSProcessDocDT names its column PartNumber, without the str
                        ' prefix used by the other detail tables.
                        strWhereWSP = strWhereWSP & "tblWSProcessDocDT.PartNumber = @SQstrPartNumber" & intCounter & " OR "

                        ' One parameter set per command serves all three filters, since the three
                        ' strings use the same names.
                        cmdOOLS.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZero.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocated.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocateOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvail.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvailOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))

                        intCounter = intCounter + 1
                    Loop
                    ' Each string ends in the same four-character " OR ", so the same trim applies
                    ' to all three.
                    strWhere = Mid(strWhere, 1, Len(strWhere) - 4)
                    strWhereIRD = Mid(strWhereIRD, 1, Len(strWhereIRD) - 4)
                    strWhereWSP = Mid(strWhereWSP, 1, Len(strWhereWSP) - 4)
                Else
                    ' An empty table gives "(1 = 0)" in all three groups, so every leg of every
                    ' statement returns or updates nothing.
                    strWhere = strWhere & "1 = 0"
                    strWhereIRD = strWhereIRD & "1 = 0"
                    strWhereWSP = strWhereWSP & "1 = 0"
                End If
                TDR.Close()
                strWhere = strWhere & ") "
                strWhereIRD = strWhereIRD & ") "
                strWhereWSP = strWhereWSP & ") "

                ' Each source is summed per part and location inside the derived table Z. The
                ' outer GROUP BY then adds the sources together, so the reader returns one row
                ' per part and location. Example: 4 on open orders, 3 on requisitions and 2 on
                ' workshop jobs give a single row of 9.
                SQL = "SELECT z.strPartNumber, z.strLocation, SUM(z.decQty) FROM ("

                ' Order leg: compared with the earlier branch, it also takes intDocType 3 and
                ' requires bitOtherCmp 0 on the part.
                SQL = SQL & "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE "
                SQL = SQL & strWhere
                SQL = SQL & " AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1 AND bitOtherCmp = 0)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation "

                ' UNION ALL, not UNION. Two sources can yield an identical part, location and
                ' quantity. UNION would merge them into one row before the outer SUM. For
                ' example, an order line of 5 and a requisition of 5 for the same part and
                ' location must total 10, not 5.
                SQL = SQL & " UNION ALL "

                ' Requisition leg: the quantity is the full decQty of each line, not a remaining
                ' figure. The location comes from the requisition header, so all lines of one
                ' requisition count at one location. Only uncleared requisitions count, and the
                ' part is not filtered by intType.
                SQL = SQL & "SELECT tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName AS strLocation, SUM(tblInvIntReqDocDT.decQty) AS decQty FROM tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                            "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                            "WHERE "
                SQL = SQL & strWhereIRD
                SQL = SQL & " AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName "

                SQL = SQL & " UNION ALL "

                ' Workshop leg: the location comes from each detail line and the quantity is
                ' QtyRemaining. Only uncleared jobs with JobStatusType 2 count.
                SQL = SQL & "SELECT tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location AS strLocation, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                           "on tblWSProcessDocDT.ProcessDocID = tblWSProcessDoc.ProcessDocID " & _
                           "WHERE "
                SQL = SQL & strWhereWSP
                SQL = SQL & " AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location" & _
                        ") Z GROUP BY Z.strPartNumber, Z.strLocation"


            Else
                ' Single-document mode: each of the three legs gets its own IN subquery naming the
                ' parts of DocNumber, read from the table that allocationSource selects.
                SQL = "SELECT z.strPartNumber, z.strLocation, SUM(z.decQty) FROM ("
                SQL = SQL & "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE (tblOrderDocDT.strPartNumber IN ("

                ' For OpenOrder the document ID is looked up in order detail lines; for
                ' OpenRequistion it is looked up in requisition detail lines. Every leg and
                ' every later statement repeats the same choice so that all of them cover the
                ' same parts.
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    ' The statement is complete only when allocationSource is OpenOrder or
                    ' OpenRequistion. For any other value neither branch appends a subquery, the
                    ' IN list stays empty, and execution throws SqlException.
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                        "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    ' With OpenRequistion, the requisition's parts also drive the order leg, so
                    ' open order lines for those parts are totalled too.
                    SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQL = SQL & ")) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1 AND bitOtherCmp = 0)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation "

                SQL = SQL & " UNION ALL "

                ' Same requisition leg as the part-set query, restricted by the document's parts
                ' instead of by the numbered parameters.
                SQL = SQL & "SELECT tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName AS strLocation, sum(tblInvIntReqDocDT.decQty) AS decQty from tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE (tblInvIntReqDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                            "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                            "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQL = SQL & ")) AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName "

                SQL = SQL & "UNION ALL "

                SQL = SQL & "SELECT tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location AS strLocation, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                    "ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                    "WHERE (tblWSProcessDocDT.PartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                            "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                            "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQL = SQL & ")) AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location" & _
                        ") Z GROUP BY Z.strPartNumber, Z.strLocation"
                ' Only the single-document SQL uses @SQstrOrdDocID in this branch; the
                ' part-set query is bound entirely by the numbered part parameters.
                cmdOOLS.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
            End If

            cmdOOLS.CommandText = SQL
            ' Runs the three-source query; its rows are buffered into the list before any write.
            Using drOOLS As SqlDataReader = cmdOOLS.ExecuteReader()
                Do While drOOLS.Read
                    ' CStr and CDec throw on DBNull, for example when a location or a SUM
                    ' comes back NULL. The empty Catch skips that row and reading continues.
                    ' Such a part and location keeps the zero written by cmdZero below.
                    Try
                        Dim objInvOnOrderDet As New clInvOnOrderDet
                        objInvOnOrderDet.PartNumber = CStr(drOOLS(0))
                        objInvOnOrderDet.Location = CStr(drOOLS(1))
                        objInvOnOrderDet.AllocatedQty = CDec(drOOLS(2))
                        objInvOnOrderHead.Add(objInvOnOrderDet)
                    Catch
                    End Try
                Loop
                drOOLS.Close()
            End Using


            If UseDataSet = True Then
                ' The IN list unions part numbers from all three detail tables. A part
                ' referenced only by a requisition or a workshop job is therefore reset as
                ' well. Duplicate part numbers from UNION ALL have no effect inside IN.
                SQLZero = "UPDATE tblInvExt SET decAlloc = 0 "

                ' Each subquery reads the bare detail table with no cleared or status filter, so
                ' parts that appear only on cleared documents are reset too.
                SQLZero = SQLZero & "WHERE strPartNumber IN (SELECT strPartNumber FROM tblOrderDocDT " & _
                                "WHERE "
                SQLZero = SQLZero & strWhere

                SQLZero = SQLZero & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                "WHERE "
                SQLZero = SQLZero & strWhereIRD

                SQLZero = SQLZero & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT " & _
                                "WHERE "
                SQLZero = SQLZero & strWhereWSP

                SQLZero = SQLZero & ")"
            Else

                ' For one document, the reset scope is only that document's parts, looked up in
                ' the table that allocationSource selects.
                SQLZero = "UPDATE tblInvExt SET decAlloc = 0 WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLZero = SQLZero & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLZero = SQLZero & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If
                SQLZero = SQLZero & ")"
                cmdZero.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
            End If

            cmdZero.CommandText = SQLZero

            ' The reset runs after the reader above is closed and before the totals loop, in the
            ' same zero-then-set order as the earlier branch.
            cmdZero.ExecuteNonQuery()

            ' Writes the combined total of all three sources. A part and location whose row was
            ' skipped by the Catch above keeps the zero.
            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                cmdInner.Parameters.AddWithValue("@SQLocation", objInvOnOrderDet.Location)
                cmdInner.ExecuteNonQuery()
            Next

            If UseDataSet = True Then
                ' Example: decOnHand 10, decAlloc 3 and decManuf 2 give decAvail 5.
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = (decOnHand - decAlloc) - decManuf WHERE strPartNumber IN ("
                ' Same three-table scope as the reset, so every location that was reset gets
                ' decAvail recomputed with the manufacturing deduction.
                SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhere

                SQLZeroAvail = SQLZeroAvail & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                            "WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhereIRD

                SQLZeroAvail = SQLZeroAvail & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT " & _
                            "WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhereWSP

                SQLZeroAvail = SQLZeroAvail & ")"
            Else

                ' Example: decOnHand 10, a new decAlloc of 0 and decManuf 4 give decAvail 6.
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = (decOnHand - decAlloc) - decManuf WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                        "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                    "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If
                SQLZeroAvail = SQLZeroAvail & ")"
                cmdZeroAvail.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvail.CommandText = SQLZeroAvail


            cmdZeroAvail.ExecuteNonQuery()

            objInvOnOrderHead = New clInvOnOrderHeader

            If UseDataSet = True Then
                ' The same sources as the per-location query, summed per part only. The totals
                ' feed decSumAlloc in tblInv.
                SQLAlloc = "SELECT z.strPartNumber, SUM(z.decQty) FROM ("
                ' Order leg grouped by part only, with the same doc-type and part filters as the
                ' per-location query.
                SQLAlloc = SQLAlloc & "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE "
                SQLAlloc = SQLAlloc & strWhere
                SQLAlloc = SQLAlloc & " AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                                        "AND (tblOrderDocDT.strPartNumber IN (SELECT strPartNumber FROM tblInv " & _
                                    "WHERE intType = 1 AND bitOtherCmp = 0)) " & _
                                        "GROUP BY tblOrderDocDT.strPartNumber "
                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblInvIntReqDocDT.strPartNumber, SUM(tblInvIntReqDocDT.decQty) AS decQty FROM tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "ON tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE "
                SQLAlloc = SQLAlloc & strWhereIRD
                SQLAlloc = SQLAlloc & " AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblWSProcessDocDT.PartNumber, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                    "ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                    "WHERE "
                SQLAlloc = SQLAlloc & strWhereWSP
                SQLAlloc = SQLAlloc & " AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber) Z GROUP BY Z.strPartNumber"
            Else
                ' Single-document part-level query. Each leg repeats the document lookup chosen by
                ' allocationSource, matching the per-location query so that both passes cover the
                ' same parts.
                SQLAlloc = "SELECT Z.strPartNumber, SUM(Z.decQty) FROM ("
                SQLAlloc = SQLAlloc & "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE (tblOrderDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                    "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQLAlloc = SQLAlloc & ")) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                                        "AND (tblOrderDocDT.strPartNumber IN (SELECT strPartNumber FROM tblInv " & _
                                    "WHERE intType = 1 AND bitOtherCmp = 0)) " & _
                                        "GROUP BY tblOrderDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblInvIntReqDocDT.strPartNumber, sum(tblInvIntReqDocDT.decQty) AS decQty from tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE (tblInvIntReqDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQLAlloc = SQLAlloc & ")) AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblWSProcessDocDT.PartNumber, sum(tblWSProcessDocDT.QtyRemaining) AS decQty from tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                    "ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                    "WHERE (tblWSProcessDocDT.PartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If

                SQLAlloc = SQLAlloc & ")) AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber"

                SQLAlloc = SQLAlloc & ") Z GROUP BY Z.strPartNumber"
            End If

            cmdAllocated.CommandText = SQLAlloc
            ' Bound here for both paths, because the single-document branch above adds no
            ' @SQstrOrdDocID to cmdAllocated. The part-set SQL does not reference it.
            cmdAllocated.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            ' Rows whose part or sum cannot be converted are skipped, so that part keeps the
            ' decSumAlloc of zero written by the reset below.
            Using drOO As SqlDataReader = cmdAllocated.ExecuteReader
                Do While drOO.Read
                    Try
                        Dim objInvOnOrderDet As New clInvOnOrderDet
                        objInvOnOrderDet.PartNumber = CStr(drOO(0))
                        objInvOnOrderDet.AllocatedQty = CDec(drOO(1))
                        objInvOnOrderHead.Add(objInvOnOrderDet)
                    Catch
                    End Try
                Loop
                drOO.Close()
            End Using

            If UseDataSet = True Then

                ' Every write to tblInv in this branch also sets dteLastUpdated to the
                ' server's GetDate().
                SQLZero1 = "UPDATE tblInv SET decSumAlloc = 0, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                ' The IN list combines part numbers from the three detail tables, mirroring the
                ' tblInvExt reset so that both tables are reset for the same parts.
                SQLZero1 = SQLZero1 & "SELECT strPartNumber FROM tblOrderDocDT WHERE "

                SQLZero1 = SQLZero1 & strWhere

                SQLZero1 = SQLZero1 & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT WHERE "

                SQLZero1 = SQLZero1 & strWhereIRD

                SQLZero1 = SQLZero1 & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT WHERE "

                SQLZero1 = SQLZero1 & strWhereWSP

                SQLZero1 = SQLZero1 & ")"
            Else

                ' Single-document reset of decSumAlloc, scoped to the same document lookup as the
                ' tblInvExt reset.
                SQLZero1 = "UPDATE tblInv SET decSumAlloc = 0, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLZero1 = SQLZero1 & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLZero1 = SQLZero1 & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                     "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If
                SQLZero1 = SQLZero1 & ")"
                cmdAllocateOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdAllocateOO.CommandText = SQLZero1

            cmdAllocateOO.ExecuteNonQuery()


            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                ' Each total replaces decSumAlloc and refreshes dteLastUpdated for that part.
                Dim cmdInner As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                cmdInner.ExecuteNonQuery()
            Next

            If UseDataSet = True Then
                ' Example: decSumOnHand 30, decSumAlloc 12 and decSumManuf 5 give decSumAvail 13.
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = (decSumOnHand - decSumAlloc) - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblOrderDocDT WHERE "


                SQLZeroAvail1 = SQLZeroAvail1 & strWhere

                SQLZeroAvail1 = SQLZeroAvail1 & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT WHERE "

                SQLZeroAvail1 = SQLZeroAvail1 & strWhereIRD

                SQLZeroAvail1 = SQLZeroAvail1 & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT WHERE "

                SQLZeroAvail1 = SQLZeroAvail1 & strWhereWSP

                SQLZeroAvail1 = SQLZeroAvail1 & ")"
            Else

                ' Recomputes the document's parts after the part-level writes, using the same
                ' lookup as the reset.
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = (decSumOnHand - decSumAlloc) - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                        "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                     "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If
                SQLZeroAvail1 = SQLZeroAvail1 & ")"
                cmdZeroAvailOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvailOO.CommandText = SQLZeroAvail1

            cmdZeroAvailOO.ExecuteNonQuery()

            If UseDataSet = True Then
                ' Same catch-up pass as in the earlier branch, now writing the formulas that
                ' deduct manufacturing.
                Dim TDRFullSet As DataTableReader = myDataSet.CreateDataReader
                Dim blPresent As Boolean
                If TDRFullSet.HasRows Then
                    Do While (TDRFullSet.Read() = True)
                        blPresent = False
                        For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                            ' A row matches when its column 0 text equals a part number read back
                            ' from the server under VB string comparison.
                            If CStr(TDRFullSet(0)) = objInvOnOrderDet.PartNumber Then
                                blPresent = True
                            End If
                        Next
                        If blPresent = False Then
                            ' With allocation at zero, available reduces to decOnHand -
                            ' decManuf, which matches the formula used by the recompute
                            ' statements above.
                            Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO, decAvail = decOnHand - decManuf WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                            cmdInner.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            cmdInner.Parameters.AddWithValue("@SQLocation", CStr(TDRFullSet(1)))
                            cmdInner.ExecuteNonQuery()

                            ' This part-level counterpart gives decSumAvail the same
                            ' treatment: decSumOnHand - decSumManuf with decSumAlloc at zero.
                            Dim cmdInner1 As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO, decSumAvail = decSumOnHand - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                            cmdInner1.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner1.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            cmdInner1.ExecuteNonQuery()
                        End If
                    Loop
                End If
                TDRFullSet.Close()
            End If
        End If

        ' Schema 1325 and above. It counts the same sources as 1324 plus open transfer orders
        ' (tblInvTrfOrdDoc) and order BOM component lines (tblOrderDocDTBOM). Parts with
        ' bitAutoBuild set are left out of the order-line leg of both queries.
        ' For a single document, decAlloc and decSumAlloc of its parts are reset before the
        ' totals are written, as in the earlier branches.
        If DatabaseVersion >= 1325 Then
            ' Same step sequence again, with five sources. Part-set and single-document modes
            ' differ not only in filtering but also in whether a reset runs, as described at the
            ' reset below.
            cn = connection

            objInvOnOrderHead = New clInvOnOrderHeader


            ' Four filter strings this time, one per detail table, including transfer orders.
            SQL = ""
            strWhere = ""
            strWhereIRD = ""
            strWhereITOD = ""
            strWhereWSP = ""
            SQLAlloc = ""
            SQLZeroAvail = ""
            SQLZeroAvail1 = ""
            cmdOOLS = New SqlCommand
            cmdZero = New SqlCommand
            cmdAllocated = New SqlCommand
            cmdAllocateOO = New SqlCommand
            cmdZeroAvail = New SqlCommand
            cmdZeroAvailOO = New SqlCommand

            cmdOOLS.Connection = cn
            cmdZero.Connection = cn
            cmdAllocated.Connection = cn
            cmdAllocateOO.Connection = cn
            cmdZeroAvail.Connection = cn
            cmdZeroAvailOO.Connection = cn

            cmdOOLS.Transaction = TRANS
            cmdZero.Transaction = TRANS
            cmdAllocated.Transaction = TRANS
            cmdAllocateOO.Transaction = TRANS
            cmdZeroAvail.Transaction = TRANS
            cmdZeroAvailOO.Transaction = TRANS

            ' Part-set mode. Besides the numbered part parameters, the BOM leg binds DocNumber, so
            ' DocNumber still affects the totals here.
            If UseDataSet = True Then
                Dim intCounter As Integer = 0
                Dim TDR As DataTableReader = myDataSet.CreateDataReader

                strWhere = "("
                strWhereIRD = "("
                strWhereITOD = "("
                strWhereWSP = "("
                If TDR.HasRows Then
                    Do While (TDR.Read() = True)
                        strWhere = strWhere & "tblOrderDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "
                        strWhereIRD = strWhereIRD & "tblInvIntReqDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "
                        ' The transfer-order detail lines are filtered by the same numbered
                        ' parameters. The BOM leg takes no part-set filter at all.
                        strWhereITOD = strWhereITOD & "tblInvTrfOrdDocDT.strPartNumber = @SQstrPartNumber" & intCounter & " OR "
                        strWhereWSP = strWhereWSP & "tblWSProcessDocDT.PartNumber = @SQstrPartNumber" & intCounter & " OR "

                        cmdOOLS.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZero.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocated.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdAllocateOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvail.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))
                        cmdZeroAvailOO.Parameters.AddWithValue("@SQstrPartNumber" & intCounter, CStr(TDR(0)))

                        intCounter = intCounter + 1
                    Loop
                    strWhere = Mid(strWhere, 1, Len(strWhere) - 4)
                    strWhereIRD = Mid(strWhereIRD, 1, Len(strWhereIRD) - 4)
                    strWhereITOD = Mid(strWhereITOD, 1, Len(strWhereITOD) - 4)
                    strWhereWSP = Mid(strWhereWSP, 1, Len(strWhereWSP) - 4)
                Else
                    ' An empty table gives "(1 = 0)" in all four groups. The BOM leg still runs,
                    ' because it filters only on DocNumber.
                    strWhere = strWhere & "1 = 0"
                    strWhereIRD = strWhereIRD & "1 = 0"
                    strWhereITOD = strWhereITOD & "1 = 0"
                    strWhereWSP = strWhereWSP & "1 = 0"
                End If
                TDR.Close()
                strWhere = strWhere & ") "
                strWhereIRD = strWhereIRD & ") "
                strWhereITOD = strWhereITOD & ") "
                strWhereWSP = strWhereWSP & ") "

                SQL = "SELECT z.strPartNumber, z.strLocation, SUM(z.decQty) FROM ("

                ' Order leg, with bitAutoBuild added to the part filter used in the previous
                ' branch.
                SQL = SQL & "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE "
                SQL = SQL & strWhere
                ' Parts with bitAutoBuild set are excluded from this order-line leg. The BOM
                ' leg that follows adds rows from tblOrderDocDTBOM for the document.
                SQL = SQL & " AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1 AND bitOtherCmp = 0 AND bitAutoBuild = 0)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation "

                SQL = SQL & " UNION ALL "

                ' Adds component quantities from tblOrderDocDTBOM, tied to their order line by
                ' intMainLineNo = intLineNo. This leg filters by the single document ID, not
                ' by the part set. That is why @SQstrOrdDocID is also bound on cmdOOLS in the
                ' part-set path.
                SQL = SQL & " SELECT tblOrderDocDTBOM.strPartItemNumber,tblOrderDocDTBOM.strLocName,SUM(tblOrderDocDTBOM.decQty) AS decQty FROM tblOrderDoc inner join tblOrderDocDT on tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID inner join tblOrderDocDTBOM on tblOrderDocDTBOM.strOrdDocID = tblOrderDocDT.strOrdDocID AND tblOrderDocDTBOM.intMainLineNo = tblOrderDocDT.intLineNo WHERE tblOrderDoc.bitCleared = 0 and tblOrderDoc.strOrdDocID = @SQstrOrdDocID GROUP BY tblOrderDocDTBOM.strPartItemNumber,tblOrderDocDTBOM.strLocName"

                SQL = SQL & " UNION ALL "

                ' Requisition leg, unchanged from the previous branch.
                SQL = SQL & "SELECT tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName AS strLocation, SUM(tblInvIntReqDocDT.decQty) AS decQty FROM tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                            "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                            "WHERE "
                SQL = SQL & strWhereIRD
                SQL = SQL & " AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName "

                SQL = SQL & " UNION ALL "

                ' Transfer orders contribute their remaining quantity, decQtyRemaining,
                ' grouped by the location on the transfer header.
                SQL = SQL & "SELECT tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strLocName AS strLocation, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS decQty FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc " & _
                    "on tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " & _
                    "WHERE "
                SQL = SQL & strWhereITOD
                SQL = SQL & " AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strLocName "

                SQL = SQL & " UNION ALL "

                ' Workshop leg, unchanged from the previous branch.
                SQL = SQL & "SELECT tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location AS strLocation, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                            "on tblWSProcessDocDT.ProcessDocID = tblWSProcessDoc.ProcessDocID " & _
                            "WHERE "
                SQL = SQL & strWhereWSP
                SQL = SQL & " AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location" & _
                        ") Z GROUP BY Z.strPartNumber, Z.strLocation"
                ' The BOM leg references @SQstrOrdDocID, so the part-set query needs it as
                ' well. DocNumber is bound exactly as passed.
                cmdOOLS.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)


            Else
                ' Single-document mode with five legs. The order, requisition, transfer and
                ' workshop legs receive the same document lookup, and the BOM leg filters on the
                ' document ID directly.
                SQL = "SELECT z.strPartNumber, z.strLocation, SUM(z.decQty) FROM ("
                SQL = SQL & "SELECT tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                        "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                        "WHERE (tblOrderDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                        "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    ' With OpenRequistion, IsFromIBT switches the lookup from requisition
                    ' details to transfer-order details in tblInvTrfOrdDocDT. With OpenOrder
                    ' it has no effect. The same switch is repeated in each leg below.
                    If IsFromIBT Then
                        ' With IsFromIBT, the document ID is looked up as a transfer-order ID in
                        ' strInvTrfOrdDocID.
                        SQL = SQL & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                ' bitAutoBuild 0 keeps auto-build parts out of the order leg. Their component
                ' lines enter through the BOM leg that follows, if the document has any.
                SQL = SQL & ")) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                        "AND (tblOrderDocDT.strPartNumber IN " & _
                        "(SELECT strPartNumber FROM tblInv " & _
                        "WHERE intType = 1 AND bitOtherCmp = 0 AND bitAutoBuild = 0)) " & _
                        "GROUP BY tblOrderDocDT.strPartNumber, tblOrderDocDT.strLocation "

                SQL = SQL & " UNION ALL "

                ' The BOM leg is the same in both modes. It joins each BOM row to its order line
                ' by intMainLineNo and intLineNo, sums decQty per component part and location, and
                ' applies no intType or intDocType filter. With OpenRequistion the ID is still
                ' compared with strOrdDocID, so this leg contributes only when an order has that
                ' ID.
                SQL = SQL & " SELECT tblOrderDocDTBOM.strPartItemNumber,tblOrderDocDTBOM.strLocName,SUM(tblOrderDocDTBOM.decQty) AS decQty FROM tblOrderDoc inner join tblOrderDocDT on tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID inner join tblOrderDocDTBOM on tblOrderDocDTBOM.strOrdDocID = tblOrderDocDT.strOrdDocID AND tblOrderDocDTBOM.intMainLineNo = tblOrderDocDT.intLineNo WHERE tblOrderDoc.bitCleared = 0 and tblOrderDoc.strOrdDocID = @SQstrOrdDocID GROUP BY tblOrderDocDTBOM.strPartItemNumber,tblOrderDocDTBOM.strLocName"


                SQL = SQL & " UNION ALL "


                SQL = SQL & "SELECT tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName AS strLocation, sum(tblInvIntReqDocDT.decQty) AS decQty from tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE (tblInvIntReqDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQL = SQL & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If

                SQL = SQL & ")) AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber, tblInvIntReqDoc.strLocName "

                SQL = SQL & " UNION ALL "

                ' Transfer leg: the remaining quantity decQtyRemaining at the transfer header's
                ' location, for uncleared transfers.
                SQL = SQL & "SELECT tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strLocName AS strLocation, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS decQty FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc " & _
                    "ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " & _
                    "WHERE (tblInvTrfOrdDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQL = SQL & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If

                SQL = SQL & ")) AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strLocName "

                SQL = SQL & " UNION ALL "

                ' Workshop leg for a single document: uncleared JobStatusType 2 jobs for the
                ' looked-up parts.
                SQL = SQL & "SELECT tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location AS strLocation, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                                    "WHERE (tblWSProcessDocDT.PartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQL = SQL & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQL = SQL & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQL = SQL & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If

                SQL = SQL & ")) AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber, tblWSProcessDocDT.Location" & _
                        ") Z GROUP BY Z.strPartNumber, Z.strLocation"
                ' One binding serves every occurrence of @SQstrOrdDocID in the statement, however
                ' many legs repeat it.
                cmdOOLS.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
            End If


            cmdOOLS.CommandText = SQL
            Using drOOLS As SqlDataReader = cmdOOLS.ExecuteReader()
                Do While drOOLS.Read
                    ' A row that fails conversion is skipped.
                    Try
                        Dim objInvOnOrderDet As New clInvOnOrderDet
                        objInvOnOrderDet.PartNumber = CStr(drOOLS(0))
                        objInvOnOrderDet.Location = CStr(drOOLS(1))
                        objInvOnOrderDet.AllocatedQty = CDec(drOOLS(2))
                        objInvOnOrderHead.Add(objInvOnOrderDet)
                    Catch
                    End Try
                Loop
                ' The list now holds one entry per part and location with any open quantity from
                ' the five sources.
                drOOLS.Close()
            End Using

            ' A part or location with no open quantity returns no row above, so without this
            ' reset it would keep its earlier figure.
            If UseDataSet = False Then
                ' Reset scope for an order: the parts on its lines plus the component parts on its
                ' BOM rows. For a requisition, IsFromIBT is tested first so the transfer lookup
                ' wins; the plain requisition lookup runs only when IsFromIBT is False.
                SQLZero = "SELECT strPartNumber FROM tblOrderDocDT WHERE strOrdDocID = @SQstrOrdDocID UNION ALL SELECT strPartItemNumber FROM tblOrderDocDTBOM WHERE strOrdDocID = @SQstrOrdDocID"
                ' And evaluates both operands here; both are plain Booleans, so the result equals
                ' that of AndAlso.
                If allocationSource = mEnums.PL_AllocationSource.OpenRequistion And IsFromIBT Then
                    SQLZero = "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    SQLZero = "SELECT strPartNumber FROM tblInvIntReqDocDT WHERE strInvIntReqDocID = @SQstrOrdDocID"
                End If
                ' The same subquery text feeds both resets, so tblInvExt and tblInv are reset for
                ' identical parts.
                cmdZero.CommandText = "UPDATE tblInvExt SET decAlloc = 0 WHERE strPartNumber IN (" & SQLZero & ")"
                ' Each command needs its own copy of the parameter. The subquery may name it
                ' twice, and one binding covers both.
                cmdZero.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
                cmdZero.ExecuteNonQuery()
                ' This reset does not set dteLastUpdated. The part-level writes below set it for
                ' parts that get a total.
                cmdAllocateOO.CommandText = "UPDATE tblInv SET decSumAlloc = 0 WHERE strPartNumber IN (" & SQLZero & ")"
                cmdAllocateOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)
                ' Both resets happen after the per-location reader is closed and before the
                ' tblInvExt totals loop, so the part-level reset also comes before the part-level
                ' writes further down.
                cmdAllocateOO.ExecuteNonQuery()
            End If

            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                ' The query above already totals every open source of the part and location,
                ' so the total replaces the stored decAlloc, as in the earlier branches.
                Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                cmdInner.Parameters.AddWithValue("@SQLocation", objInvOnOrderDet.Location)
                cmdInner.ExecuteNonQuery()
            Next

            ' Part-set recompute scope: parts listed in any of the four detail tables. BOM
            ' component parts are included only if they also appear in one of those tables.
            If UseDataSet = True Then
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = (decOnHand - decAlloc) - decManuf WHERE strPartNumber IN ("
                SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblOrderDocDT WHERE  "
                SQLZeroAvail = SQLZeroAvail & strWhere

                SQLZeroAvail = SQLZeroAvail & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhereIRD

                SQLZeroAvail = SQLZeroAvail & " UNION ALL SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhereITOD

                SQLZeroAvail = SQLZeroAvail & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT WHERE "
                SQLZeroAvail = SQLZeroAvail & strWhereWSP

                SQLZeroAvail = SQLZeroAvail & ")"
            Else

                ' Single-document recompute of decAvail, from decOnHand, the new decAlloc and
                ' decManuf.
                SQLZeroAvail = "UPDATE tblInvExt SET decAvail = (decOnHand - decAlloc) - decManuf WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    ' For an order, parts on its BOM component lines are included in the
                    ' scope, so their decAvail is recomputed along with the order's own parts.
                    SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                            "WHERE strOrdDocID = @SQstrOrdDocID " & _
                                            " UNION ALL SELECT strPartItemNumber FROM tblOrderDocDTBOM " & _
                                                            "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLZeroAvail = SQLZeroAvail & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                SQLZeroAvail = SQLZeroAvail & ")"
                cmdZeroAvail.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvail.CommandText = SQLZeroAvail


            ' Runs after the tblInvExt totals loop, so decAvail uses the new decAlloc.
            cmdZeroAvail.ExecuteNonQuery()

            ' The per-location additions are done. A new list collects the part-level totals
            ' for tblInv.
            objInvOnOrderHead = New clInvOnOrderHeader

            ' Part-level query with the same five legs as the per-location query, grouped by part
            ' only. The BOM leg again depends on DocNumber even in part-set mode.
            If UseDataSet = True Then
                SQLAlloc = "SELECT z.strPartNumber, SUM(z.decQty) FROM ("
                SQLAlloc = SQLAlloc & "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE "
                SQLAlloc = SQLAlloc & strWhere
                SQLAlloc = SQLAlloc & " AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                                        "AND (tblOrderDocDT.strPartNumber IN (SELECT strPartNumber FROM tblInv " & _
                                    "WHERE intType = 1 AND bitOtherCmp = 0 AND bitAutoBuild = 0)) " & _
                                        "GROUP BY tblOrderDocDT.strPartNumber "
                SQLAlloc = SQLAlloc & "UNION ALL "
                ' The BOM component quantities summed per component part across all locations.
                SQLAlloc = SQLAlloc & "SELECT tblOrderDocDTBOM.strPartItemNumber,SUM(tblOrderDocDTBOM.decQty) AS decQty FROM tblOrderDoc inner join tblOrderDocDT on tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID inner join tblOrderDocDTBOM on tblOrderDocDTBOM.strOrdDocID = tblOrderDocDT.strOrdDocID AND tblOrderDocDTBOM.intMainLineNo = tblOrderDocDT.intLineNo WHERE tblOrderDoc.bitCleared = 0 and tblOrderDoc.strOrdDocID = @SQstrOrdDocID GROUP BY tblOrderDocDTBOM.strPartItemNumber "
                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblInvIntReqDocDT.strPartNumber, SUM(tblInvIntReqDocDT.decQty) AS decQty FROM tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "ON tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE "
                SQLAlloc = SQLAlloc & strWhereIRD
                SQLAlloc = SQLAlloc & " AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblInvTrfOrdDocDT.strPartNumber, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS decQty FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc " & _
                "ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " & _
                "WHERE "
                SQLAlloc = SQLAlloc & strWhereITOD
                SQLAlloc = SQLAlloc & " AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "
                SQLAlloc = SQLAlloc & "SELECT tblWSProcessDocDT.PartNumber, SUM(tblWSProcessDocDT.QtyRemaining) AS decQty FROM tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                    "ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                    "WHERE "
                SQLAlloc = SQLAlloc & strWhereWSP
                SQLAlloc = SQLAlloc & " AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber) Z GROUP BY Z.strPartNumber"
            Else
                ' The single-document part-level query repeats each leg's lookup exactly as in the
                ' per-location query.
                SQLAlloc = "SELECT Z.strPartNumber, SUM(Z.decQty) FROM ("
                SQLAlloc = SQLAlloc & "SELECT tblOrderDocDT.strPartNumber, SUM(tblOrderDocDT.decStockQtyRemain) AS decQty FROM tblOrderDoc " & _
                                    "INNER JOIN tblOrderDocDT ON tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID " & _
                                    "WHERE (tblOrderDocDT.strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then

                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                                "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                    "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                SQLAlloc = SQLAlloc & ")) AND (tblOrderDoc.bitCleared = 0) AND (tblOrderDoc.intDocType in (1,3)) " & _
                                        "AND (tblOrderDocDT.strPartNumber IN (SELECT strPartNumber FROM tblInv " & _
                                    "WHERE intType = 1 AND bitOtherCmp = 0 AND bitAutoBuild = 0)) " & _
                                        "GROUP BY tblOrderDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & " UNION ALL "
                ' The part-level BOM leg, again limited to the single document through
                ' @SQstrOrdDocID.
                SQLAlloc = SQLAlloc & " SELECT tblOrderDocDTBOM.strPartItemNumber,SUM(tblOrderDocDTBOM.decQty) AS decQty FROM tblOrderDoc inner join tblOrderDocDT on tblOrderDoc.strOrdDocID = tblOrderDocDT.strOrdDocID inner join tblOrderDocDTBOM on tblOrderDocDTBOM.strOrdDocID = tblOrderDocDT.strOrdDocID AND tblOrderDocDTBOM.intMainLineNo = tblOrderDocDT.intLineNo WHERE tblOrderDoc.bitCleared = 0 and tblOrderDoc.strOrdDocID = @SQstrOrdDocID GROUP BY tblOrderDocDTBOM.strPartItemNumber"
                SQLAlloc = SQLAlloc & " UNION ALL "


                SQLAlloc = SQLAlloc & "SELECT tblInvIntReqDocDT.strPartNumber, sum(tblInvIntReqDocDT.decQty) AS decQty from tblInvIntReqDocDT INNER JOIN tblInvIntReqDoc " & _
                    "on tblInvIntReqDocDT.strInvIntReqDocID = tblInvIntReqDoc.strInvIntReqDocID " & _
                    "WHERE (tblInvIntReqDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                    "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                SQLAlloc = SQLAlloc & ")) AND (tblInvIntReqDoc.bitCleared = 0) GROUP BY tblInvIntReqDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & " UNION ALL "

                SQLAlloc = SQLAlloc & "SELECT tblInvTrfOrdDocDT.strPartNumber, sum(tblInvTrfOrdDocDT.decQtyRemaining) AS decQty from tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc " & _
                "ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " & _
                "WHERE (tblInvTrfOrdDocDT.strPartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                                "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                SQLAlloc = SQLAlloc & ")) AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber "

                SQLAlloc = SQLAlloc & "UNION ALL "

                SQLAlloc = SQLAlloc & "SELECT tblWSProcessDocDT.PartNumber, sum(tblWSProcessDocDT.QtyRemaining) AS decQty from tblWSProcessDocDT INNER JOIN tblWSProcessDoc " & _
                    "ON tblWSProcessDoc.ProcessDocID = tblWSProcessDocDT.ProcessDocID " & _
                    "WHERE (tblWSProcessDocDT.PartNumber IN ("

                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblOrderDocDT " & _
                    "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                                                "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLAlloc = SQLAlloc & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                        "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If

                SQLAlloc = SQLAlloc & ")) AND (tblWSProcessDoc.Cleared = 0) AND (tblWSProcessDoc.JobStatusType = 2) GROUP BY tblWSProcessDocDT.PartNumber"

                SQLAlloc = SQLAlloc & ") Z GROUP BY Z.strPartNumber"
            End If

            cmdAllocated.CommandText = SQLAlloc
            ' The only place @SQstrOrdDocID is bound on cmdAllocated in this branch. Both
            ' paths reference it in their BOM leg.
            cmdAllocated.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            ' Rows that fail conversion are skipped. In single-document mode such a part keeps the
            ' decSumAlloc of zero written by the reset.
            Using drOO As SqlDataReader = cmdAllocated.ExecuteReader
                Do While drOO.Read
                    Try
                        Dim objInvOnOrderDet As New clInvOnOrderDet
                        objInvOnOrderDet.PartNumber = CStr(drOO(0))
                        objInvOnOrderDet.AllocatedQty = CDec(drOO(1))
                        objInvOnOrderHead.Add(objInvOnOrderDet)
                    Catch
                    End Try
                Loop
                drOO.Close()
            End Using

            For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                ' The part-level total replaces the stored decSumAlloc, as per location above.
                Dim cmdInner As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                ' AllocatedQty here is the part's total across every location and source.
                cmdInner.Parameters.AddWithValue("@SQOnSO", objInvOnOrderDet.AllocatedQty)
                cmdInner.Parameters.AddWithValue("@SQPart", objInvOnOrderDet.PartNumber)
                cmdInner.ExecuteNonQuery()
            Next

            ' The recompute scope mirrors the part-set tblInvExt recompute across the four detail
            ' tables.
            If UseDataSet = True Then
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = (decSumOnHand - decSumAlloc) - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblOrderDocDT WHERE "


                SQLZeroAvail1 = SQLZeroAvail1 & strWhere

                SQLZeroAvail1 = SQLZeroAvail1 & " UNION ALL SELECT strPartNumber FROM tblInvIntReqDocDT WHERE "

                SQLZeroAvail1 = SQLZeroAvail1 & strWhereIRD

                SQLZeroAvail1 = SQLZeroAvail1 & " UNION ALL SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE "

                SQLZeroAvail1 = SQLZeroAvail1 & strWhereITOD


                SQLZeroAvail1 = SQLZeroAvail1 & " UNION ALL SELECT PartNumber FROM tblWSProcessDocDT WHERE "

                SQLZeroAvail1 = SQLZeroAvail1 & strWhereWSP

                SQLZeroAvail1 = SQLZeroAvail1 & ")"
            Else

                ' Single-document recompute of decSumAvail, from decSumOnHand, the new decSumAlloc
                ' and decSumManuf.
                SQLZeroAvail1 = "UPDATE tblInv SET decSumAvail = (decSumOnHand - decSumAlloc) - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber IN ("
                If allocationSource = mEnums.PL_AllocationSource.OpenOrder Then
                    ' For an order, parts on its BOM component lines are included so that
                    ' their decSumAvail is recomputed after the additions above.
                    SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblOrderDocDT " & _
                                        "WHERE strOrdDocID = @SQstrOrdDocID" & _
                                        "   UNION ALL SELECT strPartItemNumber FROM tblOrderDocDTBOM " & _
                                                        "WHERE strOrdDocID = @SQstrOrdDocID"
                ElseIf allocationSource = mEnums.PL_AllocationSource.OpenRequistion Then
                    If IsFromIBT Then
                        SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblInvTrfOrdDocDT " & _
                        "WHERE strInvTrfOrdDocID = @SQstrOrdDocID"
                    Else
                        SQLZeroAvail1 = SQLZeroAvail1 & "SELECT strPartNumber FROM tblInvIntReqDocDT " & _
                                                     "WHERE strInvIntReqDocID = @SQstrOrdDocID"
                    End If
                End If
                SQLZeroAvail1 = SQLZeroAvail1 & ")"
                cmdZeroAvailOO.Parameters.AddWithValue("@SQstrOrdDocID", DocNumber)

            End If

            cmdZeroAvailOO.CommandText = SQLZeroAvail1

            ' Runs after the part-level writes, so decSumAvail uses the new decSumAlloc.
            cmdZeroAvailOO.ExecuteNonQuery()

            ' Parts in the dataset with no part-level row are set to zero allocation, with
            ' available equal to on hand less manufacturing, at the location given in column
            ' 1.
            If UseDataSet = True Then
                ' Runs only in part-set mode. In single-document mode, the resets earlier in this
                ' branch handle parts with no open quantity.
                Dim TDRFullSet As DataTableReader = myDataSet.CreateDataReader
                Dim blPresent As Boolean
                If TDRFullSet.HasRows Then
                    Do While (TDRFullSet.Read() = True)
                        blPresent = False
                        For Each objInvOnOrderDet As clInvOnOrderDet In objInvOnOrderHead
                            ' A part counts as present if it has a part-level total from any of
                            ' the five sources.
                            If CStr(TDRFullSet(0)) = objInvOnOrderDet.PartNumber Then
                                blPresent = True
                            End If
                        Next
                        If blPresent = False Then
                            ' Example: decOnHand 12 and decManuf 3 give decAlloc 0 and decAvail 9
                            ' at the dataset row's location.
                            Dim cmdInner As New SqlCommand("UPDATE tblInvExt SET decAlloc = @SQOnSO, decAvail = decOnHand - decManuf WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                            cmdInner.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            cmdInner.Parameters.AddWithValue("@SQLocation", CStr(TDRFullSet(1)))
                            cmdInner.ExecuteNonQuery()

                            ' Example: decSumOnHand 40 and decSumManuf 10 give decSumAlloc 0 and
                            ' decSumAvail 30, with dteLastUpdated refreshed.
                            Dim cmdInner1 As New SqlCommand("UPDATE tblInv SET decSumAlloc = @SQOnSO, decSumAvail = decSumOnHand - decSumManuf, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                            cmdInner1.Parameters.AddWithValue("@SQOnSO", 0D)
                            cmdInner1.Parameters.AddWithValue("@SQPart", CStr(TDRFullSet(0)))
                            cmdInner1.ExecuteNonQuery()
                        End If
                    Loop
                End If
                ' Closes the second reader. The caller's transaction stays open for the caller to
                ' commit or roll back.
                TDRFullSet.Close()
            End If
        End If
    End Sub
End Class
