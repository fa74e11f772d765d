' Keeps clPOLines objects in an untyped CollectionBase list. It answers lookups by position or by
' LineNo with linear scans, and POCompleted folds each line's LineIsCompleted into one result.
Option Explicit On

Public Class clPOConvert
    Inherits CollectionBase

    Public Sub Add(ByVal POObject As clPOLines)
        InnerList.Add(POObject)
    End Sub

    ''' <summary>
    ''' InnerList is an ArrayList, so an index outside 0 to Count-1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property POLines(ByVal Index As Integer) As clPOLines
        Get
            Return CType(InnerList(Index), clPOLines)
        End Get
    End Property


    ''' <summary>
    ''' Returns the first line with that LineNo, or Nothing if none matches. Add does not reject
    ''' duplicate line numbers, so a later duplicate is never returned here.
    ''' </summary>
    Public ReadOnly Property POLinesByLineNo(ByVal LineNo As Integer) As clPOLines
        Get
            For x As Integer = 0 To InnerList.Count - 1
                Dim POObj As clPOLines
                POObj = CType(InnerList(x), clPOLines)
                If POObj.LineNo = LineNo Then
                    Return POObj
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns True for an empty collection, because the loop never runs.
    ''' </summary>
    Public Function POCompleted() As Boolean
        For x As Integer = 0 To InnerList.Count - 1
            Dim POObj As clPOLines
            POObj = CType(InnerList(x), clPOLines)
            If POObj.LineIsCompleted = False Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function LineExists(ByVal LineNo As Integer) As Boolean
        For x As Integer = 0 To InnerList.Count - 1
            Dim POObj As clPOLines
            POObj = CType(InnerList(x), clPOLines)
            If POObj.LineNo = LineNo Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
