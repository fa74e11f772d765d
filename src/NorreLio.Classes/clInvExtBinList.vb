''' <summary>
''' Keeps clInvExtBin items in insertion order on CollectionBase's inner list, read back by
''' zero-based index.
''' </summary>
Public Class clInvExtBinList
    Inherits System.Collections.CollectionBase
    Public Sub Add(ByVal MessageObject As clInvExtBin)
        InnerList.Add(MessageObject)
    End Sub
    Default Public ReadOnly Property BinIds(ByVal Index As Integer) As clInvExtBin
        Get
            Return CType(InnerList.Item(Index), clInvExtBin)
        End Get
    End Property
End Class
