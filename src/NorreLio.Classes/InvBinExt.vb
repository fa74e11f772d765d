' Describes one bin holding a part, as sent across a data contract: part, bin id and code,
' location and document, stock figures, bin-role flags, issue quantity and row keys. Every
' property is a DataMember with IsRequired False, and each getter and setter only reads or writes
' its backing field. Unlike InvBOM, the numeric members here are non-nullable, so a value missing
' from a message arrives as 0 or False rather than Nothing. InvBOM.lstInvBinExt holds lists of
' these objects.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class InvBinExt

    Private _strPartNumber As String
    <DataMember(IsRequired:=False)>
    Public Property strPartNumber() As String
        Get
            Return _strPartNumber
        End Get
        Set(ByVal value As String)
            _strPartNumber = value
        End Set
    End Property

    ''' <summary>
    ''' strDesc and strDescription are two separate fields. Setting one leaves the other unchanged,
    ''' so code that fills one and reads the other gets Nothing.
    ''' </summary>
    Private _strDesc As String
    <DataMember(IsRequired:=False)>
    Public Property strDesc() As String
        Get
            Return _strDesc
        End Get
        Set(ByVal value As String)
            _strDesc = value
        End Set
    End Property

    Private _strUserName As String
    <DataMember(IsRequired:=False)>
    Public Property strUserName() As String
        Get
            Return _strUserName
        End Get
        Set(ByVal value As String)
            _strUserName = value
        End Set
    End Property


    ''' <summary>
    ''' This is a Long, while InvBOM.lngBinId is a String, so a value taken from a BOM line must be
    ''' parsed first.
    ''' </summary>
    Private _lngBinId As Long
    <DataMember(IsRequired:=False)>
    Public Property lngBinId() As Long
        Get
            Return _lngBinId
        End Get
        Set(ByVal value As Long)
            _lngBinId = value
        End Set
    End Property

    Private _strBinCode As String
    <DataMember(IsRequired:=False)>
    Public Property strBinCode() As String
        Get
            Return _strBinCode
        End Get
        Set(ByVal value As String)
            _strBinCode = value
        End Set
    End Property

    Private _strLocName As String
    <DataMember(IsRequired:=False)>
    Public Property strLocName() As String
        Get
            Return _strLocName
        End Get
        Set(ByVal value As String)
            _strLocName = value
        End Set
    End Property

    Private _strDescription As String
    <DataMember(IsRequired:=False)>
    Public Property strDescription() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal value As String)
            _strDescription = value
        End Set
    End Property

    ''' <summary>
    ''' decAvail, decAlloc and decOnHand are stored independently. No member recalculates one from
    ''' the others, and each is 0 when omitted.
    ''' </summary>
    Private _decAvail As Decimal
    <DataMember(IsRequired:=False)>
    Public Property decAvail() As Decimal
        Get
            Return _decAvail
        End Get
        Set(ByVal value As Decimal)
            _decAvail = value
        End Set
    End Property

    Private _decAlloc As Decimal
    <DataMember(IsRequired:=False)>
    Public Property decAlloc() As Decimal
        Get
            Return _decAlloc
        End Get
        Set(ByVal value As Decimal)
            _decAlloc = value
        End Set
    End Property

    Private _decOnHand As Decimal
    <DataMember(IsRequired:=False)>
    Public Property decOnHand() As Decimal
        Get
            Return _decOnHand
        End Get
        Set(ByVal value As Decimal)
            _decOnHand = value
        End Set
    End Property

    ''' <summary>
    ''' The class does not enforce this maximum, so decOnHand or decIssueQty may exceed it without
    ''' error.
    ''' </summary>
    Private _decMaximumQty As Decimal
    <DataMember(IsRequired:=False)>
    Public Property decMaximumQty() As Decimal
        Get
            Return _decMaximumQty
        End Get
        Set(ByVal value As Decimal)
            _decMaximumQty = value
        End Set
    End Property

    Private _bitAllowed As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitAllowed() As Boolean
        Get
            Return _bitAllowed
        End Get
        Set(ByVal value As Boolean)
            _bitAllowed = value
        End Set
    End Property

    ''' <summary>
    ''' No code in this class limits how many objects in a list have bitDefault set to True.
    ''' </summary>
    Private _bitDefault As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitDefault() As Boolean
        Get
            Return _bitDefault
        End Get
        Set(ByVal value As Boolean)
            _bitDefault = value
        End Set
    End Property

    ''' <summary>
    ''' The class does not check this value against decAvail or decOnHand, so any Decimal is
    ''' accepted, including a negative one.
    ''' </summary>
    Private _decIssueQty As Decimal
    <DataMember(IsRequired:=False)>
    Public Property decIssueQty() As Decimal
        Get
            Return _decIssueQty
        End Get
        Set(ByVal value As Decimal)
            _decIssueQty = value
        End Set
    End Property

    ''' <summary>
    ''' intRowId and intMainRowId are plain Integers with no link to InvBOM line numbers inside this
    ''' class. Both default to 0 when omitted.
    ''' </summary>
    Private _intRowId As Integer
    <DataMember(IsRequired:=False)>
    Public Property intRowId() As Integer
        Get
            Return _intRowId
        End Get
        Set(ByVal value As Integer)
            _intRowId = value
        End Set
    End Property

    Private _intMainRowId As Integer
    <DataMember(IsRequired:=False)>
    Public Property intMainRowId() As Integer
        Get
            Return _intMainRowId
        End Get
        Set(ByVal value As Integer)
            _intMainRowId = value
        End Set
    End Property

    Private _strDocId As String
    <DataMember(IsRequired:=False)>
    Public Property strDocId() As String
        Get
            Return _strDocId
        End Get
        Set(ByVal value As String)
            _strDocId = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is only stored. No setter in this class consults it.
    ''' </summary>
    Private _IsAllowEditing As Boolean
    <DataMember(IsRequired:=False)>
    Public Property IsAllowEditing() As Boolean
        Get
            Return _IsAllowEditing
        End Get
        Set(ByVal value As Boolean)
            _IsAllowEditing = value
        End Set
    End Property

    ''' <summary>
    ''' This is a bare Integer with no named values in this class, and it reads 0 when omitted.
    ''' </summary>
    Private _intItemType As Integer
    <DataMember(IsRequired:=False)>
    Public Property intItemType() As Integer
        Get
            Return _intItemType
        End Get
        Set(ByVal value As Integer)
            _intItemType = value
        End Set
    End Property

    Private _bitInactive As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitInactive() As Boolean
        Get
            Return _bitInactive
        End Get
        Set(ByVal value As Boolean)
            _bitInactive = value
        End Set
    End Property

    ''' <summary>
    ''' The four role flags (picking, receiving, stocking and production) are independent Booleans,
    ''' so one bin may carry several roles or none at all.
    ''' </summary>
    Private _bitPickingBin As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitPickingBin() As Boolean
        Get
            Return _bitPickingBin
        End Get
        Set(ByVal value As Boolean)
            _bitPickingBin = value
        End Set
    End Property

    Private _bitReceivingBin As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitReceivingBin() As Boolean
        Get
            Return _bitReceivingBin
        End Get
        Set(ByVal value As Boolean)
            _bitReceivingBin = value
        End Set
    End Property

    Private _bitStockingBin As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitStockingBin() As Boolean
        Get
            Return _bitStockingBin
        End Get
        Set(ByVal value As Boolean)
            _bitStockingBin = value
        End Set
    End Property

    Private _bitProductionBin As Boolean
    <DataMember(IsRequired:=False)>
    Public Property bitProductionBin() As Boolean
        Get
            Return _bitProductionBin
        End Get
        Set(ByVal value As Boolean)
            _bitProductionBin = value
        End Set
    End Property
End Class
