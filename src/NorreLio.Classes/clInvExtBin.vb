''' <summary>
''' Holds one bin allocation for an inventory entry line: part number, location, quantity, line
''' number, bin id, bin code and serial numbers. Each property reads and writes its own backing
''' field with no checks or conversion, and the fields start as empty strings, zeros and a new
''' serial-number collection.
''' </summary>
Public Class clInvExtBin
    Private m_PartNumber As String = ""
    Private m_location As String = ""
    Private m_quantity As Decimal = 0
    Private m_lineNumber As Integer = 0
    ''' <summary>
    ''' Zero until assigned; nothing here checks that it names a real bin.
    ''' </summary>
    Private m_Binid As Long = 0
    ''' <summary>
    ''' Created here so SerialNumbers returns an object even when never set; only assigning Nothing
    ''' through the setter makes it Nothing.
    ''' </summary>
    Private m_serialNumbers As New clSerialNumbers()
    Private m_BinCode As String = ""
    Public Property PartNumber As String
        Get
            Return m_PartNumber
        End Get
        Set(ByVal Value As String)
            m_PartNumber = Value
        End Set
    End Property
    Public Property Location As String
        Get
            Return m_location
        End Get
        Set(ByVal Value As String)
            m_location = Value
        End Set
    End Property
    Public Property Quantity As Decimal
        Get
            Return m_quantity
        End Get
        Set(ByVal Value As Decimal)
            m_quantity = Value
        End Set
    End Property
    Public Property LineNumber As Integer
        Get
            Return m_lineNumber
        End Get
        Set(ByVal Value As Integer)
            m_lineNumber = Value
        End Set
    End Property
    Public Property BinID As Long
        Get
            Return m_Binid
        End Get
        Set(ByVal Value As Long)
            m_Binid = Value
        End Set
    End Property
    Public Property SerialNumbers As clSerialNumbers
        Get
            Return m_serialNumbers
        End Get
        Set(ByVal Value As clSerialNumbers)
            m_serialNumbers = Value
        End Set
    End Property
    Public Property BinCode As String
        Get
            Return m_BinCode
        End Get
        Set(ByVal Value As String)
            m_BinCode = Value
        End Set
    End Property
End Class
