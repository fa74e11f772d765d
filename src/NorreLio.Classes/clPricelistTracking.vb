' Collects clPLTrack entries in a CollectionBase list and writes price change rows to
' tblInvPriceTracking. Save and SaveForUpdatedTable take every value as an argument and never read
' the collection; the second only adds a ninth value, uid. Both run inside the caller's
' transaction: they take the next id, insert the row, and on any error roll that transaction back
' before rethrowing.
Option Explicit On

Imports System.Data.SqlClient

Public Class clPricelistTracking
    Inherits CollectionBase
    ''' <summary>
    ''' This is set from the connection argument on each save and is used only by the commands built
    ''' there.
    ''' </summary>
    Dim cn As SqlConnection

    Public Sub Add(ByVal Entry As clPLTrack)
        InnerList.Add(Entry)
    End Sub

    Default Public ReadOnly Property Entry(ByVal Index As Integer) As clPLTrack
        Get
            Return CType(InnerList(Index), clPLTrack)
        End Get
    End Property

    Public Sub Save(ByVal connection As SqlConnection, ByVal Trans As SqlTransaction, ByVal strPartNumber As String, ByVal strSource As String, ByVal strPricelist As String, ByVal decPriceFrom As Decimal, ByVal decPriceTo As Decimal, ByVal username As String)

        cn = connection
        Dim lngInvPriceTrackID As Long = 0

        Try
            ' The next id is MAX+1, or 1 on an empty table because of ISNULL, so a max of 41 gives
            ' 42. UPDLOCK with HOLDLOCK keeps the range locked until the caller's transaction
            ' ends, so a concurrent save waits rather than reading the same max.
            lngInvPriceTrackID = CType(New SqlCommand("SELECT ISNULL(MAX(lngInvPriceTrackID),0) + 1 FROM tblInvPriceTracking WITH (UPDLOCK, HOLDLOCK)", cn, Trans).ExecuteScalar, Long)

            ' The insert has no column list, so the values must match the table's column order and
            ' count: eight here. The timestamp comes from the server through GetDate().
            Dim cmd As New SqlCommand("INSERT INTO tblInvPriceTracking VALUES (@SQlngInvPriceTrackID,@SQstrPartNumber,GetDate(),@SQstrUserName,@SQstrSource,@SQstrPricelist,@SQdecPriceFrom,@SQdecPriceTo)", cn, Trans)

            cmd.Parameters.AddWithValue("@SQlngInvPriceTrackID", lngInvPriceTrackID)
            cmd.Parameters.AddWithValue("@SQstrPartNumber", strPartNumber)
            cmd.Parameters.AddWithValue("@SQstrUserName", username)
            cmd.Parameters.AddWithValue("@SQstrSource", strSource)
            cmd.Parameters.AddWithValue("@SQstrPricelist", strPricelist)
            cmd.Parameters.AddWithValue("@SQdecPriceFrom", decPriceFrom)
            cmd.Parameters.AddWithValue("@SQdecPriceTo", decPriceTo)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            'lets rollback to stop orphanal rows in database
            Try
                ' The caller's transaction is rolled back here, so after this exception the caller
                ' cannot commit it. A failing rollback is swallowed, so the original exception is
                ' the one that propagates.
                If Trans IsNot Nothing Then
                    Trans.Rollback()
                End If
            Catch
            End Try
            Throw ex
        End Try
    End Sub

    Public Sub SaveForUpdatedTable(ByVal connection As SqlConnection, ByVal Trans As SqlTransaction, ByVal strPartNumber As String, ByVal strSource As String, ByVal strPricelist As String, ByVal decPriceFrom As Decimal, ByVal decPriceTo As Decimal, ByVal username As String, ByVal uid As String)

        cn = connection
        Dim lngInvPriceTrackID As Long = 0

        Try
            lngInvPriceTrackID = CType(New SqlCommand("SELECT ISNULL(MAX(lngInvPriceTrackID),0) + 1 FROM tblInvPriceTracking WITH (UPDLOCK, HOLDLOCK)", cn, Trans).ExecuteScalar, Long)

            ' This is the same insert as in Save, with a ninth value, uid, sent as a string
            ' parameter.
            Dim cmd As New SqlCommand("INSERT INTO tblInvPriceTracking VALUES (@SQlngInvPriceTrackID,@SQstrPartNumber,GetDate(),@SQstrUserName,@SQstrSource,@SQstrPricelist,@SQdecPriceFrom,@SQdecPriceTo,@SQuidPriceBasedID)", cn, Trans)

            cmd.Parameters.AddWithValue("@SQlngInvPriceTrackID", lngInvPriceTrackID)
            cmd.Parameters.AddWithValue("@SQstrPartNumber", strPartNumber)
            cmd.Parameters.AddWithValue("@SQstrUserName", username)
            cmd.Parameters.AddWithValue("@SQstrSource", strSource)
            cmd.Parameters.AddWithValue("@SQstrPricelist", strPricelist)
            cmd.Parameters.AddWithValue("@SQdecPriceFrom", decPriceFrom)
            cmd.Parameters.AddWithValue("@SQdecPriceTo", decPriceTo)
            cmd.Parameters.AddWithValue("@SQuidPriceBasedID", uid)

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            'lets rollback to stop orphanal rows in database
            Try
                If Trans IsNot Nothing Then
                    Trans.Rollback()
                End If
            Catch
            End Try
            Throw ex
        End Try
    End Sub


End Class
