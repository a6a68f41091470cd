' A dropdown list source for a grid that stores no list data itself: rows come from an LRUCache,
' and the cache asks for missing pages through UnboundReadDataEx. Current text, value, row count
' and bookmark are not kept here; each read or write raises a Friend DD_ event and uses whatever
' its handler puts in the event args. Rebind sets up the cache columns, clears the cache, asks for
' the first page and then sets ApproxCount. Grid cell reads enter through OnCellValueNeeded, and
' bookmark lookups try the cache before the public conversion events.
Option Compare Text

Public Class SGridDropDown
    Private WithEvents m_Cache As LRUCache
    Public Sub New()
        m_Cache = New LRUCache
    End Sub
    Private Sub InitColumns()
        ' Columns are built only once, and only when both field names are non-empty; until then
        ' the cache has no column list.
        If m_Cache.Columns Is Nothing AndAlso ValueField <> "" AndAlso DataField <> "" Then
            ' Order matters: ValueField is column 0 and DataField is column 1, matching the
            ' Description attributes below.
            Dim l As New System.Collections.Generic.List(Of String)(2)
            l.Add(ValueField)
            l.Add(DataField)
            m_Cache.Clear()
            m_Cache.Columns = l
        End If
    End Sub
    '=========================EVENTID LIKkLIKU InternalDD KOHTA==========================
    Friend Property DD_AttachedToColumn As Integer = -1
    Friend Property DD_AttachedToRow As Integer = -1
    Friend Event DD_GetText As EventHandler(Of SGInternalDDValueEventArgs)
    Friend Event DD_GetValue As EventHandler(Of SGInternalDDValueEventArgs)
    Friend Event DD_Refresh As EventHandler
    Friend Event DD_GetRowCount As EventHandler(Of SGInternalDDCountEventArgs)
    Friend Event DD_SetRowCount As EventHandler(Of SGInternalDDCountEventArgs)
    Friend Event DD_GetBookmark As EventHandler(Of SGBookmarkEventArgs)
    Friend Event DD_SetBookmark As EventHandler(Of SGBookmarkEventArgs)

    '=========================EVENTID LIKkLIKU CANDIDATE KOHTA===========================
    Public Event BookmarkFromRowIndex As EventHandler(Of SGBookmarkEventArgs)
    Public Event RowIndexFromBookmark As EventHandler(Of SGBookmarkEventArgs)
    Public Event UnboundFindData As EventHandler(Of SGFindDataEventArgs) ' Välja nimi ja väärtus ja dataType on antud
    Public Event DropDownClose As EventHandler(Of SGCellEventArgs)
    Public Event DropDownOpen As EventHandler(Of SGCellEventArgs)

    '=========================EVENTID LIKkLIKU LruCache KOHTA==========================
    Public Event UnboundReadDataEx As EventHandler(Of SGFetchDataEventArgs)
    Public Event GetRowCount As EventHandler(Of SGRowCountEventArgs)


    '/////////////////////////PUBLIC SEKTSIOON\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Public Property ApproxCount As Integer
        Get
            Dim args As New SGInternalDDCountEventArgs
            ' The count comes only from the DD_GetRowCount handler; with no handler the args'
            ' default is returned.
            RaiseEvent DD_GetRowCount(Me, args)
            Return args.RowCount
        End Get
        Set(value As Integer)
            Dim args As New SGInternalDDCountEventArgs
            args.RowCount = value
            RaiseEvent DD_SetRowCount(Me, args)
        End Set
    End Property
    Public Property Bookmark As Object
        Get
            Dim args As New SGBookmarkEventArgs
            RaiseEvent DD_GetBookmark(Me, args)
            ' Example: the handler leaves Bookmark empty with RowIndex 5, so the cache is asked
            ' for row 5, and only if it has none is the host asked through BookmarkFromRowIndex. A
            ' RowIndex of -1 skips both lookups.
            If args.Bookmark Is Nothing And args.RowIndex > -1 Then ' tühja bookmark ei tagasta, cache soovitud rea tagab
                args.Bookmark = m_Cache.GetBookmark(args.RowIndex)
                If args.Bookmark Is Nothing Then RaiseEvent BookmarkFromRowIndex(Me, args)
            End If
            Return args.Bookmark
        End Get
        Set(value As Object)
            Dim args As New SGBookmarkEventArgs
            args.Bookmark = value
            ' Setting Nothing skips both lookups and passes Nothing on with the args' default
            ' RowIndex.
            If value IsNot Nothing Then
                args.RowIndex = m_Cache.GetRowNum(value)
                ' GetRowNum returns -1 when the cache cannot map the bookmark to a row; the host
                ' can then fill in RowIndex.
                If args.RowIndex = -1 Then RaiseEvent RowIndexFromBookmark(Me, args)
            End If
            ' Raised even when RowIndex is still -1 after both lookups.
            RaiseEvent DD_SetBookmark(Me, args)
        End Set
    End Property
    <Obsolete("Tuleb asendada ValueField, Value, Text jmt propertitega")>
    Public Property Columns As Object
    Public Property Width As Integer
    Public Property Visible As Boolean
    <ComponentModel.Description("columns(0).datafield asemele; tavaliselt ID")>
    Public Property ValueField As String
    <ComponentModel.Description("columns(1).datafield; välja nimi vmt")>
    Public Property DataField As String
    Public Property ListField As String
    <Obsolete("Stiilide haldus peab olema tehtud juba SGridEditor tasemel")>
    Public Property Styles As String 'pandud ka visuals Format".Columngrouping"
    <Obsolete("DropDown olemasolu peab kontrollima ikka millegi muuga", True)>
    Public Property AllowColMove As Boolean
    <Obsolete("See oli vaid kombo sulgemiseks peale Esc klahvi saatmist...", True)>
    Public Property ZOrder As Integer
    Public ReadOnly Property Text As String
        Get
            Dim args As New SGInternalDDValueEventArgs
            RaiseEvent DD_GetText(Me, args)
            Return args.Text
        End Get
    End Property
    Public ReadOnly Property Value As Object 'muidu lähevad kommad ja anglitsismid sassi
        Get
            Dim args As New SGInternalDDValueEventArgs
            RaiseEvent DD_GetValue(Me, args)
            Return args.Value
        End Get
    End Property
    Public Sub Rebind()
        Dim args As New SGFetchDataEventArgs
        Dim crargs As New SGRowCountEventArgs
        InitColumns()
        m_Cache.Clear()
        args.Columns = m_Cache.Columns
        args.FirstRow = 0
        ' The first request is one cache page starting at row 0.
        args.RowCount = m_Cache.PageLen
        args.Data = Nothing
        RaiseEvent UnboundReadDataEx(Me, args) ' enamusel juhul data puudub ja siis valime ise
        ' Example: if GetRowCount reports 120, ApproxCount is 120; if it reports 0 and the fetch
        ' handler set RowCount to 37, ApproxCount is 37. If neither handler changes anything,
        ' ApproxCount becomes PageLen.
        RaiseEvent GetRowCount(Me, crargs)
        If crargs.RowCount > 0 Then
            ApproxCount = crargs.RowCount
        Else
            ApproxCount = args.RowCount
        End If
    End Sub
    Public Sub Refresh() ' selleks vastavad inf kui DropDown UI kohal
        RaiseEvent DD_Refresh(Me, EventArgs.Empty)
    End Sub

    '/////////////////////////INTERNAL\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Friend Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
        ' Called here as well, so the cache has columns before the first cell read even when
        ' Rebind has not run.
        InitColumns()
        e.Value = m_Cache.GetData(e.RowIndex, e.ColumnIndex)
    End Sub
    Friend Sub OnDropDownClose(e As SGCellEventArgs)
        RaiseEvent DropDownClose(Me, e)
    End Sub
    Friend Sub OnDropDownOpen(e As SGCellEventArgs)
        RaiseEvent DropDownOpen(Me, e)
    End Sub
    Friend Sub OnUnboundFindData(e As SGFindDataEventArgs)
        RaiseEvent UnboundFindData(Me, e)
    End Sub

    Private Sub m_Cache_FetchData(sender As Object, e As SGFetchDataEventArgs) Handles m_Cache.FetchData
        ' Pages the cache lacks are requested through the same event Rebind raises, so a single
        ' handler serves both cases.
        RaiseEvent UnboundReadDataEx(Me, e)
    End Sub
End Class
