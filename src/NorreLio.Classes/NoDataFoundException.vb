''' <summary>
''' Exception type for a query or report that found nothing matching its criteria. Constructors
''' forward to ApplicationException. ErrorTitle and Resolve are constant and suggest checking dates
''' and filters.
''' </summary>
Public Class NoDataFoundException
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
            Return "No Data Matching Criteria was Found"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "No information was found matching the criteria you used or were requesting. " & _
                    "Please check your dates and filters and try again."
        End Get
    End Property
End Class
