''' <summary>
''' Exception type for a company database bound to a higher product edition. It returns the same
''' ErrorTitle as the Basic and Enterprise mismatch exceptions, so callers distinguish them only by
''' class or Resolve text. Constructors forward to ApplicationException unchanged.
''' </summary>
Public Class PremiumDatabaseException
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
            Return "Company Database / Software Product Mismatch"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "The company you are trying to open has been upgraded to the Premium version of Zaltetro Accounting. Therefore, this company can only be accessed by that version. Please upgrade your software to Premium to continue using this company database."
        End Get
    End Property
End Class
