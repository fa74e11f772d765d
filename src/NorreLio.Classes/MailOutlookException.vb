''' <summary>
''' Exception type for a failed email sent through a locally installed mail client. It shares
''' ErrorTitle with the mail-server exception. Resolve suggests switching the company email setting
''' to the direct mail server route. Constructors forward message and inner exception to
''' ApplicationException.
''' </summary>
Public Class MailOutlookException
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
            Return "Sending email via Outlook failed. Please ensure you have Microsoft Outlook installed and it is functioning correctly. If you don’t have Outlook, please change your email settings (under company setup) to direct to mail server to continue."
        End Get
    End Property
End Class
