''' <summary>
''' One tax of a tax code: a row of tblTaxCodeExt with the linked account of its tblTaxDef. In a
''' clTaxLine it also works out its share of the line's tax. Status 0 is taxable; any other
''' status, or an exemption of the customer, vendor or item, leaves the tax at 0.
''' </summary>
<Serializable()>
Public Class clTaxCodeDefinition
    Public DefinitionName As String = ""
    Public Status As Integer
    Public Rate As Decimal
    ''' <summary>
    ''' True when the line amount already holds this tax. Callers may change it on a line's copy.
    ''' </summary>
    Public Included As Boolean
    Public Refundable As Boolean
    Public LinkedAccount As String = ""

    Friend Exempt As Boolean
    Friend Parent As clTaxLine

    Friend Function Copy() As clTaxCodeDefinition
        Return CType(Me.MemberwiseClone, clTaxCodeDefinition)
    End Function

    ''' <summary>
    ''' The rate actually charged: the stored rate, or 0 when the tax is not taxable or exempt.
    ''' </summary>
    Public ReadOnly Property TotalRate() As Decimal
        Get
            If Status <> 0 Or Exempt Then Return 0
            Return Rate
        End Get
    End Property

    ''' <summary>
    ''' The line amount without any included tax, or 0 when the tax is not taxable or exempt.
    ''' </summary>
    Public Function ReturnAmountSubjectToTax() As Decimal
        If Parent Is Nothing Or Status <> 0 Or Exempt Then Return 0
        Return Parent.ReturnAmountExcludingTax()
    End Function

    ''' <summary>
    ''' Rounded to cents. Example: 115.00 with an included 15% gives 15.00; 100.00 with an
    ''' excluded 15% gives 15.00.
    ''' </summary>
    Public Function ReturnTaxAmount() As Decimal
        If Parent Is Nothing Then Return 0
        If Included Then
            Return Math.Round(Parent.InputLineAmount * TotalRate / (100 + Parent.IncludedRate), 2)
        End If
        Return Math.Round(ReturnAmountSubjectToTax() * TotalRate / 100, 2)
    End Function
End Class
