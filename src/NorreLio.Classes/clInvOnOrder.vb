' Recalculates the on-order quantities stored on inventory rows from the remaining quantities on
' uncleared order documents, inside the caller's transaction. SyncOnorder first picks which parts
' to work on: either the part numbers in the first table of a supplied DataSet, or the parts that
' appear on one document. It then makes two passes. The first pass fills tblInvExt.decOnOrder per
' part and location, and the second fills tblInv.decSumOnOrder per part. Each pass reads the sums
' into a list of nested detail objects, zeroes the chosen rows, then writes the sums back, so
' parts with nothing left open end at zero. From database version 1325 on, open branch transfer
' order lines are added to the purchase order lines at the transfer's receiving location.
Option Explicit On

Public Class clInvOnOrder

    ''' <summary>
    ''' Shared by every command built in one call. It is reassigned from the connection argument at
    ''' the start of whichever version block runs, so between calls it still holds the last caller's
    ''' connection.
    ''' </summary>
    Dim cn As SqlClient.SqlConnection
    ''' <summary>
    ''' UseDataSet sets the scope. When True, part numbers come from column 0 and locations from
    ''' column 1 of the first table in myDataSet, which must then not be Nothing. When False, the
    ''' scope comes from DocNumber, and IsFromIBT (read only from version 1325 on) says whether
    ''' DocNumber names a transfer order or a purchase order document. The two version blocks test
    ''' complementary conditions, so exactly one runs, and the default version 0 takes the older
    ''' path.
    ''' </summary>
    Public Sub SyncOnorder(ByRef connection As SqlClient.SqlConnection, ByRef TRANS As SqlClient.SqlTransaction, ByVal UseDataSet As Boolean, Optional ByVal DocNumber As String = "", Optional ByVal myDataSet As DataSet = Nothing, Optional ByVal IsFromIBT As Boolean = False, Optional DatabaseVersion As Integer = 0)

        ' Older schema path: only purchase order lines of document type 1 count as on order.
        If DatabaseVersion < 1325 Then

            cn = connection

            Dim OnOrderHeader As New clInvOnOrderHeader

            Dim SQLStr1 As String = ""
            Dim DocFilter As String = ""
            Dim SQLStr5 As String = ""
            Dim SQLStr1a As String = ""
            Dim SQLStr6 As String = ""

            ' Four separate commands are used. cmd1 and cmd1a read sums, and cmd5 and cmd6 zero
            ' rows. Each one needs its own copy of the numbered part parameters because each of
            ' their texts can embed DocFilter.
            Dim cmd1 As New SqlClient.SqlCommand()
            Dim cmd5 As New SqlClient.SqlCommand()
            Dim cmd1a As New SqlClient.SqlCommand()
            Dim cmd6 As New SqlClient.SqlCommand()

            cmd1.Connection() = cn
            cmd5.Connection() = cn
            cmd1a.Connection() = cn
            cmd6.Connection() = cn

            ' Every command joins TRANS, so the zeroing and rewriting below commit or roll back
            ' together with the caller's other work.
            cmd1.Transaction() = TRANS
            cmd5.Transaction() = TRANS
            cmd1a.Transaction() = TRANS
            cmd6.Transaction() = TRANS

            If UseDataSet = True Then

                'add those keys specifies in the dataset to the where clause
                Dim intPartIndex As Integer = 0
                ' A DataTableReader over a DataSet reads only its first table unless NextResult is
                ' called, so only that table supplies part numbers.
                Dim dtr As Data.DataTableReader = myDataSet.CreateDataReader()


                DocFilter = "("
                If dtr.HasRows Then
                    Do While dtr.Read = True

                        ' One numbered parameter per row keeps part values out of the SQL text. A
                        ' duplicate part number just adds a redundant OR term.
                        DocFilter &= "tblOrderDocPDT.strPartNumber = @SQstrPartNumber" & intPartIndex & " OR "

                        cmd1.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd5.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd1a.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd6.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))

                        intPartIndex += 1
                    Loop
                    ' Removes the trailing " OR ". For example, rows A and B leave
                    ' "(tblOrderDocPDT.strPartNumber = @SQstrPartNumber0 OR
                    ' tblOrderDocPDT.strPartNumber = @SQstrPartNumber1", and the closing bracket
                    ' is added below.
                    DocFilter = Mid(DocFilter, 1, Len(DocFilter) - 4)

                Else
                    ' An empty table gives "(1 = 0) ", so every query and reset below matches
                    ' nothing, no row changes, and the final zeroing loop reads no rows.
                    DocFilter &= "1 = 0"
                End If
                dtr.Close()
                ' The trailing space matters because the AND fragment appended to the first query
                ' starts without a leading space.
                DocFilter &= ") "


                ' Sums remaining stock quantity per part and location over uncleared documents of
                ' type 1. Only parts whose tblInv type is 1 are included.
                SQLStr1 = "SELECT tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE "

                SQLStr1 &= DocFilter

                SQLStr1 &= "AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation"

            Else
                'get the filter to only those parts required to be recalcualted - Part numbers for any doc that has parts on the adding or editing doc to when saving

                SQLStr1 = "SELECT tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE " &
                "(tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID)) AND " &
                "(tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation"

                ' The subquery widens the scope to every open line on any document, for each part
                ' that appears on DocNumber. This keeps each part's total complete rather than
                ' limited to that one document.
                cmd1.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)

            End If


            cmd1.CommandText() = SQLStr1

            Dim InvOnOrderDetRow As clInvOnOrderDet
            ' The reader is fully read and closed before any update runs, because a SqlConnection
            ' without multiple active result sets cannot execute another command while a reader is
            ' open on it.
            Using dtr1 As SqlClient.SqlDataReader = cmd1.ExecuteReader
                Do While dtr1.Read = True
                    InvOnOrderDetRow = New clInvOnOrderDet
                    'get the data fields

                    InvOnOrderDetRow.PartNumber = CStr(dtr1.Item(0))
                    InvOnOrderDetRow.Location = CStr(dtr1.Item(1))
                    ' Column 2 is the SUM, and CDec needs it to be non-null. That holds only when
                    ' each group has at least one non-null remaining quantity.
                    InvOnOrderDetRow.OnOrderQty = CDec(dtr1.Item(2))

                    OnOrderHeader.Add(InvOnOrderDetRow)

                Loop
                dtr1.Close()
            End Using


            If UseDataSet = True Then

                ' Zeroes decOnOrder at every location for each scoped part that occurs on any
                ' purchase order line, cleared or not. A part whose orders are all cleared keeps
                ' this zero, because the sum query returned no row for it.
                SQLStr5 = "UPDATE tblInvExt SET decOnOrder = 0 WHERE strPartNumber IN " &
                "(SELECT strPartNumber FROM tblOrderDocPDT WHERE "

                SQLStr5 &= DocFilter

                SQLStr5 &= ")"

            Else


                'reset all parts (also only those parts required to be recalcualted)
                SQLStr5 = "UPDATE tblInvExt SET decOnOrder = 0 WHERE strPartNumber IN " &
                "(SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID)"
                cmd5.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)

            End If
            cmd5.CommandText() = SQLStr5

            ' This must run after the sums are read and before they are written. Zeroing after the
            ' writes would wipe the new values.
            cmd5.ExecuteNonQuery() 'reset all for those with a zero balance (the previous code picks up those with open orders)

            ' Writes each part and location sum. A pair with no matching tblInvExt row simply
            ' updates nothing, and the affected count is not checked.
            For Each InvOnOrderDetRow In OnOrderHeader

                With New SqlClient.SqlCommand("UPDATE tblInvExt SET decOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                    .Parameters.AddWithValue("@SQOnOrder", InvOnOrderDetRow.OnOrderQty)
                    .Parameters.AddWithValue("@SQPart", InvOnOrderDetRow.PartNumber)
                    .Parameters.AddWithValue("@SQLocation", InvOnOrderDetRow.Location)
                    .ExecuteNonQuery()
                End With
            Next
            ' Empties the per-location entries so the list now holds only the per-part totals read
            ' next. The final zeroing loop also checks against those totals.
            OnOrderHeader = New clInvOnOrderHeader

            'part qty instore


            If UseDataSet = True Then

                ' Same filters as the first query but grouped by part only. This gives the total
                ' across locations: for example, 5 remaining at one location and 3 at another give
                ' 8.
                SQLStr1a = "SELECT tblOrderDocPDT.strPartNumber, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE "

                SQLStr1a &= DocFilter

                SQLStr1a &= " AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber"

            Else
                'addedit only



                SQLStr1a = "SELECT tblOrderDocPDT.strPartNumber, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID)) AND (tblOrderDocP.bitCleared = 0) " &
                "AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber"

                cmd1a.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)
            End If
            cmd1a.CommandText() = SQLStr1a

            Dim InvOnOrderDetRow1a As clInvOnOrderDet
            Using dtr1a As SqlClient.SqlDataReader = cmd1a.ExecuteReader
                Do While dtr1a.Read = True


                    InvOnOrderDetRow1a = New clInvOnOrderDet
                    InvOnOrderDetRow1a.PartNumber = CStr(dtr1a.Item(0))
                    ' Location stays Nothing on these per-part entries because only the part total
                    ' is written from them.
                    InvOnOrderDetRow1a.OnOrderQty = CDec(dtr1a.Item(1))

                    OnOrderHeader.Add(InvOnOrderDetRow1a)
                Loop
                dtr1a.Close()
            End Using

            If UseDataSet = True Then

                ' Zeroes the part-level total for every scoped part found on any purchase order
                ' line, before the totals are written back.
                SQLStr6 = "UPDATE tblInv SET decSumOnOrder = 0 WHERE strPartNumber IN " &
                "(SELECT strPartNumber FROM tblOrderDocPDT WHERE "

                SQLStr6 &= DocFilter

                SQLStr6 &= ")"

            Else
                'reset all parts (also only those parts required to be recalcualted)
                SQLStr6 = "UPDATE tblInv SET decSumOnOrder = 0 WHERE strPartNumber IN " &
                        "(SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID)"

                cmd6.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)
            End If

            cmd6.CommandText() = SQLStr6

            ' As with the per-location pass, the reset has to come after reading and before
            ' writing.
            cmd6.ExecuteNonQuery() 'reset all for those with a zero balance (the previous code picks up those with open orders)

            For Each InvOnOrderDetRow1a In OnOrderHeader

                ' In this older path only the total is written; dteLastUpdated is left as it was.
                With New SqlClient.SqlCommand("UPDATE tblInv SET decSumOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart", cn, TRANS)
                    .Parameters.AddWithValue("@SQOnOrder", InvOnOrderDetRow1a.OnOrderQty)
                    .Parameters.AddWithValue("@SQPart", InvOnOrderDetRow1a.PartNumber)
                    .ExecuteNonQuery()
                End With
            Next

            ' DataSet scope only. Each DataSet part that received no total from the sum query is
            ' set to zero, both at the location in column 1 and in total. This also covers parts
            ' that appear on no purchase order line, which the bulk reset did not reach.
            If UseDataSet = True Then

                Dim dtr As Data.DataTableReader = myDataSet.CreateDataReader()
                If dtr.HasRows Then
                    Dim ProcessedAlready As Boolean
                    Do While dtr.Read = True
                        ProcessedAlready = False
                        For Each InvOnOrderDetRow In OnOrderHeader
                            ' Only presence matters here. The scan compares part numbers against
                            ' every per-part total without stopping early, so its cost grows with
                            ' rows times totals.
                            If CStr(dtr.Item(0)) = InvOnOrderDetRow.PartNumber Then
                                ProcessedAlready = True
                            End If
                        Next
                        If ProcessedAlready = False Then

                            With New SqlClient.SqlCommand("UPDATE tblInvExt SET decOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                                .Parameters.AddWithValue("@SQOnOrder", CDec(0))
                                .Parameters.AddWithValue("@SQPart", CStr(dtr.Item(0)))
                                ' Only the location given in the DataSet row is zeroed; other
                                ' locations of the part keep whatever the bulk reset left.
                                .Parameters.AddWithValue("@SQLocation", CStr(dtr.Item(1)))
                                .ExecuteNonQuery()
                            End With
                            With New SqlClient.SqlCommand("UPDATE tblInv SET decSumOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart", cn, TRANS)
                                .Parameters.AddWithValue("@SQOnOrder", CDec(0))
                                .Parameters.AddWithValue("@SQPart", CStr(dtr.Item(0)))
                                .ExecuteNonQuery()
                            End With
                        End If
                    Loop
                End If
                dtr.Close()

            End If

        End If

        ' Newer schema path: open branch transfer order lines also count as on order, credited to
        ' their receiving location.
        If DatabaseVersion >= 1325 Then

            'purchase orders and open branch transfer orders are both counted as on order

            Dim OnOrderHeader As New clInvOnOrderHeader

            cn = connection

            Dim SQLStr1 As String = ""
            Dim DocFilter As String = ""
            Dim DocFilterIBT As String = ""
            Dim SQLStr5 As String = ""
            Dim SQLStr1a As String = ""
            Dim SQLStr6 As String = ""

            Dim cmd1 As New SqlClient.SqlCommand()
            Dim cmd5 As New SqlClient.SqlCommand()
            Dim cmd1a As New SqlClient.SqlCommand()
            Dim cmd6 As New SqlClient.SqlCommand()

            cmd1.Connection() = cn
            cmd5.Connection() = cn
            cmd1a.Connection() = cn
            cmd6.Connection() = cn

            cmd1.Transaction() = TRANS
            cmd5.Transaction() = TRANS
            cmd1a.Transaction() = TRANS
            cmd6.Transaction() = TRANS

            If UseDataSet = True Then

                'add those keys specifies in the dataset to the where clause
                Dim intPartIndex As Integer = 0
                Dim dtr As Data.DataTableReader = myDataSet.CreateDataReader()

                DocFilter = "("
                ' A second filter with the same parameter names targets the transfer order detail
                ' table. Because the names are shared, one set of parameters per command serves
                ' both halves of each UNION.
                DocFilterIBT = "("
                If dtr.HasRows Then
                    Do While dtr.Read = True

                        DocFilter &= "tblOrderDocPDT.strPartNumber = @SQstrPartNumber" & intPartIndex & " OR "
                        DocFilterIBT &= "tblInvTrfOrdDocDT.strPartNumber = @SQstrPartNumber" & intPartIndex & " OR "

                        cmd1.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd5.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd1a.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))
                        cmd6.Parameters.AddWithValue("@SQstrPartNumber" & intPartIndex, CStr(dtr.Item(0)))

                        intPartIndex += 1
                    Loop
                    DocFilter = Mid(DocFilter, 1, Len(DocFilter) - 4)
                    ' Both filters end in " OR " and lose the same four characters. An empty table
                    ' again gives "(1 = 0) " for both.
                    DocFilterIBT = Mid(DocFilterIBT, 1, Len(DocFilterIBT) - 4)

                Else
                    DocFilter &= "1 = 0"
                    DocFilterIBT &= "1 = 0"
                End If
                dtr.Close()
                DocFilter &= ") "
                DocFilterIBT &= ") "

                ' The outer query adds the purchase order sum and the transfer order sum for the
                ' same part and location. For example, 5 remaining on purchase orders plus 3 on
                ' transfers to location L gives one row of 8 for that pair.
                SQLStr1 = "SELECT z.strPartNumber, z.strLocation, SUM(z.Expr1) FROM ("
                SQLStr1 &= "SELECT tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE "
                SQLStr1 &= DocFilter
                ' The purchase order half also requires bitOtherCmp = 0 on the part. The transfer
                ' half filters only on its own bitCleared and the part filter.
                SQLStr1 &= " AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1 AND bitOtherCmp = 0)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation "
                SQLStr1 &= "UNION ALL "
                ' Transfer quantities are grouped under strToLocName, the location receiving the
                ' stock. That value is aliased as strLocation so both halves line up in the union.
                SQLStr1 &= "SELECT tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strToLocName AS strLocation, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS Expr1 " &
                "FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc on tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " &
                "WHERE "
                SQLStr1 &= DocFilterIBT
                SQLStr1 &= " AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strToLocName) Z GROUP BY Z.strPartNumber, Z.strLocation"

            Else
                'get the filter to only those parts required to be recalcualted - Part numbers for any doc that has parts on the adding or editing doc to when saving

                SQLStr1 = "SELECT z.strPartNumber, z.strLocation, SUM(z.Expr1) FROM ( "
                SQLStr1 &= "SELECT tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE (tblOrderDocPDT.strPartNumber IN ("
                ' IsFromIBT decides whether DocNumber is looked up in the transfer order detail
                ' table or the purchase order detail table. Both lookups use the same parameter.
                If IsFromIBT Then
                    SQLStr1 &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr1 &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                SQLStr1 &= ")) AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1 AND bitOtherCmp = 0)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber, tblOrderDocPDT.strLocation"
                SQLStr1 &= " UNION ALL "
                SQLStr1 &= "SELECT tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strToLocName AS strLocation, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS Expr1 " &
                "FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " &
                "WHERE (tblInvTrfOrdDocDT.strPartNumber IN ("
                If IsFromIBT Then
                    SQLStr1 &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr1 &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                ' The tab character serves as the whitespace before GROUP BY.
                SQLStr1 &= ")) AND (tblInvTrfOrdDoc.bitCleared = 0)" & vbTab & "GROUP BY tblInvTrfOrdDocDT.strPartNumber, tblInvTrfOrdDoc.strToLocName) Z GROUP BY Z.strPartNumber, Z.strLocation"

                ' One parameter covers every occurrence of @SQstrOrdPDocID in the text, in both
                ' halves of the union.
                cmd1.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)

            End If

            cmd1.CommandText() = SQLStr1

            Dim InvOnOrderDetRow As clInvOnOrderDet
            Using dtr1 As SqlClient.SqlDataReader = cmd1.ExecuteReader
                Do While dtr1.Read = True
                    InvOnOrderDetRow = New clInvOnOrderDet
                    'get the data fields

                    InvOnOrderDetRow.PartNumber = CStr(dtr1.Item(0))
                    InvOnOrderDetRow.Location = CStr(dtr1.Item(1))
                    InvOnOrderDetRow.OnOrderQty = CDec(dtr1.Item(2))

                    OnOrderHeader.Add(InvOnOrderDetRow)

                Loop
                dtr1.Close()
            End Using

            If UseDataSet = True Then

                SQLStr5 = "UPDATE tblInvExt SET decOnOrder = 0 WHERE strPartNumber IN " &
                "(SELECT strPartNumber FROM tblOrderDocPDT WHERE "
                SQLStr5 &= DocFilter
                ' The union inside IN resets a part that occurs on either kind of line. Duplicates
                ' from UNION ALL make no difference to IN.
                SQLStr5 &= " UNION ALL SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE "
                SQLStr5 &= DocFilterIBT
                SQLStr5 &= ")"

            Else

                'reset all parts (also only those parts required to be recalcualted)
                SQLStr5 = "UPDATE tblInvExt SET decOnOrder = 0 WHERE strPartNumber IN ( "
                ' Without the DataSet, the reset reads part numbers from only the one detail table
                ' chosen by IsFromIBT. That is the same set of parts the sum query was scoped to.
                If IsFromIBT Then
                    SQLStr5 &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr5 &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                SQLStr5 &= ")"
                cmd5.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)

            End If
            cmd5.CommandText() = SQLStr5

            ' Reset after reading and before writing, as in the older path.
            cmd5.ExecuteNonQuery() 'reset all for those with a zero balance (the previous code picks up those with open orders)

            For Each InvOnOrderDetRow In OnOrderHeader

                ' Writes the combined purchase and transfer sum for each part and location.
                With New SqlClient.SqlCommand("UPDATE tblInvExt SET decOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                    .Parameters.AddWithValue("@SQOnOrder", InvOnOrderDetRow.OnOrderQty)
                    .Parameters.AddWithValue("@SQPart", InvOnOrderDetRow.PartNumber)
                    .Parameters.AddWithValue("@SQLocation", InvOnOrderDetRow.Location)
                    .ExecuteNonQuery()
                End With
            Next
            ' Drops the per-location entries before the per-part totals are read. The final
            ' zeroing loop relies on this list holding totals only.
            OnOrderHeader = New clInvOnOrderHeader

            'part qty instore

            If UseDataSet = True Then

                ' Per-part total across all locations, combining both kinds of orders. For
                ' example, 5 on purchase orders and 3 on transfers give 8 for the part.
                SQLStr1a = "SELECT z.strPartNumber, SUM(z.Expr1) FROM ("
                SQLStr1a &= "SELECT tblOrderDocPDT.strPartNumber, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE "
                SQLStr1a &= DocFilter
                SQLStr1a &= " AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1 AND bitOtherCmp = 0)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber "
                SQLStr1a &= "UNION ALL "
                SQLStr1a &= "SELECT tblInvTrfOrdDocDT.strPartNumber, SUM(tblInvTrfOrdDocDT.decQtyRemaining) AS Expr1 " &
                "FROM tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " &
                "WHERE "
                SQLStr1a &= DocFilterIBT
                SQLStr1a &= " AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber) Z GROUP BY Z.strPartNumber"

            Else
                'addedit only

                SQLStr1a = "SELECT Z.strPartNumber, SUM(Z.Expr1) FROM ("
                SQLStr1a &= "SELECT tblOrderDocPDT.strPartNumber, SUM(tblOrderDocPDT.decStockQtyRemain) AS Expr1 " &
                "FROM tblOrderDocP INNER JOIN tblOrderDocPDT ON tblOrderDocP.strOrdPDocID = tblOrderDocPDT.strOrdPDocID " &
                "WHERE (tblOrderDocPDT.strPartNumber IN ("
                ' The same IsFromIBT choice is applied to both halves so they cover the same
                ' parts.
                If IsFromIBT Then
                    SQLStr1a &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr1a &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                SQLStr1a &= ")) AND (tblOrderDocP.bitCleared = 0) AND (tblOrderDocP.intDocType = 1) AND (tblOrderDocPDT.strPartNumber IN (SELECT strPartNumber FROM tblInv WHERE intType = 1 AND bitOtherCmp = 0)) " &
                "GROUP BY tblOrderDocPDT.strPartNumber "
                SQLStr1a &= "UNION ALL "
                SQLStr1a &= "SELECT tblInvTrfOrdDocDT.strPartNumber, sum(tblInvTrfOrdDocDT.decQtyRemaining) AS Expr1 " &
                "from tblInvTrfOrdDocDT INNER JOIN tblInvTrfOrdDoc ON tblInvTrfOrdDocDT.strInvTrfOrdDocID = tblInvTrfOrdDoc.strInvTrfOrdDocID " &
                "WHERE (tblInvTrfOrdDocDT.strPartNumber IN ("
                If IsFromIBT Then
                    SQLStr1a &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr1a &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                SQLStr1a &= ")) AND (tblInvTrfOrdDoc.bitCleared = 0) GROUP BY tblInvTrfOrdDocDT.strPartNumber"
                SQLStr1a &= ") Z GROUP BY Z.strPartNumber"

                ' Only cmd1a receives this parameter for this query; cmd5 and cmd6 add their own.
                cmd1a.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)
            End If
            cmd1a.CommandText() = SQLStr1a

            Dim InvOnOrderDetRow1a As clInvOnOrderDet
            Using dtr1a As SqlClient.SqlDataReader = cmd1a.ExecuteReader
                Do While dtr1a.Read = True

                    InvOnOrderDetRow1a = New clInvOnOrderDet
                    InvOnOrderDetRow1a.PartNumber = CStr(dtr1a.Item(0))
                    InvOnOrderDetRow1a.OnOrderQty = CDec(dtr1a.Item(1))

                    OnOrderHeader.Add(InvOnOrderDetRow1a)
                Loop
                dtr1a.Close()
            End Using

            If UseDataSet = True Then

                ' dteLastUpdated is stamped with the server time on every reset row, and again
                ' when a total is written.
                SQLStr6 = "UPDATE tblInv SET decSumOnOrder = 0, dteLastUpdated = GetDate() WHERE strPartNumber IN " &
                "(SELECT strPartNumber FROM tblOrderDocPDT WHERE "
                SQLStr6 &= DocFilter
                SQLStr6 &= " UNION ALL SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE "
                SQLStr6 &= DocFilterIBT
                SQLStr6 &= ")"

            Else
                'reset all parts (also only those parts required to be recalcualted)
                SQLStr6 = "UPDATE tblInv SET decSumOnOrder = 0, dteLastUpdated = GetDate() WHERE strPartNumber IN ( "
                If IsFromIBT Then
                    SQLStr6 &= "SELECT strPartNumber FROM tblInvTrfOrdDocDT WHERE strInvTrfOrdDocID = @SQstrOrdPDocID"
                Else
                    SQLStr6 &= "SELECT strPartNumber FROM tblOrderDocPDT WHERE strOrdPDocID = @SQstrOrdPDocID"
                End If
                SQLStr6 &= ")"

                cmd6.Parameters.AddWithValue("@SQstrOrdPDocID", DocNumber)
            End If

            cmd6.CommandText() = SQLStr6

            ' Reset after reading and before writing, so parts without open lines end at zero.
            cmd6.ExecuteNonQuery() 'reset all for those with a zero balance (the previous code picks up those with open orders)

            For Each InvOnOrderDetRow1a In OnOrderHeader

                With New SqlClient.SqlCommand("UPDATE tblInv SET decSumOnOrder = @SQOnOrder, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                    .Parameters.AddWithValue("@SQOnOrder", InvOnOrderDetRow1a.OnOrderQty)
                    .Parameters.AddWithValue("@SQPart", InvOnOrderDetRow1a.PartNumber)
                    .ExecuteNonQuery()
                End With
            Next

            ' Same final zeroing as the older path, for DataSet parts that received no total, but
            ' this version also stamps dteLastUpdated.
            If UseDataSet = True Then

                Dim dtr As Data.DataTableReader = myDataSet.CreateDataReader()
                If dtr.HasRows Then
                    Dim ProcessedAlready As Boolean
                    Do While dtr.Read = True
                        ProcessedAlready = False
                        ' For Each reuses the per-location variable to walk the per-part entries;
                        ' only PartNumber is compared.
                        For Each InvOnOrderDetRow In OnOrderHeader
                            If CStr(dtr.Item(0)) = InvOnOrderDetRow.PartNumber Then
                                ProcessedAlready = True
                            End If
                        Next
                        If ProcessedAlready = False Then

                            With New SqlClient.SqlCommand("UPDATE tblInvExt SET decOnOrder = @SQOnOrder WHERE strPartNumber = @SQPart AND strLocName = @SQLocation", cn, TRANS)
                                .Parameters.AddWithValue("@SQOnOrder", CDec(0))
                                .Parameters.AddWithValue("@SQPart", CStr(dtr.Item(0)))
                                .Parameters.AddWithValue("@SQLocation", CStr(dtr.Item(1)))
                                .ExecuteNonQuery()
                            End With
                            With New SqlClient.SqlCommand("UPDATE tblInv SET decSumOnOrder = @SQOnOrder, dteLastUpdated = GetDate() WHERE strPartNumber = @SQPart", cn, TRANS)
                                .Parameters.AddWithValue("@SQOnOrder", CDec(0))
                                .Parameters.AddWithValue("@SQPart", CStr(dtr.Item(0)))
                                .ExecuteNonQuery()
                            End With
                        End If
                    Loop
                End If
                dtr.Close()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Typed list built on CollectionBase. Add accepts only detail entries and the indexer casts
    ''' them back; For Each over it uses the inherited enumerator of the inner list.
    ''' </summary>
    Private Class clInvOnOrderHeader
        Inherits CollectionBase

        Public Sub Add(ByVal Entry As clInvOnOrderDet)
            Me.InnerList.Add(Entry)
        End Sub

        Default Public ReadOnly Property Entry(ByVal Index As Integer) As clInvOnOrderDet
            Get
                ' The index must be within the current count, otherwise the inner list throws.
                Return CType(Me.InnerList.Item(Index), clInvOnOrderDet)
            End Get

        End Property
    End Class

    ''' <summary>
    ''' Holds one result row. PartNumber and OnOrderQty are always set; Location is set only for
    ''' per-location rows.
    ''' </summary>
    Private Class clInvOnOrderDet

        Public PartNumber As String
        Public Location As String
        Public OnOrderQty As Decimal

    End Class

End Class
