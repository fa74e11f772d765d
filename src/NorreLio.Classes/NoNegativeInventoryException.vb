''' <summary>
''' Exception type for a transaction that would push one or more inventory items below zero quantity
''' while negative inventory is disallowed. Constructors forward to ApplicationException. The fixed
''' Resolve text offers two ways out: bring stock in, or enable negative inventory in company
''' options.
''' </summary>
Public Class NoNegativeInventoryException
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
            Return "Transaction Would Leave Inventory in Negatives"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "The transaction you are trying to process would leave one or more inventory items in negative quantity. " & _
                   "Negative inventory is not allowed per your company options. In order to resolve this message, either bring " & _
                   "in the necessary stock via purchases or adjustments or turn on negative inventory under company options."
        End Get
    End Property
End Class
