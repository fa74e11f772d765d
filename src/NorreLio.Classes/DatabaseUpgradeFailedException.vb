''' <summary>
''' Exception type for a company database upgrade that stopped with an error. The inner-exception
''' constructor lets the caught failure be kept as InnerException. ErrorTitle and Resolve return
''' fixed texts that advise restoring from backup and retrying, independent of the Message given.
''' </summary>
Public Class DatabaseUpgradeFailedException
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
            Return "Company Database Upgrade Failed"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "While upgrading your company database an error was detected. Please restore " & _
                    "your company from backup and try again. If you continue to receive this message, " & _
                    "please contact your nearest Zaltetro Dealer for assistance. Please report this error to Zaltetro."
        End Get
    End Property
End Class
