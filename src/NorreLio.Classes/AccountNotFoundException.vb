''' <summary>
''' Exception type for a posting that refers to a general ledger account that cannot be found. The
''' three constructors pass the message and inner exception straight to ApplicationException.
''' ErrorTitle and Resolve always return the same caption and remedy text, whatever Message a
''' thrower supplies.
''' </summary>
Public Class AccountNotFoundException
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
            Return "General Ledger Account not Found"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when the transaction you are trying to post uses an invalid account. " & _
                   "Please check your account sets, linked accounts, and general ledger to find the missing " & _
                   "account and try to process the transaction again."
        End Get
    End Property
End Class
