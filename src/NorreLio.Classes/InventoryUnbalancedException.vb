''' <summary>
''' Exception type for a posting that would leave inventory in an invalid state. The constructors
''' forward to ApplicationException unchanged. ErrorTitle and Resolve return fixed texts that ask
''' the user to recheck figures and report repeated failures, regardless of the supplied Message.
''' </summary>
Public Class InventoryUnbalancedException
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
            Return "Transaction would leave inventory unbalanced"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when the transaction you are trying to post would leave the inventory in an " & _
                    "invalid state. Please check your figures and try again. If you continue to receive this error, please report it."
        End Get
    End Property
End Class
