''' <summary>
''' Exception type for printing, previewing, PDF output or emailing a document before it has been
''' recorded. Constructors forward to ApplicationException. ErrorTitle and Resolve are fixed texts
''' telling the user to record the document first.
''' </summary>
Public Class PrintNotAllowedException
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
            Return "Printing Access Violation"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when you try to print / preview / PDF / or email a document " & _
                "before it has been recorded. Please record the document and try to print again."
        End Get
    End Property
End Class
