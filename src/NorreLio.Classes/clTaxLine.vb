''' <summary>
''' The taxes of one document or journal line: set InputTaxCode, then InputLineAmount (the amount
''' with the included taxes in it, without the others). Each item is a copy of a tax of the code,
''' so changing it leaves the codes and other lines as they are. A tax named in either exemption
''' list is charged at 0. Only the code, amount and taxes are kept when the line is serialized.
''' </summary>
<Serializable()>
Public Class clTaxLine
    Inherits CollectionBase

    <NonSerialized()> Private m_TaxCodes As clTaxCodes
    <NonSerialized()> Private m_Exemptions As clTaxExemptions
    <NonSerialized()> Private m_LineExemptions As clTaxExemptions
    Private m_InputTaxCode As String = ""
    Private m_InputLineAmount As Decimal
    Private m_LineNotValid As Boolean = True

    Public Sub New(ByRef TaxCodes As clTaxCodes, ByRef Exemptions As clTaxExemptions, ByRef LineExemptions As clTaxExemptions)
        MyBase.New()
        m_TaxCodes = TaxCodes
        m_Exemptions = Exemptions
        m_LineExemptions = LineExemptions
    End Sub

    ''' <summary>
    ''' Loads the taxes of the code. An unknown code, or one without taxes, leaves the line without
    ''' taxes and not valid.
    ''' </summary>
    Public Property InputTaxCode() As String
        Get
            Return m_InputTaxCode
        End Get
        Set(ByVal value As String)
            m_InputTaxCode = value
            InnerList.Clear()
            Dim tc As clTaxCodes.clTaxCode = Nothing
            If m_TaxCodes IsNot Nothing And value IsNot Nothing Then tc = m_TaxCodes.Find(value)
            m_LineNotValid = tc Is Nothing OrElse tc.Definitions.Count = 0
            If m_LineNotValid Then Exit Property
            For Each def As clTaxCodeDefinition In tc.Definitions
                Dim cx As clTaxCodeDefinition = def.Copy()
                cx.Parent = Me
                cx.Exempt = (m_Exemptions IsNot Nothing AndAlso m_Exemptions.Contains(cx.DefinitionName)) Or
                            (m_LineExemptions IsNot Nothing AndAlso m_LineExemptions.Contains(cx.DefinitionName))
                InnerList.Add(cx)
            Next
        End Set
    End Property

    Public Property InputLineAmount() As Decimal
        Get
            Return m_InputLineAmount
        End Get
        Set(ByVal value As Decimal)
            m_InputLineAmount = value
        End Set
    End Property

    Public ReadOnly Property LineNotValid() As Boolean
        Get
            Return m_LineNotValid
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As clTaxCodeDefinition
        Get
            Return CType(InnerList.Item(Index), clTaxCodeDefinition)
        End Get
    End Property

    ''' <summary>
    ''' The sum of the rates charged by the included taxes.
    ''' </summary>
    Friend Function IncludedRate() As Decimal
        Dim r As Decimal
        For Each cx As clTaxCodeDefinition In InnerList
            If cx.Included Then r += cx.TotalRate
        Next
        Return r
    End Function

    ''' <summary>
    ''' The line amount less its included taxes. Example: 115.00 with an included 15% gives 100.00.
    ''' </summary>
    Friend Function ReturnAmountExcludingTax() As Decimal
        Dim amount As Decimal = m_InputLineAmount
        For Each cx As clTaxCodeDefinition In InnerList
            If cx.Included Then amount -= cx.ReturnTaxAmount()
        Next
        Return amount
    End Function

    Public Function ReturnTotalTax() As Decimal
        Dim tax As Decimal
        For Each cx As clTaxCodeDefinition In InnerList
            tax += cx.ReturnTaxAmount()
        Next
        Return tax
    End Function

    ''' <summary>
    ''' The line amount with every tax in it: the amount excluding tax plus all taxes.
    ''' </summary>
    Public Function ReturnTotal() As Decimal
        Return ReturnAmountExcludingTax() + ReturnTotalTax()
    End Function
End Class
