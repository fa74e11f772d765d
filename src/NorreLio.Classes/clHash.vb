Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashes a text with the chosen algorithm and returns the hash as upper-case hexadecimal.
''' </summary>
Public Class clHash

    Public Enum GenOp
        ghdoSHA384
    End Enum

    Public Function Compute(ByVal Text As String, ByVal Operation As GenOp) As String

        Dim bytHash As Byte()

        Select Case Operation
            Case Else
                Using oSHA As SHA384 = SHA384.Create()
                    bytHash = oSHA.ComputeHash(Encoding.UTF8.GetBytes(Text))
                End Using
        End Select

        Dim sb As New StringBuilder()
        For Each b As Byte In bytHash
            sb.Append(b.ToString("X2"))
        Next

        Return sb.ToString()

    End Function

End Class
