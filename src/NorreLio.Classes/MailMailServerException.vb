''' <summary>
''' Exception type for a failed email sent straight to a mail server. Its ErrorTitle is identical to
''' the Outlook mail exception's, so only the class and the Resolve text show which send route
''' failed. Constructors forward to ApplicationException.
''' </summary>
Public Class MailMailServerException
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
            Return "Unable to Complete Email Operation"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "Sending email via direct to mail server failed. Please ensure your internet connection is working and that all settings under company setup are correct."
        End Get
    End Property
End Class
