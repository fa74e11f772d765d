''' <summary>
''' Exception type for import data that could not be processed. Resolve only tells the user to read
''' the error message, so the specific problem has to be in Message, which the constructors forward
''' to ApplicationException.
''' </summary>
Public Class ImportArgumentException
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
            Return "Error During Import"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "An error has occurred trying to process your data for importing. Please read the error message " & _
                "to correct the import data and try again."
        End Get
    End Property
End Class
