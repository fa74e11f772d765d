''' <summary>
''' Exception type for an unexpected error. Its constant caption announces that the application will
''' exit, but nothing in the class ends the process, so any shutdown is up to the handler.
''' Constructors forward message and inner exception to ApplicationException, and Resolve asks for
''' the error to be reported.
''' </summary>
Public Class UnhandledErrorException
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
            Return "Unknown Error has Occurred – Application Will Now Exit"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "An unknown error has occurred during operation. " & _
                   "Try to read the message to resolve the error. " & _
                   "If you can’t resolve it, please contact your Zaltetro Dealer to help you. " & _
                    "Please report this error so that it can be looked at by one of our technicians. " & _
                   "Sorry for the inconvenience."
        End Get
    End Property
End Class
