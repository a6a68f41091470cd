' Extends the WinForms DataGridView into a virtual-mode grid that keeps no cell data itself.
' Values come through CellValueNeeded from an LRUCache, which asks the host for pages through
' UnboundReadDataEx, or from an SGXArray once one is assigned. Grid rows are database rows shifted
' down by the frozen special rows: a total bar at row 0 and a filter bar after it. GridRowNum and
' DBRowNum must therefore be used on every crossing between the two numberings. Key presses, mouse
' presses and code-driven current-cell changes all pass through ProcessDataGridViewKey,
' OnCellMouseDown or SetCurrentCellAddressCore, which raise BeforeRowColChange before a move and
' RowColChange after it, and share m_SkipHackingCurrentCell so that each move is announced once.
' Row selection is kept as row-number-to-bookmark pairs in m_SelBookmarks and painted by the row
' and cell paint overrides, and on Mono many overrides supply the states and events its
' DataGridView does not keep or raise.
Option Compare Text

Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Public Class SGrid
    Inherits DataGridView
#Region "Windowsi APIst sõltumad asjad"
    Public Shared gAutoDropdown As Boolean
    ''' <summary>
    ''' Row cache addressed by database row number and cache column position. Its FetchData and
    ''' FetchStyle events are handled near the end of the class and forwarded to the host, and
    ''' InitColumns replaces its column list and empties it whenever the visible columns change.
    ''' </summary>
    Private WithEvents m_Cache As LRUCache
    ''' <summary>
    ''' The editing control last shown, captured in EditingControlShowing. It stays assigned after
    ''' editing ends, so code that needs the active editor compares it with EditingControl or checks
    ''' focus before relying on it.
    ''' </summary>
    Private WithEvents m_Editor As SGridEditor
    ''' <summary>
    ''' Window message that m_Cache_FetchData sends with wParam 0 before the host fetch and 1 after
    ''' it, to stop and restart repainting while rows are read.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11
    <DllImport("user32.dll", EntryPoint:="LockWindowUpdate")>
    Private Shared Function LockWindowUpdate(ByVal hWndLock As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Used by m_Cache_FetchData to send WM_SETREDRAW to the grid's own handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    End Function
#End Region
    ''' <summary>
    ''' Indexed by grid column index. Holds the position of that column in the cache's column list,
    ''' or -1 for a column that is hidden or has no Name, so CellValueNeeded and CellValuePushed
    ''' return without touching the cache for such columns.
    ''' </summary>
    Private m_ColumnMap() As Integer
    ''' <summary>
    ''' Holds only as many entries as there are mapped columns after InitColumns trims it.
    ''' m_Cache_FetchData hands it to the host as e.ColumnIndex, and m_Cache_FetchStyle uses it to
    ''' turn a cache column back into a grid column.
    ''' </summary>
    Private m_ColumnMapRev() As Integer 'each element value is the grid column index of the corresponding db column
    ''' <summary>
    ''' Shared by every grid instance. While True, entering or leaving a row repaints it, and
    ''' OnRowPostPaint draws lines above and below the current row.
    ''' </summary>
    Public Shared g_AccentCurrentRow As Boolean = True
    ''' <summary>
    ''' Database row count as last set through ApproxCount. The grid's RowCount is this plus
    ''' SpecialRowsCount, plus one more for the placeholder row when AllowUserToAddRows is on.
    ''' </summary>
    Private m_RowCount As Integer
    ''' <summary>
    ''' When set, DataModeXArray is used, and values and styles are read from and written to this
    ''' object instead of the cache.
    ''' </summary>
    Private m_Array As SGXArray
    ''' <summary>
    ''' Set by CellValidating once BeforeColUpdate accepts a dirty cell. SGrid_CellValidated then
    ''' raises AfterColUpdate once and clears the flag, so a cancelled or skipped validation raises
    ''' no AfterColUpdate.
    ''' </summary>
    Private m_RaiseColAfterUpdate As Boolean
    ''' <summary>
    ''' The row-level pair of m_RaiseColAfterUpdate: set when BeforeUpdate is raised for a dirty
    ''' row, and consumed by SGrid_RowValidated to raise AfterUpdate once.
    ''' </summary>
    Private m_RaiseAfterUpdate As Boolean
    ''' <summary>
    ''' Each of the two bar flags adds one frozen row at the top of the grid. The total bar takes
    ''' grid row 0 and the filter bar comes after it, as ToBarRowNum and FiBarRowNum compute.
    ''' </summary>
    Private m_FilterBar As Boolean
    ''' <summary>
    ''' The same object as the "FilterBar" entry of m_Styles, so a colour set through either one
    ''' shows in the filter row.
    ''' </summary>
    Private m_FilterBarStyle As SGridStyle
    Private m_TotalBar As Boolean
    ''' <summary>
    ''' DataModeNormal reads through the cache and resolves bookmarks through events. In the other
    ''' modes a bookmark is the row number itself.
    ''' </summary>
    Private m_DataMode As SGridDataModeConstants
    Private m_Styles As SGridStyles
    ''' <summary>
    ''' When True, m_Cache_FetchStyle starts even-numbered database rows from the "EvenRow" style.
    ''' </summary>
    Private m_AlternatingRowStyle As Boolean
    Private m_LastStyleRowIndex As Integer
    Private m_LastRowStyle As SGridStyle
    ''' <summary>
    ''' The current cell's position recorded just before BeforeRowColChange is raised. It is
    ''' reported as LastRow and LastCol in the following RowColChange, and SetCurrentCellAddressCore
    ''' also compares it with the target to choose the direction for skipping columns that cannot
    ''' take focus.
    ''' </summary>
    Private m_RowColChangeLastRow As Integer
    Private m_RowColChangeLastCol As Integer
    Private m_RowColChangeLastBKM As Object
    ''' <summary>
    ''' While set, AllowUpdate reads False whatever value was assigned to it.
    ''' </summary>
    Private m_Locked As Boolean
    Private m_AllowUpdate As Boolean
    Private m_Direction As Integer
    ''' <summary>
    ''' While True, SetCurrentCellAddressCore passes the move straight to the base grid: no
    ''' BeforeRowColChange, no skipping of unfocusable columns, no RowColChange. It is set around
    ''' moves whose events the caller has already raised or will raise itself.
    ''' </summary>
    Private m_SkipHackingCurrentCell As Boolean
    ''' <summary>
    ''' While True, SetCurrentCellAddressCore raises neither BeforeRowColChange nor RowColChange,
    ''' but it still redirects unfocusable columns.
    ''' </summary>
    Private m_DontRaiseRCCEvents As Boolean
    ''' <summary>
    ''' While True, CellValidating raises neither BeforeColUpdate nor FilterChange. It is set where
    ''' the grid has already raised validation itself and is only committing or moving.
    ''' </summary>
    Private m_SkipCellValidating As Boolean
    ''' <summary>
    ''' Set by AddNewVirtual while a row added by code, with AllowUserToAddRows off, is waiting to
    ''' be committed or cancelled. While it is set, GetAddNewModeInternal reports AddNewPending for
    ''' every row.
    ''' </summary>
    Private m_AddNewVirtual As Boolean
    ''' <summary>
    ''' Grid row index of the row added by AddNewVirtual, returned again by a repeated call.
    ''' </summary>
    Private m_AddNVRowIndex As Integer
    Private m_AddNVState As Integer
    ''' <summary>
    ''' Set whenever a column is added or removed or its visibility changes. InitColumns rebuilds
    ''' the maps only while it is set, which keeps its call on every CellValueNeeded cheap.
    ''' </summary>
    Private m_ColumnsChanged As Boolean
    Private m_AllowRowSelect As Boolean
    ''' <summary>
    ''' Selected rows as database-row-number-to-bookmark pairs. Its GetBookmark and GetRowNumber
    ''' events call back into GetBookmark and GetRowNum, and each ItemsChanged repaints the affected
    ''' row.
    ''' </summary>
    Private WithEvents m_SelBookmarks As SGBookmarksCollection
    ''' <summary>
    ''' Set by Close and cleared by ReBind and ReOpen. While it is set, cache fetches return zero
    ''' rows without asking the host.
    ''' </summary>
    Private m_Closed As Boolean
    ''' <summary>
    ''' Many handlers below return at once while this is set.
    ''' </summary>
    Private m_Disposing As Boolean
    ''' <summary>
    ''' Selection text colour, applied to DefaultCellStyle in the constructor and again after every
    ''' background colour change.
    ''' </summary>
    Dim c_Color_Selected As Color
    ''' <summary>
    ''' Selection background, also used by OnRowPrePaint to fill rows held in m_SelBookmarks.
    ''' </summary>
    Dim c_Color_SelectedB As Color
    ''' <summary>
    ''' Fill for the current row's header and the current column's header while the grid or its
    ''' editor has focus.
    ''' </summary>
    Dim c_Color_HdrSelectedB As Color
    ''' <summary>
    ''' Height set by code or by a user drag, 0 when none was set. RowHeight then falls back to
    ''' m_FontRowHeight and then to RowTemplate.Height.
    ''' </summary>
    Private m_RowHeight As Integer
    ''' <summary>
    ''' Height of the text "Q" in the grid font plus 3 pixels, computed in OnFontChanged and used
    ''' when no explicit row height is set.
    ''' </summary>
    Private m_FontRowHeight As Integer
    Private m_AddNewMode As SGridAddNewModeConstants
    ''' <summary>
    ''' First scrolling row saved when Layout reports zero bounds, as when the form is minimized; -1
    ''' when nothing is saved. RestoreFirstDisplayedScrollingRowIndex scrolls back to it.
    ''' </summary>
    Private m_FirstDisplayedRowIndex As Integer
    ''' <summary>
    ''' Set when the user adds a row and cleared when AfterColUpdate is raised.
    ''' SGrid_UserDeletingRow cancels every user deletion while it is False.
    ''' </summary>
    Private m_VirtualAddNewCurrent As Boolean
    ''' <summary>
    ''' Cell under the mouse pointer, (-1, -1) after the pointer leaves a cell.
    ''' </summary>
    Private m_MouseCellAddress As Point
    ''' <summary>
    ''' True from an Invalidated event until the next OnPaint. While it is set, HandlePostMsg2
    ''' queues message ids instead of raising PostEvent.
    ''' </summary>
    Private m_CtlPaintRequired As Boolean
    ''' <summary>
    ''' Message ids waiting for the next paint. HandlePostMsg2 enqueues an id only if it is not
    ''' already waiting, so each id is raised at most once per paint.
    ''' </summary>
    Private m_MsgQueue As Queue(Of Integer)
    ''' <summary>
    ''' The grid starts in normal (unbound) data mode with virtual mode on, the root style "Normal"
    ''' and the styles derived from it that the painting code reads.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The cache is created before any column or row exists, because CellValueNeeded can be
        ' raised as soon as rows appear.
        m_Cache = New LRUCache
        m_SelBookmarks = New SGBookmarksCollection
        m_MsgQueue = New Queue(Of Integer)
        m_Styles = New SGridStyles
        ' "Normal" is the root style. The styles added after it name it as their second argument,
        ' and CalculateCellStyle and m_Cache_FetchStyle clone them as starting points.
        m_Styles.Add("Normal")
        ' Light tint that m_Cache_FetchStyle gives to even database rows when AlternatingRowStyle
        ' is on.
        m_Styles.Add("EvenRow", "Normal").BackColor = Color.FromArgb(238, 243, 250)
        m_FilterBarStyle = m_Styles.Add("FilterBar", "Normal")
        m_FilterBarStyle.BackColor = Color.FromArgb(255, 255, 225)
        m_Styles.Add("Heading", "Normal").BackColor = SystemColors.Control
        ' NoText and NormalDark follow the grid background; OnBackgroundColorChanged copies
        ' BackgroundColor into them again each time it changes.
        m_Styles.Add("NoText", "Normal").BackColor = BackgroundColor
        m_Styles.Add("NormalDark", "Normal").BackColor = BackgroundColor
        c_Color_Selected = SystemColors.HighlightText
        c_Color_SelectedB = SystemColors.Highlight
        c_Color_HdrSelectedB = Color.LightSteelBlue
        DefaultCellStyle.SelectionForeColor = c_Color_Selected
        DefaultCellStyle.SelectionBackColor = c_Color_SelectedB
        m_DataMode = SGridDataModeConstants.DataModeNormal
        ' -1 marks that no placeholder row is pending. OnUserAddedRow sets a row index, and
        ' OnRowsRemoved and OnRowValidated reset it.
        m_LastUserAddedRow = -1
        m_FirstDisplayedRowIndex = -1
        ' Virtual mode makes the base grid raise CellValueNeeded and CellValuePushed for every
        ' cell, which is how the cache or array supplies and receives all data.
        VirtualMode = True
    End Sub
#Region "Where Mono's DataGridView differs"
    ' Mono's DataGridView keeps no dirty state for the current cell (its NotifyCurrentCellDirty only
    ' repaints, and nothing resets EditingControlValueChanged), in virtual mode calls a row dirty
    ' only when a RowDirtyStateNeeded handler says so, and raises CellValidating and CellValidated
    ' from CommitEdit. The grid keeps these states as .NET's DataGridView does.
    ''' <summary>
    ''' The grid row with a committed change that is not yet validated, or -1.
    ''' </summary>
    Private m_DirtyRow As Integer = -1
    ''' <summary>
    ''' Set while Mono, having committed an edit on the placeholder row, adds the next placeholder
    ''' and passes through it: no move of the user's.
    ''' </summary>
    Private m_MonoPlaceholderMove As Boolean
    ''' <summary>
    ''' The row the current cell is being moved to.
    ''' </summary>
    Private m_MoveToRow As Integer = -1

    ''' <summary>
    ''' A cell in edit is dirty once its editor reports a change.
    ''' </summary>
    <Browsable(False)>
    Public Shadows ReadOnly Property IsCurrentCellDirty() As Boolean
        Get
            Dim ec As IDataGridViewEditingControl = TryCast(EditingControl, IDataGridViewEditingControl)
            ' On .NET the base flag already reports an edit in progress. On Mono only the editing
            ' control's EditingControlValueChanged shows it, and NotifyCurrentCellDirty keeps that
            ' flag in step.
            Return MyBase.IsCurrentCellDirty OrElse (IsCurrentCellInEditMode AndAlso ec IsNot Nothing AndAlso ec.EditingControlValueChanged)
        End Get
    End Property

    Public Overrides Sub NotifyCurrentCellDirty(ByVal dirty As Boolean)
        Dim ec As IDataGridViewEditingControl = TryCast(EditingControl, IDataGridViewEditingControl)
        ' IsCurrentCellDirty reads the editor's flag, so clearing the dirty state must clear that
        ' flag as well, or a committed cell would still read as dirty.
        If ec IsNot Nothing Then ec.EditingControlValueChanged = dirty
        MyBase.NotifyCurrentCellDirty(dirty)
    End Sub

    ''' <summary>
    ''' A changed value committed in the current row leaves the cell clean and the row changed
    ''' until the row is validated.
    ''' </summary>
    Protected Overrides Sub OnCellValuePushed(ByVal e As DataGridViewCellValueEventArgs)
        MyBase.OnCellValuePushed(e)
        ' Only a push into the current row while its cell is dirty counts as a committed change.
        ' The cell is then made clean, and m_DirtyRow keeps the row dirty until OnRowValidated or
        ' DataChanged = False resets it to -1.
        If e.RowIndex = CurrentCellAddress.Y AndAlso IsCurrentCellDirty Then
            m_DirtyRow = e.RowIndex
            NotifyCurrentCellDirty(False)
        End If
    End Sub

    Protected Overrides Sub OnRowDirtyStateNeeded(ByVal e As QuestionEventArgs)
        ' The question is always answered for the current row. Any True already set by a handler
        ' is kept; otherwise the row is dirty when it holds a committed but unvalidated change or
        ' its cell is still dirty.
        e.Response = e.Response OrElse m_DirtyRow = CurrentCellAddress.Y OrElse IsCurrentCellDirty
        MyBase.OnRowDirtyStateNeeded(e)
    End Sub

    ''' <summary>
    ''' The grid calls this after it has raised the validation events itself.
    ''' </summary>
    Public Shadows Function CommitEdit(ByVal context As DataGridViewDataErrorContexts) As Boolean
        ' Callers have already raised CellValidating through MyBase.OnCellValidating. Setting
        ' m_SkipCellValidating stops a second BeforeColUpdate if the base commit validates again,
        ' and clearing m_RaiseColAfterUpdate keeps AfterColUpdate back until the caller's own
        ' OnCellValidated. Both flags are put back in Finally, so nested calls and exceptions
        ' leave them as they were.
        Dim skip As Boolean = m_SkipCellValidating
        Dim raise As Boolean = m_RaiseColAfterUpdate
        m_SkipCellValidating = True
        m_RaiseColAfterUpdate = False
        Try
            Return MyBase.CommitEdit(context)
        Finally
            m_SkipCellValidating = skip
            m_RaiseColAfterUpdate = raise
        End Try
    End Function

    ''' <summary>
    ''' Evaluated once per process: the Mono.Runtime type exists only when running on Mono. Every
    ''' Mono-specific branch in the class tests this.
    ''' </summary>
    Friend Shared ReadOnly s_OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' A key the editor was found to want in ProcessDialogKey, so it is not asked twice.
    ''' </summary>
    Private m_KeyForEditor As Keys

    ''' <summary>
    ''' True only when the grid's own SGridEditor is the active editing control in edit mode. The
    ''' second argument, True, says that the grid itself would take the key.
    ''' </summary>
    Private Function EditorWantsKey(ByVal keyData As Keys) As Boolean
        Return IsCurrentCellInEditMode AndAlso m_Editor IsNot Nothing AndAlso m_Editor Is EditingControl AndAlso m_Editor.EditingControlWantsInputKey(keyData, True)
    End Function

    ''' <summary>
    ''' Mono asks the editing control about every key as if the grid wanted none, so the editor
    ''' would keep Tab, Enter and the arrows. The keys the grid moves or selects with are asked
    ''' about here as .NET's DataGridView asks, and the grid processes those the editor leaves.
    ''' </summary>
    Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
        Const WM_KEYDOWN As Integer = &H100
        Const WM_SYSKEYDOWN As Integer = &H104
        If s_OnMono AndAlso (m.Msg = WM_KEYDOWN OrElse m.Msg = WM_SYSKEYDOWN) AndAlso IsCurrentCellInEditMode AndAlso m_Editor IsNot Nothing AndAlso m_Editor Is EditingControl Then
            ' The message carries only the virtual key code in WParam, so the modifier keys held
            ' at the moment are added to build full key data.
            Dim ke As New KeyEventArgs(CType(m.WParam.ToInt32(), Keys) Or ModifierKeys)
            Select Case ke.KeyCode
                Case Keys.Tab, Keys.Up, Keys.Down, Keys.PageDown, Keys.PageUp, Keys.Left, Keys.Right, Keys.F2, Keys.Home,
                     Keys.End, Keys.Enter, Keys.Delete, Keys.Escape, Keys.Insert
                    ' A key that ProcessDialogKey already found the editor wanted is cleared here
                    ' once and falls through to the base preview, so the editor is not asked
                    ' twice.
                    If ke.KeyData = m_KeyForEditor Then
                        m_KeyForEditor = Keys.None
                    ElseIf EditorWantsKey(ke.KeyData) Then
                        ' False leaves the message to the editor.
                        Return False
                    ElseIf m.Msg = WM_KEYDOWN AndAlso ProcessDataGridViewKey(ke) Then
                        Return True
                    End If
            End Select
        End If
        Return MyBase.ProcessKeyPreview(m)
    End Function

    ''' <summary>
    ''' Mono raises CellMouseDown for data cells only, where .NET raises it for the row headers and
    ''' the top-left corner too, which is where the bookmark selection starts. The base grid then
    ''' handles the press only when OnCellMouseDown passes it on. Mono also never asks for a cell's
    ''' context menu; the right button asks for it here and shows it.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' One hit test serves both the context-menu check and the header check below.
        Dim ht As HitTestInfo = HitTest(e.X, e.Y)
        If s_OnMono AndAlso e.Button = MouseButtons.Right AndAlso ht.Type = DataGridViewHitTestType.Cell Then
            ' The event starts with the grid's own menu, and SGrid_CellContextMenuStripNeeded
            ' replaces it with whatever GetContextMenu handlers return.
            Dim cm As New DataGridViewCellContextMenuStripNeededEventArgs(ht.ColumnIndex, ht.RowIndex) With {.ContextMenuStrip = ContextMenuStrip}
            OnCellContextMenuStripNeeded(cm)
            ' A menu is shown here only when handlers supplied a different strip from the grid's
            ' own.
            If cm.ContextMenuStrip IsNot Nothing AndAlso cm.ContextMenuStrip IsNot ContextMenuStrip Then cm.ContextMenuStrip.Show(Me, e.Location)
        End If
        If s_OnMono AndAlso (ht.Type = DataGridViewHitTestType.RowHeader OrElse ht.Type = DataGridViewHitTestType.TopLeftHeader) Then
            Dim r As Rectangle = GetCellDisplayRectangle(ht.ColumnIndex, ht.RowIndex, False)
            Try
                ' Coordinates are made relative to the header cell, as the base grid reports them.
                ' Return skips MyBase.OnMouseDown, because OnCellMouseDown has already handled the
                ' press.
                OnCellMouseDown(New DataGridViewCellMouseEventArgs(ht.ColumnIndex, ht.RowIndex, e.X - r.X, e.Y - r.Y, e))
                Return
            Catch ex As ArgumentOutOfRangeException
                ' Mono's own OnCellMouseDown knows data cells only: reaching it means the press
                ' was passed on to the base grid.
            End Try
        End If
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Mono only stores what is set here and never works out the cell shown at the top left: the
    ''' first visible frozen column and row, else the first scrolling ones.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property FirstDisplayedCell() As DataGridViewCell
        Get
            ' A value the base grid already has, or running on .NET, is returned unchanged. The
            ' fallback takes the first visible frozen column, else the first scrolling one, and
            ' does the same for rows; if either index is negative the result is Nothing.
            If MyBase.FirstDisplayedCell IsNot Nothing OrElse Not s_OnMono Then Return MyBase.FirstDisplayedCell
            Dim col As DataGridViewColumn = Columns.GetFirstColumn(DataGridViewElementStates.Visible Or DataGridViewElementStates.Frozen)
            Dim c As Integer = If(col Is Nothing, FirstDisplayedScrollingColumnIndex, col.Index)
            Dim r As Integer = Rows.GetFirstRow(DataGridViewElementStates.Visible Or DataGridViewElementStates.Frozen)
            If r < 0 Then r = FirstDisplayedScrollingRowIndex
            If c < 0 OrElse r < 0 Then Return Nothing
            Return Me.Item(c, r)
        End Get
        Set(ByVal value As DataGridViewCell)
            MyBase.FirstDisplayedCell = value
        End Set
    End Property

    ''' <summary>
    ''' The row whose height Mono is about to set from RowHeightInfoNeeded, or -1.
    ''' </summary>
    Private m_NeededRow As Integer = -1
    Private m_ApplyingRowHeight As Boolean

    ''' <summary>
    ''' Mono reports no height the user drags as pushed; it only echoes each answer to
    ''' RowHeightInfoNeeded as pushed, which the grid ignores. A height change the grid did not
    ''' make itself is the user's, and becomes the height of all rows, as .NET's
    ''' RowHeightInfoPushed makes it.
    ''' </summary>
    Protected Overrides Sub OnRowHeightChanged(ByVal e As DataGridViewRowEventArgs)
        ' A change counts as the user's only when it is not the height being answered through
        ' RowHeightInfoNeeded, not the row rebuild in OnFontChanged, and not ApplyRowHeight's own
        ' assignments.
        Dim byUser As Boolean = s_OnMono AndAlso e.Row.Index <> m_NeededRow AndAlso Not m_IgnoreRHPushed AndAlso Not m_ApplyingRowHeight
        ' m_NeededRow covers only the one height change that follows the question.
        m_NeededRow = -1
        If byUser Then
            m_RowHeight = e.Row.Height
            ApplyRowHeight()
        End If
        MyBase.OnRowHeightChanged(e)
    End Sub

    ''' <summary>
    ''' Gives all rows RowHeight on Mono, which asks RowHeightInfoNeeded only when a row is made.
    ''' </summary>
    Private Sub ApplyRowHeight()
        ' The flag keeps each row's own RowHeightChanged from being taken as a user drag, which
        ' would restart this loop, and SGrid_RowHeightChanged raises no RowResize while it is set.
        m_ApplyingRowHeight = True
        For Each r As DataGridViewRow In Rows
            r.Height = RowHeight
        Next
        m_ApplyingRowHeight = False
    End Sub

    ''' <summary>
    ''' Mono's DataGridView only stores this value: it neither scrolls to the row set nor follows
    ''' the user's scrolling. There the row is worked out from the scroll offset, and a row set is
    ''' scrolled to through Mono's own scroll handling, as its mouse wheel does.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property FirstDisplayedScrollingRowIndex() As Integer
        Get
            If Not s_OnMono Then Return MyBase.FirstDisplayedScrollingRowIndex
            ' Walks the visible rows, adding their heights until a row's bottom edge passes the
            ' scroll offset. Example: rows 20 high, two frozen bars, offset 45: rows 0 and 1 are
            ' skipped as frozen (top reaches 40), and row 2 ends at 60 > 45, so 2 is returned. -1
            ' means no scrolling row is shown.
            Dim top As Integer = 0
            For Each r As DataGridViewRow In Rows
                If r.Visible Then
                    ' Mono scrolls the frozen bar rows too; the first scrolling row is not one of them.
                    If top + r.Height > VerticalScrollingOffset AndAlso Not r.Frozen Then Return r.Index
                    top += r.Height
                End If
            Next
            Return -1
        End Get
        Set(ByVal value As Integer)
            MyBase.FirstDisplayedScrollingRowIndex = value
            If Not s_OnMono Then Return
            Dim offset As Integer = 0
            ' The offset is the sum of the visible rows' heights above the target, frozen bar rows
            ' included, since Mono scrolls those too. Example: target 5 with rows 20 high gives
            ' 100.
            For i As Integer = 0 To value - 1
                If Rows(i).Visible Then offset += Rows(i).Height
            Next
            MonoScroll(VerticalScrollBar, "OnVScrollBarScroll", offset)
        End Set
    End Property

    ''' <summary>
    ''' Scrolls to an offset through Mono's own scroll handling, as its mouse wheel does.
    ''' </summary>
    Private Sub MonoScroll(ByVal bar As ScrollBar, ByVal handler As String, ByVal offset As Integer)
        ' Clamped to the highest value a user can scroll to. Example: Maximum 500 with LargeChange
        ' 101 allows at most 400, and negative offsets become 0.
        offset = Math.Max(0, Math.Min(offset, bar.Maximum - bar.LargeChange + 1))
        bar.Value = offset
        ' The base grid's non-public scroll handler is looked up by name and invoked with a
        ' ThumbPosition event, so the handler name passed in must exist on the running
        ' DataGridView.
        GetType(DataGridView).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Me, New Object() {bar, New ScrollEventArgs(ScrollEventType.ThumbPosition, offset)})
    End Sub

    ''' <summary>
    ''' As FirstDisplayedScrollingRowIndex: Mono only stores this value. There the column is worked
    ''' out from the horizontal scroll offset, and a column set is scrolled to.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property FirstDisplayedScrollingColumnIndex() As Integer
        Get
            If Not s_OnMono Then Return MyBase.FirstDisplayedScrollingColumnIndex
            Dim left As Integer = 0
            For Each c As DataGridViewColumn In Columns
                If c.Visible Then
                    ' Same walk as the row getter, over column widths and
                    ' HorizontalScrollingOffset. A partly hidden first column still counts as the
                    ' first scrolling column.
                    If left + c.Width > HorizontalScrollingOffset AndAlso Not c.Frozen Then Return c.Index
                    left += c.Width
                End If
            Next
            Return -1
        End Get
        Set(ByVal value As Integer)
            MyBase.FirstDisplayedScrollingColumnIndex = value
            If Not s_OnMono Then Return
            MonoScroll(HorizontalScrollBar, "OnHScrollBarScroll", ColumnsWidthBefore(value))
        End Set
    End Property

    ''' <summary>
    ''' Mono never works this out: there it is the part of the first scrolling column left of the
    ''' scroll offset.
    ''' </summary>
    <Browsable(False)>
    Public Shadows ReadOnly Property FirstDisplayedScrollingColumnHiddenWidth() As Integer
        Get
            ' Example: visible columns 80 and 100 wide with offset 120: column 1 is the first
            ' scrolling column, 80 pixels lie before it, so 40 of it is hidden.
            If Not s_OnMono OrElse FirstDisplayedScrollingColumnIndex < 0 Then Return MyBase.FirstDisplayedScrollingColumnHiddenWidth
            Return HorizontalScrollingOffset - ColumnsWidthBefore(FirstDisplayedScrollingColumnIndex)
        End Get
    End Property

    ''' <summary>
    ''' The width of the visible columns left of a column.
    ''' </summary>
    Private Function ColumnsWidthBefore(ByVal column As Integer) As Integer
        ' Columns are taken in Index order, not DisplayIndex order, and hidden columns add
        ' nothing.
        Return Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible AndAlso c.Index < column).Sum(Function(c) c.Width)
    End Function
#End Region

    Public Property CellTipsDelay() As Integer
        Get
            ' GridToolTip is the tooltip SGrid_CellMouseEnter fills per cell, so this is the hover
            ' delay before a cell tip appears.
            Return GridToolTip.InitialDelay
        End Get
        Set(ByVal value As Integer)
            GridToolTip.InitialDelay = value
        End Set
    End Property
    Private Function ToBarRowNum() As Integer
        ' The total bar, when shown, is always grid row 0; -1 means there is no total row.
        If m_TotalBar Then
            Return 0
        End If
        Return -1
    End Function
    Private Function FiBarRowNum() As Integer
        ' The filter bar follows the total bar: row 1 with both bars, row 0 alone, -1 when hidden.
        If m_FilterBar Then
            If m_TotalBar Then
                Return 1
            Else
                Return 0
            End If
        End If
        Return -1
    End Function
    Private Function SpecialRowsCount() As Integer
        ' Number of frozen special rows above the data, 0 to 2, and the offset between grid and
        ' database row numbers.
        Return (If(m_FilterBar, 1, 0)) + (If(m_TotalBar, 1, 0))
    End Function
    Private Function ReFreezeSpecialRows() As Boolean

        ' J becomes the index of the last special row. That row is frozen, and the row after it,
        ' the first data row, is unfrozen, so freezing stops at the bars. Example: both bars give
        ' J = 1 frozen and row 2 unfrozen; no bars give J = -1, so only row 0 is unfrozen. The
        ' result is always True.
        Dim J As Int32
        J = SpecialRowsCount() - 1
        If J >= 0 Then
            If J < Rows.Count Then
                If Rows(J).Frozen = False Then Rows(J).Frozen = True
            End If
        End If
        J = J + 1
        If J >= 0 Then
            If J < Rows.Count Then
                If Rows(J).Frozen Then Rows(J).Frozen = False
            End If
        End If
        Return True
    End Function
    Private Function GridRowNum(ByVal DBRowNum As Integer) As Integer
        ' Example: with both bars shown, database row 0 is grid row 2.
        Return DBRowNum + SpecialRowsCount()
    End Function
    Friend Function DBRowNum(ByVal GridRowNum As Integer) As Integer
        ' Special rows give negative results (with both bars, grid row 0 gives -2), which
        ' GetBookmark and the selection code treat as "no record".
        Return GridRowNum - SpecialRowsCount()
    End Function
    Protected Overrides Sub OnBackgroundColorChanged(ByVal e As System.EventArgs)
        MyBase.OnBackgroundColorChanged(e)
        ' Styles that paint empty areas track the background, and the selection colours are
        ' applied again afterwards.
        m_Styles.Item("NoText").BackColor = BackgroundColor
        m_Styles.Item("NormalDark").BackColor = BackgroundColor
        DefaultCellStyle.SelectionForeColor = c_Color_Selected
        DefaultCellStyle.SelectionBackColor = c_Color_SelectedB
    End Sub
    Protected Overrides Sub OnCellEndEdit(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        MyBase.OnCellEndEdit(e)
        ' On Mono, an edit ending on the placeholder row means Mono will add the next placeholder
        ' and pass through it. OnUserAddedRow and OnRowLeave read this flag so they do not treat
        ' that pass as the user's move.
        m_MonoPlaceholderMove = s_OnMono AndAlso e.RowIndex = NewRowIndex

    End Sub

    ''' <summary>
    ''' Rebuilds the column maps only after a column change. Each visible column with a Name gets
    ''' the next cache position in Index order; for example, A visible, B hidden and C visible give
    ''' m_ColumnMap {0, -1, 1} and m_ColumnMapRev {0, 2}. The cache then gets the new name list and
    ''' is emptied, because its stored rows were laid out for the old columns. The result is always
    ''' True.
    ''' </summary>
    Private Function InitColumns() As Boolean
        ' inicialization of columns
        Dim newindex As Integer
        Dim c As DataGridViewColumn
        Dim colnames As List(Of String)
        If m_ColumnsChanged = False Then Return True
        ReDim m_ColumnMap(0 To Columns.Count - 1)
        ReDim m_ColumnMapRev(0 To Columns.Count - 1)
        colnames = New List(Of String)
        newindex = 0
        For Each c In Columns
            If c.Name <> "" Then
                If c.Visible Then

                    colnames.Add(c.Name)
                    m_ColumnMap(c.Index) = newindex
                    m_ColumnMapRev(newindex) = c.Index
                    newindex = newindex + 1
                Else
                    m_ColumnMap(c.Index) = -1

                End If
            Else
                m_ColumnMap(c.Index) = -1

            End If
        Next
        ' With no mapped column this leaves an empty array, (0 To -1).
        ReDim Preserve m_ColumnMapRev(0 To newindex - 1)

        m_Cache.Columns = colnames
        m_Cache.Clear()
        m_ColumnsChanged = False
        Return True
    End Function
    ''' <summary>
    ''' Lets column objects mark the maps stale, so the next InitColumns call rebuilds them.
    ''' </summary>
    Friend Sub NotifyColumnChanged()
        m_ColumnsChanged = True
    End Sub
    ''' <summary>
    ''' Raised only when the cache holds no bookmark for a database row. Handlers set e.Bookmark.
    ''' </summary>
    Public Event BookmarkFromRowIndex As EventHandler(Of SGBookmarkEventArgs)

    Private Function GetBookmark(ByVal RowNum As Integer) As Object
        Dim bme As SGBookmarkEventArgs
        Dim res As Object
        ' In normal mode a negative row (a special bar) gives Nothing, as does a RowNum equal to
        ' NewRowIndex. Otherwise the cache answers first and BookmarkFromRowIndex fills in any
        ' gap. In the other modes the boxed row number itself serves as the bookmark.
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then


            If RowNum < 0 Then Return Nothing
            If RowNum = NewRowIndex Then Return Nothing
            res = m_Cache.GetBookmark(RowNum)
            If res Is Nothing Then
                bme = New SGBookmarkEventArgs(RowNum, Nothing)
                RaiseEvent BookmarkFromRowIndex(Me, bme)
                res = bme.Bookmark
            End If
            Return res
        Else
            Return RowNum
        End If
    End Function
    Private Function GetRowNum(ByVal Bookmark As Object) As Integer
        Dim RowNum As Integer
        Dim x As SGBookmarkEventArgs
        ' Nothing maps to -1. In normal mode the cache is asked first and RowIndexFromBookmark
        ' fills the gap; in the other modes the bookmark must convert with CInt, since it is the
        ' row number.
        If Bookmark Is Nothing Then Return -1
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then

            RowNum = m_Cache.GetRowNum(Bookmark)
            If RowNum < 0 Then
                x = New SGBookmarkEventArgs(-1, Bookmark)
                RaiseEvent RowIndexFromBookmark(Me, x)
                RowNum = x.RowIndex
            End If
            Return RowNum
        Else
            Return CInt(Bookmark)
        End If
    End Function
    Public Event RowIndexFromBookmark As EventHandler(Of SGBookmarkEventArgs)
    Public Event GetRowCount As EventHandler(Of SGRowCountEventArgs)
    ''' <summary>
    ''' The host answers through GetRowCount. ReBind and ReOpen treat a negative answer as an
    ''' unknown count, and the Bookmark setter treats it as a reason to stop.
    ''' </summary>
    Private Function GetDBRowCount() As Integer
        Dim x As New SGRowCountEventArgs
        RaiseEvent GetRowCount(Me, x)
        Return x.RowCount
    End Function
    ''' <summary>
    ''' Set during OnFontChanged's row rebuild, so row heights pushed or changed then are not taken
    ''' as the user's.
    ''' </summary>
    Private m_IgnoreRHPushed As Boolean
    Public Event DebugEvent As EventHandler(Of SGDebugEventArgs)
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' Mono's DataGridView handles Tab, Enter and Escape here without asking the editing control,
        ' whose Escape closes an open list; it is asked first, as .NET asks it.
        Select Case keyData And Keys.KeyCode
            ' The saved key lets ProcessKeyPreview recognise the same key and pass it to the
            ' editor without asking it again.
            Case Keys.Tab, Keys.Enter, Keys.Escape
                If s_OnMono AndAlso EditorWantsKey(keyData) Then
                    m_KeyForEditor = keyData
                    Return False
                End If
        End Select
        ' to prevent Alt-Up from exiting dropdown list
        If (keyData And System.Windows.Forms.Keys.Alt) = System.Windows.Forms.Keys.Alt Then Return MyBase.ProcessDialogKey(keyData)

        ' to prevent autopaging
        If Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect Then Return MyBase.ProcessDialogKey(keyData)
        ' allow cancel out of row edit
        If keyData = Keys.Escape Then Return MyBase.ProcessDialogKey(keyData)
        ' Space goes to the base grid directly.
        If keyData = Keys.Space Then Return MyBase.ProcessDialogKey(keyData)
        ' Other dialog keys (Tab, arrows, Enter, Home, End and so on) go through the grid's
        ' navigation first; when that consumes the key, the base never sees it.
        If ProcessDataGridViewKey(New System.Windows.Forms.KeyEventArgs(keyData)) Then Return True
        ' Mono hands the keys typed in the editor here too: the KeyDown just raised is not raised
        ' again by the editor.
        If s_OnMono Then m_DialogKey = keyData
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>
    ''' On Mono, the key ProcessDialogKey raised KeyDown for and left to the editor or the grid.
    ''' </summary>
    Private m_DialogKey As Keys
    ' This is needed to prevent Alt-Back from cancelling dropdown list (MS problem)
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Back, LButton and MButton OR together to the code of Enter (8 | 1 | 4 = 13), so this
        ' exact key data is Alt plus that code. True marks it processed, so neither the base grid
        ' nor the editor acts on it.
        If keyData = ([Keys].Back Or [Keys].Alt Or [Keys].LButton Or [Keys].MButton) Then Return True
        ' Mono hands Alt+Down to ProcessCmdKey only, never to ProcessDialogKey or ProcessKeyPreview.
        If s_OnMono AndAlso keyData = (Keys.Alt Or Keys.Down) AndAlso EditorWantsKey(keyData) Then Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Index of the row NewRowNeeded was last raised for. OnRowValidated compares with it to see
    ''' that the new row has been posted.
    ''' </summary>
    Private m_LastNewRowNeeded As Integer
    ''' <summary>
    ''' Index taken from the UserAddedRow event while an added row is pending, -1 when none is.
    ''' GetAddNewModeInternal compares it with NewRowIndex.
    ''' </summary>
    Private m_LastUserAddedRow As Integer
    ''' <summary>
    ''' Shift reverses the direction. The column moves to the previous or next focusable visible
    ''' column and wraps to the last or first one of the neighbouring visible row; at the very first
    ''' or last row no wrap happens. Example: Tab on the last focusable column of row 3 targets row
    ''' 4's first focusable column. The function returns True in every case, so Tab and Enter always
    ''' take the validate-and-move path in ProcessDataGridViewKey.
    ''' </summary>
    Private Function PreProcessTabEnterKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim direction As Integer ' -1 backwards, +1 forward
        Dim newcolindex As Integer
        Dim newrowindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        If ke.KeyCode = Keys.Tab Or ke.KeyCode = Keys.Return Then
            direction = If((ke.Modifiers And Keys.Shift) = Keys.Shift, -1, 1)
            newcolindex = ke.ColIndex
            If direction < 0 Then
                newcolindex = FindPrevColIndex(ke.ColIndex)
                If newcolindex < 0 Then
                    If ke.RowIndex > 0 Then
                        ' GetPreviousRow skips hidden rows, and -1 from it leaves both the row and
                        ' the column unchanged.
                        newrowindex = Rows.GetPreviousRow(ke.RowIndex, DataGridViewElementStates.Visible)
                        If newrowindex >= 0 Then
                            ke.NewRowIndex = newrowindex
                            newcolindex = FindPrevColIndex(Columns.Count)
                        End If
                    End If
                End If
            Else
                newcolindex = FindNextColIndex(ke.ColIndex)
                If newcolindex < 0 Then
                    ' RowCount - 1 is the last grid row, the placeholder included, so Tab can wrap
                    ' onto the placeholder.
                    If ke.RowIndex < Me.RowCount - 1 Then
                        newrowindex = Rows.GetNextRow(ke.RowIndex, DataGridViewElementStates.Visible)
                        If newrowindex >= 0 Then
                            ke.NewRowIndex = newrowindex
                            newcolindex = FindNextColIndex(-1)
                        End If
                    End If
                End If
            End If
            If newcolindex >= 0 Then ke.NewColIndex = newcolindex
            moveneeded = If(ke.NewColIndex = ke.ColIndex AndAlso ke.NewRowIndex = ke.RowIndex, False, True)
        End If
        Return True
    End Function
    Private Function PreProcessUpKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newrowindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        ' Only a plain Up moves here; Shift+Up is handled by the row-selection code in
        ' ProcessDataGridViewKey before it comes here.
        If ke.Modifiers = Keys.None Then
            newrowindex = Rows.GetPreviousRow(ke.RowIndex, DataGridViewElementStates.Visible)
            If newrowindex >= 0 Then
                ke.NewRowIndex = newrowindex
                moveneeded = True
            End If
        End If
        Return moveneeded
    End Function
    Private Function PreProcessDownKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newrowindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        If ke.Modifiers = Keys.None Then
            ' From a frozen bar row, Down goes to the next displayed row, which is the first data
            ' row on screen rather than one that may be scrolled out of view beneath the bars.
            If ke.RowIndex >= 0 AndAlso Rows(ke.RowIndex).Frozen Then
                newrowindex = Rows.GetNextRow(ke.RowIndex, DataGridViewElementStates.Displayed)
            Else
                newrowindex = Rows.GetNextRow(ke.RowIndex, DataGridViewElementStates.Visible)
            End If
            If newrowindex >= 0 Then
                ke.NewRowIndex = newrowindex
                moveneeded = True
            End If
        End If
        Return moveneeded
    End Function
    ''' <summary>
    ''' PageDown and PageUp never request a move of their own. ProcessDataGridViewKey then lets the
    ''' base grid page and raises RowColChange afterwards with the new position.
    ''' </summary>
    Private Function PreProcessNextKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim moveneeded As Boolean

        moveneeded = False
        Return moveneeded

    End Function
    Private Function PreProcessPriorKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim moveneeded As Boolean

        moveneeded = False
        Return moveneeded
    End Function
    Private Function PreProcessLeftKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newcolindex As Integer
        Dim newrowindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        ' Left wraps to the last focusable column of the previous visible row. False (already at
        ' the first focusable cell) makes ProcessDataGridViewKey swallow the key without moving.
        newcolindex = FindPrevColIndex(ke.ColIndex)
        If newcolindex < 0 Then
            If ke.RowIndex > 0 Then
                newrowindex = Rows.GetPreviousRow(ke.RowIndex, DataGridViewElementStates.Visible)
                If newrowindex >= 0 Then
                    ke.NewRowIndex = newrowindex
                    newcolindex = FindPrevColIndex(Me.Columns.Count)
                End If
            End If
        End If
        If newcolindex >= 0 Then ke.NewColIndex = newcolindex
        moveneeded = If(ke.NewColIndex = ke.ColIndex AndAlso ke.NewRowIndex = ke.RowIndex, False, True)
        Return moveneeded
    End Function
    Private Function PreProcessRightKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newcolindex As Integer
        Dim newrowindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        ' Right wraps to the first focusable column of the next visible row, mirroring
        ' PreProcessLeftKey.
        newcolindex = FindNextColIndex(ke.ColIndex)
        If newcolindex < 0 Then
            If ke.RowIndex < Me.RowCount - 1 Then
                newrowindex = Rows.GetNextRow(ke.RowIndex, DataGridViewElementStates.Visible)
                If newrowindex >= 0 Then
                    ke.NewRowIndex = newrowindex
                    newcolindex = FindNextColIndex(-1)
                End If
            End If
        End If
        If newcolindex >= 0 Then ke.NewColIndex = newcolindex
        moveneeded = If(ke.NewColIndex = ke.ColIndex AndAlso ke.NewRowIndex = ke.RowIndex, False, True)
        Return moveneeded
    End Function
    Private Function PreProcessHomeKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newcolindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        ' Without Ctrl the target is the first focusable column in the same row. No move is
        ' reported only when that column is already current and is column 0, or when none exists.
        ' Ctrl+Home targets grid row 0, which is the total or filter bar when one is shown, and
        ' keeps the column.
        If (ke.Modifiers And Keys.Control) = 0 Then
            newcolindex = FindNextColIndex(-1)
            If newcolindex >= 0 Then ke.NewColIndex = newcolindex
            moveneeded = If(ke.NewColIndex = ke.ColIndex AndAlso newcolindex <= 0, False, True)
        Else
            If Me.RowCount > 0 Then

                ke.NewRowIndex = 0
                moveneeded = True
            End If
        End If
        Return moveneeded
    End Function
    Private Function PreProcessEndKey(ByVal ke As SGInternalKeyEventArgs) As Boolean
        Dim newcolindex As Integer
        Dim moveneeded As Boolean
        moveneeded = False
        ' Without Ctrl the target is the last focusable column. Ctrl+End targets the last row
        ' before the placeholder; for example, RowCount 11 with AllowUserToAddRows targets row 9.
        If (ke.Modifiers And Keys.Control) = 0 Then
            newcolindex = FindPrevColIndex(Me.Columns.Count)
            If newcolindex >= 0 Then ke.NewColIndex = newcolindex
            moveneeded = If(ke.NewColIndex = ke.ColIndex, False, True)
        Else
            If Me.RowCount > If(Me.AllowUserToAddRows, 1, 0) Then
                ke.NewRowIndex = Me.RowCount - 1 - If(Me.AllowUserToAddRows, 1, 0)
                moveneeded = True
            End If
        End If
        Return moveneeded
    End Function
    ''' <summary>
    ''' Central key handler. It raises KeyDown for the host, works out the target cell with the
    ''' PreProcess functions, validates and commits the dirty cell and row itself, raises
    ''' BeforeRowColChange, and then either sets the current cell itself with the skip flags on or,
    ''' when no own move is needed, lets the base grid act and announces the result with
    ''' RowColChange. A True result means the key is consumed.
    ''' </summary>
    Protected Overrides Function ProcessDataGridViewKey(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
        ' Task: Change of cell/row together with request for editing must pass and cannot be rejected by Before*
        ' 1. SGrid preprocesses keys (keydown event), determines action, (optionally) raises BeforeRowColChange
        Dim ke As SGInternalKeyEventArgs
        Dim moveneeded As Boolean
        Dim dataupdated As Boolean
        Dim cancelchange As Boolean
        Dim handled As Boolean
        Dim basehandled As Boolean
        Dim currentRow As Integer
        Dim selremove As Boolean
        Dim selinclude As Boolean
        Dim clearsel As Boolean
        Dim selcount As Boolean
        Dim rcc As SGRowColChangeEventArgs
        Dim cve As DataGridViewCellValidatingEventArgs
        Dim rve As DataGridViewCellCancelEventArgs
        Dim cce As SGCellCancelEventArgs
        Dim ex As Exception
        ' While disposing, every key is swallowed.
        If m_Disposing Then Return True
        ' This raises the shadowed KeyDown, so SGrid_KeyDown and user handlers see the key before
        ' any navigation. Setting Handled or SuppressKeyPress ends processing with True.
        ' Mono's OnKeyDown brings here again the key that ProcessDialogKey raised KeyDown for.
        Dim raised As Boolean = s_OnMono AndAlso e.KeyData = m_DialogKey
        m_DialogKey = Keys.None
        If Not raised Then RaiseEvent KeyDown(Me, e)
        If e.Handled Then Return True
        If e.SuppressKeyPress Then Return True
        ' The new position starts equal to the current one, and the PreProcess functions change
        ' only what they move.
        ke = New SGInternalKeyEventArgs(e.KeyData)
        ke.RowIndex = CurrentCellAddress.Y
        ke.ColIndex = CurrentCellAddress.X
        ke.NewRowIndex = ke.RowIndex
        ke.NewColIndex = ke.ColIndex

        ' Full-row selection is handled entirely by the base grid, so no RowColChange is raised
        ' from here.
        If Me.SelectionMode = DataGridViewSelectionMode.FullRowSelect Then
            Return MyBase.ProcessDataGridViewKey(e)
        End If


        If e.Alt Then
            Return MyBase.ProcessDataGridViewKey(e)
        End If
        moveneeded = False
        Select Case e.KeyCode ' here it is guaranteed that no Alt combination is included
            Case Keys.Tab  ' cannot verify if action is really allowed (no preceding BeforeColUpdate or BeforeDelete)
                ' Tab drops any row selection before moving.
                If m_SelBookmarks.Count > 0 Then
                    m_SelBookmarks.Clear()
                    RaiseEvent SelChange(Me, EventArgs.Empty)
                    Me.Invalidate()
                End If

                ' With StandardTab on, Tab stays unhandled and the base grid moves focus to the
                ' next control, with no RowColChange raised here.
                If StandardTab = False Then
                    moveneeded = PreProcessTabEnterKey(ke)
                    handled = True
                End If
            Case Keys.Up
                ' Shift+Up extends or shrinks the bookmark selection, only on a clean row.
                ' selremove says the row above is selected, selinclude says the current row is,
                ' and a move is made only when one of them holds (or the NewRowIndex comparison
                ' matches) and the row is not database row 0. Example: only row 5 selected and
                ' current: row 4 is added and the cursor moves up; with rows 4 and 5 selected and
                ' 5 current, row 5 is removed instead.
                If AllowRowSelect AndAlso e.Modifiers = Keys.Shift AndAlso IsCurrentRowDirty = False Then
                    currentRow = DBRowNum(CurrentCellAddress.Y)
                    selremove = m_SelBookmarks.ContainsKey(currentRow - 1)
                    selinclude = m_SelBookmarks.ContainsKey(currentRow)
                    selcount = (selremove Or selinclude Or (currentRow = NewRowIndex)) And (currentRow > 0)
                    ' Special bar rows are negative and fall through with nothing handled, so the
                    ' base grid processes the key.
                    If currentRow >= 0 Then
                        ' The current row is added first, so the row the selection grows from is
                        ' always selected.
                        If selinclude = False And currentRow <> NewRowIndex Then m_SelBookmarks.Add(currentRow)
                        If selcount Then
                            If selinclude Then
                                If selremove Then
                                    m_SelBookmarks.Remove(currentRow)
                                Else
                                    m_SelBookmarks.Add(currentRow - 1)
                                End If
                            ElseIf currentRow = NewRowIndex Then
                                If selremove = False Then
                                    m_SelBookmarks.Add(currentRow - 1)
                                End If
                            End If
                        Else
                            ' Without a move, a current row that was selected is taken out. That
                            ' only happens on database row 0, since elsewhere a selected row
                            ' always allows the move.
                            If selinclude Then m_SelBookmarks.Remove(currentRow)
                        End If
                        RaiseEvent SelChange(Me, EventArgs.Empty)
                        If selcount Then
                            moveneeded = PreProcessUpKey(ke)
                            handled = True
                        Else
                            ' Key consumed without moving; only the selection changed.
                            Return True

                        End If
                    End If
                Else
                    moveneeded = PreProcessUpKey(ke)
                    handled = True
                End If
            Case Keys.Down
                ' Shift+Down mirrors Shift+Up. The move needs a selected current row or row below,
                ' and a data row below: either a row before the one above the placeholder, or any
                ' row but the last when there is no placeholder. Example: the first Shift+Down on
                ' an unselected row only selects it; the next press adds the row below and moves.
                If AllowRowSelect AndAlso e.Modifiers = Keys.Shift AndAlso IsCurrentRowDirty = False Then
                    currentRow = DBRowNum(CurrentCellAddress.Y)
                    selremove = m_SelBookmarks.ContainsKey(currentRow + 1)
                    selinclude = m_SelBookmarks.ContainsKey(currentRow)
                    If (selremove Or selinclude) AndAlso (CurrentCellAddress.Y < NewRowIndex - 1 OrElse (Me.AllowUserToAddRows = False AndAlso CurrentCellAddress.Y < Me.RowCount - 1)) Then
                        selcount = True
                    Else
                        selcount = False
                    End If
                    If currentRow >= 0 Then
                        If selinclude = False Then m_SelBookmarks.Add(currentRow)
                        If selcount Then
                            If selinclude Then
                                If selremove Then
                                    m_SelBookmarks.Remove(currentRow)
                                Else
                                    m_SelBookmarks.Add(currentRow + 1)
                                End If
                            End If
                        Else
                            If selinclude Then m_SelBookmarks.Remove(currentRow)
                        End If
                        RaiseEvent SelChange(Me, EventArgs.Empty)
                        If selcount Then
                            moveneeded = PreProcessDownKey(ke)
                            handled = True
                        Else
                            Return True
                        End If
                    End If
                Else
                    moveneeded = PreProcessDownKey(ke)
                    handled = True
                End If
            Case Keys.PageDown
                moveneeded = PreProcessNextKey(ke)
                handled = True
            Case Keys.PageUp
                moveneeded = PreProcessPriorKey(ke)
                handled = True
            Case Keys.Left
                moveneeded = PreProcessLeftKey(ke)
                ' A Left or Right that cannot move is swallowed, so the base grid does not scroll
                ' sideways or leave the grid.
                If moveneeded = False Then
                    Return True
                End If
                handled = True
            Case Keys.Right
                moveneeded = PreProcessRightKey(ke)
                If moveneeded = False Then
                    Return True
                End If
                handled = True
            Case Keys.F2
            Case Keys.Home
                moveneeded = PreProcessHomeKey(ke)
                handled = True
            Case Keys.End
                moveneeded = PreProcessEndKey(ke)
                handled = True
            Case Keys.Enter  'process this as Tab
                ' Enter clears the row selection as Tab does and then follows Tab's movement
                ' rules.
                If m_SelBookmarks.Count > 0 Then
                    m_SelBookmarks.Clear()
                    RaiseEvent SelChange(Me, EventArgs.Empty)
                    Me.Invalidate()
                End If

                moveneeded = PreProcessTabEnterKey(ke)
                If moveneeded = False AndAlso IsDropDownVisible AndAlso m_Editor IsNot Nothing Then
                    m_Editor.ForceDropDownClose(True)
                End If
                handled = True
            Case Keys.Delete ' pass to Editor
            Case Keys.Escape
                ' With a clean row, the first Escape only clears the row selection. Otherwise
                ' Escape goes to the base grid to cancel the edit, and cancelchange makes the code
                ' below detect whether anything was cancelled.
                If (IsCurrentRowDirty = False) AndAlso (m_SelBookmarks.Count > 0) Then
                    m_SelBookmarks.Clear()
                    RaiseEvent SelChange(Me, EventArgs.Empty)
                    Me.Invalidate()
                    Return True
                Else
                    cancelchange = True
                End If
            Case Keys.NumPad0 ' pass to Editor
            Case Keys.A ' pass to Editor
            Case Keys.D0 ' pass to Editor
            Case Keys.C

            Case Keys.Insert
                ' Insert toggles the current database row in the selection and then moves down, so
                ' repeated presses mark consecutive rows. Special rows (negative numbers) are
                ' skipped.
                If AllowRowSelect AndAlso e.Modifiers = Keys.None AndAlso IsCurrentRowDirty = False Then
                    currentRow = DBRowNum(CurrentCellAddress.Y)
                    If currentRow >= 0 Then
                        If m_SelBookmarks.ContainsKey(currentRow) Then
                            m_SelBookmarks.Remove(currentRow)
                        Else
                            m_SelBookmarks.Add(currentRow)
                        End If

                        RaiseEvent SelChange(Me, EventArgs.Empty)
                        moveneeded = PreProcessDownKey(ke)
                        handled = True
                    End If
                Else
                    ' if in filterbar, let Me.Editor handle insert/delete keys for clipboard operations
                End If
            Case Keys.Space
        End Select
        If handled Then
            ' Before any move, a dirty cell is validated by hand. The
            ' DataGridViewCellValidatingEventArgs constructor is non-public, so it is found by
            ' reflection with the (column, row, formatted value) signature.
            ' MyBase.OnCellValidating raises CellValidating, which raises BeforeColUpdate; a
            ' cancel discards the edit and swallows the key without moving.
            If moveneeded AndAlso IsCurrentCellDirty AndAlso EditingControl IsNot Nothing Then
                With GetType(System.Windows.Forms.DataGridViewCellValidatingEventArgs)
                    Dim CVEACons As ConstructorInfo = .GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Integer), GetType(Integer), GetType(Object)}, Nothing)
                    Dim args(2) As Object
                    args(0) = CurrentCellAddress.X
                    args(1) = CurrentCellAddress.Y
                    args(2) = CurrentCell.GetEditedFormattedValue(CurrentCellAddress.Y, DataGridViewDataErrorContexts.Commit)
                    cve = DirectCast(CVEACons.Invoke(args), System.Windows.Forms.DataGridViewCellValidatingEventArgs)
                    MyBase.OnCellValidating(cve)
                    If cve.Cancel Then
                        CancelEdit()
                        Return True
                    End If
                    ' The shadowed CommitEdit pushes the value without validating again, and
                    ' OnCellValidated then raises AfterColUpdate through SGrid_CellValidated.
                    CommitEdit(DataGridViewDataErrorContexts.Commit)
                    MyBase.OnCellValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
                End With
            End If

            ' Row validation runs only when the move leaves the row. OnRowValidated clears
            ' m_DirtyRow, and the RowValidated handler raises AfterUpdate.
            If moveneeded AndAlso IsCurrentRowDirty AndAlso ke.RowIndex <> ke.NewRowIndex Then
                rve = New DataGridViewCellCancelEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y)
                MyBase.OnRowValidating(rve)
                If rve.Cancel Then
                    ' there is no programmatic method for canceling row editing
                    Return True
                End If
                Me.OnRowValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
            End If
            ' BeforeRowColChange sees the old position. A cancel here stops only the move: the
            ' cell and row have already been committed above.
            cce = New SGCellCancelEventArgs(ke.ColIndex, ke.RowIndex, GetBookmark(DBRowNum(ke.RowIndex)))
            m_RowColChangeLastCol = ke.ColIndex
            m_RowColChangeLastRow = ke.RowIndex
            RaiseEvent BeforeRowColChange(Me, cce)
            If cce.Cancel Then Return True
        End If
        If moveneeded = False Then
            ' set SkipHacking=True and next Me.CurrentCell change does not change anything
            m_SkipHackingCurrentCell = True
            ' DataChanged and RowCount are taken before the base grid acts, so a cancel can be
            ' detected afterwards by the change clearing or the placeholder row disappearing.
            dataupdated = DataChanged
            currentRow = 0
            clearsel = False
            If cancelchange Then
                currentRow = RowCount  ' store before event
            End If
            basehandled = MyBase.ProcessDataGridViewKey(e)
            If basehandled Then
                ' An Escape on the placeholder row is reported as not handled.
                If NewRowIndex = CurrentCellAddress.Y AndAlso e.KeyCode = Keys.Escape Then
                    basehandled = False
                End If
            End If
            If cancelchange Then
                ' has already been cancelled?
                If (dataupdated AndAlso DataChanged = False) OrElse currentRow <> RowCount Then
                    clearsel = True
                End If
            End If
            ke.NewRowIndex = CurrentCellAddress.Y
            ke.NewColIndex = CurrentCellAddress.X
            m_SkipHackingCurrentCell = False
            If handled Then
                ' Raised for every key this method handled, even if the base grid did not move the
                ' cell.
                rcc = New SGRowColChangeEventArgs(ke, GetBookmark(DBRowNum(ke.RowIndex)), GetBookmark(DBRowNum(ke.NewRowIndex)))
                rcc.AddNewMode = GetAddNewModeInternal(ke.NewRowIndex)
                RaiseEvent RowColChange(Me, rcc)
            End If
            If cancelchange Then
                If clearsel Then
                    Return False 'This cancels event itself (inside)
                End If
            End If
            Return basehandled
        End If
        If moveneeded Then
            If handled Then
                ' In this path RowColChange is raised before the cell actually moves, and handlers
                ' may redirect the target. The column is taken from rcc.ColumnIndex, and the row
                ' is resolved from rcc.Bookmark unless the row is a pending add.
                rcc = New SGRowColChangeEventArgs(ke, GetBookmark(DBRowNum(ke.RowIndex)), GetBookmark(DBRowNum(ke.NewRowIndex)))
                rcc.AddNewMode = GetAddNewModeInternal(ke.NewRowIndex)
                RaiseEvent RowColChange(Me, rcc)
                ke.NewColIndex = rcc.ColumnIndex
                If rcc.AddNewMode <> SGridAddNewModeConstants.AddNewPending Then
                    ' A Nothing bookmark keeps the placeholder as target. On any other row it
                    ' resolves to GetRowNum's -1, so GridRowNum gives -1 with no bars and the
                    ' range check below skips the move.
                    If rcc.Bookmark IsNot Nothing OrElse ke.NewRowIndex <> NewRowIndex Then
                        ke.NewRowIndex = GridRowNum(GetRowNum(rcc.Bookmark))
                    End If
                End If
            End If
            ' Both flags stop the overrides from raising BeforeRowColChange, RowColChange and
            ' BeforeColUpdate again for a move already validated and announced above. An
            ' out-of-range target leaves the cell unchanged, and exceptions from setting
            ' CurrentCell are dropped after the flags are cleared.
            m_SkipHackingCurrentCell = True
            ' The target is checked against the grid bounds, so a redirect to a missing row or
            ' column simply leaves the cell where it was.
            If ke.NewRowIndex >= 0 AndAlso ke.NewRowIndex < Me.RowCount AndAlso ke.NewColIndex >= 0 AndAlso ke.NewColIndex < Me.ColumnCount Then
                Try
                    m_SkipCellValidating = True
                    CurrentCell = Me.Item(ke.NewColIndex, ke.NewRowIndex)
                    m_SkipCellValidating = False
                Catch ex
                    m_SkipCellValidating = False
                End Try
                ScrollIntoView()
            End If
            m_SkipHackingCurrentCell = False
            Return True
        End If
        Return True
    End Function

    ' supports special selection mode for rows and keyboard
    Protected Overrides Sub OnCellMouseDown(ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        ' While disposing, presses are ignored.
        If m_Disposing Then Return
        ' Only the left button has custom handling; the others go straight to the base grid.
        If e.Button <> System.Windows.Forms.MouseButtons.Left Then
            MyBase.OnCellMouseDown(e)
            Return
        End If
        If Me.AllowUserToResizeRows Then
            ' e.Y is relative to the cell, so a press within 5 pixels of a row's top or bottom
            ' edge is left to the base grid for resizing. Example: RowHeight 20 passes presses at
            ' y < 5 or y > 15.
            If e.Y < 5 OrElse e.Y > Me.RowHeight - 5 Then
                MyBase.OnCellMouseDown(e)
                Return
            End If
        End If
        ' Presses on the row headers or the top-left corner drive the bookmark selection, only
        ' while row selection is allowed and the current row is clean. Such presses never reach
        ' the base grid.
        If m_AllowRowSelect AndAlso e.ColumnIndex < 0 AndAlso IsCurrentRowDirty = False Then
            Dim FetchDataArgs As SGFetchDataEventArgs
            Dim selectionstartRow As Integer
            Dim selectionendRow As Integer
            Dim multipleselection As Boolean
            Dim extendedselection As Boolean
            Dim i As Int32
            ' selectall if clicking on upper left corner
            multipleselection = ((Control.ModifierKeys And Keys.Shift) = Keys.Shift)
            extendedselection = ((Control.ModifierKeys And Keys.Control) = Keys.Control)
            ' The top-left corner selects every record. All ApproxCount rows are requested in one
            ' UnboundReadDataEx with an empty column list, and column 0 of each returned row is
            ' stored as that row's bookmark; if the host returns no data, the selection stays
            ' empty.
            If e.RowIndex < 0 Then
                ' if click in the column heading area
                selectionstartRow = 0
                m_SelBookmarks.Clear()
                FetchDataArgs = New SGFetchDataEventArgs
                FetchDataArgs.FirstRow = 0
                FetchDataArgs.RowCount = Me.ApproxCount
                FetchDataArgs.Columns = New List(Of String)
                RaiseEvent UnboundReadDataEx(Me, FetchDataArgs)
                If FetchDataArgs.Data IsNot Nothing Then
                    For i = 0 To Me.ApproxCount - 1
                        m_SelBookmarks.AddInternal(i + selectionstartRow, FetchDataArgs.Data(i, 0), False)
                    Next
                End If
                Me.Invalidate()
            ElseIf multipleselection Then
                ' Shift+click selects the range between the current row and the clicked one, in
                ' either order. A range starting in a bar row is ignored without raising
                ' SelChange.
                selectionstartRow = DBRowNum(CurrentCellAddress.Y)
                selectionendRow = DBRowNum(e.RowIndex)
                If selectionstartRow > selectionendRow Then
                    selectionendRow = selectionstartRow
                    selectionstartRow = DBRowNum(e.RowIndex)
                End If
                If selectionstartRow < 0 Then Return
                ' The old selection is dropped first. A single entry is removed, whose
                ' ItemsChanged repaints just that row; a larger selection is cleared and the whole
                ' grid repainted.
                If m_SelBookmarks.Count > 1 Then
                    m_SelBookmarks.Clear()
                    Me.Invalidate()
                ElseIf m_SelBookmarks.Count = 1 Then
                    m_SelBookmarks.Remove(m_SelBookmarks.Keys.First)
                End If
                ' Short ranges are added row by row, each bookmark found through GetBookmark.
                ' Longer ones are fetched from the host in one request. Example: rows 10 to 40
                ' make one request with FirstRow 10 and RowCount 31.
                If selectionendRow - selectionstartRow < 20 Then
                    For i = selectionstartRow To selectionendRow
                        m_SelBookmarks.Add(i)
                    Next
                Else
                    FetchDataArgs = New SGFetchDataEventArgs
                    FetchDataArgs.FirstRow = selectionstartRow
                    FetchDataArgs.RowCount = (selectionendRow - selectionstartRow) + 1
                    FetchDataArgs.Columns = New List(Of String)
                    RaiseEvent UnboundReadDataEx(Me, FetchDataArgs)
                    If FetchDataArgs.Data IsNot Nothing Then
                        For i = 0 To selectionendRow - selectionstartRow
                            m_SelBookmarks.AddInternal(selectionstartRow + i, FetchDataArgs.Data(i, 0), False)
                        Next
                        Me.Invalidate()
                    End If
                End If
            ElseIf extendedselection Then
                ' Ctrl+click toggles the clicked row alone.
                If m_SelBookmarks.ContainsKey(DBRowNum(e.RowIndex)) Then
                    m_SelBookmarks.Remove(DBRowNum(e.RowIndex))
                Else
                    m_SelBookmarks.Add(DBRowNum(e.RowIndex))
                End If
            Else
                ' A plain header click replaces the selection with the clicked row and moves the
                ' current cell to that row in the same column. That move goes through
                ' SetCurrentCellAddressCore and raises the row/column events there.
                If m_SelBookmarks.Count > 1 Then
                    m_SelBookmarks.Clear()
                    Me.Invalidate()
                ElseIf m_SelBookmarks.Count = 1 Then
                    m_SelBookmarks.Remove(m_SelBookmarks.Keys.First)
                End If
                m_SelBookmarks.Add(DBRowNum(e.RowIndex))
                If CurrentCellAddress.X > -1 Then Me.CurrentCell = Me.Item(CurrentCellAddress.X, e.RowIndex)
            End If
            RaiseEvent SelChange(Me, EventArgs.Empty)
            Return
        End If
        ' With rows selected and any modifier held, a cell press changes nothing, not even the
        ' current cell.
        If m_SelBookmarks.Count > 0 AndAlso Control.ModifierKeys <> Keys.None Then
            ' multiple selection is on and control is pressed, do not change anything
            Return
        End If
        ' A plain cell press drops the row selection before the current cell moves.
        If m_SelBookmarks.Count > 1 Then
            m_SelBookmarks.Clear()
            Me.Invalidate()
            RaiseEvent SelChange(Me, EventArgs.Empty)
        ElseIf m_SelBookmarks.Count = 1 Then
            m_SelBookmarks.Remove(m_SelBookmarks.Keys.First)
            RaiseEvent SelChange(Me, EventArgs.Empty)
        End If
        Dim cve As SGCellCancelEventArgs
        Dim col As SGridColumn
        Dim rcc As SGRowColChangeEventArgs
        cve = New SGCellCancelEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y, Me.GetBookmark(Me.DBRowNum(CurrentCellAddress.Y)))
        m_RowColChangeLastCol = CurrentCellAddress.X
        m_RowColChangeLastRow = CurrentCellAddress.Y
        ' currentcell change occurs first
        If e.ColumnIndex < 0 OrElse e.RowIndex < 0 OrElse ((m_RowColChangeLastCol = e.ColumnIndex) AndAlso (m_RowColChangeLastRow = e.RowIndex)) Then
            MyBase.OnCellMouseDown(e)
            Return
        End If
        ' Me(...) is SColumns, which is Nothing for columns that are not SGridColumn. A press on
        ' an unfocusable column in the current row is ignored.
        col = Me(e.ColumnIndex)
        If col IsNot Nothing Then
            If col.AllowFocus = False AndAlso m_RowColChangeLastRow = e.RowIndex Then
                Return
            End If
        End If
        RaiseEvent BeforeRowColChange(Me, cve)
        If cve.Cancel Then Return
        ' hack the currentcell
        If col IsNot Nothing AndAlso col.AllowFocus = False Then
            m_SkipHackingCurrentCell = True
            CurrentCell = Me.Item(m_RowColChangeLastCol, e.RowIndex)
            m_SkipHackingCurrentCell = False
        Else
            ' The base grid moves the cell for the press; with the skip flag set,
            ' SetCurrentCellAddressCore raises no events, and RowColChange is raised just below
            ' with the actual result.
            m_SkipHackingCurrentCell = True
            MyBase.OnCellMouseDown(e)
            m_SkipHackingCurrentCell = False
        End If
        rcc = New SGRowColChangeEventArgs()
        rcc.LastCol = m_RowColChangeLastCol
        rcc.LastRow = m_RowColChangeLastRow
        rcc.LastBookmark = GetBookmark(DBRowNum(m_RowColChangeLastRow))
        rcc.ColumnIndex = CurrentCellAddress.X
        rcc.RowIndex = CurrentCellAddress.Y
        rcc.Bookmark = GetBookmark(DBRowNum(CurrentCellAddress.Y))
        rcc.AddNewMode = GetAddNewModeInternal()
        RaiseEvent RowColChange(Me, rcc)
    End Sub
    Private Sub SGrid_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Me.CellMouseClick
        ' Handles only editors that show a check box. A left click on the glyph toggles the
        ' clicked cell through the editor; a click outside the glyph does nothing here.
        If m_Editor Is Nothing OrElse m_Editor.CheckBox = False Then Return
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            If m_Editor.CheckBoxHitTest(e.Location) Then
                If e.ColumnIndex > -1 Then
                    m_Editor.SetChkState(e.RowIndex, e.ColumnIndex, True, False)
                End If
            End If
        End If
    End Sub
    Protected Overrides Sub OnCellPainting(ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
        MyBase.OnCellPainting(e)
    End Sub
    Protected Overrides Sub OnRowEnter(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        MyBase.OnRowEnter(e)
        ' The entered row is repainted so OnRowPostPaint draws its accent lines; OnRowLeave
        ' repaints the row being left to erase them.
        If g_AccentCurrentRow Then InvalidateRow(e.RowIndex)
    End Sub
    Protected Overrides Sub OnRowLeave(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If g_AccentCurrentRow Then InvalidateRow(e.RowIndex)
        ' Mono raises no row validation when the current row changes (and raises RowLeave for a move
        ' within the row too); .NET does, after the cell's.
        If s_OnMono AndAlso Not m_MonoPlaceholderMove AndAlso m_MoveToRow <> e.RowIndex Then
            Dim rve As New DataGridViewCellCancelEventArgs(e.ColumnIndex, e.RowIndex)
            OnRowValidating(rve)
            If Not rve.Cancel Then OnRowValidated(e)
        End If
        MyBase.OnRowLeave(e)
    End Sub
    ''' <summary>
    ''' The color OnRowPrePaint filled the row header with, or Empty.
    ''' </summary>
    Private m_RowHeaderFill As Color

    ' Changes brush to the color used for row header cell of self-linked row
    Protected Overrides Sub OnRowPrePaint(ByVal e As System.Windows.Forms.DataGridViewRowPrePaintEventArgs)
        ' m_RowHeaderFill is reset for every row, so the Mono refill in SGrid_CellPainting never
        ' reuses another row's colour.
        MyBase.OnRowPrePaint(e)
        m_RowHeaderFill = Color.Empty
        If (Me.AllowRowSelect) AndAlso RowHeadersVisible AndAlso (e.PaintParts And DataGridViewPaintParts.Background) = DataGridViewPaintParts.Background Then
            Dim rc As Rectangle
            ' A selected row is filled from its header across the visible columns, less the
            ' horizontal scroll, and its Background part is dropped so the base grid does not
            ' paint over the fill. Example: header 40 wide, columns 300 wide, scrolled by 50 gives
            ' a fill 290 wide.
            If m_SelBookmarks.ContainsKey(DBRowNum(e.RowIndex)) Then
                rc = New Rectangle(e.RowBounds.Left, e.RowBounds.Top, Me.RowHeadersWidth + VisibleColumnsWidth() - Me.HorizontalScrollingOffset, e.RowBounds.Height)
                m_RowHeaderFill = DefaultCellStyle.SelectionBackColor
                Using gb As Brush = New SolidBrush(m_RowHeaderFill)
                    e.Graphics.FillRectangle(gb, rc)
                End Using
                e.PaintParts = e.PaintParts And Not DataGridViewPaintParts.Background
            ElseIf (Me.ContainsFocus) OrElse (m_Editor IsNot Nothing AndAlso m_Editor.ContainsFocus) Then
                ' CurrentCellAddress is not updated after KeyDown and before RowCOlChange
                If CurrentCellAddress.Y = e.RowIndex Then
                    rc = New Rectangle(e.RowBounds.Left, e.RowBounds.Top, Me.RowHeadersWidth, e.RowBounds.Height)
                    m_RowHeaderFill = c_Color_HdrSelectedB
                    Using gb As Brush = New SolidBrush(m_RowHeaderFill)
                        e.Graphics.FillRectangle(gb, rc)
                    End Using
                    e.PaintParts = e.PaintParts And Not DataGridViewPaintParts.Background
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mono's Columns.GetColumnsWidth always gives 0; there the visible columns' widths are summed.
    ''' </summary>
    Private Function VisibleColumnsWidth() As Integer
        ' Total width of the visible columns, on Mono summed through ColumnsWidthBefore with
        ' Columns.Count, which includes every column.
        If Not s_OnMono Then Return Columns.GetColumnsWidth(DataGridViewElementStates.Visible)
        Return ColumnsWidthBefore(Columns.Count)
    End Function
    Protected Overrides Sub OnRowPostPaint(ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs)
        Dim myPen As Pen
        Dim marginwt As Integer
        MyBase.OnRowPostPaint(e)
        ' The accent is drawn only in normal data mode. It is two lines across the current row, at
        ' its top and 2 pixels above its bottom, ending 2 pixels short of the last visible
        ' column's right edge.
        If g_AccentCurrentRow AndAlso m_DataMode = SGridDataModeConstants.DataModeNormal Then

            If CurrentCellAddress.Y = e.RowIndex Then
                ' figure out the end of the control
                marginwt = Me.RowHeadersWidth + VisibleColumnsWidth() - Me.HorizontalScrollingOffset - 2
                myPen = Pens.DeepSkyBlue
                e.Graphics.DrawLine(myPen, e.RowBounds.Left, e.RowBounds.Top, e.RowBounds.Left + marginwt, e.RowBounds.Top)
                e.Graphics.DrawLine(myPen, e.RowBounds.Left, e.RowBounds.Bottom - 2, e.RowBounds.Left + marginwt, e.RowBounds.Bottom - 2)
            End If
        End If
    End Sub
    Protected Overrides Sub PaintBackground(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal gridBounds As System.Drawing.Rectangle)
        ' overriding default behaviour
        If Me.BackgroundColor = SystemColors.Control Then
            graphics.FillRectangle(SystemBrushes.Control, clipBounds)
        Else
            Using gb As Brush = New SolidBrush(Me.BackgroundColor)
                graphics.FillRectangle(gb, clipBounds)
            End Using
        End If
    End Sub
    Protected Overrides Sub OnColumnStateChanged(ByVal e As System.Windows.Forms.DataGridViewColumnStateChangedEventArgs)

        MyBase.OnColumnStateChanged(e)
    End Sub

    ' if screen resolution, dpi, or font name change
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        ' Rows are cleared and made again, so every row asks RowHeightInfoNeeded anew with the new
        ' font's height. The first scrolling row and the current cell are saved and restored
        ' afterwards, and m_IgnoreRHPushed keeps the heights set during the rebuild from counting
        ' as the user's.
        Dim rc As Int32
        Dim FDSRI As Int32
        Dim CCRI As Int32
        Dim CCCI As Int32
        m_IgnoreRHPushed = True
        rc = Me.RowCount
        If rc > 0 Then
            FDSRI = Me.FirstDisplayedScrollingRowIndex
            CCRI = Me.CurrentCellAddress.Y
            CCCI = Me.CurrentCellAddress.X
            Me.Rows.Clear()
        End If
        ' Example: a font whose "Q" measures 15 pixels high gives rows 18 high.
        m_FontRowHeight = TextRenderer.MeasureText("Q", Me.Font).Height + 3
        m_Styles.Item("Normal").NormalFont = Me.Font
        MyBase.OnFontChanged(e)
        If rc > 0 Then
            ' The row count is rebuilt from m_RowCount, not from the old count, so it matches
            ' ApproxCount's formula.
            Me.RowCount = Me.GridRowNum(m_RowCount) + If(Me.AllowUserToAddRows, 1, 0)
            ' Mono keeps the add-new row, with its old height, through Rows.Clear.
            If s_OnMono AndAlso Me.AllowUserToAddRows Then Rows(NewRowIndex).Height = RowHeight
            ' Clearing the rows dropped their frozen state, so the bars are frozen again.
            ReFreezeSpecialRows()
            If FDSRI >= 0 Then Me.FirstDisplayedScrollingRowIndex = FDSRI
            If CCCI >= 0 AndAlso CCRI >= 0 Then Me.CurrentCell = Me.Item(CCCI, CCRI)
        End If
        m_IgnoreRHPushed = False
    End Sub
    Protected Overrides Sub OnRowHeightInfoPushed(ByVal e As System.Windows.Forms.DataGridViewRowHeightInfoPushedEventArgs)
        ' On .NET a height the user drags arrives here and becomes the height of every row: the
        ' Invalidate makes rows ask RowHeightInfoNeeded again. Mono only echoes the grid's own
        ' answers here, so they are ignored.
        MyBase.OnRowHeightInfoPushed(e)
        m_NeededRow = -1
        If m_IgnoreRHPushed OrElse s_OnMono Then Return
        m_RowHeight = e.Height
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnRowHeightInfoNeeded(ByVal e As System.Windows.Forms.DataGridViewRowHeightInfoNeededEventArgs)
        ' The row is recorded before answering, so OnRowHeightChanged can tell this height change
        ' from a user drag.
        m_NeededRow = e.RowIndex
        MyBase.OnRowHeightInfoNeeded(e)
        Try
            ' The answer is the shared height when one is set, else the font height. e.Height is
            ' changed only when it differs, and an exception from setting it is ignored, leaving
            ' the base grid's value.
            If m_RowHeight > 0 AndAlso m_RowHeight <> e.Height Then
                e.Height = m_RowHeight
            ElseIf m_RowHeight = 0 AndAlso m_FontRowHeight > 0 AndAlso m_FontRowHeight <> e.Height Then
                e.Height = m_FontRowHeight
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Sub OnNewRowNeeded(ByVal e As System.Windows.Forms.DataGridViewRowEventArgs)
        MyBase.OnNewRowNeeded(e)
        ' Read by OnRowValidated: validating this row means the new row has been posted.
        m_LastNewRowNeeded = e.Row.Index
    End Sub
    Protected Overrides Sub OnRowsAdded(ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs)
        MyBase.OnRowsAdded(e)
    End Sub
    Protected Overrides Sub OnUserAddedRow(ByVal e As System.Windows.Forms.DataGridViewRowEventArgs)
        ' Mono raises no NewRowNeeded; it raises this when the user moves onto the placeholder,
        ' which is when .NET raises NewRowNeeded in virtual mode (and, with EditOnEnter, begins the
        ' edit, which Mono skips on this row).
        Dim userMove As Boolean = s_OnMono AndAlso Not m_MonoPlaceholderMove
        m_MonoPlaceholderMove = False
        If userMove Then OnNewRowNeeded(e)
        MyBase.OnUserAddedRow(e)
        ' Marks the added row as pending for GetAddNewModeInternal until it is validated or
        ' removed.
        m_LastUserAddedRow = e.Row.Index
        If userMove AndAlso EditMode = DataGridViewEditMode.EditOnEnter Then BeginEdit(True)
    End Sub
    Protected Overrides Sub OnRowsRemoved(ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs)
        MyBase.OnRowsRemoved(e)
        ' Removal of exactly that one row means the pending add was cancelled.
        If e.RowCount = 1 AndAlso e.RowIndex = m_LastUserAddedRow Then
            ' pending add new row has been cancelled (and removed from the grid)
            m_LastUserAddedRow = -1
        End If
    End Sub
    Protected Overrides Sub OnRowValidated(ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Validation ends the row's dirty state.
        If e.RowIndex = m_DirtyRow Then m_DirtyRow = -1
        If e.RowIndex = m_LastNewRowNeeded Then
            ' add new row has been posted to the table by Virtual add new management
            m_LastUserAddedRow = -1
        End If
        MyBase.OnRowValidated(e)
    End Sub

    ' Manual Add New management (AllowUserToAddRows = False)
    ' Add new mode for specified (current) row

    Private Function GetAddNewModeInternal(Optional ByVal RowIndex As Integer = -1) As SGridAddNewModeConstants

        ' Checked in order: a row added by AddNewVirtual makes everything pending; without a
        ' placeholder nothing is an add. On Mono a changed placeholder row that is current counts
        ' as pending. The placeholder itself is AddNewCurrent, and the row just above it is
        ' pending while m_LastUserAddedRow equals NewRowIndex. Example: NewRowIndex 6 with
        ' m_LastUserAddedRow 6 makes row 5 AddNewPending.
        If Me.m_AddNewVirtual Then Return SGridAddNewModeConstants.AddNewPending
        If Me.AllowUserToAddRows = False Then Return SGridAddNewModeConstants.NoAddNew
        Dim effRowIndex As Integer
        effRowIndex = If(RowIndex < 0, CurrentCellAddress.Y, RowIndex)
        ' Mono adds the next placeholder only when the typed row is committed; .NET adds it once the
        ' row is changed, which leaves the changed row pending.
        If s_OnMono AndAlso effRowIndex = NewRowIndex AndAlso effRowIndex = CurrentCellAddress.Y AndAlso (IsCurrentCellDirty OrElse m_DirtyRow = effRowIndex) Then Return SGridAddNewModeConstants.AddNewPending
        If effRowIndex = NewRowIndex Then Return SGridAddNewModeConstants.AddNewCurrent
        If effRowIndex = NewRowIndex - 1 AndAlso m_LastUserAddedRow = NewRowIndex Then Return SGridAddNewModeConstants.AddNewPending
        Return SGridAddNewModeConstants.NoAddNew
    End Function

    Protected Overrides Sub SetSelectedCellCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal selected As Boolean)

        MyBase.SetSelectedCellCore(columnIndex, rowIndex, selected)
    End Sub
    ''' <summary>
    ''' Every change of the current cell, from the keyboard, mouse or code, ends here. Unless
    ''' skipped it raises BeforeRowColChange, moves the target off columns that cannot take focus,
    ''' lets the base grid move, and raises RowColChange. A False result means the move did not
    ''' happen.
    ''' </summary>
    Protected Overrides Function SetCurrentCellAddressCore(ByVal columnIndex As Integer, ByVal rowIndex As Integer, ByVal setAnchorCellAddress As Boolean, ByVal validateCurrentCell As Boolean, ByVal throughMouseClick As Boolean) As Boolean
        Dim err As Integer
        Dim current As Integer
        Dim nccol As Integer
        Dim col As SGridColumn
        Dim ncr As Integer
        Dim rcc As SGRowColChangeEventArgs
        Dim res As Boolean
        nccol = columnIndex
        ncr = rowIndex


        ' Mono's end of edit commits the add-new row even when nothing was typed into it.
        If s_OnMono AndAlso ncr <> NewRowIndex AndAlso CurrentCellAddress.Y = NewRowIndex AndAlso m_LastUserAddedRow = NewRowIndex AndAlso IsCurrentCellInEditMode AndAlso Not IsCurrentCellDirty AndAlso m_DirtyRow <> NewRowIndex Then
            ' The skip flag keeps the address changes CancelEdit may make from raising events, and
            ' the pending add is forgotten because the placeholder was left untouched.
            Dim skip As Boolean = m_SkipHackingCurrentCell
            m_SkipHackingCurrentCell = True
            CancelEdit()
            m_SkipHackingCurrentCell = skip
            m_LastUserAddedRow = -1
        End If
        current = CurrentCellAddress.X
        ' Moves already announced, moves while disposing and the (-1, -1) cancel request go
        ' straight to the base grid with no events and no column redirection.
        If m_SkipHackingCurrentCell OrElse m_Disposing OrElse (nccol = -1 And ncr = -1) Then
            ' Mono cannot leave the add-new row while the edit that EditOnEnter began there is open
            ' and the row is being removed (as when it binds on showing): that edit is dropped first.
            If s_OnMono AndAlso ncr = -1 AndAlso CurrentCellAddress.Y = NewRowIndex AndAlso IsCurrentCellInEditMode Then CancelEdit()
            ' NeedSelectAll is True only for the duration of the base call, so it applies only to
            ' an editor shown by this move.
            If m_Editor IsNot Nothing Then m_Editor.NeedSelectAll = True
            ' Read by OnRowLeave on Mono to tell a move within the same row from a row change.
            m_MoveToRow = ncr
            res = MyBase.SetCurrentCellAddressCore(nccol, ncr, setAnchorCellAddress, validateCurrentCell, throughMouseClick) ' Base interprets (-1,-1) as Cancel Edit request
            If m_Editor IsNot Nothing Then m_Editor.NeedSelectAll = False
            ' Invalidating with row -1 repaints the old and new columns' headers, so the
            ' current-column header highlight follows the cell.
            If nccol <> current AndAlso Not m_Disposing Then
                If current >= 0 Then InvalidateCell(current, -1)
                If nccol >= 0 Then InvalidateCell(nccol, -1)
            End If
            Return res
        End If
        If m_DontRaiseRCCEvents = False Then
            ' Raised only when a current cell exists. A cancel refuses the move by returning False
            ' to the base grid.
            If CurrentCellAddress.X >= 0 AndAlso CurrentCellAddress.Y >= 0 Then
                Dim cve As SGCellCancelEventArgs
                cve = New SGCellCancelEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y, GetBookmark(DBRowNum(CurrentCellAddress.Y)))
                m_RowColChangeLastCol = CurrentCellAddress.X
                m_RowColChangeLastRow = CurrentCellAddress.Y
                RaiseEvent BeforeRowColChange(Me, cve)
                If cve.Cancel Then
                    Return False
                End If
            End If
        End If
        If nccol >= 0 Then
            ' err chooses the direction for leaving an unfocusable column: 0 for mouse moves, -1
            ' when the target lies left in the same or an earlier row, +1 otherwise. Example: from
            ' column 5 of row 3 to column 2 of row 3 gives -1.
            If throughMouseClick Then
                err = 0
            ElseIf ((Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left) Then
                err = 0
            ElseIf ((nccol < m_RowColChangeLastCol) And (ncr <= m_RowColChangeLastRow)) Then
                err = -1
            Else
                err = 1
            End If
            col = Me(columnIndex)
            If col IsNot Nothing Then
                If col.AllowFocus = False Then
                    ' For a mouse move into another column the old column is kept, so only the row
                    ' changes. Clicking the same unfocusable column goes to the next focusable
                    ' column, or the previous one if there is none.
                    If err = 0 And nccol <> m_RowColChangeLastCol Then
                        nccol = m_RowColChangeLastCol
                    ElseIf err = 0 Then

                        nccol = FindNextColIndex(columnIndex)
                        If nccol = -1 Then nccol = FindPrevColIndex(columnIndex)
                    ElseIf err < 0 Then
                        ' Moving back goes to the previous focusable column, wrapping to the last
                        ' focusable column of the row above. On row 0 it looks forward instead.
                        nccol = FindPrevColIndex(columnIndex)
                        If nccol = -1 Then
                            If ncr > 0 Then
                                nccol = FindPrevColIndex(Columns.Count)
                                If nccol <> -1 Then
                                    ncr = ncr - 1
                                End If
                            Else
                                nccol = FindNextColIndex(columnIndex)
                            End If
                        End If
                    ElseIf err > 0 Then
                        ' Moving forward goes to the next focusable column, wrapping to the first
                        ' focusable column of the row below when one exists.
                        nccol = FindNextColIndex(columnIndex)
                        If nccol = -1 Then
                            If ncr < RowCount - 1 Then
                                nccol = FindNextColIndex(-1)
                                If nccol <> -1 Then
                                    ncr = ncr + 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' When no focusable column was found, the requested column is used after all.
        If nccol = -1 Then nccol = columnIndex

        If m_Editor IsNot Nothing Then m_Editor.NeedSelectAll = True
        m_MoveToRow = ncr
        res = MyBase.SetCurrentCellAddressCore(nccol, ncr, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        If m_Editor IsNot Nothing Then m_Editor.NeedSelectAll = False
        If nccol <> current Then
            If current >= 0 Then InvalidateCell(current, -1)
            If nccol >= 0 Then InvalidateCell(nccol, -1)
        End If
        ' A redirected target is selected explicitly, so the selection highlight follows the cell
        ' actually made current.
        If (nccol <> columnIndex) Or (ncr <> rowIndex) Then
            SetSelectedCellCore(nccol, ncr, True)
        End If

        If m_DontRaiseRCCEvents = False Then
            ' Raised with the address the base grid actually settled on, whether or not it
            ' accepted the move.
            rcc = New SGRowColChangeEventArgs   ' emulating row exit for setfocus calls to controls in the same form
            rcc.LastCol = m_RowColChangeLastCol
            rcc.LastRow = m_RowColChangeLastRow
            rcc.LastBookmark = GetBookmark(DBRowNum(m_RowColChangeLastRow))
            rcc.ColumnIndex = CurrentCellAddress.X
            rcc.RowIndex = CurrentCellAddress.Y
            rcc.Bookmark = GetBookmark(DBRowNum(CurrentCellAddress.Y))
            rcc.AddNewMode = GetAddNewModeInternal()
            RaiseEvent RowColChange(Me, rcc)
        End If

        Return res
    End Function
    ''' <summary>
    ''' Scans columns after ColIdx in Index order (not display order). An SGridColumn must be
    ''' visible and focusable; any other column only visible. -1 means none was found, and ColIdx =
    ''' -1 finds the first.
    ''' </summary>
    Private Function FindNextColIndex(ByVal ColIdx As Integer) As Integer
        Dim gc As SGridColumn
        Dim idx As Integer
        Dim col As DataGridViewColumn
        For idx = ColIdx + 1 To Me.Columns.Count - 1
            gc = Me(idx)
            If gc IsNot Nothing Then
                If gc.Visible And gc.AllowFocus Then Return idx
            Else
                col = Me.Columns(idx)
                If col.Visible Then Return idx
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The backward counterpart of FindNextColIndex; pass Columns.Count to find the last focusable
    ''' column.
    ''' </summary>
    Private Function FindPrevColIndex(ByVal ColIdx As Integer) As Integer
        Dim gc As SGridColumn
        Dim idx As Integer
        Dim col As DataGridViewColumn
        For idx = ColIdx - 1 To 0 Step -1
            gc = Me(idx)
            If gc IsNot Nothing Then
                If gc.Visible And gc.AllowFocus Then Return idx
            Else
                col = Me.Columns(idx)
                If col.Visible Then Return idx
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The default property: Me(i) gives Nothing for columns that are not SGridColumn, which
    ''' callers check before reading column settings.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Default Public ReadOnly Property SColumns(ByVal Index As Integer) As SGridColumn
        Get
            Return TryCast(Columns(Index), SGridColumn)
        End Get
    End Property
    Public ReadOnly Property SCells(ByVal ColIndex As Integer, ByVal RowIndex As Integer) As SGridCell
        Get
            ' Only the upper bounds are checked, and Nothing also comes back when the cell is not
            ' an SGridCell.
            If ColIndex >= Columns.Count OrElse RowIndex >= RowCount Then Return Nothing
            Return TryCast(Me.Item(ColIndex, RowIndex), SGridCell)
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the highest Index among frozen columns, -1 when none is frozen. The
    ''' setter unfreezes the columns up to and including the first visible one, then freezes column
    ''' value; -1 only unfreezes. Values at or past ColumnCount are ignored. On Mono every column
    ''' whose display position is at or left of the frozen one is set explicitly.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FixedCols() As Integer
        Get
            Dim Col As DataGridViewColumn
            Dim maxidx As Integer
            maxidx = -1
            For Each Col In Columns
                If Col.Frozen Then maxidx = Col.Index
            Next
            Return maxidx
        End Get
        Set(value As Integer)
            If ColumnCount > value Then
                For Each c As DataGridViewColumn In Columns
                    c.Frozen = False
                    If c.Visible Then Exit For
                Next
                If value >= 0 Then Columns(value).Frozen = True
                ' Mono freezes or unfreezes only the column set; .NET cascades to its left or right.
                If s_OnMono Then
                    For Each c As DataGridViewColumn In Columns
                        c.Frozen = value >= 0 AndAlso c.DisplayIndex <= Columns(value).DisplayIndex
                    Next
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' When True, formatting, painting and value translation read check-box and value-item settings
    ''' from each SGridCell instead of from its column.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CellBased() As Boolean
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property AddNewMode() As SGridAddNewModeConstants
        Get
            Return GetAddNewModeInternal()
        End Get
    End Property
    Public Property AllowRowSelect() As Boolean
        Get
            Return m_AllowRowSelect
        End Get
        Set(value As Boolean)
            m_AllowRowSelect = value
        End Set
    End Property
    Public Property AllowUpdate() As Boolean
        Get
            ' Locked overrides: while Locked is set, the getter reports False.
            Return m_AllowUpdate And Not m_Locked
        End Get
        Set(value As Boolean)
            m_AllowUpdate = value
        End Set
    End Property
    Public Property AlternatingRowStyle() As Boolean
        Get
            Return m_AlternatingRowStyle
        End Get
        Set(value As Boolean)
            ' Cached styles are dropped so FetchStyle runs again with the new base style for even
            ' rows.
            If m_AlternatingRowStyle <> value Then
                m_AlternatingRowStyle = value
                m_Cache.ClearStyles()
                MyBase.Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting the count resizes the grid to GridRowNum(count) plus the placeholder. Example: 100
    ''' records, both bars, add rows allowed gives 103 rows. Nothing happens when the count already
    ''' matches or there are no columns. A shrink of more than 5 rows clears all rows first, and
    ''' going to zero unfreezes row 0 before resizing.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ApproxCount() As Integer
        Get
            Return m_RowCount
        End Get
        Set(value As Integer)
            m_RowCount = value
            ' Column maps are brought up to date before rows exist, since new rows immediately ask
            ' for values.
            InitColumns()

            If ColumnCount > 0 Then
                If RowCount = GridRowNum(m_RowCount) + If(AllowUserToAddRows, 1, 0) Then
                Else
                    If RowCount > GridRowNum(m_RowCount) + If(AllowUserToAddRows, 1, 0) + 5 Then
                        Rows.Clear()
                    ElseIf m_RowCount = 0 AndAlso RowCount > 0 Then
                        Rows(0).Frozen = False
                    End If
                    Me.RowCount = GridRowNum(m_RowCount) + If(AllowUserToAddRows, 1, 0)
                    ' Resizing may change the frozen rows, so the bars are frozen again.
                    ReFreezeSpecialRows()
                    If SelectedCells.Count = 1 Then
                        Dim SelCell As DataGridViewCell
                        SelCell = SelectedCells(0)
                        ' If the one selected cell is not the current cell, the selection is moved
                        ' onto the current cell.
                        If (SelCell.RowIndex <> CurrentCellAddress.Y Or SelCell.ColumnIndex <> CurrentCellAddress.X) And CurrentCellAddress.Y <> -1 And CurrentCellAddress.X <> -1 Then
                            SetSelectedCellCore(SelCell.ColumnIndex, SelCell.RowIndex, False)
                            SetSelectedCellCore(CurrentCellAddress.X, CurrentCellAddress.Y, True)
                        End If
                        ' selecting a row in fixed columns left the old selection half highlighted in the scrolling part
                    End If
                End If
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Array() As SGXArray
        Get
            Return m_Array
        End Get
        Set(value As SGXArray)
            m_Array = value
            ' Nothing returns to normal mode without rebinding; an array switches modes and
            ' rebinds at once.
            If IsNothing(value) Then
                m_DataMode = SGridDataModeConstants.DataModeNormal
            Else
                m_DataMode = SGridDataModeConstants.DataModeXArray
                ReBind()
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Bookmark() As Object
        Get
            Dim RowNum As Integer
            ' The getter returns the current record's bookmark: Nothing in design mode, without a
            ' current cell, and on bar rows.
            If Me.DesignMode = True Or CurrentCell Is Nothing Then Return Nothing
            RowNum = DBRowNum(CurrentCell.RowIndex)
            Return GetBookmark(RowNum)
        End Get
        Set(value As Object)
            ' The setter moves to the record's row, keeping the current column or else the first
            ' displayed one. A record beyond the known rows, such as one just inserted, makes the
            ' grid ask the host for the count again and grow ApproxCount before moving. Example:
            ' 50 records with a placeholder at 50 and a bookmark resolving to row 50: the count 51
            ' makes row 50 a record row.
            If value Is Nothing Then Return
            Dim col As Integer
            Dim dbrow As Integer
            Dim guirow As Integer
            Dim dbrowcount As Integer
            col = -1
            If CurrentCellAddress.X > -1 Then
                col = CurrentCellAddress.X
            ElseIf IsNothing(FirstDisplayedCell) = False Then
                col = FirstDisplayedCell.ColumnIndex
            End If
            If col <= -1 Then Return
            dbrow = GetRowNum(value)
            If dbrow < 0 Then Return
            guirow = GridRowNum(dbrow)
            If guirow >= 0 AndAlso guirow < RowCount AndAlso guirow <> NewRowIndex Then
                ' record row in grid
                CurrentCell = Me.Item(col, guirow)
                ScrollIntoView()
            ElseIf guirow >= RowCount OrElse guirow = NewRowIndex Then ' if record is new (insert is done), the record count is refreshed first
                dbrowcount = GetDBRowCount()
                ' An unknown count, or a row still beyond it, leaves the current cell where it is.
                If dbrowcount < 0 OrElse dbrow >= dbrowcount Then Return
                ' The cached data for that row is dropped so the new record is fetched fresh.
                m_Cache.Clear(dbrow)
                Me.ApproxCount = dbrowcount
                MyBase.Refresh()
                CurrentCell = Me.Item(col, guirow)
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Col() As Integer
        Get
            If Me.DesignMode = True Or CurrentCell Is Nothing Then Return 0
            Return CurrentCellAddress.X
        End Get
        Set(value As Integer)
            ' can fail silently 
            Dim i As Integer
            Dim Row As Integer
            Dim gc As SGridColumn
            ' Me.Row is -1 without a current cell, so the setter does nothing then; otherwise the
            ' current row is used.
            Row = Me.Row
            If CurrentCellAddress.Y > -1 Then Row = CurrentCellAddress.Y
            If Row <= -1 Then Return
            i = value
            ' Starts at value and takes the first visible, focusable column at or after it.
            While i < Columns.Count
                If Columns(i).Visible Then
                    gc = SColumns(i)
                    If gc Is Nothing OrElse gc.AllowFocus Then
                        CurrentCell = Me.Item(i, Row)
                        Exit While
                    End If
                End If
                i = i + 1
            End While
        End Set
    End Property

    Public Property ColumnFooters() As Boolean
        Get
            Return m_TotalBar
        End Get
        Set(value As Boolean)
            Dim bm As Object = Nothing
            ' The count is refreshed from the host so ApproxCount adds or removes the total row
            ' against the current record count. The bookmark is saved before the toggle and
            ' restored afterwards, because every record moves one grid row.
            m_RowCount = GetDBRowCount() ' to be up to date when total row is enabled/disabled at runtime
            If m_TotalBar <> value Then
                bm = Bookmark
            End If
            m_TotalBar = value
            ReFreezeSpecialRows()
            Me.ApproxCount = Me.ApproxCount

            If bm IsNot Nothing Then Me.Bookmark = bm
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentCellModified As Boolean
        Get
            ' Reads and sets the same dirty state as IsCurrentCellDirty and
            ' NotifyCurrentCellDirty.
            Return IsCurrentCellDirty
        End Get
        Set(value As Boolean)
            NotifyCurrentCellDirty(value)
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DataChanged() As Boolean
        Get
            ' A dirty filter-bar row does not count as changed data.
            Return (IsCurrentRowDirty AndAlso Me.FilterActive = False)
        End Get
        Set(value As Boolean)
            Dim cve As DataGridViewCellValidatingEventArgs
            Dim row As Integer
            ' Setting False discards the row's changes: validation is raised with its result
            ' ignored, the edit is cancelled, the row is made clean, and the cached row is dropped
            ' so values are read again. Setting True does nothing.
            If value = False AndAlso IsCurrentRowDirty Then
                With GetType(System.Windows.Forms.DataGridViewCellValidatingEventArgs)
                    Dim CVEACons As ConstructorInfo = .GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Integer), GetType(Integer), GetType(Object)}, Nothing)
                    Dim args(2) As Object
                    args(0) = CurrentCellAddress.X
                    args(1) = CurrentCellAddress.Y
                    args(2) = CurrentCell.GetEditedFormattedValue(CurrentCellAddress.Y, DataGridViewDataErrorContexts.Commit)
                    cve = DirectCast(CVEACons.Invoke(args), DataGridViewCellValidatingEventArgs)
                    MyBase.OnCellValidating(cve)
                    CancelEdit()
                    MyBase.OnCellValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
                    row = CurrentCellAddress.Y
                    m_DirtyRow = -1
                    If row >= 0 Then
                        m_Cache.Clear(DBRowNum(row))
                        Me.InvalidateRow(row)
                        Me.RefreshEdit()
                    End If
                End With
            End If
        End Set
    End Property
    Public Property DataMode() As SGridDataModeConstants
        Get
            Return m_DataMode
        End Get
        Set(value As SGridDataModeConstants)
            m_DataMode = value
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DestinationCol() As Integer
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DestinationRow() As Integer
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DestinationSplit() As Integer
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property EditActive() As Boolean
        Get
            ' Reads and sets the cell dirty state, as CurrentCellModified does, except that the
            ' setter needs a current cell and does nothing in design mode.
            Return IsCurrentCellDirty
        End Get
        Set(value As Boolean)
            If Me.DesignMode = False And IsNothing(CurrentCell) = False Then
                NotifyCurrentCellDirty(value)
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FilterActive() As Boolean
        Get
            ' True while the current cell is in the filter bar row.
            Return (Me.m_FilterBar AndAlso CurrentCellAddress.Y = FiBarRowNum())
        End Get
        Set(value As Boolean)
            ' Both True and False move the current cell to the filter bar in the current column;
            ' the value only reaches the editor's inFilterBar. Nothing happens without a filter
            ' bar, with the grid hidden, or with no current column.
            If m_FilterBar AndAlso Me.Visible Then
                If CurrentCellAddress.X < 0 Then
                Else
                    Me.CurrentCell = Me.Item(CurrentCellAddress.X, FiBarRowNum)
                    If m_Editor IsNot Nothing Then m_Editor.inFilterBar = value
                End If
            Else
                ' ei saa
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property TotalBarActive() As Boolean
        Get
            ' True while the current cell is in the total bar row.
            Return (Me.m_TotalBar AndAlso CurrentCellAddress.Y = ToBarRowNum())
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FilterBar() As Boolean
        Get
            Return m_FilterBar
        End Get
        Set(value As Boolean)
            ' The count is refreshed and reassigned so the filter row is added or removed and the
            ' bars are frozen again.
            m_FilterBar = value
            m_RowCount = GetDBRowCount() ' to be up to date when filter bar is enabled/disabled at runtime
            ReFreezeSpecialRows()
            Me.ApproxCount = Me.ApproxCount
            Me.RefreshEdit()
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property FilterBarStyle() As SGridStyle
        Get
            Return m_FilterBarStyle
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property FirstRow() As Integer
        Get
            ' The database row of the first scrolling row, so 0 is the first record below the
            ' bars.
            Return DBRowNum(Me.FirstDisplayedScrollingRowIndex)
        End Get
        Set(value As Integer)
            ' Ignored before the handle exists or when there are no records; the value may equal
            ' the record count.
            If IsHandleCreated = False Then Return
            If m_RowCount > 0 AndAlso value <= m_RowCount Then
                FirstDisplayedScrollingRowIndex = GridRowNum(value)
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property HScrollHeight() As Integer
        Get
            ' The height of the horizontal scroll bar, 0 while it is hidden.
            Return If(HorizontalScrollBar.Visible, HorizontalScrollBar.Height, 0)
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property hWndEditor() As IntPtr
        Get
            Dim ed As SGridEditor
            If EditingControl IsNot Nothing Then

                ' For an SGridEditor the handle of its TX_Handle is returned, otherwise the
                ' editing control's own; IntPtr.Zero when nothing is in edit.
                ed = TryCast(EditingControl, SGridEditor)
                If ed IsNot Nothing Then Return ed.TX_Handle
                Return EditingControl.Handle
            End If
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property LeftCol() As Integer
        Get
            ' The first scrolling column, plus one when it is partly scrolled off, so the result
            ' indexes the first fully shown column. Example: column 2 with 15 pixels hidden gives
            ' 3.
            Return FirstDisplayedScrollingColumnIndex + If(FirstDisplayedScrollingColumnHiddenWidth > 0, 1, 0)
        End Get
        Set(value As Integer)
            Dim i As Integer
            ' value 0 -> HiddenWidth=0
            ' iga juhu automaatne scrollimine võtab tulba sisse
            If ColumnCount > 0 AndAlso value <= ColumnCount AndAlso value >= 0 Then
                For i = value To Columns.Count - 1
                    If Columns(i).Visible AndAlso Columns(i).Frozen = False Then
                        FirstDisplayedScrollingColumnIndex = i
                        If value = 0 AndAlso FirstDisplayedScrollingColumnHiddenWidth > 0 Then
                            CurrentCell = Me.Item(FirstDisplayedScrollingColumnIndex, CurrentCellAddress.Y)
                            ScrollIntoView()
                        End If
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Locked() As Boolean
        Get
            Return m_Locked
        End Get
        Set(value As Boolean)
            m_Locked = value
        End Set
    End Property

    Public Property MarqueeStyle() As MarqueeStyleConstants
        Get
            ' EditOnEnter stands for the floating editor; every other edit mode reads as cell
            ' highlight.
            Select Case Me.EditMode
                Case DataGridViewEditMode.EditOnEnter
                    Return MarqueeStyleConstants.dbgFloatingEditor
                Case Else
                    Return MarqueeStyleConstants.dbgHighlightCell
            End Select
        End Get
        Set(value As MarqueeStyleConstants)
            Select Case value
                Case MarqueeStyleConstants.dbgFloatingEditor
                    Me.EditMode = DataGridViewEditMode.EditOnEnter
                Case Else
                    ' Any other style makes editing programmatic and closes an open edit.
                    Me.EditMode = DataGridViewEditMode.EditProgrammatically
                    If IsCurrentCellInEditMode Then
                        CancelEdit()
                    End If
            End Select
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MultipleLines() As MultipleLinesConstants
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Row() As Integer
        Get
            If Me.DesignMode = True Or CurrentCell Is Nothing Then Return -1
            ' The current row counted from the first scrolling row. Example: current row 12 with
            ' row 10 first gives 2; -1 when there is no current cell.
            Return CurrentCellAddress.Y - FirstDisplayedScrollingRowIndex
        End Get
        Set(value As Integer)
            If IsNothing(CurrentCell) = False Then
                If value + FirstDisplayedScrollingRowIndex >= 0 Then
                    CurrentCell = Me.Item(CurrentCellAddress.X, value + FirstDisplayedScrollingRowIndex)
                End If
            End If
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property RowHeight() As Integer
        Get
            ' An explicit height wins, then the font-based height, then the row template.
            If m_RowHeight > 0 Then Return m_RowHeight
            If m_FontRowHeight > 0 Then Return m_FontRowHeight
            Return RowTemplate.Height
        End Get
        Set(value As Integer)
            m_RowHeight = value
            ' Mono asks RowHeightInfoNeeded only when a row is made, so the rows take the height here.
            If s_OnMono Then ApplyRowHeight()
        End Set
    End Property
    Public ReadOnly Property SelBookmarks() As SGBookmarksCollection
        Get
            Return m_SelBookmarks
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelLength() As Integer
        Get
            ' The selection properties pass through to the editor last shown and read 0 or ""
            ' before any editor exists.
            If IsNothing(m_Editor) Then Return 0
            Return m_Editor.SelectionLength
        End Get
        Set(value As Integer)
            If IsNothing(m_Editor) = False Then m_Editor.SelectionLength = value
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelStart() As Integer
        Get
            If IsNothing(m_Editor) Then Return 0
            Return m_Editor.SelectionStart
        End Get
        Set(value As Integer)
            If IsNothing(m_Editor) = False Then m_Editor.SelectionStart = value
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelText() As String
        Get
            If IsNothing(m_Editor) Then Return ""
            Return m_Editor.SelectedText
        End Get
        Set(value As String)
            If IsNothing(m_Editor) = False Then m_Editor.SelectedText = value
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Split() As Integer
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Splits() As Object
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Styles() As SGridStyles
        Get
            Return m_Styles
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Text() As String
        Get
            ' The grid's Text is the editor's text, "" before any editor exists.
            If IsNothing(m_Editor) Then Return ""
            Return m_Editor.Text
        End Get
        Set(value As String)
            If IsNothing(m_Editor) = False Then m_Editor.Text = value
        End Set
    End Property
    <Browsable(False)>
    Public ReadOnly Property VisibleCols() As Integer
        Get
            ' Includes a partly shown last column.
            Return DisplayedColumnCount(True)
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property VisibleRows() As Integer
        Get
            ' Includes a partly shown last row.
            Return DisplayedRowCount(True)
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property VScrollWidth() As Integer
        Get
            Return If(VerticalScrollBar.Visible, VerticalScrollBar.Width, 0)
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property VScrollReservedWidth() As Integer
        Get
            ' The scroll bar's width even while it is hidden.
            Return VerticalScrollBar.Width
        End Get
    End Property
    Public Function CellContaining(ByVal X As Integer, ByVal Y As Integer, ByRef Row As Integer, ByRef Col As Integer, ByRef CellText As String) As Boolean
        Dim r As Boolean
        Dim ht As HitTestInfo
        r = False
        ht = Me.HitTest(X, Y)
        ' Only data cells count. Row is relative to the first scrolling row, as the Row property
        ' is, and CellText is the displayed formatted value.
        If ht.Type = DataGridViewHitTestType.Cell Then
            Row = ht.RowIndex - FirstDisplayedScrollingRowIndex
            Col = ht.ColumnIndex
            CellText = Convert.ToString(Me.Item(ht.ColumnIndex, ht.RowIndex).FormattedValue)
            r = True
        End If
        Return r
    End Function
    Public Function CellContaining(ByVal X As Integer, ByVal Y As Integer, ByRef Row As Integer, ByRef Col As Integer) As Boolean
        Dim r As Boolean
        Dim ht As HitTestInfo
        r = False
        ht = Me.HitTest(X, Y)
        If ht.Type = DataGridViewHitTestType.Cell Then
            Row = ht.RowIndex - FirstDisplayedScrollingRowIndex
            Col = ht.ColumnIndex
            r = True
        End If
        Return r
    End Function
    Public Sub Close(ByVal Repaint As Boolean)
        ' Closing makes cache fetches return zero rows until ReBind or ReOpen. With Repaint the
        ' selection and cache are emptied and the record count becomes 0; the bars and placeholder
        ' remain.
        m_Closed = True
        If Repaint Then
            m_SelBookmarks.Clear()
            Me.m_Cache.Clear()
            Me.ApproxCount = 0
        End If
    End Sub
    Public Sub Delete()
        Dim dce As New DataGridViewRowCancelEventArgs(CurrentRow)
        Dim dc As SGRowCancelEventArgs
        ' The grid removes no row itself. It raises BeforeDelete for the current record and,
        ' unless that is cancelled, empties the cache and raises AfterDelete with the bookmark
        ' found anew for the same row index.
        dc = New SGRowCancelEventArgs(dce, GetBookmark(DBRowNum(dce.Row.Index)))
        RaiseEvent BeforeDelete(Me, dc)
        dce.Cancel = dc.Cancel
        If dce.Cancel = False Then
            m_Cache.Clear()
            Dim dle As DataGridViewRowEventArgs = New DataGridViewRowEventArgs(dce.Row)
            Dim dl As SGRowEventArgs = New SGRowEventArgs(dle, GetBookmark(DBRowNum(dle.Row.Index)))
            RaiseEvent AfterDelete(Me, dl)
        End If

    End Sub
    Public Function IsSelected(ByVal Bookmark As Object) As Integer
        Dim R As Integer
        R = -1
        ' The record's database row number when its bookmark is selected, else -1.
        If m_SelBookmarks.ContainsValue(Bookmark) Then R = GetRowNum(Bookmark)
        Return R

    End Function
    Public Sub MoveFirst()
        ' Moves to the first record row below the bars, in the current column.
        If CurrentCellAddress.X > -1 Then Me.CurrentCell = Me.Item(CurrentCellAddress.X, GridRowNum(0))
    End Sub
    Public Sub MoveLast()
        If RowCount > 0 Then
            ' Goes to the last grid row, which is the placeholder when one is shown.
            If CurrentCellAddress.X > -1 Then Me.CurrentCell = Me.Item(CurrentCellAddress.X, RowCount - 1)
        End If
    End Sub
    Public Sub MoveNext()
        ' Steps one grid row down or up in the current column; MovePrevious can enter the bar
        ' rows.
        If CurrentCellAddress.Y < RowCount - 1 Then Me.CurrentCell = Me.Item(CurrentCellAddress.X, CurrentCellAddress.Y + 1)
    End Sub
    Public Sub MovePrevious()
        If CurrentCellAddress.Y > 0 Then Me.CurrentCell = Me.Item(CurrentCellAddress.X, CurrentCellAddress.Y - 1)
    End Sub
    Public Function PointAt(ByVal X As Integer, ByVal Y As Integer) As DataGridViewHitTestType
        Return Me.HitTest(X, Y).Type
    End Function
    ''' <summary>
    ''' The message id is raised as PostEvent later, from the message loop, through BeginInvoke.
    ''' With AfterPaint, a pending repaint is waited for first. False means nothing was posted: the
    ''' grid is disposing or has no handle yet.
    ''' </summary>
    Public Function PostMsg(ByVal MsgID As Integer, Optional ByVal AfterPaint As Boolean = False) As Boolean
        If m_Disposing Then Return False
        If Me.IsHandleCreated = False Then Return False
        If AfterPaint Then
            Me.BeginInvoke(New SGInvokeDelegate(AddressOf HandlePostMsg2), New Object() {MsgID})
        Else
            Me.BeginInvoke(New SGInvokeDelegate(AddressOf HandlePostMsg), New Object() {MsgID})
        End If
        Return True
    End Function
    Friend Sub HandlePostMsg(ByVal MsgID As Integer)
        If m_Disposing Then Return
        RaiseEvent PostEvent(Me, New SGPostEventArgs(MsgID))
    End Sub
    Friend Sub HandlePostMsg2(ByVal MsgID As Integer)
        If m_Disposing Then Return
        ' While a repaint is pending, the id is queued, once, and OnPaint posts it again after
        ' painting; otherwise PostEvent is raised now.
        If m_CtlPaintRequired Then
            If m_MsgQueue.Contains(MsgID) = False Then m_MsgQueue.Enqueue(MsgID)
        Else
            RaiseEvent PostEvent(Me, New SGPostEventArgs(MsgID))
        End If
    End Sub
    ''' <summary>
    ''' Reloads from scratch: the grid is reopened and any edit cancelled, with errors ignored. In
    ''' normal mode the columns are mapped, the cache emptied and the count asked; when the host
    ''' does not know the count, one page of PageLen rows from row 0 is requested instead. In array
    ''' mode the value m_Array(1) returns becomes the count. The selection is cleared and a visible
    ''' editor refreshed.
    ''' </summary>
    Public Sub ReBind()
        Dim dbrowcount As Integer
        Dim FetchDataArgs As SGFetchDataEventArgs
        m_Closed = False
        Try
            CancelEdit()
        Catch ex As Exception
        End Try
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            InitColumns()
            m_Cache.Clear()
            dbrowcount = GetDBRowCount()
            If dbrowcount >= 0 Then
                Me.ApproxCount = dbrowcount
            Else
                FetchDataArgs = New SGFetchDataEventArgs
                FetchDataArgs.Columns = m_Cache.Columns
                FetchDataArgs.FirstRow = 0
                FetchDataArgs.RowCount = m_Cache.PageLen
                FetchDataArgs.Data = Nothing
                RaiseEvent UnboundReadDataEx(Me, FetchDataArgs)
            End If
        Else
            If m_Array IsNot Nothing Then
                Me.ApproxCount = m_Array(1)
            End If
        End If
        m_SelBookmarks.Clear()
        MyBase.Refresh()
        If EditingControl IsNot Nothing AndAlso EditingControl.Visible Then
            EditingControl.Focus()
            RefreshEdit()
        End If
    End Sub
    ''' <summary>
    ''' Only cached styles are dropped, for every row, so FetchCellStyle runs again when the column
    ''' repaints; values are kept.
    ''' </summary>
    Public Sub RefetchCol(Optional ByVal Col As Integer = -1)
        If Col = -1 Then Col = CurrentCellAddress.X
        If Col < 0 Then Return
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            m_Cache.ClearStyles()
        ElseIf m_Array IsNot Nothing Then
            m_Array.ClearStyles()
        End If
        InvalidateColumn(Col)
    End Sub
    Public Sub RefetchRow(Optional ByVal BKM As Object = Nothing)
        Dim RowNum As Integer
        ' A bookmark that resolves selects its row, otherwise the current row is used. Normal mode
        ' drops just that row's styles; array mode drops all of them.
        RowNum = GetRowNum(BKM)
        If RowNum = -1 Then
            RowNum = CurrentCellAddress.Y
        Else
            RowNum = GridRowNum(RowNum)
        End If
        If RowNum < 0 Then Return
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            m_Cache.ClearStyles(DBRowNum(RowNum))
        ElseIf m_Array IsNot Nothing Then
            m_Array.ClearStyles()
        End If
        InvalidateRow(RowNum)
    End Sub
    Public Sub RefreshData()
        ' In normal mode values and styles are both dropped, so every visible row is fetched
        ' again. The editor is refreshed only when the cell is clean, so text being typed is kept.
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            m_Cache.Clear()
            m_Cache.ClearStyles()
        ElseIf m_Array IsNot Nothing Then
            m_Array.ClearStyles()
        End If
        MyBase.Refresh()
        If IsCurrentCellDirty = False Then
            RefreshEdit()
            RefreshEditorStyle()
        End If
    End Sub
    Public Sub RefreshEditorStyle()
        If m_Editor Is Nothing Then Return
        If CurrentRow Is Nothing Then Return
        ' The editor is told whether its row is selected and gets the style the cell would be
        ' painted with.
        m_Editor.IsOnSelectedRow = SelBookmarks.ContainsKey(DBRowNum(CurrentRow.Index))
        m_Editor.ApplyCellStyleToEditingControl(CalculateCellStyle(CurrentCellAddress.Y, CurrentCellAddress.X, CurrentCell.InheritedStyle))
    End Sub
    Public Sub RefreshCol(Optional ByVal Col As Integer = -1)
        If Col = -1 Then Col = CurrentCellAddress.X
        InvalidateColumn(Col)
    End Sub
    Public Sub RefreshFooter()
        Dim RowNum As Integer
        ' Repaints the total bar row, if one is shown.
        RowNum = ToBarRowNum()
        If RowNum >= 0 Then InvalidateRow(RowNum)
    End Sub
    Public Sub RefreshRow(Optional ByVal BKM As Object = Nothing)
        Dim RowNum As Integer
        ' Resolves the row as RefetchRow does but drops the row's cached values, so data is
        ' fetched again.
        RowNum = GetRowNum(BKM)
        If RowNum = -1 Then
            RowNum = CurrentCellAddress.Y
        Else
            RowNum = GridRowNum(RowNum)
        End If
        If RowNum > -1 Then
            m_Cache.Clear(DBRowNum(RowNum))
            InvalidateRow(RowNum)
        End If
    End Sub
    ''' <summary>
    ''' Like ReBind, but it also settles the current cell: the first focusable column, then the
    ''' bookmark's row, else row 0, else the first displayed cell. If the cell did not change,
    ''' SetCurrentCellAddressCore never runs, so RowColChange is raised here with LastRow and
    ''' LastCol -1.
    ''' </summary>
    Public Sub ReOpen(Optional ByVal BKM As Object = Nothing)
        Dim samecell As Boolean
        Dim RowNum As Integer
        Dim dbrowcount As Integer
        Dim FetchDataArgs As SGFetchDataEventArgs
        Dim cea As DataGridViewCellEventArgs
        Dim rcc As SGRowColChangeEventArgs
        m_Closed = False
        CancelEdit()
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            InitColumns()
            m_Cache.Clear()
            dbrowcount = GetDBRowCount()
            If dbrowcount >= 0 Then
                Me.ApproxCount = dbrowcount
            Else
                FetchDataArgs = New SGFetchDataEventArgs
                FetchDataArgs.Columns = m_Cache.Columns
                FetchDataArgs.FirstRow = 0
                FetchDataArgs.RowCount = m_Cache.PageLen
                FetchDataArgs.Data = Nothing
                RaiseEvent UnboundReadDataEx(Me, FetchDataArgs)
            End If
        ElseIf m_Array IsNot Nothing Then
            Me.ApproxCount = m_Array(1)
        End If
        Me.Col = 0
        RowNum = GetRowNum(BKM)
        samecell = False
        If RowNum > -1 AndAlso RowNum < m_RowCount AndAlso CurrentCellAddress.X > -1 Then
            If CurrentCellAddress.Y = GridRowNum(RowNum) Then samecell = True
            Me.CurrentCell = Me.Item(CurrentCellAddress.X, GridRowNum(RowNum))
        ElseIf CurrentCellAddress.X > -1 AndAlso RowCount > 0 Then
            If CurrentCellAddress.Y = 0 Then samecell = True
            Me.CurrentCell = Me.Item(CurrentCellAddress.X, 0)
        ElseIf FirstDisplayedCell IsNot Nothing Then
            If CurrentCellAddress.X = FirstDisplayedCell.ColumnIndex AndAlso CurrentCellAddress.Y = FirstDisplayedCell.RowIndex Then samecell = True
            CurrentCell = FirstDisplayedCell
        End If
        ' current cell did not change, so RowColChange must be raised here
        If samecell Then
            cea = New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y)
            rcc = New SGRowColChangeEventArgs(cea, -1, -1, Nothing, GetBookmark(DBRowNum(cea.RowIndex)))
            rcc.AddNewMode = GetAddNewModeInternal(cea.RowIndex)
            RaiseEvent RowColChange(Me, rcc)
        End If
        m_SelBookmarks.Clear()
        MyBase.Refresh()
        If EditingControl IsNot Nothing AndAlso EditingControl.Visible Then
            EditingControl.Focus()
            RefreshEdit()
        End If
    End Sub
    Public Function RowBookmark(ByVal RowNum As Integer) As Object
        ' RowNum counts from the first scrolling row, as the Row property does.
        Return GetBookmark(DBRowNum(FirstDisplayedScrollingRowIndex + RowNum))
    End Function
    ''' <summary>
    ''' Commits the dirty cell and then the dirty row, raising the same events as leaving them. The
    ''' static flag, kept per instance, makes calls from inside those events do nothing. A cancelled
    ''' cell is discarded and the row is still validated. False comes back only when BeforeUpdate
    ''' cancels; exceptions end that step and leave True.
    ''' </summary>
    Public Function UpdateData() As Boolean
        Static lockflag As Boolean
        Dim cve As DataGridViewCellValidatingEventArgs
        Dim rve As DataGridViewCellCancelEventArgs
        If IsCurrentCellDirty AndAlso EditingControl IsNot Nothing AndAlso Not lockflag Then
            Try
                lockflag = True
                With GetType(System.Windows.Forms.DataGridViewCellValidatingEventArgs)
                    Dim CVEACons As ConstructorInfo = .GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Integer), GetType(Integer), GetType(Object)}, Nothing)
                    Dim args(2) As Object
                    args(0) = CurrentCellAddress.X
                    args(1) = CurrentCellAddress.Y
                    args(2) = CurrentCell.GetEditedFormattedValue(CurrentCellAddress.Y, DataGridViewDataErrorContexts.Commit)
                    cve = DirectCast(CVEACons.Invoke(args), DataGridViewCellValidatingEventArgs)
                End With
                MyBase.OnCellValidating(cve)
                If cve.Cancel Then
                    CancelEdit()
                Else
                    CommitEdit(DataGridViewDataErrorContexts.Commit)
                End If
                MyBase.OnCellValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
                lockflag = False
                RefreshEditorStyle()
            Catch ex As Exception
                lockflag = False
            End Try
        End If
        If IsCurrentRowDirty AndAlso Not lockflag Then
            Try
                lockflag = True
                rve = New DataGridViewCellCancelEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y)
                MyBase.OnRowValidating(rve)
                If rve.Cancel Then
                    lockflag = False
                    Return False
                End If
                Me.OnRowValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
                lockflag = False
                ' Pending messages are processed before the editor reloads the committed values.
                Application.DoEvents()
                RefreshEdit()
            Catch ex As Exception
                lockflag = False
            End Try
        End If
        Return True
    End Function
    Public ReadOnly Property HDRSelectedColor() As Color
        Get
            Return c_Color_HdrSelectedB
        End Get
    End Property
    Public ReadOnly Property BSelectedColor() As Color
        Get
            Return c_Color_SelectedB
        End Get
    End Property
    Public ReadOnly Property IsDropDownVisible() As Boolean
        Get
            Return m_Editor IsNot Nothing AndAlso m_Editor.IsDropDownVisible
        End Get
    End Property
    Public Function AddNewVirtual() As Integer
        ' With a placeholder row its index is returned. A repeated call returns the row already
        ' added. Otherwise one grid row is added at the end and becomes current in the first
        ' displayed column, and GetAddNewModeInternal reports AddNewPending until commit or
        ' cancel.
        If AllowUserToAddRows Then Return NewRowIndex
        If m_AddNewVirtual Then Return m_AddNVRowIndex
        m_AddNewVirtual = True
        m_AddNVRowIndex = RowCount
        RowCount = RowCount + 1
        CurrentCell = Me.Item(FirstDisplayedCell.ColumnIndex, RowCount - 1)
        Return m_AddNVRowIndex
    End Function
    Public Function AddNVCancel() As Boolean
        If m_AddNewVirtual Then
            m_AddNewVirtual = False
            ' Mono's end of edit, on removing the row, would post it: its edit is dropped first.
            If s_OnMono Then
                CancelEdit()
                m_DirtyRow = -1
            End If
            ' The last grid row is removed, which assumes the added row is still last.
            RowCount = RowCount - 1
            Return True
        End If
        Return False
    End Function
    Public Function AddNVCommit() As Boolean
        If m_AddNewVirtual Then
            m_AddNewVirtual = False
            ' The row stays. The cache is emptied so the record is read back from the host.
            m_Cache.Clear()
            Me.InvalidateRow(CurrentCellAddress.Y)
            RefreshEdit()
            Return True
        End If
        Return False
    End Function
    Private Function CheckColumnFullyDisplayed(ByVal ColIdx As Integer) As Boolean
        Dim fullwidth As Integer = GetColumnDisplayRectangle(ColIdx, False).Width
        Dim cutwidth As Integer = GetColumnDisplayRectangle(ColIdx, True).Width
        ' True only when the column is shown and none of it is cut off.
        Return fullwidth > 0 And fullwidth = cutwidth
    End Function
    Private Function EnsureColumnFullyDisplayed(ByVal ColIdx As Integer) As Boolean
        Dim col As DataGridViewColumn = Columns(ColIdx)
        ' Frozen columns are always in view. Only columns right of the first scrolling column are
        ' handled: the first scrolling column is advanced one visible unfrozen column at a time
        ' until the target is fully shown or the columns run out. The result is always True.
        If col.Frozen Then Return True
        Dim fdcol As DataGridViewColumn
        Dim displayed As Boolean = CheckColumnFullyDisplayed(ColIdx)
        If displayed Then Return True
        If FirstDisplayedScrollingColumnIndex < 0 Then Return True
        fdcol = Columns(FirstDisplayedScrollingColumnIndex)
        If col.DisplayIndex > fdcol.DisplayIndex Then
            ' scroll to the right until the column is fully visible
            fdcol = Columns.GetNextColumn(fdcol, DataGridViewElementStates.Visible, DataGridViewElementStates.Frozen)
            While fdcol IsNot Nothing
                FirstDisplayedScrollingColumnIndex = fdcol.Index
                If CheckColumnFullyDisplayed(ColIdx) Then Return True
                fdcol = Columns.GetNextColumn(fdcol, DataGridViewElementStates.Visible, DataGridViewElementStates.Frozen)
            End While
        End If
        Return True
    End Function
    ''' <summary>
    ''' Calls the base grid's non-public ScrollIntoView(column, row, Boolean) for the current cell,
    ''' then makes its column fully visible. Returns False with no current cell or on any exception.
    ''' </summary>
    Public Function ScrollIntoView() As Boolean
        Dim mi As MethodInfo
        Dim res As Boolean
        Try
            ' Requires rows and a current cell.
            If Not (RowCount > 0 AndAlso CurrentCellAddress.X >= 0 AndAlso CurrentCellAddress.Y >= 0) Then Return False
            mi = Me.GetType().BaseType.GetMethod("ScrollIntoView", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
            If mi IsNot Nothing Then
                res = CBool(mi.Invoke(Me, New Object() {CurrentCellAddress.X, CurrentCellAddress.Y, False}))
            Else
                ' Mono's DataGridView has no such method; the row is brought in through the public
                ' scroll position.
                Dim first As Integer = FirstDisplayedScrollingRowIndex
                ' On Mono a current row outside the displayed range becomes the first scrolling
                ' row.
                If CurrentCellAddress.Y < first OrElse CurrentCellAddress.Y >= first + DisplayedRowCount(False) Then FirstDisplayedScrollingRowIndex = CurrentCellAddress.Y
                res = True
            End If
            If res Then
                res = EnsureColumnFullyDisplayed(CurrentCellAddress.X)
            End If
            Return res
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SelectAllRecords() As Boolean
        ' Refused while row selection is off or the current row has unsaved changes. The count is
        ' refreshed, then every record's bookmark is fetched in one request and column 0 of the
        ' data is stored for each row; no data leaves the selection empty.
        If AllowRowSelect = False Then Return False
        If IsCurrentRowDirty Then Return False
        m_RowCount = GetDBRowCount()
        If Me.ApproxCount = 0 Then Return True
        Dim FetchDataArgs As SGFetchDataEventArgs
        Dim selectionstartRow As Integer = 0
        m_SelBookmarks.Clear()
        FetchDataArgs = New SGFetchDataEventArgs
        FetchDataArgs.FirstRow = 0
        FetchDataArgs.RowCount = Me.ApproxCount
        FetchDataArgs.Columns = New List(Of String)
        Dim i As Integer
        RaiseEvent UnboundReadDataEx(Me, FetchDataArgs)
        If FetchDataArgs.Data IsNot Nothing Then
            For i = 0 To Me.ApproxCount - 1
                m_SelBookmarks.AddInternal(i + selectionstartRow, FetchDataArgs.Data(i, 0), False)
            Next
        End If
        RaiseEvent SelChange(Me, EventArgs.Empty)
        Me.Invalidate()
        Return True
    End Function

    Public Event AfterColUpdate As EventHandler(Of SGCellEventArgs)
    Public Event AfterDelete As EventHandler(Of SGRowEventArgs)
    Public Event AfterUpdate As EventHandler(Of SGCellEventArgs)
    Public Event BeforeColEdit As EventHandler(Of SGCellCancelEventArgs)
    Public Event BeforeColUpdate As EventHandler(Of SGCellValidatingEventArgs)
    Public Event BeforeDelete As EventHandler(Of SGRowCancelEventArgs)
    Public Event BeforeInsert As EventHandler
    ''' <summary>
    ''' Cancel stops the move. Keys and mouse presses have already committed the cell, and the key
    ''' path has also validated the row, before this is raised.
    ''' </summary>
    Public Event BeforeRowColChange As EventHandler(Of SGCellCancelEventArgs)
    Public Event BeforeUpdate As EventHandler(Of SGCellCancelEventArgs)
    Public Event ButtonClick As EventHandler(Of SGCellEventArgs)
    Public Event InitComboItems As EventHandler(Of SGCellEventArgs)
    Public Event Change As EventHandler
    Public Event ColResize As EventHandler(Of DataGridViewColumnEventArgs)
    Public Event ComboClosed As EventHandler(Of DataGridViewCellEventArgs)
    Public Event DblClick As EventHandler(Of SGCellEventArgs)
    <Obsolete("Error event tuleb asendada DataError evendiga", True)>
    Public Event [Error] As EventHandler
    Public Event FetchCellStyle As EventHandler(Of SGFetchStyleEventArgs)
    Public Event FetchCellTips As EventHandler(Of SGCellToolTipTextNeededEventArgs)
    Public Event FetchRowStyle As EventHandler(Of SGFetchStyleEventArgs)
    Public Event FilterChange As EventHandler
    Public Event HeadClick As EventHandler(Of DataGridViewCellMouseEventArgs)
    ''' <summary>
    ''' Shadows the control's KeyDown. ProcessDataGridViewKey and the editor's TX_KeyDown raise it,
    ''' so handlers see keys from both places, and setting Handled or SuppressKeyPress stops grid
    ''' navigation.
    ''' </summary>
    Public Shadows Event KeyDown As EventHandler(Of KeyEventArgs)
    Public Event GetContextMenu As EventHandler(Of SGCellContextMenuStripNeededEventArgs)
    Public Event OwnerDrawCell As EventHandler(Of DataGridViewCellPaintingEventArgs)
    Public Event PostEvent As EventHandler(Of SGPostEventArgs)
    ''' <summary>
    ''' Raised after every move with the old and new positions and bookmarks. In the key path it
    ''' comes before the cell moves, and its ColumnIndex and Bookmark redirect the target.
    ''' </summary>
    Public Event RowColChange As EventHandler(Of SGRowColChangeEventArgs)
    Public Event RowResize As EventHandler(Of SGRowEventArgs)
    Public Event SelChange As EventHandler
    Public Event UnboundAddData As EventHandler(Of SGRowEventArgs)
    ''' <summary>
    ''' The host fills e.Data for the requested rows. The selection code reads each row's column 0
    ''' as its bookmark.
    ''' </summary>
    Public Event UnboundReadDataEx As EventHandler(Of SGFetchDataEventArgs)

    Private Sub SGrid_CancelRowEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.QuestionEventArgs)
    End Sub
    Private Sub SGrid_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles Me.CellBeginEdit
        ' Total bar cells can never be edited.
        If m_TotalBar AndAlso e.RowIndex = ToBarRowNum() Then
            e.Cancel = True
        End If
    End Sub
    Private Sub SGrid_CellContextMenuStripNeeded(sender As Object, e As DataGridViewCellContextMenuStripNeededEventArgs) Handles Me.CellContextMenuStripNeeded
        Dim CMSNE As SGCellContextMenuStripNeededEventArgs
        ' Header rows get no menu. Data rows get the record's bookmark, and the handlers' strip
        ' replaces the default.
        If e.RowIndex < 0 Then Return

        CMSNE = New SGCellContextMenuStripNeededEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
        RaiseEvent GetContextMenu(Me, CMSNE)
        e.ContextMenuStrip = CMSNE.ContextMenuStrip
    End Sub
    Private Sub SGrid_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellDoubleClick
        Dim cea As SGCellEventArgs
        ' A header double-click passes row -1, which gives a Nothing bookmark.
        cea = New SGCellEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
        RaiseEvent DblClick(Me, cea)
    End Sub
    Private Sub SGrid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellEndEdit
    End Sub
    ''' <summary>
    ''' Works out the style a cell is painted with. Normal mode takes the cached style for the
    ''' database row and mapped column, with the bars' back colours laid over it. Other modes take
    ''' the row style from the array or FetchRowStyle, starting from "Normal", then the cell style
    ''' from FetchCellStyle starting from that row style, and store both in the array. Only a style
    ''' marked Changed yields a new copy; otherwise the incoming style comes back unchanged.
    ''' </summary>
    Private Function CalculateCellStyle(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, CellStyle As DataGridViewCellStyle) As DataGridViewCellStyle
        Dim dbCc As Integer
        Dim B As SGridStyle = Nothing
        Dim S As SGridStyle = Nothing
        Dim filterbarrow As Boolean
        Dim totalbarrow As Boolean
        Dim fetchargs As SGFetchStyleEventArgs
        Dim r As DataGridViewCellStyle

        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            dbCc = m_ColumnMap(ColumnIndex)
            S = m_Cache.GetStyle(DBRowNum(RowIndex), dbCc)
            filterbarrow = (m_FilterBar AndAlso RowIndex = FiBarRowNum())
            totalbarrow = (m_TotalBar AndAlso RowIndex = ToBarRowNum())
            If filterbarrow Then
                If S Is Nothing Then
                    S = m_Styles.Item("FilterBar").Clone
                Else
                    S.BackColor = Styles("FilterBar").BackColor
                End If
            ElseIf totalbarrow Then
                If S Is Nothing Then
                    S = m_Styles.Item("Heading").Clone
                Else
                    S.BackColor = Styles("Heading").BackColor
                End If
            End If
        Else

            If m_FilterBar AndAlso RowIndex = FiBarRowNum() Then ' Add provision to disable filter bar in UnboundX mode!!!
                If S Is Nothing Then
                    S = m_Styles.Item("FilterBar").Clone
                Else
                    S.BackColor = Styles("FilterBar").BackColor
                End If
            Else
                dbCc = ColumnIndex
                If m_Array IsNot Nothing Then B = m_Array.RowStyle(RowIndex)
                If B Is Nothing Then
                    fetchargs = New SGFetchStyleEventArgs(-1, RowIndex, GetBookmark(DBRowNum(RowIndex)), m_Styles.Item("Normal").Clone)
                    RaiseEvent FetchRowStyle(Me, fetchargs)
                    B = fetchargs.CellStyle
                    m_Array.RowStyle(RowIndex) = B
                End If
                If B Is Nothing Then B = m_Styles.Item("Normal").Clone
                If m_Array IsNot Nothing Then S = m_Array.Style(RowIndex, ColumnIndex)
                If S Is Nothing Then
                    fetchargs = New SGFetchStyleEventArgs(ColumnIndex, RowIndex, GetBookmark(DBRowNum(RowIndex)), B.Clone)
                    RaiseEvent FetchCellStyle(Me, fetchargs)
                    S = fetchargs.CellStyle
                    m_Array.Style(RowIndex, ColumnIndex) = S
                End If
            End If
        End If
        If S IsNot Nothing AndAlso S.Changed Then
            r = New DataGridViewCellStyle(CellStyle)
            With r.Font
                ' The font is replaced only when a font attribute differs, so an unchanged style
                ' keeps the inherited Font object.
                If .Name <> S.Font_Name OrElse .Size <> S.Font_Size OrElse .Italic <> S.Font_Italic OrElse .Bold <> S.Font_Bold OrElse .Strikeout <> S.Font_Strikethrough Then r.Font = S.Font
            End With
            r.ForeColor = S.ForeColor
            r.BackColor = S.BackColor
            ' NotSet keeps the inherited alignment.
            If S.Alignment <> DataGridViewContentAlignment.NotSet Then
                r.Alignment = S.Alignment
            End If
            Return r
        End If
        Return CellStyle
    End Function
    Private Sub SGrid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles Me.CellFormatting
        Dim c As SGridColumn
        Dim UserCS As DataGridViewCellStyle
        Dim cel As SGridCell
        ' The placeholder row is formatted by the base grid alone.
        If e.RowIndex = NewRowIndex Then Return
        c = Me(e.ColumnIndex)

        UserCS = CalculateCellStyle(e.RowIndex, e.ColumnIndex, e.CellStyle)
        ' Applied in place: Mono drops a replaced style when FormattingApplied is set below.
        If UserCS IsNot e.CellStyle Then
            e.CellStyle.ApplyStyle(UserCS)
        End If
        ' Translation values / items
        If c IsNot Nothing AndAlso c.hasValueItems AndAlso c.ValueItems.Translate Then
            e.Value = c.ValueItems.FindDisplayValue(e.Value)
            e.FormattingApplied = True
        End If
        If CellBased AndAlso c IsNot Nothing Then
            cel = Me.SCells(e.ColumnIndex, e.RowIndex)
            If cel IsNot Nothing AndAlso cel.hasValueItems AndAlso cel.ValueItems.Translate Then
                e.Value = cel.ValueItems.FindDisplayValue(e.Value)
                e.FormattingApplied = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints data cells and column headers itself. OwnerDrawCell handlers run first and may set
    ''' Handled to take over. Columns that are not SGridColumn are left to the base grid unless
    ''' CellBased. Selected bookmark rows get only a border here, because OnRowPrePaint already
    ''' filled them.
    ''' </summary>
    Private Sub SGrid_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles Me.CellPainting
        Dim align4caption As TextFormatFlags
        Dim stylen As TextFormatFlags
        Dim bckcolor As Color
        Dim marginaal, ch As Boolean
        Dim chkvalue As Boolean
        Dim col As SGridColumn
        Dim cellselected As Boolean
        Dim sgrid_selected As Boolean
        Dim checkboxstate As System.Windows.Forms.VisualStyles.CheckBoxState
        Dim sf As System.Drawing.StringAlignment
        Dim cell_text As String
        Dim cel As SGridCell
        RaiseEvent OwnerDrawCell(sender, e)
        ' Mono fills a row header white after RowPrePaint: the fill RowPrePaint made is drawn again.
        If s_OnMono AndAlso e.ColumnIndex = -1 AndAlso e.RowIndex >= 0 AndAlso Not e.Handled AndAlso Not m_RowHeaderFill.IsEmpty Then
            Using gb As Brush = New SolidBrush(m_RowHeaderFill)
                e.Graphics.FillRectangle(gb, e.CellBounds)
            End Using
            e.Paint(e.CellBounds, e.PaintParts And Not DataGridViewPaintParts.Background)
            e.Handled = True
        End If
        If e.ColumnIndex = -1 Then Return
        If e.Handled = False Then
            If Me.ColumnHeadersVisible AndAlso (e.PaintParts And DataGridViewPaintParts.Background) = DataGridViewPaintParts.Background Then
                If Me.ContainsFocus() OrElse (m_Editor IsNot Nothing AndAlso m_Editor.ContainsFocus()) Then ' CurrentCellAddress is not updated after KeyDown and before RowColChange
                    ' The current column's header is tinted only while the grid or its editor has
                    ' focus.
                    If e.RowIndex = -1 AndAlso CurrentCellAddress.X = e.ColumnIndex Then
                        ch = True
                    End If
                End If
            End If
            marginaal = False

            If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then
                If CellBased Then
                    cel = Me.SCells(e.ColumnIndex, e.RowIndex)
                    If Not cel Is Nothing Then marginaal = cel.CheckBox
                Else
                    col = Me.SColumns(e.ColumnIndex)
                    If col IsNot Nothing Then
                        marginaal = col.CheckBox
                    Else
                        e.Handled = False
                        Return
                    End If
                End If


            End If

            If marginaal Then
                chkvalue = False
                ' Booleans and numeric text give the check state: "1" is checked, "0" and "abc"
                ' unchecked.
                If TypeName(e.Value) = "Boolean" OrElse Double.TryParse(Convert.ToString(e.Value), 0) Then
                    chkvalue = CBool(e.Value) ' otherwise is false
                End If
                ' State determination: checked and disabled, checked and normal
                If (e.State And DataGridViewElementStates.ReadOnly) = DataGridViewElementStates.ReadOnly Then
                    If chkvalue Then checkboxstate = System.Windows.Forms.VisualStyles.CheckBoxState.CheckedDisabled Else checkboxstate = System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedDisabled
                Else
                    If chkvalue Then checkboxstate = System.Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal Else checkboxstate = System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal
                End If
                ' The check box draws its focus cue only on the current cell while the grid or
                ' editor has focus.
                If CurrentCellAddress.X = e.ColumnIndex AndAlso CurrentCellAddress.Y = e.RowIndex Then
                    If (Me.Focused OrElse (m_Editor IsNot Nothing AndAlso m_Editor.Focused)) Then
                        sgrid_selected = True
                    End If
                End If
            End If
            cell_text = ""
            If TypeOf e.FormattedValue Is String Then cell_text = Convert.ToString(e.FormattedValue)
            cellselected = (e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected
            If ch Then e.CellStyle.BackColor = c_Color_HdrSelectedB
            If e.RowIndex = -1 Then
                Dim header_style As SGridColumn = Me.SColumns(e.ColumnIndex)
                If Not header_style Is Nothing Then
                    ' A header colour whose ARGB value is 0, transparent black, counts as unset.
                    If header_style.HeadBackColor.ToArgb() <> Color.FromArgb(0).ToArgb() Then
                        e.CellStyle.BackColor = header_style.HeadBackColor
                    End If
                    If header_style.HeadForeColor.ToArgb() <> Color.FromArgb(0).ToArgb() Then
                        e.CellStyle.ForeColor = header_style.HeadForeColor
                    End If
                End If
            End If
            ' Rows outside the bookmark selection get a background, with the selection colour when
            ' the cell is selected; selected bookmark rows get a border only.
            If m_SelBookmarks.ContainsKey(DBRowNum(e.RowIndex)) = False Then
                ' Mono's PaintBackground ignores its selection argument and paints BackColor.
                If s_OnMono Then
                    e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or If(cellselected, DataGridViewPaintParts.SelectionBackground, DataGridViewPaintParts.None))
                Else
                    e.PaintBackground(e.CellBounds, cellselected)
                End If
            Else
                e.Paint(e.CellBounds, DataGridViewPaintParts.Border)
            End If
            ' Separately draw focus and text
            If cellselected Then
                bckcolor = e.CellStyle.SelectionForeColor
            Else
                bckcolor = e.CellStyle.ForeColor
            End If
            ' Text flags follow the horizontal part of the alignment; NotSet leaves the default,
            ' left.
            Select Case (e.CellStyle.Alignment)
                Case DataGridViewContentAlignment.TopLeft, DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.BottomLeft
                    align4caption = TextFormatFlags.Default
                    sf = StringAlignment.Near
                Case DataGridViewContentAlignment.TopRight, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.BottomRight
                    align4caption = TextFormatFlags.Right
                    sf = StringAlignment.Far
                Case DataGridViewContentAlignment.TopCenter, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.BottomCenter
                    align4caption = TextFormatFlags.HorizontalCenter
                    sf = StringAlignment.Center
            End Select
            If marginaal Then
                stylen = align4caption Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.SingleLine Or TextFormatFlags.WordEllipsis
            Else
                stylen = align4caption Or TextFormatFlags.PreserveGraphicsClipping Or TextFormatFlags.NoPrefix
                ' Text over 1000 characters ends with an ellipsis.
                If Len(cell_text) > 1000 Then stylen = stylen Or TextFormatFlags.EndEllipsis
            End If
            ' WordEllipsis - instead of clipping the end of text that is too long for the formatting rectangle, ellipses are put where the end of the text should have gone
            Dim lp As Point
            ' Left-aligned text starts 1 pixel left and is 3 narrower; other text starts 2 pixels
            ' right and is 2 narrower. All text is 1 pixel lower and 2 shorter than the cell.
            lp = New Point(e.CellBounds.X, e.CellBounds.Y)
            lp.Y = lp.Y + 1
            Dim cs As Size
            If align4caption = TextFormatFlags.Default Then
                lp.X = lp.X - 1
                cs = New Size(e.CellBounds.Width - 3, e.CellBounds.Height - 2)
            Else
                lp.X = lp.X + 2 ' vanasti 2, alates 070725
                cs = New Size(e.CellBounds.Width - 2, e.CellBounds.Height - 2)
            End If

            If marginaal Then
                Dim ofs As Integer
                Dim csx As Size
                Dim y As Int32
                ofs = 3 ' offset between checkbox and text and between checkbox and cell edge
                csx = CheckBoxRenderer.GetGlyphSize(e.Graphics, checkboxstate)
                ' The glyph is centred vertically. Example: cell 22 high with a 13-pixel glyph
                ' gives y = 4; negative results become 0.
                y = CInt((e.CellBounds.Height - csx.Height - 1) / 2)
                If y < 0 Then y = 0
                ' The text area loses the glyph's width plus 3 pixels of gap on each side. Left
                ' alignment puts the glyph at the cell's left edge and shifts the text past it,
                ' right alignment puts the glyph at the right edge, and centred alignment shows
                ' the glyph without text.
                cs.Width = cs.Width - csx.Width - 2 * ofs
                Dim checkboxrectangle As Rectangle
                checkboxrectangle = New Rectangle(lp, cs)
                Select Case (align4caption)
                    Case TextFormatFlags.Default
                        lp = New Point(e.CellBounds.X + ofs, e.CellBounds.Y + y)
                        checkboxrectangle.X = checkboxrectangle.X + csx.Width + 2 * ofs
                    Case TextFormatFlags.Right
                        lp = New Point(e.CellBounds.X + e.CellBounds.Width - csx.Width - ofs, e.CellBounds.Y + y)
                    Case TextFormatFlags.HorizontalCenter
                        cell_text = ""
                        lp = New Point(e.CellBounds.X + CInt((e.CellBounds.Width - 1 - csx.Width) / 2), e.CellBounds.Y + y)
                End Select
                CheckBoxRenderer.DrawCheckBox(e.Graphics, lp, checkboxrectangle, cell_text, Me.Font, stylen, sgrid_selected, checkboxstate)
            Else
                Dim rc As Rectangle = New Rectangle(lp, cs)
                TextRenderer.DrawText(e.Graphics, cell_text, e.CellStyle.Font, rc, bckcolor, stylen)
                Dim stringformat As New StringFormat() ' another solution - graphics.drawstring
                stringformat.Alignment = sf

            End If
            ' Marks the cell painted, so the base grid draws nothing over it.
            e.Handled = True
        End If
    End Sub

    Private Sub SGrid_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs) Handles Me.CellToolTipTextNeeded
        Dim a As SGCellToolTipTextNeededEventArgs
        ' Tips are asked for data rows only. A failing handler leaves the tip unset.
        If ShowCellToolTips = False Then Return
        If e.RowIndex = NewRowIndex Then Return
        If e.RowIndex < 0 Then Return
        Try
            a = New SGCellToolTipTextNeededEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
            RaiseEvent FetchCellTips(Me, a)
            e.ToolTipText = a.ToolTipText
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SGrid_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellValidated
        Dim cea As SGCellEventArgs
        ' AfterColUpdate follows only a BeforeColUpdate that was accepted. It also clears
        ' m_VirtualAddNewCurrent, after which SGrid_UserDeletingRow cancels user deletion.
        If m_RaiseColAfterUpdate Then
            m_VirtualAddNewCurrent = False
            m_RaiseColAfterUpdate = False
            cea = New SGCellEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
            RaiseEvent AfterColUpdate(Me, cea)
        End If
    End Sub
    Private Sub SGrid_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles Me.CellValidating
        Dim cve As SGCellValidatingEventArgs
        Dim ce As SGridColumn
        ' Runs only for a dirty cell that the grid has not validated itself. Data cells raise
        ' BeforeColUpdate, whose cancel also cancels the validation. In the filter bar the
        ' editor's text becomes the column's FilterText and FilterChange is raised instead.
        If (IsCurrentCellDirty) AndAlso Not m_SkipCellValidating Then ' dirty flag is set in datagrid on _EditingControlCurrentValueChanged()
            If FilterActive = False Then
                m_RaiseColAfterUpdate = True
                cve = New SGCellValidatingEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
                RaiseEvent BeforeColUpdate(Me, cve)
                e.Cancel = cve.Cancel
                If cve.Cancel Then
                    m_RaiseColAfterUpdate = False
                End If
            Else 'filter bar and dirty
                If FilterBar Then
                    If CurrentCellAddress.Y = FiBarRowNum() Then
                        ce = Me(CurrentCellAddress.X)
                        If ce IsNot Nothing Then ce.FilterText = m_Editor.Text
                    End If
                End If
                RaiseEvent FilterChange(Me, EventArgs.Empty)
            End If
        End If
    End Sub
    Private Sub SGrid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles Me.CellValueNeeded
        Dim stylecolumn As SGridColumn
        ' The placeholder row stays blank. Bar rows show the column's FilterText or FooterText,
        ' and other cells come from the cache by database row and mapped column, or from the
        ' array. Unmapped columns stay empty.
        If e.RowIndex = NewRowIndex Then Return
        If FilterBar Then
            If e.RowIndex = FiBarRowNum() Then
                stylecolumn = Me(e.ColumnIndex)
                If stylecolumn IsNot Nothing Then
                    e.Value = stylecolumn.FilterText
                    Return
                End If
            End If
        End If
        If m_TotalBar Then
            If e.RowIndex = ToBarRowNum() Then
                stylecolumn = Me(e.ColumnIndex)
                If stylecolumn IsNot Nothing Then
                    e.Value = stylecolumn.FooterText
                    Return
                End If
            End If
        End If

        ' Rebuilds the maps only after a column change, so calling it for every cell costs one
        ' flag test.
        InitColumns()
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            If e.ColumnIndex > UBound(m_ColumnMap) Then Return
            Dim cc As Integer
            cc = m_ColumnMap(e.ColumnIndex)
            If cc < 0 Then Return
            e.Value = m_Cache.GetData(DBRowNum(e.RowIndex), cc)
        ElseIf m_Array IsNot Nothing Then
            e.Value = m_Array.Value(DBRowNum(e.RowIndex), e.ColumnIndex)
        End If
    End Sub
    Private Sub SGrid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs) Handles Me.CellValuePushed
        Dim stylecolumn As SGridColumn
        stylecolumn = Me(e.ColumnIndex)
        ' Filter-bar pushes become the column's FilterText. Check-box columns drop values that are
        ' neither Boolean nor numeric text, and other values go to the cache or the array at the
        ' database row.
        If FilterBar Then
            If e.RowIndex = FiBarRowNum() Then
                If stylecolumn IsNot Nothing Then
                    stylecolumn.FilterText = Convert.ToString(e.Value)
                    Exit Sub
                End If
            End If
        End If
        If m_DataMode = SGridDataModeConstants.DataModeNormal Then
            If e.ColumnIndex > UBound(m_ColumnMap) Then Return
            Dim cc As Integer
            cc = m_ColumnMap(e.ColumnIndex)
            If cc < 0 Then Return
            If stylecolumn IsNot Nothing AndAlso stylecolumn.CheckBox Then
                If Not TypeName(e.Value) = "Boolean" Then
                    If Not Double.TryParse(Convert.ToString(e.Value), 0) Then Exit Sub
                End If
            End If
            m_Cache.PutData(e.Value, DBRowNum(e.RowIndex), cc)
        ElseIf m_Array IsNot Nothing Then
            m_Array.Value(DBRowNum(e.RowIndex), e.ColumnIndex) = e.Value
        End If
    End Sub
    Private Sub SGrid_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnAdded
        ' Column additions, removals and visibility changes all mark the maps stale for
        ' InitColumns.
        m_ColumnsChanged = True
    End Sub
    Private Sub SGrid_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Me.ColumnHeaderMouseClick
        RaiseEvent HeadClick(sender, e)
    End Sub
    Private Sub SGrid_ColumnRemoved(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnRemoved
        m_ColumnsChanged = True
    End Sub
    Private Sub SGrid_ColumnStateChanged(sender As Object, e As DataGridViewColumnStateChangedEventArgs) Handles Me.ColumnStateChanged
        If e.StateChanged = DataGridViewElementStates.Visible Then m_ColumnsChanged = True
    End Sub

    Private Sub SGrid_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles Me.ColumnWidthChanged
        RaiseEvent ColResize(sender, e)
    End Sub
    Private Sub SGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
    End Sub
    Private Sub SGrid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles Me.EditingControlShowing
        Dim sge As SGridEditor
        ' When the editing control is the SGridEditor, it is kept in m_Editor, given the grid's
        ' context menu, told whether it sits in the filter bar, and made visible and focused.
        If (e.Control.GetType().IsAssignableFrom(GetType(SGridEditor))) Then
            sge = DirectCast(e.Control, SGridEditor)
            m_Editor = sge
            m_Editor.ContextMenuStrip = Me.ContextMenuStrip
            m_Editor.inFilterBar = FilterActive
            ' Mono shows the editing control only after this event, too late for Select, and
            ' leaves the reused editor's change flag as the last edit left it.
            m_Editor.EditingControlValueChanged = False
            m_Editor.Visible = True
            If m_Editor.Focused = False Then m_Editor.Select()
        End If
    End Sub
    Private Sub SGrid_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        ' Repaints the current column's header and the current row's header, whose highlight
        ' depends on whether the grid has focus.
        If ColumnHeadersVisible AndAlso CurrentCellAddress.X >= 0 Then InvalidateCell(CurrentCellAddress.X, -1)
        If RowHeadersVisible AndAlso CurrentCellAddress.Y >= 0 Then InvalidateCell(-1, CurrentCellAddress.Y)
    End Sub
    Private Sub SGrid_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        If ColumnHeadersVisible AndAlso CurrentCellAddress.X >= 0 Then InvalidateCell(CurrentCellAddress.X, -1)
        If RowHeadersVisible AndAlso CurrentCellAddress.Y >= 0 Then InvalidateCell(-1, CurrentCellAddress.Y)
    End Sub
    Private Sub SGrid_GotFocus(sender As Object, e As EventArgs)
    End Sub
    Private Sub SGrid_LostFocus(sender As Object, e As EventArgs)
    End Sub
    ' process keys: if delete bookmarks-multi flag is selected
    Private Sub SGrid_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Dim cea As SGRowCancelEventArgs

        ' Handles the shadowed KeyDown. In normal mode, Delete with the current row in the
        ' bookmark selection raises BeforeDelete with that row's stored bookmark and stops the
        ' key; otherwise Delete goes on to the editor.
        If e.KeyCode = Keys.Delete AndAlso m_DataMode = SGridDataModeConstants.DataModeNormal Then
            If m_SelBookmarks.Count > 0 Then
                Dim dce As New DataGridViewRowCancelEventArgs(CurrentRow)
                If m_SelBookmarks.ContainsKey(DBRowNum(CurrentCellAddress.Y)) Then
                    cea = New SGRowCancelEventArgs(dce, m_SelBookmarks(DBRowNum(CurrentCellAddress.Y)))
                    RaiseEvent BeforeDelete(Me, cea)
                    e.Handled = True
                    e.SuppressKeyPress = True
                End If
            End If
        End If
    End Sub
    Private Sub SGrid_NewRowNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles Me.NewRowNeeded
        ' When the placeholder needs a record, BeforeInsert is raised and then UnboundAddData,
        ' with no bookmark.
        Dim rea As New SGRowEventArgs(e, Nothing)
        RaiseEvent BeforeInsert(Me, EventArgs.Empty)
        RaiseEvent UnboundAddData(Me, rea)
    End Sub
    Private Sub SGrid_RowDividerHeightChanged(sender As Object, e As DataGridViewRowEventArgs)
        Dim rea As New SGRowEventArgs(e, GetBookmark(DBRowNum(e.Row.Index)))
        RaiseEvent RowResize(Me, rea)
    End Sub
    Private Sub SGrid_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles Me.RowValidated
        Dim cea As SGCellEventArgs
        ' AfterUpdate follows only a BeforeUpdate raised for a dirty row.
        If m_RaiseAfterUpdate Then
            m_RaiseAfterUpdate = False
            cea = New SGCellEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
            RaiseEvent AfterUpdate(Me, cea)
        End If
    End Sub
    Private Sub SGrid_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs) Handles Me.RowValidating
        Dim cea As SGCellCancelEventArgs
        ' BeforeUpdate is asked only for a dirty row, and its cancel stops the row validation.
        If IsCurrentRowDirty Then
            ' this is false if user returned to original value
            m_RaiseAfterUpdate = True
            cea = New SGCellCancelEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
            RaiseEvent BeforeUpdate(Me, cea)
            e.Cancel = cea.Cancel
        End If
    End Sub
    Private Sub SGrid_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles Me.UserAddedRow
        ' Set when the user adds a row; SGrid_UserDeletingRow cancels any user deletion unless
        ' this is set.
        m_VirtualAddNewCurrent = True
    End Sub
    Private Sub SGrid_UserDeletedRow(sender As Object, e As DataGridViewRowEventArgs) Handles Me.UserDeletedRow
    End Sub
    Private Sub SGrid_UserDeletingRow(sender As Object, e As DataGridViewRowCancelEventArgs) Handles Me.UserDeletingRow
        If m_VirtualAddNewCurrent = False Then
            e.Cancel = True
        End If
    End Sub

    ' Cache event handlers
    Private Sub m_Cache_FetchData(ByVal sender As Object, ByVal e As SGFetchDataEventArgs) Handles m_Cache.FetchData
        ' The host gets the grid column index for each cache column and fills the requested page.
        ' Repainting is stopped during the fetch and the grid and its children are repainted
        ' afterwards. A closed or disposing grid answers with zero rows.
        If m_Closed = False And m_Disposing = False Then
            e.ColumnIndex = m_ColumnMapRev
            Try
                SendMessage(Me.Handle, WM_SETREDRAW, 0, IntPtr.Zero) ' 0 false: suspend redrawing
                RaiseEvent UnboundReadDataEx(Me, e)
            Finally
                SendMessage(Me.Handle, WM_SETREDRAW, 1, IntPtr.Zero) ' 1 true: resume
                Me.Invalidate(True)
            End Try
        Else
            e.RowCount = 0
        End If
    End Sub
    Private Sub m_Cache_FetchStyle(ByVal sender As Object, ByVal e As SGFetchStyleEventArgs) Handles m_Cache.FetchStyle
        Dim ColNum As Integer
        Dim c As SGridColumn
        ' e.RowIndex is a database row here, so the bookmark comes without conversion.
        e.Bookmark = GetBookmark(e.RowIndex)

        If e.CellStyle Is Nothing Then
            ' A style not yet set starts from "EvenRow" for even rows when alternating is on,
            ' otherwise from "Normal".
            If m_AlternatingRowStyle AndAlso e.RowIndex Mod 2 = 0 Then
                e.SetStyle(m_Styles.Item("EvenRow").Clone)
            Else
                e.SetStyle(m_Styles.Item("Normal").Clone)
            End If
        End If
        If e.ColumnIndex < 0 Then
            RaiseEvent FetchRowStyle(Me, e)
        Else
            ' The cache sends its own column position; it is turned into the grid index for the
            ' host. Columns asking for it, and columns that are not SGridColumn, raise
            ' FetchCellStyle; others add their column Style when it is marked Changed.
            ColNum = m_ColumnMapRev(e.ColumnIndex)
            e.ColumnIndex = ColNum
            c = Me(ColNum)
            If c Is Nothing OrElse c.FetchStyle Then
                RaiseEvent FetchCellStyle(Me, e)
            Else
                If c.Style Is Nothing Then

                ElseIf Me(ColNum).Style.Changed Then
                    e.AddStyle(Me(ColNum).Style)
                End If
            End If
        End If
    End Sub

    ' Editor event handlers
    Private Sub m_Editor_ButtonClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles m_Editor.ButtonClick
        Dim cea As SGCellEventArgs
        ' Editor events are passed on with the bookmark of their row.
        cea = New SGCellEventArgs(e, Me.GetBookmark(DBRowNum(e.RowIndex)))
        RaiseEvent ButtonClick(Me, cea)
    End Sub
    Private Sub m_Editor_DebugEvent(sender As Object, e As SGDebugEventArgs) Handles m_Editor.DebugEvent
        RaiseEvent DebugEvent(sender, New SGDebugEventArgs("m_Editor debug: " & e.Message))
    End Sub
    Private Sub m_Editor_TX_InitComboItems(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles m_Editor.TX_InitComboItems
        Dim cea As SGCellEventArgs
        cea = New SGCellEventArgs(e, Me.GetBookmark(DBRowNum(e.RowIndex)))
        RaiseEvent InitComboItems(Me, cea)
    End Sub

    ' Cell key events are passed from the editor to the grid
    Private Sub m_Editor_TX_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_Editor.TX_KeyDown
        ' A key ProcessDialogKey already raised KeyDown for is not raised again. Every other
        ' editor key is raised as the grid's KeyDown.
        Dim raised As Boolean = e.KeyData = m_DialogKey
        m_DialogKey = Keys.None
        If raised Then Return
        RaiseEvent KeyDown(Me, e)
    End Sub
    Private Sub m_Editor_TX_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles m_Editor.TX_KeyPress
        OnKeyPress(e)
    End Sub
    Private Sub m_Editor_TX_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_Editor.TX_KeyUp
        OnKeyUp(e)
    End Sub
    Private Sub m_Editor_TX_BeforeColEdit(ByVal sender As Object, ByVal e As SGBeforeColEditArgs) Handles m_Editor.TX_BeforeColEdit
        Dim cea As SGCellCancelEventArgs
        cea = New SGCellCancelEventArgs(New DataGridViewCellCancelEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y), Me.GetBookmark(DBRowNum(CurrentCellAddress.Y)))
        RaiseEvent BeforeColEdit(Me, cea)
        e.Cancel = cea.Cancel
    End Sub
    Private Sub m_Editor_TX_ComboClose(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles m_Editor.TX_ComboClose
        RaiseEvent ComboClosed(Me, e)
    End Sub
    Private Sub m_Editor_TX_Change(ByVal sender As Object, ByVal e As EventArgs) Handles m_Editor.TX_Change
        Dim si As SGridColumn
        ' Typing in the filter bar updates the column's FilterText at once, and FilterChange
        ' follows Change.
        If FilterBar AndAlso CurrentCellAddress.Y = FiBarRowNum() Then
            si = Me(CurrentCellAddress.X)
            If si IsNot Nothing Then si.FilterText = m_Editor.Text
        End If
        RaiseEvent Change(Me, e)
        If FilterActive Then
            RaiseEvent FilterChange(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub m_SelBookmarks_GetBookmark(sender As Object, e As SGBookmarkEventArgs) Handles m_SelBookmarks.GetBookmark
        ' The selection collection resolves bookmarks and row numbers through the grid's own
        ' lookups.
        e.Bookmark = GetBookmark(e.RowIndex)
    End Sub
    Private Sub m_SelBookmarks_GetRowNumber(sender As Object, e As SGBookmarkEventArgs) Handles m_SelBookmarks.GetRowNumber
        e.RowIndex = GetRowNum(e.Bookmark)
    End Sub
    Private Sub m_SelBookmarks_ItemsChanged(sender As Object, e As SGSelectionEventArgs) Handles m_SelBookmarks.ItemsChanged
        Try
            ' Repaints the changed row. Errors such as a row outside the grid are ignored.
            InvalidateRow(GridRowNum(e.RowIndex))
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Sub OnScroll(e As ScrollEventArgs)
        MyBase.OnScroll(e)
        ' Mono leaves the editing control where it was; .NET moves it with its cell.
        If s_OnMono AndAlso EditingControl IsNot Nothing AndAlso CurrentCell IsNot Nothing Then
            Dim r As Rectangle = GetCellDisplayRectangle(CurrentCell.ColumnIndex, CurrentCell.RowIndex, False)
            EditingControl.Visible = r.Height > 0
            If r.Height > 0 Then CurrentCell.PositionEditingControl(True, True, r, r, CurrentCell.InheritedStyle, False, False, False, False)
        End If
    End Sub
    Private Sub SGrid_Scroll(sender As Object, e As ScrollEventArgs)
    End Sub
    Private Sub SGrid_Layout(sender As Object, e As LayoutEventArgs) Handles Me.Layout
        ' When the form is minimized the bounds are reported as zero.
        On Error Resume Next
        ' Bounds of zero mean the form was minimized. The first scrolling row is saved then so it
        ' can be restored.
        If e.AffectedProperty = "Bounds" Then
            If Me.Bounds.Width = 0 And Me.Bounds.Height = 0 Then
                m_FirstDisplayedRowIndex = Me.FirstDisplayedScrollingRowIndex
            ElseIf m_FirstDisplayedRowIndex > -1 And Me.FirstDisplayedScrollingRowIndex = -1 Then
            End If
        End If
        ' problem: after the main form is restored from minimized state, the first displayed row is lost
        ' reason: minimizing zeroes the grid control, which resets the grid row scrolling position

    End Sub

    Public Sub RestoreFirstDisplayedScrollingRowIndex()
        ' Restores only a saved row above 0 while the grid is at the top and the form is not
        ' minimized. The saved row is then forgotten.
        If m_FirstDisplayedRowIndex > 0 AndAlso Me.FirstDisplayedScrollingRowIndex < 1 AndAlso Me.FindForm.WindowState <> FormWindowState.Minimized Then

            Me.FirstDisplayedScrollingRowIndex = m_FirstDisplayedRowIndex
            m_FirstDisplayedRowIndex = -1
        End If
    End Sub
    Private Sub SGrid_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        ' The same key data as in ProcessCmdKey, Enter's code plus Alt, is made an input key so
        ' the grid receives it.
        If e.KeyData = (Keys.Back Or Keys.Alt Or Keys.LButton Or Keys.MButton) Then
            e.IsInputKey = True
        End If
    End Sub
    Public Event TreeInit As EventHandler(Of SGTreeInitEventArgs)
    Public Event TreeAfterExpand As EventHandler(Of TreeViewEventArgs)
    Private Sub m_Editor_TreeAfterExpand(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles m_Editor.TreeAfterExpand
        RaiseEvent TreeAfterExpand(sender, e)
    End Sub
    Private Sub m_Editor_TreeInit(ByVal sender As Object, ByVal e As SGTreeInitEventArgs) Handles m_Editor.TreeInit
        RaiseEvent TreeInit(sender, e)
    End Sub
    Private Sub SGrid_RowHeightChanged(sender As Object, e As DataGridViewRowEventArgs) Handles Me.RowHeightChanged
        Dim rea As SGRowEventArgs
        ' On Mono the height the grid gives all rows after one is dragged raises no RowResize.
        If m_ApplyingRowHeight Then Return
        rea = New SGRowEventArgs(e, GetBookmark(DBRowNum(e.Row.Index)))
        RaiseEvent RowResize(Me, rea)
    End Sub

    Private Sub SGrid_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellMouseEnter
        Dim a As SGCellToolTipTextNeededEventArgs
        m_MouseCellAddress.X = e.ColumnIndex
        m_MouseCellAddress.Y = e.RowIndex
        ' Each data cell entered asks FetchCellTips. A non-empty tip is set on the grid's tooltip,
        ' an empty one removes all tips, and a failing handler also removes them.
        If e.RowIndex = NewRowIndex Then Return
        If e.RowIndex < 0 Then Return
        Try
            a = New SGCellToolTipTextNeededEventArgs(e, GetBookmark(DBRowNum(e.RowIndex)))
            RaiseEvent FetchCellTips(Me, a)
            If a.ToolTipText <> "" Then
                GridToolTip.SetToolTip(Me, a.ToolTipText)
            Else
                ' Mono's RemoveAll leaves a tip that is showing on screen.
                If s_OnMono Then GridToolTip.Hide(Me)
                GridToolTip.RemoveAll()
            End If
        Catch ex As Exception
            GridToolTip.RemoveAll()
        End Try
    End Sub
    Private Sub SGrid_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles Me.CellMouseLeave
        m_MouseCellAddress.X = -1
        m_MouseCellAddress.Y = -1
    End Sub
    ''' <summary>
    ''' The same hand validation as in UpdateData, for the cell only: False when the edit was
    ''' cancelled, True otherwise or when nothing was dirty.
    ''' </summary>
    Friend Function ForceCellCommit() As Boolean
        Dim cve As DataGridViewCellValidatingEventArgs
        If IsCurrentCellDirty AndAlso EditingControl IsNot Nothing Then
            With GetType(System.Windows.Forms.DataGridViewCellValidatingEventArgs)
                Dim CVEACons As ConstructorInfo = .GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Integer), GetType(Integer), GetType(Object)}, Nothing)
                Dim args(2) As Object
                args(0) = CurrentCellAddress.X
                args(1) = CurrentCellAddress.Y
                args(2) = CurrentCell.GetEditedFormattedValue(CurrentCellAddress.Y, DataGridViewDataErrorContexts.Commit)
                cve = DirectCast(CVEACons.Invoke(args), DataGridViewCellValidatingEventArgs)
                MyBase.OnCellValidating(cve)
                If cve.Cancel Then
                    CancelEdit()
                    Return False
                Else
                    CommitEdit(DataGridViewDataErrorContexts.Commit)
                    MyBase.OnCellValidated(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
                End If
            End With
        End If
        Return True
    End Function
    Private Sub SGrid_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles Me.CurrentCellDirtyStateChanged
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim pm As Integer
        ' The paint has happened, so the queued ids are posted again through BeginInvoke and
        ' raised as PostEvent after this paint.
        m_CtlPaintRequired = False
        While m_MsgQueue.Count > 0
            pm = m_MsgQueue.Dequeue
            PostMsg(pm, False)
        End While
    End Sub
    Private Sub SGrid_Invalidated(sender As Object, e As InvalidateEventArgs) Handles Me.Invalidated
        ' Any invalidation marks a repaint as pending, which HandlePostMsg2 waits for.
        m_CtlPaintRequired = True
    End Sub
    Private Sub m_Editor_DoubleClick(sender As Object, e As EventArgs) Handles m_Editor.DoubleClick
        Try
            ' An editor double-click counts as a double-click on the current cell, so DblClick is
            ' raised with its bookmark; errors are ignored.
            OnCellDoubleClick(New DataGridViewCellEventArgs(CurrentCellAddress.X, CurrentCellAddress.Y))
        Catch ex As Exception
        End Try

    End Sub

    Private Sub SGrid_ColumnDividerDoubleClick(sender As Object, e As DataGridViewColumnDividerDoubleClickEventArgs) Handles Me.ColumnDividerDoubleClick
        ' A left double-click sizes the column to its displayed cells. Handled stops the base
        ' grid's own sizing for every button.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Me.AutoResizeColumn(e.ColumnIndex, DataGridViewAutoSizeColumnMode.DisplayedCells)
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Signature for HandlePostMsg and HandlePostMsg2 when PostMsg invokes them through
    ''' BeginInvoke.
    ''' </summary>
    Friend Delegate Sub SGInvokeDelegate(ByVal MsgID As Int32)

End Class
