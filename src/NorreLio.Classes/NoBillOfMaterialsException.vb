''' <summary>
''' Exception type for an inventory item that has a bill of materials set but an empty materials
''' list. Constructors pass message and inner exception to ApplicationException. ErrorTitle and
''' Resolve return fixed texts asking the user to check that item's bill of materials in inventory.
''' </summary>
Public Class NoBillOfMaterialsException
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
            Return "Bill of Materials List not Found"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error can occur when an inventory item in the current transaction has a bill of materials list set, but " & _
                    "the materials list is empty. This is usually caused by the build items being removed and therefore have been " & _
                    "removed from the bills list. Please check the inventory item itself and verify that the bill of materials is " & _
                    "correct for this build item."
        End Get
    End Property
End Class
