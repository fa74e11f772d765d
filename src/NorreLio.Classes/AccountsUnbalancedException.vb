''' <summary>
''' Exception type for a posting that would leave the accounts unbalanced. Constructors forward
''' message and inner exception to ApplicationException. The read-only ErrorTitle and Resolve
''' properties return constant texts, so any specific detail has to travel in Message.
''' </summary>
Public Class AccountsUnbalancedException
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
            Return "Transaction would leave accounts unbalanced"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when the transaction you are trying to post does not pass basic " & _
                    "accounting rules. Please check your figures and try again. If you continue to receive this error, please report it."
        End Get
    End Property
End Class
