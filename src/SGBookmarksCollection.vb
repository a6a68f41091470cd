' A sorted map from row number to bookmark that raises ItemsChanged on notified adds and on
' removal of a present key; single-argument adds ask listeners for the missing half first.
Option Explicit On
Public Class SGBookmarksCollection : Inherits SortedDictionary(Of Integer, Object)

    Friend Event ItemsChanged As EventHandler(Of SGSelectionEventArgs)
    Friend Event GetRowNumber As EventHandler(Of SGBookmarkEventArgs)
    Friend Event GetBookmark As EventHandler(Of SGBookmarkEventArgs)

    ''' <summary>
    ''' With Notify False the entry is stored silently; a duplicate key makes MyBase.Add throw
    ''' before any event is raised.
    ''' </summary>
    Friend Overloads Sub AddInternal(Key As Integer, Value As Object, Notify As Boolean)
        MyBase.Add(Key, Value)
        If Notify Then
            RaiseEvent ItemsChanged(Me, New SGSelectionEventArgs(Key, Value, True))
        End If
    End Sub
    Public Overloads Sub Add(Key As Integer, Value As Object)
        AddInternal(Key, Value, True)
    End Sub

    Public Overloads Sub Add(Key As Integer)
        Dim ea As New SGBookmarkEventArgs(Key, Nothing)
        RaiseEvent GetBookmark(Me, ea)
        Dim v As Object = ea.Bookmark
        AddInternal(Key, v, True)
    End Sub

    Public Overloads Sub Add(Value As Object)
        Dim ea As New SGBookmarkEventArgs(-1, Value)
        ' The key comes from whatever RowIndex a GetRowNumber handler leaves on the args.
        RaiseEvent GetRowNumber(Me, ea)
        Dim key As Integer = ea.RowIndex
        AddInternal(key, Value, True)
    End Sub
    Public Overloads Function Remove(Key As Integer) As Boolean
        ' Raised before the removal, so handlers still see the entry in the collection.
        If MyBase.ContainsKey(Key) Then RaiseEvent ItemsChanged(Me, New SGSelectionEventArgs(Key, Item(Key), False))
        Return MyBase.Remove(Key)
    End Function

End Class
