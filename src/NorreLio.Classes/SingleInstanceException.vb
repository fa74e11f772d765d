''' <summary>
''' Exception type for an attempt to start a second copy of the application while one is already
''' running. Constructors forward to ApplicationException. ErrorTitle and Resolve return constant
''' texts telling the user to keep using the running instance.
''' </summary>
Public Class SingleInstanceException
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
            Return "Another Instance is Already Running"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "Zaltetro Accounting is already running. You can only have one instance of Zaltetro Accounting open at any " & _
                    "given time. Please use the already running instance versus trying to start another one."
        End Get
    End Property
End Class
