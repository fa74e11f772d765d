''' <summary>
''' Exception type for an error during activation or registration. Constructors forward message and
''' inner exception to ApplicationException. ErrorTitle is a fixed caption, and Resolve defers to
''' the message for the specific cause before suggesting dealer support.
''' </summary>
Public Class SoftwareActivationException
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
            Return "Error During Activation / Registration"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "An error has occurred during activation / registration. " & _
                   "Please check the message and try to resolve what is necessary to continue. " & _
                   "If you can’t resolve this error, please contact your Bradenor Dealer to help you."
        End Get
    End Property
End Class
