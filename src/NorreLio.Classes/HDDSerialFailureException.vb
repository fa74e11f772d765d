''' <summary>
''' Exception type for a failed product registration check. ErrorTitle and Resolve return constant
''' texts, and the remedy asks for administrator rights with User Account Control switched off. The
''' constructors forward the message and any inner exception to ApplicationException without adding
''' data.
''' </summary>
Public Class HDDSerialFailureException
    Inherits ApplicationException
    Public Sub New()

    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
    Public ReadOnly Property ErrorTitle() As String
        Get
            Return "Product Activation Failure"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "The application was not able to check product registration. If you are using Windows Vista, please ensure you have administrator rights to the machine and Windows User Account Control (UAC) is turned off. You can turn off UAC by going to control panel, then user accounts. If you are unsure why you are receiving this error, please contact your Zaltetro Accounting Dealer."
        End Get
    End Property
End Class
