''' <summary>
''' Exception type for a date outside the allowed operating range. ErrorTitle and Resolve return
''' fixed texts that point the user at the transaction date or the system clock. The constructors
''' pass message and inner exception to ApplicationException unchanged.
''' </summary>
Public Class DateOutOfRangeException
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
            Return "Date Out of Range"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur because the system has detected that a date is not within the current operating " & _
                    "parameters. Please check your transaction date (or Windows clock) and try again."
        End Get
    End Property
End Class
