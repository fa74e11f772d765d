''' <summary>
''' Hashes one of two private constant strings with clHash's SHA-384 option and returns the result,
''' computing it again on every call.
''' </summary>
Public Class mCalneroWeb

 Private Const Vala = "YOUR_SERVICE_SECRET_1"

 Private Const Val2a = "YOUR_SERVICE_SECRET_2"

 Public Function CalneroVal() As String

  Dim oHash As New clHash()

  Return oHash.Compute(Vala, clHash.GenOp.ghdoSHA384)

 End Function

 Public Function CalneroVal2() As String

  Dim oHash As New clHash()

  Return oHash.Compute(Val2a, clHash.GenOp.ghdoSHA384)

 End Function

End Class
