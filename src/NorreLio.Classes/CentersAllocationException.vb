''' <summary>
''' Exception type for a centers allocation that could not be done. Its constant Resolve text states
''' the rules the user must meet: documents must date from the current or previous year, and only
''' revenue and expense amounts can be allocated. Constructors forward message and inner exception
''' to ApplicationException, and the parameterless one keeps the base default message.
''' </summary>
Public Class CentersAllocationException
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
            Return "Centers Allocation Could not be Performed"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "When trying to allocate (or view allocations) on documents, " & _
                    "those documents must have been processed in the current year or previous year. " & _
                    "Documents and transactions older than this cannot be viewed or allocated. " & _
                    "Only revenue and expense amounts from each transaction can be allocated. " & _
                    "If a particular transaction did not generate revenue or expense, then that transaction cannot be allocated."
        End Get
    End Property
End Class
