''' <summary>
''' Exception type for an expired evaluation period. It holds no state of its own beyond what
''' ApplicationException stores from the constructors. Its ErrorTitle and Resolve properties return
''' constant texts telling the user to buy a license, or to have the software registered again if
''' the message seems wrong.
''' </summary>
Public Class EvaluationExpiredException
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
            Return "Evalution Period has Expired"
        End Get
    End Property

    Public ReadOnly Property Resolve() As String
        Get
            Return "Thank you for evaluating Zaltetro Accounting. Your evaluation period has expired. " & _
                   "Please contact your nearest Zaltetro Dealer to purchase a license. We look forward " & _
                   "to welcoming you to our family of satisfied clients. If you feel you have reached " & _
                   "this message in error, please contact your support personnel to assist you with " & _
                   "re-registering the software."
        End Get
    End Property
End Class
