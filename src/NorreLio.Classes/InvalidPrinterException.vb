''' <summary>
''' Exception type for a failed printer operation. The fixed Resolve text points to the printer set
''' for the document in this workstation's local forms set, which may no longer exist on the system.
''' ErrorTitle gives a constant caption, and the constructors forward message and inner exception to
''' ApplicationException.
''' </summary>
Public Class InvalidPrinterException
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
            Return "Printer Operation Failed"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "This error is usually caused by an invalid printer specification in your local forms set. " & _
                   "To resolve this error, open your local forms set (for this workstation) and verify that the printer " & _
                   "specified for this document is still valid (still is remaining on your system). If you continue " & _
                   "to receive this message, contact your local Zaltetro Dealer to help you."
        End Get
    End Property
End Class
