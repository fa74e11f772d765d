''' <summary>
''' Lists clSerialNumber objects in a CollectionBase. Add appends without checking for duplicates.
''' SerialNumberExists scans the list using StrComp with text comparison, so "ab1" matches "AB1",
''' and the indexer casts items by position.
''' </summary>
Public Class clSerialNumbers
    Inherits CollectionBase

    Public Sub Add(ByVal MessageObject As clSerialNumber)
        InnerList.Add(MessageObject)
    End Sub

    Public Function SerialNumberExists(ByVal SerialNumber As String) As Boolean
        For x As Integer = 0 To InnerList.Count - 1
            Dim SerObj As clSerialNumber
            SerObj = CType(InnerList(x), clSerialNumber)
            If StrComp(SerialNumber, SerObj.SerialNumber, CompareMethod.Text) = 0 Then
                Return True

            End If

        Next
        Return False
    End Function

    Default Public ReadOnly Property SerialNumbers(ByVal Index As Integer) As clSerialNumber
        Get
            Return CType(InnerList(Index), clSerialNumber)
        End Get
    End Property
End Class
