''' <summary>
''' Exception type for a posting that needs a linked account that was not found. Constructors
''' forward to ApplicationException. The constant Resolve text directs the user to assign a general
''' ledger account to every linked account category, and ErrorTitle gives a fixed caption.
''' </summary>
Public Class LinkedAccountsNotSetupException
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
            Return "General Ledger Linked Account not Found"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when the transaction you are trying to post uses a linked account that was not found. " & _
                    "This is primarily due to the linked accounts not being setup properly. Please go into accounts, " & _
                    "find the linked account button and specify a general ledger account for each of the linked account categories."
        End Get
    End Property
End Class
