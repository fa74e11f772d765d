''' <summary>
''' The tax definitions (tblTaxDef.strTaxName) a customer, vendor or item is exempt from, as read
''' from tblCustomerEx, tblVendorEx or tblInvEx. Names compare without regard to case.
''' </summary>
Public Class clTaxExemptions
    Private m_TaxNames As New List(Of String)

    Public Sub Add(ByVal TaxName As String)
        m_TaxNames.Add(TaxName)
    End Sub

    Friend Function Contains(ByVal TaxName As String) As Boolean
        For Each s As String In m_TaxNames
            If StrComp(s, TaxName, CompareMethod.Text) = 0 Then Return True
        Next
        Return False
    End Function
End Class
