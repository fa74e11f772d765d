''' <summary>
''' Exception type for an operation that needs a higher privilege level than the current user has.
''' Constructors forward to ApplicationException. ErrorTitle and Resolve return constant texts
''' advising the user to obtain the privilege from an administrator.
''' </summary>
Public Class UserPrivilegeException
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
            Return "User Privilege Level Exceeded"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "The operation you are trying to perform requires privilege levels above your current level. " & _
                    "Please speak to your system administrator or manager to obtain the necessary system privileges and try again."
        End Get
    End Property
End Class
