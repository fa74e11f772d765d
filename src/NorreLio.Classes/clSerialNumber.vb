''' <summary>
''' Mutable holder for one serial or lot entry: number, location, quantity and unit, expiry, type
''' codes, line number, id, last document and a receiving flag. Every string field starts as an
''' empty string, numbers start at 0 and Booleans start at False, so a new instance holds defined
''' values before anything is assigned. ExpiryDate is kept as text, apart from the ExpiryDateExists
''' flag, and setting one never changes the other. Each property only stores and returns its field,
''' with no validation. clSerialNumbers collects these objects and matches them by SerialNumber.
''' </summary>
Public Class clSerialNumber
    Private m_serialNumber As String = ""
    Private m_location As String = ""
    Private m_quantity As Decimal = 0
    Private m_unit As String = ""
    Private m_expiryDateExists As Boolean = False
    Private m_expiryDate As String = ""
    Private m_serialLotType As Integer = 0
    Private m_lineNumber As Integer = 0
    Private m_id As Integer = 0
    Private m_invSerialType As Integer = 0
    Private m_lastdoc As String = ""
    Private m_receiving As Boolean = False

    Public Property SerialNumber() As String
        Get
            Return m_serialNumber
        End Get
        Set(ByVal Value As String)
            m_serialNumber = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_location
        End Get
        Set(ByVal Value As String)
            m_location = Value
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return m_quantity
        End Get
        Set(ByVal Value As Decimal)
            m_quantity = Value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return m_unit
        End Get
        Set(ByVal Value As String)
            m_unit = Value
        End Set
    End Property

    Public Property ExpiryDateExists() As Boolean
        Get
            Return m_expiryDateExists
        End Get
        Set(ByVal Value As Boolean)
            m_expiryDateExists = Value
        End Set
    End Property

    Public Property ExpiryDate() As String
        Get
            Return m_expiryDate
        End Get
        Set(ByVal Value As String)
            m_expiryDate = Value
        End Set
    End Property

    Public Property SerialLotType() As Integer
        Get
            Return m_serialLotType
        End Get
        Set(ByVal Value As Integer)
            m_serialLotType = Value
        End Set
    End Property

    Public Property LineNumber() As Integer
        Get
            Return m_lineNumber
        End Get
        Set(ByVal Value As Integer)
            m_lineNumber = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return m_id
        End Get
        Set(ByVal Value As Integer)
            m_id = Value
        End Set
    End Property

    Public Property InvSerialType() As Integer
        Get
            Return m_invSerialType
        End Get
        Set(ByVal Value As Integer)
            m_invSerialType = Value
        End Set
    End Property

    Public Property LastDoc() As String
        Get
            Return m_lastdoc
        End Get
        Set(ByVal Value As String)
            m_lastdoc = Value
        End Set
    End Property

    Public Property Receiving() As Boolean
        Get
            Return m_receiving
        End Get
        Set(ByVal Value As Boolean)
            m_receiving = Value
        End Set
    End Property
End Class
