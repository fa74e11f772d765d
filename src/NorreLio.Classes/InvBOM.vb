' Carries one bill-of-materials line across a data contract: part and item part numbers,
' descriptions, bin and location fields, line numbers, quantities and amounts. Every scalar
' property is a DataMember with IsRequired False, so a serialized message may leave any of them
' out and the reader then sees the type's default. The two lists at the end carry no DataMember,
' so they stay out of the serialized form and come back as Nothing after deserialization. Each
' property only stores and returns its backing field, with no checks or derived values.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class InvBOM

    Private _strPartNumber As String
    <DataMember(IsRequired:=False)>
    Public Property strPartNumber() As String
        Get
            Return _strPartNumber
        End Get
        Set(value As String)
            _strPartNumber = value
        End Set
    End Property

    Private _strDesc As String
    <DataMember(IsRequired:=False)>
    Public Property strDesc() As String
        Get
            Return _strDesc
        End Get
        Set(value As String)
            _strDesc = value
        End Set
    End Property

    Private _strDocId As String
    <DataMember(IsRequired:=False)>
    Public Property strDocId() As String
        Get
            Return _strDocId
        End Get
        Set(value As String)
            _strDocId = value
        End Set
    End Property

    ''' <summary>
    ''' This is held as a String, whereas InvBinExt.lngBinId is a Long, so moving a bin id between
    ''' the two needs a conversion, for example "17" to 17.
    ''' </summary>
    Private _lngBinId As String
    <DataMember(IsRequired:=False)>
    Public Property lngBinId() As String
        Get
            Return _lngBinId
        End Get
        Set(value As String)
            _lngBinId = value
        End Set
    End Property

    Private _strBinCode As String
    <DataMember(IsRequired:=False)>
    Public Property strBinCode() As String
        Get
            Return _strBinCode
        End Get
        Set(value As String)
            _strBinCode = value
        End Set
    End Property

    ''' <summary>
    ''' This and intMainLineNo are Integers that default to 0, so a line number left out of a
    ''' message cannot be told apart from a real 0.
    ''' </summary>
    Private _intLineNo as Integer
    <DataMember(IsRequired:=False)>
    Public Property intLineNo() as Integer
        Get
            Return _intLineNo
        End Get
        Set(value as Integer)
            _intLineNo = value
        End Set
    End Property

    Private _intMainLineNo as Integer
    <DataMember(IsRequired:=False)>
    Public Property intMainLineNo() as Integer
        Get
            Return _intMainLineNo
        End Get
        Set(value as Integer)
            _intMainLineNo = value
        End Set
    End Property

    ''' <summary>
    ''' Quantities and money values in this class are Decimal?, so Nothing can mean "not supplied"
    ''' as distinct from 0. Lifted arithmetic yields Nothing if either side is Nothing, so decQty 5
    ''' times a Nothing decBOMQty gives Nothing, not 0.
    ''' </summary>
    Private _decQty as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decQty() as Decimal?
        Get
            Return _decQty
        End Get
        Set(value as Decimal?)
            _decQty = value
        End Set
    End Property

    Private _strItemPartNumber as String
    <DataMember(IsRequired:=False)>
    Public Property strItemPartNumber() as String
        Get
            Return _strItemPartNumber
        End Get
        Set(value as String)
            _strItemPartNumber = value
        End Set
    End Property

    Private _strLocName  as String 
    <DataMember(IsRequired:=False)>
    Public Property strLocName () as String 
        Get
            Return _strLocName 
        End Get
        Set(value as String )
            _strLocName  = value
        End Set
    End Property

    Private _strItemPartNumberDesc as String
    <DataMember(IsRequired:=False)>
    Public Property strItemPartNumberDesc() as String
        Get
            Return _strItemPartNumberDesc
        End Get
        Set(value as String)
            _strItemPartNumberDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean members default to False, so an omitted flag reads as False.
    ''' </summary>
    Private _IsAutoBuildSameLoc as Boolean
    <DataMember(IsRequired:=False)>
    Public Property IsAutoBuildSameLoc() as Boolean
        Get
            Return _IsAutoBuildSameLoc
        End Get
        Set(value as Boolean)
            _IsAutoBuildSameLoc = value
        End Set
    End Property

    Private _decGLCalc as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decGLCalc() as Decimal?
        Get
            Return _decGLCalc
        End Get
        Set(value as Decimal?)
            _decGLCalc = value
        End Set
    End Property

    ''' <summary>
    ''' This is stored apart from decQty. Nothing in the class copies one into the other or compares
    ''' them.
    ''' </summary>
    Private _decOldQty as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decOldQty() as Decimal?
        Get
            Return _decOldQty
        End Get
        Set(value as Decimal?)
            _decOldQty = value
        End Set
    End Property

    Private _strUOM as String
    <DataMember(IsRequired:=False)>
    Public Property strUOM() as String
        Get
            Return _strUOM
        End Get
        Set(value as String)
            _strUOM = value
        End Set
    End Property

    Private _decBOMQty as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decBOMQty() as Decimal?
        Get
            Return _decBOMQty
        End Get
        Set(value as Decimal?)
            _decBOMQty = value
        End Set
    End Property

    Private _strBinLocation as String
    <DataMember(IsRequired:=False)>
    Public Property strBinLocation() as String
        Get
            Return _strBinLocation
        End Get
        Set(value as String)
            _strBinLocation = value
        End Set
    End Property

    Private _decAmount as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decAmount() as Decimal?
        Get
            Return _decAmount
        End Get
        Set(value as Decimal?)
            _decAmount = value
        End Set
    End Property

    Private _decSelling as Decimal?
    <DataMember(IsRequired:=False)>
    Public Property decSelling() as Decimal?
        Get
            Return _decSelling
        End Get
        Set(value as Decimal?)
            _decSelling = value
        End Set
    End Property

    ''' <summary>
    ''' This list is not a DataMember, so it is dropped when the object is serialized. It is also
    ''' Nothing on a new object, so a list must be assigned before items are added.
    ''' </summary>
    Private _lstInvBinExt as List(Of InvBinExt)
    Public Property lstInvBinExt() as List(Of InvBinExt)
        Get
            Return _lstInvBinExt
        End Get
        Set(value as List(Of InvBinExt))
            _lstInvBinExt = value
        End Set
    End Property

    ''' <summary>
    ''' Like lstInvBinExt, this list is outside the data contract and is Nothing until it is
    ''' assigned.
    ''' </summary>
    Private _lstSerialLot as List(Of InvSerialLot)
    Public Property lstSerialLot() as List(Of InvSerialLot)
        Get
            Return _lstSerialLot
        End Get
        Set(value as List(Of InvSerialLot))
            _lstSerialLot = value
        End Set
    End Property
End Class
