Imports System.Data.SqlClient

''' <summary>
''' Every tax code of tblTaxCodes with its taxes (tblTaxCodeExt), for one side of tax: the linked
''' account of each tax is tblTaxDef.intPurchAcct for input tax and intSalesAcct for sales tax.
''' A closed connection is opened and closed again; an open one is left open and must carry no
''' pending transaction.
''' </summary>
Public Class clTaxCodes
    Inherits CollectionBase

    Public Class clTaxCode
        Public Code As String
        Public Description As String
        Friend Definitions As New List(Of clTaxCodeDefinition)
    End Class

    Public Sub New(ByVal TaxType As modTxFunctions.PL_TaxType, ByRef connection As SqlConnection)
        MyBase.New()
        Dim opened As Boolean = False
        If connection.State <> ConnectionState.Open Then
            connection.Open()
            opened = True
        End If
        Try
            Using reader = New SqlCommand("SELECT strTaxCode, strDescription FROM tblTaxCodes ORDER BY strTaxCode", connection).ExecuteReader
                While reader.Read
                    Dim tc As New clTaxCode
                    tc.Code = CStr(reader.Item(0))
                    tc.Description = If(reader.IsDBNull(1), "", CStr(reader.Item(1)))
                    InnerList.Add(tc)
                End While
            End Using

            Dim cmd As New SqlCommand("SELECT tblTaxCodeExt.strTaxCode, tblTaxCodeExt.strTaxName, tblTaxCodeExt.intStatus, tblTaxCodeExt.decRate, tblTaxCodeExt.bitIncluded, tblTaxCodeExt.bitRefundable, tblTaxDef.intPurchAcct, tblTaxDef.intSalesAcct " _
                                    & "FROM tblTaxCodeExt LEFT OUTER JOIN tblTaxDef ON tblTaxCodeExt.strTaxName = tblTaxDef.strTaxName ORDER BY tblTaxCodeExt.strTaxCode, tblTaxCodeExt.strTaxName", connection)
            Using reader = cmd.ExecuteReader
                While reader.Read
                    Dim tc As clTaxCode = Find(CStr(reader.Item(0)))
                    If tc Is Nothing Then Continue While
                    Dim def As New clTaxCodeDefinition
                    def.DefinitionName = CStr(reader.Item(1))
                    def.Status = If(reader.IsDBNull(2), 0, CInt(reader.Item(2)))
                    def.Rate = If(reader.IsDBNull(3), 0D, CDec(reader.Item(3)))
                    def.Included = Not reader.IsDBNull(4) AndAlso CBool(reader.Item(4))
                    def.Refundable = Not reader.IsDBNull(5) AndAlso CBool(reader.Item(5))
                    Dim acct As Integer = If(TaxType = modTxFunctions.PL_TaxType.AR, 7, 6)
                    If Not reader.IsDBNull(acct) Then def.LinkedAccount = CStr(reader.Item(acct))
                    tc.Definitions.Add(def)
                End While
            End Using
        Finally
            If opened Then connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' True when the company has no tax codes; documents then store no tax.
    ''' </summary>
    Public ReadOnly Property TaxNotSetup() As Boolean
        Get
            Return Count = 0
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clTaxCode
        Get
            Return CType(InnerList.Item(Index), clTaxCode)
        End Get
    End Property

    ''' <summary>
    ''' The code of that name, ignoring case as SQL Server does, or Nothing.
    ''' </summary>
    Friend Function Find(ByVal Code As String) As clTaxCode
        For Each tc As clTaxCode In InnerList
            If StrComp(tc.Code, Code, CompareMethod.Text) = 0 Then Return tc
        Next
        Return Nothing
    End Function
End Class
