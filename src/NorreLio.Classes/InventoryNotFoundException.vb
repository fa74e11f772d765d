''' <summary>
''' Exception type for an inventory or service item missing from the master list. Constructors pass
''' message and inner exception to ApplicationException. ErrorTitle and Resolve always return the
''' same caption and advice, so the missing item can only be named through Message.
''' </summary>
Public Class InventoryNotFoundException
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
            Return "Inventory Item not Found"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when the inventory or service item you are trying to use was not found in the master list. " & _
                "Please check your inventory module and verify that each part is still available there."
        End Get
    End Property
End Class
