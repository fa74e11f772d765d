''' <summary>
''' Exception type for a failure while talking to the SMS gateway. Resolve asks the user to read the
''' message, so the gateway's specific error belongs in Message or InnerException, both of which the
''' constructors pass to ApplicationException.
''' </summary>
Public Class SMSGatewayException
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
            Return "SMS Gateway Error"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "An error was detected while communicating with the SMS gateway. Please read the message and " & _
                   "try to resolve the issue. If you continue to receive this message, please contact your local Zaltetro Dealer."
        End Get
    End Property
End Class
