''' <summary>
''' Exception type for an operation that is refused because it is invalid or would destabilise the
''' system. Constructors forward to ApplicationException. ErrorTitle and Resolve stay constant, and
''' the remedy defers to Message for what must be corrected.
''' </summary>
Public Class InvalidUserOperationException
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
            Return "Invalid Operation Performed"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when an attempt to perform an operation is invalid or will cause the system " & _
                "to become unstable. Please read the error message, fix what is necessary to correct the situation and try again."
        End Get
    End Property
End Class
