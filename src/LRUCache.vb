Option Compare Text

''' <summary>
''' Page cache between a grid or drop-down and the host's data. Rows are read a page at a time
''' through FetchData, and at most MaxPages pages are held; reading one more drops the page used
''' longest ago, together with its styles and edited values. Data column 0 of a page is the row's
''' bookmark, column 1 + i the value of Columns(i).
''' </summary>
Friend Class LRUCache

    Private Const MaxPages As Integer = 10

    Private Class Page
        Public Data(,) As Object
        Public RowStyles() As SGridStyle
        Public CellStyles(,) As SGridStyle
    End Class

    Private m_Pages As New Dictionary(Of Integer, LinkedListNode(Of KeyValuePair(Of Integer, Page)))
    Private m_Order As New LinkedList(Of KeyValuePair(Of Integer, Page))

    Public Event FetchData As EventHandler(Of SGFetchDataEventArgs)
    Public Event FetchStyle As EventHandler(Of SGFetchStyleEventArgs)

    Public Property Columns As List(Of String)
    Public Property PageLen As Integer = 50

    Private ReadOnly Property ColCount As Integer
        Get
            Return If(Columns Is Nothing, 0, Columns.Count) + 1
        End Get
    End Property

    ''' <summary>
    ''' The held page that holds Row, marked as used last; Nothing when it is not held.
    ''' </summary>
    Private Function HeldPage(ByVal Row As Integer) As Page
        Dim node As LinkedListNode(Of KeyValuePair(Of Integer, Page)) = Nothing
        If Not m_Pages.TryGetValue(Row \ PageLen, node) Then Return Nothing
        m_Order.Remove(node)
        m_Order.AddFirst(node)
        Return node.Value.Value
    End Function

    ''' <summary>
    ''' The page that holds Row, read through FetchData when it is not held.
    ''' </summary>
    Private Function GetPage(ByVal Row As Integer) As Page
        Dim p As Page = HeldPage(Row)
        If p IsNot Nothing Then Return p
        Dim e As New SGFetchDataEventArgs
        e.FirstRow = (Row \ PageLen) * PageLen
        e.RowCount = PageLen
        e.Columns = Columns
        e.Data = Nothing
        RaiseEvent FetchData(Me, e)
        p = New Page
        ReDim p.Data(PageLen - 1, ColCount - 1)
        ReDim p.RowStyles(PageLen - 1)
        ReDim p.CellStyles(PageLen - 1, ColCount - 1)
        If e.Data IsNot Nothing Then
            ' Fewer rows than asked mark the end of the data; the rest of the page reads Nothing.
            Dim rows As Integer = Math.Min(Math.Min(e.RowCount, e.Data.GetLength(0)), PageLen)
            Dim cols As Integer = Math.Min(e.Data.GetLength(1), ColCount)
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    p.Data(r, c) = e.Data(r, c)
                Next
            Next
        End If
        ' A handler may have read other pages meanwhile; the newest read of this page wins.
        Clear(Row)
        m_Pages(Row \ PageLen) = m_Order.AddFirst(New KeyValuePair(Of Integer, Page)(Row \ PageLen, p))
        While m_Order.Count > MaxPages
            m_Pages.Remove(m_Order.Last.Value.Key)
            m_Order.RemoveLast()
        End While
        Return p
    End Function

    ''' <summary>
    ''' Value of data column Col (from 0) in data row Row; a negative row gives Nothing.
    ''' </summary>
    Public Function GetData(ByVal Row As Integer, ByVal Col As Integer) As Object
        If Row < 0 OrElse Col < 0 OrElse Col + 1 >= ColCount Then Return Nothing
        Return GetPage(Row).Data(Row Mod PageLen, Col + 1)
    End Function

    ''' <summary>
    ''' Keeps an edited value, so GetData returns it until the row's page is dropped.
    ''' </summary>
    Public Sub PutData(ByVal Value As Object, ByVal Row As Integer, ByVal Col As Integer)
        If Row < 0 OrElse Col < 0 OrElse Col + 1 >= ColCount Then Return
        GetPage(Row).Data(Row Mod PageLen, Col + 1) = Value
    End Sub

    ''' <summary>
    ''' Bookmark of a held row, Nothing otherwise; never reads.
    ''' </summary>
    Public Function GetBookmark(ByVal Row As Integer) As Object
        If Row < 0 Then Return Nothing
        Dim p As Page = HeldPage(Row)
        If p Is Nothing Then Return Nothing
        Return p.Data(Row Mod PageLen, 0)
    End Function

    ''' <summary>
    ''' Row of a held row with this bookmark, -1 otherwise; never reads.
    ''' </summary>
    Public Function GetRowNum(ByVal Bookmark As Object) As Integer
        If Bookmark Is Nothing Then Return -1
        For Each kv As KeyValuePair(Of Integer, Page) In m_Order
            For r As Integer = 0 To PageLen - 1
                If Bookmark.Equals(kv.Value.Data(r, 0)) Then Return kv.Key * PageLen + r
            Next
        Next
        Return -1
    End Function

    Public Sub Clear()
        m_Pages.Clear()
        m_Order.Clear()
    End Sub

    ''' <summary>
    ''' Drops the page that holds Row, so it is read again.
    ''' </summary>
    Public Sub Clear(ByVal Row As Integer)
        Dim node As LinkedListNode(Of KeyValuePair(Of Integer, Page)) = Nothing
        If Row >= 0 AndAlso m_Pages.TryGetValue(Row \ PageLen, node) Then
            m_Pages.Remove(Row \ PageLen)
            m_Order.Remove(node)
        End If
    End Sub

    Public Sub ClearStyles()
        For Each kv As KeyValuePair(Of Integer, Page) In m_Order
            ReDim kv.Value.RowStyles(PageLen - 1)
            ReDim kv.Value.CellStyles(PageLen - 1, ColCount - 1)
        Next
    End Sub

    Public Sub ClearStyles(ByVal Row As Integer)
        If Row < 0 Then Return
        Dim p As Page = HeldPage(Row)
        If p Is Nothing Then Return
        p.RowStyles(Row Mod PageLen) = Nothing
        For c As Integer = 0 To p.CellStyles.GetUpperBound(1)
            p.CellStyles(Row Mod PageLen, c) = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Style of a cell, fetched once: first the row's style (ColumnIndex -1), then the cell's from
    ''' a clone of it. A column with no data (Col -1) gets the row's style.
    ''' </summary>
    Public Function GetStyle(ByVal Row As Integer, ByVal Col As Integer) As SGridStyle
        If Row < 0 OrElse Col + 1 >= ColCount Then Return Nothing
        Dim p As Page = GetPage(Row)
        Dim r As Integer = Row Mod PageLen
        Dim e As SGFetchStyleEventArgs
        If p.RowStyles(r) Is Nothing Then
            e = New SGFetchStyleEventArgs(-1, Row, Nothing, Nothing)
            RaiseEvent FetchStyle(Me, e)
            p.RowStyles(r) = e.CellStyle
        End If
        If Col < 0 Then Return p.RowStyles(r)
        If p.CellStyles(r, Col) Is Nothing Then
            e = New SGFetchStyleEventArgs(Col, Row, Nothing, If(p.RowStyles(r) Is Nothing, Nothing, p.RowStyles(r).Clone))
            RaiseEvent FetchStyle(Me, e)
            p.CellStyles(r, Col) = e.CellStyle
        End If
        Return p.CellStyles(r, Col)
    End Function

End Class
