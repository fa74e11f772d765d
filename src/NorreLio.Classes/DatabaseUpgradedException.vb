''' <summary>
''' Exception type for a company database that a later program version has already upgraded, so
''' older versions can no longer open it. The constructors forward to ApplicationException.
''' ErrorTitle and Resolve return constant texts, so any version details have to be carried in
''' Message.
''' </summary>
Public Class DatabaseUpgradedException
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
            Return "Company Database Version Mismatch"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "The company database you are trying to access has been upgraded by " & _
                    "a later version of Zaltetro Accounting. Once that upgrade has taken place, " & _
                    "it can no longer be used by previous versions of the system. Please upgrade all " & _
                    "your computers to the newer version to continue."
        End Get
    End Property
End Class
