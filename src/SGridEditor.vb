Option Compare Text

Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles
Imports System.Runtime.InteropServices

''' <summary>
''' Editing controls used to perform in-place editing of cells has to implement this interface, on order to be added to the DataGridView.EditingControls collection.
''' </summary>
''' <remarks></remarks>
Partial Public Class SGridEditor
    Inherits UserControl
    Implements IDataGridViewEditingControl

    ''' <summary>
    ''' Edit operations that ProcessComboKeyOrClipboard distinguishes to compute the new caret
    ''' position and inserted text.
    ''' </summary>
    Private Enum SGTxtProcCmd
        Delete
        BackSpace
        Space
        KeyPress
        Paste
    End Enum

    Private m_DGVControl As DataGridView
    Private m_ValueChanged As Boolean = False
    Private m_RowIndex As Integer
    Private m_BeforeColEditRaised As Boolean = False
    Private m_LockedExternally As Boolean = False
    Private m_LockedByBeforeColEdit As Boolean = False
    Private m_RaiseChangedEvent As Boolean
    Private m_IgnoreDDCellEnter As Boolean
    Private m_IgnoreTxtChange As Boolean
    Private m_IgnoreSECellEnter As Boolean
    Private m_ForceDDOpenInChange As Boolean
    Private m_ShowButton As Boolean = False
    Private m_ShowDDButton As Boolean = False
    Private m_ShowCBButton As Boolean = False
    Private m_CheckBox As Boolean = False
    Private m_ChkCanPaint As Boolean
    Private m_ChkLocation As Point
    Private m_ChkSize As Size
    Private m_ChkState As VisualStyles.CheckBoxState
    Private m_AutoCompletion As Boolean
    Private m_AutoDropDown As Boolean
    Private WithEvents m_DropDown As SGridDropDown
    Private m_ValueItems As SGValueItems
    Private m_MarqueeStyle As MarqueeStyleConstants
    Private m_AutoEllipsis As Boolean
    Private m_Text As String
    Private m_SelectionStart As Integer
    Private m_SelectionLength As Integer
    Private m_SelectedText As String
    'Incremental Search + Marquee selection
    Private m_UseIncrSearch As Boolean 'Usa ricerca incrementale o DropDown list filtrata
    Private m_IncrSearchActive As Boolean 'Ricerca incrementale attiva (Marquee)
    Private m_DateFormat As String

    Private Const EllipsisChars As String = "..."

    Private Const WM_MOUSEWHEEL As Integer = &H20A
    Private Const WM_CHAR As Integer = &H102
    'Legacy Date Format
    Public Shared SystemDateFormat As String
    Private Shared m_DateSeparator As String
    Private mdf_Process As Boolean
    Private mdf_Text As String = ""
    Private mdf_SelStart As Integer
    Private mdf_SelLength As Integer
    Private m_withMouse As Boolean 'Finestra aperta con il click del mouse
    Private m_ExpandOnClick As Boolean
    Private m_LinkAttributes As Integer
    Private m_DropTree As Boolean
    Dim btnMaximumSize As Size
    Dim btnMinimumSize As Size
    Private m_AllowComboEdit As Boolean

    Public Event ButtonClick As EventHandler(Of DataGridViewCellEventArgs)
    Friend Event TX_InitComboItems As EventHandler(Of DataGridViewCellEventArgs)
    Friend Event TX_BeforeColEdit As EventHandler(Of SGBeforeColEditArgs)
    Friend Event TX_KeyDown As EventHandler(Of KeyEventArgs)
    Friend Event TX_KeyPress As EventHandler(Of KeyPressEventArgs)
    Friend Event TX_KeyUp As EventHandler(Of KeyEventArgs)
    Friend Event TX_Change As EventHandler
    Friend Event TX_ComboClose As EventHandler(Of DataGridViewCellEventArgs)
    Public Event DebugEvent As EventHandler(Of SGDebugEventArgs)
    Friend Event TreeAfterExpand As EventHandler(Of TreeViewEventArgs)
    Friend Event TreeInit As EventHandler(Of SGTreeInitEventArgs)
    Private _IsOnSelectedRow As Boolean
    Private tSelectedTextBeforeLostFocus As String
    Private tTextBeforeLostFocus As String
    Private tRowIndexBeforeLostFocus As Double
    Private _NeedSelectAll As Boolean

    Private Declare Ansi Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function GetCaretPos Lib "user32" (ByRef lpPoint As Point) As Integer
    Private Declare Function SetCaretPos Lib "user32" (ByVal x As Integer, ByVal y As Integer) As Boolean
    Private Declare Function GetFocus Lib "user32" () As IntPtr
    Private Declare Function SetFocus Lib "user32" (ByVal hwnd As IntPtr) As IntPtr

    Public Property IsOnSelectedRow() As Boolean
        Get
            Return _IsOnSelectedRow
        End Get
        Set(ByVal value As Boolean)
            _IsOnSelectedRow = value
        End Set
    End Property
    Public Property NeedSelectAll() As Boolean
        Get
            Return _NeedSelectAll
        End Get
        Set(ByVal value As Boolean)
            _NeedSelectAll = value
        End Set
    End Property

    ' Definisce un bool che segnala che l'editor e' usato nella filterbar o meno
    ' Permette di risolvere il problema della digitazione dei caratteri uguali in una ValueItemList
    Private _inFilterBar As Boolean
    Friend Property inFilterBar() As Boolean
        Get
            Return _inFilterBar
        End Get
        Set(ByVal value As Boolean)
            _inFilterBar = value
        End Set
    End Property

    Private ReadOnly Property AutoDropDownInternal() As Boolean
        Get
            Return m_AutoDropDown
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the floating DropDown list is visible, for cell editing or for unbound data list assignment.
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if the the floating DropDown list is visible.</returns>
    ''' <remarks>DropDown list is used to edit unbound cell data, or to choose a bookmark for the DataGridViewComboBoxColumn value(s). 
    ''' In either case, the list is identified as a single floating list, updated with the available values when visible.</remarks>
    Public ReadOnly Property IsDropDownVisible() As Boolean
        Get
            Return ddControl.Visible
        End Get
    End Property

    ''' <summary>
    ''' Forces the DropDown list to close, eventually updating the current edited cell value when the Commit parameter is True.
    ''' </summary>
    ''' <param name="Commit">Specifies whether to update cell values from DropDown list selected data.</param>
    Public Sub ForceDropDownClose(ByVal Commit As Boolean)

        If Not ddControl.Visible Then Exit Sub

        If Commit Then
        Else
            ' On cancel, the grid's edit is discarded and the text is reloaded from the cell's
            ' formatted value. Text change handling stays on during the reload, and the caller's
            ' flag is restored afterwards.
            If m_DGVControl IsNot Nothing Then
                Dim a_IgnoreTxtChange As Boolean
                a_IgnoreTxtChange = m_IgnoreTxtChange
                m_IgnoreTxtChange = False
                m_DGVControl.CancelEdit()
                txTxt.Text = CStr(m_DGVControl.CurrentCell.FormattedValue)
                txTxt.SelectAll()
                m_IgnoreTxtChange = a_IgnoreTxtChange
            End If

        End If

        HideDDControl()

    End Sub

#Region "Friend Properties for EventArgs"

    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend ReadOnly Property DD_RowIndex() As Integer
        Get
            Return ddControl.CurrentCellAddress.Y
        End Get
    End Property

    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend Property DD_RowCount() As Integer
        Get
            Return ddControl.RowCount
        End Get
        Set(ByVal value As Integer)
            ' Rows are cleared before the count is set, so virtual-mode values are fetched again
            ' through CellValueNeeded.
            ddControl.Rows.Clear()
            ddControl.RowCount = value
        End Set
    End Property

    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend Property DD_ShowDDButton() As Boolean
        Get
            Return m_ShowDDButton
        End Get
        Set(ByVal value As Boolean)
            ' The arrow image marks any list mode, and three dots mark a plain button. Visibility
            ' is recomputed even when the value is unchanged, so it follows the current ReadOnly
            ' state. List buttons are hidden on read-only text, while a plain button always shows.
            If m_ShowDDButton <> value Then
                m_ShowDDButton = value
                If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
                    btnBtn.Image = My.Resources.arrdown_low
                Else
                    btnBtn.Image = My.Resources._3dots_low
                End If
            End If
            btnBtn.Visible = m_ShowButton OrElse ((m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree) AndAlso Not txTxt.ReadOnly)
            OnResize(EventArgs.Empty)
        End Set
    End Property

    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend Property DD_DropDown() As SGridDropDown
        Get
            Return m_DropDown
        End Get
        Set(ByVal value As SGridDropDown)
            m_DropDown = value
        End Set
    End Property

    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend Property SE_DropTree() As Boolean
        Get
            Return m_DropTree
        End Get
        Set(ByVal value As Boolean)
            If m_DropTree <> value Then
                m_DropTree = value
                If m_DropTree OrElse m_ShowDDButton OrElse m_ShowCBButton Then
                    btnBtn.Image = My.Resources.arrdown_low
                Else
                    btnBtn.Image = My.Resources._3dots_low
                End If
            End If
            btnBtn.Visible = m_ShowButton OrElse ((m_ShowDDButton OrElse m_DropTree OrElse m_ShowCBButton) AndAlso Not txTxt.ReadOnly)
            OnResize(EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Handle di VB6 per ottenere l'hw dell'editor di testo.
    ''' Usato dalle API per ottenere la posizione del testo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend ReadOnly Property TX_Handle() As IntPtr
        Get
            Return txTxt.Handle
        End Get
    End Property

    ''' <summary>
    ''' ValueItems used for the cell being edited, identified inside the current grid ValueItems collections
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend Property VI_ValueItems() As SGValueItems
        Get
            Return m_ValueItems
        End Get
        Set(ByVal value As SGValueItems)
            m_ValueItems = value
        End Set
    End Property


    Friend Property IgnoreTxtChange() As Boolean
        Get
            Return m_IgnoreTxtChange
        End Get
        Set(ByVal value As Boolean)
            m_IgnoreTxtChange = value
        End Set
    End Property

#End Region

#Region "Property used for true-type behaviures"

    ''' <summary>
    ''' Shortens the text to the longest prefix plus "..." that fits the text box width, using a
    ''' halving search. For a 10 character text the steps are 5, 3, 2 and 1. The prefix lengths
    ''' tried are 5, then 8 if 5 fitted (otherwise 3), and so on. If even one character does not
    ''' fit, only "..." is returned.
    ''' </summary>
    Private Function FormatContents(ByVal TextIn As String) As String

        If Not m_AutoEllipsis Then Return TextIn

        Using g As Graphics = txTxt.CreateGraphics
            If TextRenderer.MeasureText(g, TextIn, txTxt.Font).Width <= txTxt.Width Then
                Return TextIn
            End If

            Dim Low As Integer = 0
            Dim High As Integer = TextIn.Length
            Dim tText As String = ""
            Dim Step1 As Integer
            Dim tTry As String

            While High > 1
                Step1 = High \ 2
                High -= Step1
                If Low + High <= TextIn.Length Then
                    tTry = TextIn.Substring(0, Low + High) + EllipsisChars + TextIn.Substring(TextIn.Length)
                    If TextRenderer.MeasureText(g, tTry, txTxt.Font).Width <= txTxt.Width Then
                        Low += High
                        tText = tTry
                    End If
                End If
            End While

            If Low = 0 Then Return EllipsisChars
            Return tText

        End Using

    End Function

    <DefaultValue(False)> _
    Public Property AllowComboEdit() As Boolean
        Get
            Return m_AllowComboEdit
        End Get
        Set(ByVal value As Boolean)
            m_AllowComboEdit = value
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property AutoCompletion() As Boolean
        Get
            Return m_AutoCompletion
        End Get
        Set(ByVal value As Boolean)
            m_AutoCompletion = value
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property AutoDropDown() As Boolean
        Get
            Return AutoDropDownInternal
        End Get
        Set(ByVal value As Boolean)
            m_AutoDropDown = value
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property AutoEllipsis() As Boolean
        Get
            Return m_AutoEllipsis
        End Get
        Set(ByVal value As Boolean)
            If m_AutoEllipsis <> value Then
                m_AutoEllipsis = value
                Me.Refresh()
            End If
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property Button() As Boolean
        Get
            Return m_ShowButton
        End Get
        Set(ByVal value As Boolean)
            If m_ShowButton <> value Then
                m_ShowButton = value
                If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
                    btnBtn.Image = My.Resources.arrdown_low
                Else
                    btnBtn.Image = My.Resources._3dots_low
                End If
            End If
            btnBtn.Visible = m_ShowButton OrElse ((m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree) AndAlso Not txTxt.ReadOnly)
            OnResize(EventArgs.Empty)
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property CBButton() As Boolean
        Get
            Return m_ShowCBButton
        End Get
        Set(ByVal value As Boolean)
            If m_ShowCBButton <> value Then
                m_ShowCBButton = value
                If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
                    btnBtn.Image = My.Resources.arrdown_low
                Else
                    btnBtn.Image = My.Resources._3dots_low
                End If
            End If
            btnBtn.Visible = m_ShowButton OrElse ((m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree) AndAlso Not txTxt.ReadOnly)
            OnResize(EventArgs.Empty)
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property CheckBox() As Boolean
        Get
            Return m_CheckBox
        End Get
        Set(ByVal value As Boolean)
            m_CheckBox = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
        End Set
    End Property

    Public Property MarqueeStyle() As MarqueeStyleConstants
        Get
            Return m_MarqueeStyle
        End Get
        Set(ByVal value As MarqueeStyleConstants)
            If m_MarqueeStyle <> value Then
                m_MarqueeStyle = value
                Select Case value
                    Case MarqueeStyleConstants.dbgFloatingEditor
                    Case MarqueeStyleConstants.dbgDottedCellBorder
                    Case MarqueeStyleConstants.dbgHighlightCell
                End Select
                Me.Refresh()
            End If
        End Set
    End Property

    <DefaultValue(False)> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return m_LockedExternally
        End Get
        Set(ByVal value As Boolean)
            ' Changing ReadOnly resets the BeforeColEdit state, so the next edit attempt asks
            ' again.
            m_BeforeColEditRaised = False
            m_LockedByBeforeColEdit = False
            m_LockedExternally = value
            txTxt.ReadOnly = m_LockedExternally
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property Value() As String
        Get
            Return txTxt.Text
        End Get
        Set(ByVal a_Value As String)
            ' The text box's previous ignore flag is saved and restored, so a programmatic value
            ' neither marks the cell dirty nor changes the flag for an outer caller.
            Dim a_Ignore As Boolean
            a_Ignore = m_IgnoreTxtChange
            m_IgnoreTxtChange = True ' evita di far partire il txChange
            txTxt.Text = a_Value
            m_IgnoreTxtChange = a_Ignore
            If m_CheckBox Then m_ChkState = If(Checked, CheckBoxState.CheckedHot, CheckBoxState.UncheckedHot)
        End Set
    End Property

    ''' <summary>
    ''' With value items, the state is checked when the text equals the display value mapped to
    ''' True. Otherwise a numeric or Boolean text converts through CBool, so "0" and "False" are
    ''' unchecked and any other number, such as "2" or "-1", is checked. Any other text is unchecked.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public ReadOnly Property Checked() As Boolean
        Get
            If m_CheckBox Then
                If m_ValueItems IsNot Nothing AndAlso m_ValueItems.Count > 0 Then
                    If m_ValueItems.FindDisplayValue(True).ToString = txTxt.Text Then Return True
                Else
                    If IsNumeric(txTxt.Text) OrElse Boolean.TryParse(txTxt.Text, Nothing) Then Return CBool(txTxt.Text)
                End If
            End If
            Return False
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property SelectedText() As String
        Get
            Return txTxt.SelectedText
        End Get
        Set(ByVal value As String)
            txTxt.SelectedText = value
        End Set
    End Property

    '''-------------------------------------------------------------------------------
    ''' <summary>
    ''' <para>
    ''' Sets or returns the position of the insertion point in the control relative 
    ''' to the start of the text.
    ''' </para>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' <list type="Bullet">
    ''' <item>
    ''' <description>
    ''' <para>
    ''' SelStart returns 0 if there is no text in the text box or if the insertion 
    ''' point is at the beginning of the text. If the value is equal to or greater 
    ''' than the length of the text, the insertion point is automatically placed 
    ''' after the last character.
    ''' </para>
    ''' </description>
    ''' </item>
    ''' <item>
    ''' <description>
    ''' <para>
    ''' Use the SelLength and SelText properties to work with selected text.
    ''' </para>
    ''' </description>
    ''' </item>
    ''' </list>
    ''' </remarks>
    '''-------------------------------------------------------------------------------
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property SelectionStart() As Integer
        Get
            Return txTxt.SelectionStart
        End Get
        Set(ByVal value As Integer)
            txTxt.SelectionStart = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
    Public Property SelectionLength() As Integer
        Get
            Return txTxt.SelectionLength
        End Get
        Set(ByVal value As Integer)
            txTxt.SelectionLength = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property Text() As String
        Get
            Return txTxt.Text
        End Get
        Set(ByVal value As String)
            m_Text = value
            Dim a_Ignore As Boolean
            a_Ignore = m_IgnoreTxtChange
            m_IgnoreTxtChange = True ' evita di far partire il txChange
            txTxt.Text = value
            m_IgnoreTxtChange = a_Ignore
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property ContextMenuStrip() As ContextMenuStrip
        Get
            Return txTxt.ContextMenuStrip
        End Get
        Set(ByVal value As ContextMenuStrip)
            txTxt.ContextMenuStrip = value
        End Set
    End Property

#End Region

    Private m_Entering As Boolean

    Private Sub SGridEditor_Enter(sender As Object, e As EventArgs) Handles MyBase.Enter
        ' Mono raises Enter again from txTxt.Select() while its end of edit focuses the editor.
        If SGrid.s_OnMono AndAlso m_Entering Then Return
        m_Entering = True
        txTxt.Select()
        m_Entering = False
    End Sub

    Private Sub SGridEditor_FontChanged(sender As Object, e As EventArgs) Handles MyBase.FontChanged

    End Sub


    Private Sub SGridEditor_GotFocus(sender As Object, e As EventArgs) Handles MyBase.GotFocus

    End Sub

    Private Sub SGridEditor_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        ' Saved for PrepareEditingControlForEdit, which uses it to decide whether to restore the
        ' selection.
        tSelectedTextBeforeLostFocus = SelectedText
        tTextBeforeLostFocus = Text
        tRowIndexBeforeLostFocus = EditingControlRowIndex
    End Sub
    Private Sub SGridEditor_Leave(sender As Object, e As EventArgs) Handles MyBase.Leave
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)

        Select Case m.Msg

            ' While a floating list or tree is open, the wheel is sent to it. The message is not
            ' passed to the base, so the grid behind does not scroll.
            Case WM_MOUSEWHEEL
                'Gestione degli eventi mouse wheel nel controllo
                If ddControl.Visible Then
                    m.Result = SendMessage(ddControl.Handle, m.Msg, m.WParam, m.LParam)
                    m.Result = IntPtr.Zero
                    Return
                ElseIf seTree.Visible Then
                    m.Result = SendMessage(seTree.Handle, m.Msg, m.WParam, m.LParam)
                    m.Result = IntPtr.Zero
                    Return
                End If

            ' Mono sends the key that starts an edit to the editing control itself; it is typed
            ' into the text box, through the text box's key rules.
            Case WM_CHAR
                If SGrid.s_OnMono Then
                    m.Result = SendMessage(txTxt.Handle, m.Msg, m.WParam, m.LParam)
                    Return
                End If

        End Select

        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' TX_BeforeColEdit is raised at most once per edit session. The flag is cleared by
    ''' InitializeEditingControl, PrepareEditingControlForEdit and the ReadOnly setter. A Cancel
    ''' locks the text box until then. The return value is whether the text box is still editable.
    ''' </summary>
    Private Function CheckBeforeColEdit(ByVal ColumnIndex As Integer, ByVal RowIndex As Integer, ByVal C As Char) As Boolean

        ' Se non e' gia stato attivato il BeforeColEdit non posso scrivere - procedo via
        If Not m_BeforeColEditRaised Then
            Dim e As New SGBeforeColEditArgs
            m_BeforeColEditRaised = True
            e.KeyChar = C
            RaiseEvent TX_BeforeColEdit(Me, e)
            If e.Cancel Then
                m_LockedByBeforeColEdit = True
            Else
                m_LockedByBeforeColEdit = False
                ' Combo items are requested only when the edit was allowed and the cell address is
                ' real. The overload without a grid passes -1, -1, so TX_InitComboItems is
                ' skipped.
                If m_ShowCBButton OrElse m_ValueItems IsNot Nothing Then
                    If ColumnIndex > -1 And RowIndex > -1 Then
                        Dim args As New DataGridViewCellEventArgs(ColumnIndex, RowIndex)
                        RaiseEvent TX_InitComboItems(Me, args)
                    End If
                End If
            End If
            txTxt.ReadOnly = m_LockedExternally Or m_LockedByBeforeColEdit
        End If
        Return Not txTxt.ReadOnly

    End Function

    Private Function CheckBeforeColEdit(ByVal C As Char) As Boolean
        If m_DGVControl Is Nothing Then Return CheckBeforeColEdit(-1, -1, C)
        Return CheckBeforeColEdit(m_DGVControl.CurrentCellAddress.X, m_DGVControl.CurrentCellAddress.Y, C)
    End Function

    Private Sub txTxt_BeforeCut(sender As Object, e As CancelEventArgs) Handles txTxt.BeforeCut
        ' A cut is treated as Delete. When the combo rules handle it, or the cell is locked, the
        ' text box's own cut does not run.
        If CheckBeforeColEdit(ControlChars.NullChar) Then
            If ProcessComboKeyOrClipboard(SGTxtProcCmd.Delete) Then
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub txTxt_BeforePaste(sender As Object, e As CancelEventArgs) Handles txTxt.BeforePaste
        Dim a_Text As String

        ' A paste goes through the same value-item and drop-down rules as typing. When they handle
        ' it, the text box's own paste is cancelled.
        If CheckBeforeColEdit(ControlChars.NullChar) Then
            a_Text = System.Windows.Forms.Clipboard.GetText
            If ProcessComboKeyOrClipboard(SGTxtProcCmd.Paste, a_Text) Then
                e.Cancel = True ' e' gestito el paste della txbox ritorno come nel caso "m_Lockedexternaly"
                If a_Text <> "" AndAlso Not m_ValueChanged Then
                    txTxt.NotifyTextChanged()
                End If
            End If
        Else
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Cycles the cell through the value items. The item after the one matching the text becomes
    ''' the new text. For example, with items A, B and C, "B" gives "C", "C" wraps to "A", and an
    ''' unmatched text gives "A". Nothing happens with no items. Under Option Compare Text the match
    ''' ignores case.
    ''' </summary>
    Private Sub txTxt_DoubleClick(sender As Object, e As EventArgs) Handles txTxt.DoubleClick
        Dim FirstDisplayValue As Object
        Dim a_IsFirst As Boolean
        Dim a_Item As SGValueItem

        If m_ValueItems IsNot Nothing AndAlso Not txTxt.ReadOnly AndAlso m_DGVControl IsNot Nothing AndAlso Not ddControl.Visible Then

            If Not CheckBeforeColEdit(ControlChars.NullChar) Then Exit Sub

            FirstDisplayValue = Nothing
            a_IsFirst = True
            For Each a_Item In m_ValueItems

                If a_IsFirst Then FirstDisplayValue = a_Item.DisplayValue

                a_IsFirst = a_Item.DisplayValue.ToString = txTxt.Text
            Next

            If FirstDisplayValue IsNot Nothing Then
                txTxt.Text = FirstDisplayValue.ToString
                txTxt.SelectAll()
            End If
        Else
            Me.OnDoubleClick(New EventArgs)
        End If

    End Sub

    Private Sub txTxt_GotFocus(sender As Object, e As EventArgs) Handles txTxt.GotFocus
        m_RaiseChangedEvent = True
    End Sub

    Private Sub txTxt_KeyDown(sender As Object, e As KeyEventArgs) Handles txTxt.KeyDown

        Dim a_RaiseEvent As Boolean
        Dim a_IgnoreTxtChange As Boolean

        a_RaiseEvent = True
        m_ForceDDOpenInChange = False

        Select Case e.KeyCode
            Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown
                If ddControl.Visible OrElse seTree.Visible Then
                    a_RaiseEvent = False

                End If

            Case Keys.Add, Keys.Subtract, Keys.Left, Keys.Right
                If seTree.Visible Then
                    e.SuppressKeyPress = True
                    a_RaiseEvent = False

                End If


        End Select

        'Evento Keydown della griglia
        If a_RaiseEvent Then
            RaiseEvent TX_KeyDown(Me, e)
            If e.Handled Then Exit Sub
        End If

        'Solo se la DropDown e l'SETree lista e' visibile
        If ddControl.Visible OrElse seTree.Visible Then
            Select Case e.KeyData
                Case Keys.PageUp, Keys.PageDown, Keys.Up, Keys.Down  ' Ignora le keys per la DDControl, se non lo facesse lo fa il datagrid
                    e.SuppressKeyPress = True
                    Exit Sub
                Case Keys.Escape ' Abort edit del text and close the dropdown
                    If ddControl.Visible Then
                        If m_DGVControl IsNot Nothing Then
                            a_IgnoreTxtChange = m_IgnoreTxtChange
                            m_IgnoreTxtChange = False
                            m_DGVControl.CancelEdit()
                            txTxt.Text = CStr(m_DGVControl.CurrentCell.FormattedValue)
                            txTxt.SelectAll()
                            m_IgnoreTxtChange = a_IgnoreTxtChange
                        End If
                        HideDDControl()
                        e.SuppressKeyPress = True
                        Exit Sub
                    End If
            End Select
        End If

        ' F2 switches between a caret at the end and a full selection. A text that is entirely
        ' selected, including an empty one, goes to the caret at the end.
        If e.KeyData = Keys.F2 Then
            If txTxt.Text = txTxt.SelectedText Then
                txTxt.Select(txTxt.TextLength, 0)
                txTxt.ScrollToCaret()
            Else
                txTxt.SelectionStart = 0
                txTxt.ScrollToCaret()
                txTxt.SelectAll()
            End If
        Else
            If m_LockedExternally Then Exit Sub
            ' After BeforeColEdit has run, only Delete is intercepted, so value-item and drop-down
            ' cells can apply their own delete rule.
            If m_BeforeColEditRaised Then

                ' --------------------------------------------------------------------
                ' Se e' gia' stato lanciato il BeforeColEdit - consente solo il DELETE
                Select Case e.KeyData
                    Case Keys.Delete
                        If ProcessComboKeyOrClipboard(SGTxtProcCmd.Delete) Then
                            e.Handled = True
                            e.SuppressKeyPress = True
                        End If
                End Select
                ' --------------------------------------------------------------------
            Else
                If m_ValueChanged Then Exit Sub

                ' se non e' gia stato attivato il BeforeColEdit - consente il Delete
                Select Case e.KeyData
                    Case Keys.Delete
                        If CheckBeforeColEdit(ControlChars.NullChar) Then
                            If ProcessComboKeyOrClipboard(SGTxtProcCmd.Delete) Then
                                e.Handled = True
                                e.SuppressKeyPress = True
                            End If
                        End If
                End Select

            End If
        End If

    End Sub

    ''' <summary>
    ''' The value is sought by partial match from the start of the list. With AcceptFullMatch, used
    ''' for paste, the list stays closed when the found value equals the text apart from case. When
    ''' nothing is found, no row is left highlighted.
    ''' </summary>
    Private Sub ShowAutoDropdown(ByVal AcceptFullMatch As Boolean)
        Dim a_Args As SGFindDataEventArgs
        Dim a_RowIndex, a_ColumnIndex As Integer

        ' La griglia non e' associata
        If IsNothing(m_DGVControl) Then Exit Sub

        a_RowIndex = m_DGVControl.CurrentCellAddress.Y
        a_ColumnIndex = m_DGVControl.CurrentCellAddress.X

        m_IgnoreDDCellEnter = True

        a_Args = New SGFindDataEventArgs
        a_Args.ColumnIndex = a_ColumnIndex
        a_Args.RowIndex = a_RowIndex
        a_Args.Value = txTxt.Text
        a_Args.SeekFlags = UnboundFindConstants.dbgSeekPartialEQ ' Cerca dall'inizio della lista - selezionabile da 4 tipi
        ' OnDropDownOpen comes before the find so the handler can fill or rebind the list that the
        ' seek and Rebind then work on.
        m_DropDown.OnDropDownOpen(New SGCellEventArgs(New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex), Nothing))
        m_DropDown.OnUnboundFindData(a_Args)

        m_DropDown.Rebind()
        If Not (AcceptFullMatch AndAlso a_Args.NewLocation IsNot Nothing AndAlso a_Args.Value IsNot Nothing AndAlso a_Args.FoundValue IsNot Nothing AndAlso a_Args.Value.ToString = a_Args.FoundValue.ToString) Then
            ShowDDControl()
        End If
        ' Set after showing, as btnBtn_Click does: the list's first showing resets its row.
        If a_Args.NewLocation IsNot Nothing Then
            m_DropDown.Bookmark = a_Args.NewLocation
        End If

        ' automatically hilight/select the "FoundValue" row in the grid.
        If a_Args.NewLocation Is Nothing Then
            ddControl.ClearSelection()
        End If

        m_IgnoreDDCellEnter = False

    End Sub

    ''' <summary>
    ''' Processa inserimenti e cancellazioni dal editing control per le griglie che usano o la propware DropDown o la proprieta' Value Items
    ''' </summary>
    ''' <param name="Cmd">Determina il tipo di operazione da performare</param>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessComboKeyOrClipboard(ByVal Cmd As SGTxtProcCmd, Optional ByVal Text As String = "") As Boolean

        Dim a_OurText As String
        Dim a_NewTextSelStart As Integer
        Dim a_Datefound As Boolean ' per cancellazioni a vuoto di un valore modificato da codice senza passare dai valueitems
        Dim a_OurIndex As Integer
        Dim a_Item As SGValueItem

        If txTxt.ReadOnly Then Return False ' Testo locckato a read only from EC init
        If m_DropDown Is Nothing AndAlso m_ValueItems Is Nothing Then Return False ' valueItem non settato

        a_NewTextSelStart = txTxt.SelectionStart

        'calcola nuova posizione del cursore
        Select Case Cmd
            Case SGTxtProcCmd.Space
                a_NewTextSelStart += 1
                Text = " "
            Case SGTxtProcCmd.KeyPress, SGTxtProcCmd.Paste
                a_NewTextSelStart += Text.Length
            Case SGTxtProcCmd.BackSpace
                If a_NewTextSelStart > 0 Then a_NewTextSelStart -= 1
                Text = ""
            Case SGTxtProcCmd.Delete
                Text = ""
        End Select

        ' determina l'anteprima della stringa che verra' (eventualmente) inserita nel testo
        a_OurText = Strings.Left(Strings.Left(txTxt.Text, txTxt.SelectionStart) + Text, a_NewTextSelStart)

        ' gestione dell'AutoDropDown

        If AutoDropDownInternal AndAlso Not ddControl.Visible Then
            ' se non debbo aprire perche' cancello rieseguendo sempre la funzione killo il backspace
            If Cmd = SGTxtProcCmd.Delete AndAlso a_OurText = "" Then
                '  Ma se la cancellazione non e' a vuoto allora proseguo - scrivo il testo in uscita - e poi eseguo apertura della ddl con autoselezione
            Else
                txTxt.Text = a_OurText
                txTxt.SelectionStart = a_NewTextSelStart

                If Not m_DropDown Is Nothing Then
                    ShowAutoDropdown(Cmd = SGTxtProcCmd.Paste)
                    Return True
                Else
                    ' Y creo la ddl manualmente con metodi + pesanti
                    ddControl.Rows.Clear()
                    ddControl.RowCount = VI_ValueItems.Count
                    ShowDDControl()
                End If


            End If

        End If

        If Not m_ValueItems Is Nothing Then
            ' gestione dei valueitems
            ' in caso non sia in autodropdown qui verifichiamo la possibilita' di usare lo spazio per
            ' commutare tra primo e secondo valore nei value items
            If Cmd = SGTxtProcCmd.Space AndAlso m_ValueItems.Count = 2 AndAlso Not ddControl.Visible Then

                If m_CheckBox AndAlso Not (m_DGVControl Is Nothing) Then
                    SetChkState(m_DGVControl.CurrentCellAddress.Y, m_DGVControl.CurrentCellAddress.X, True, False)
                Else
                    ' se value items ha 2 valori via skip da uno all'altro
                    For Each a_Item In m_ValueItems
                        If Not a_Item.DisplayValue.ToString = txTxt.Text Then
                            txTxt.Text = a_Item.DisplayValue.ToString
                            txTxt.SelectAll()
                            Exit For
                        End If
                    Next
                End If

            Else

                ' altrimenti preleviamo il testo del nuovo item scritto
                a_Datefound = False
                a_OurIndex = 0
                For Each a_Item In m_ValueItems

                    ' Value items are matched by case-insensitive prefix, and the first match in
                    ' list order wins. Its display text replaces the cell text, and everything
                    ' after the typed prefix is selected, so the next key overwrites the
                    ' completion.
                    If a_Item.DisplayValue.ToString.StartsWith(a_OurText, StringComparison.CurrentCultureIgnoreCase) Then
                        ' An empty preview from Delete matches every item, because every string
                        ' starts with "". The text is cleared only for yes/no lists,
                        ' AllowComboEdit or the filter bar. Otherwise the delete is swallowed and
                        ' the old text stays.
                        If a_OurText = "" AndAlso Cmd = SGTxtProcCmd.Delete AndAlso a_Item.DisplayValue.ToString <> "" Then
                            ' Cancellature a vuoto possibili sse il testo e' gia' stato cambiato da codice senza passare dai valueitems
                            ' a questo punto pero', perdo definitivamente la gestione dei valueitems nella cella e kill del testo
                            If m_ValueItems.Presentation = SGValueItems.ValueItemsType.eYesNo Then
                                txTxt.Text = ""
                            End If

                            If m_AllowComboEdit Or inFilterBar Then
                                txTxt.Text = ""
                            End If

                            Return True
                        Else
                            txTxt.Text = a_Item.DisplayValue.ToString
                            If m_CheckBox Then
                                txTxt.SelectAll()
                            Else
                                txTxt.SelectionStart = a_NewTextSelStart
                                txTxt.SelectionLength = Len(txTxt.Text) - txTxt.SelectionStart
                            End If

                            ' se si utilizza la valuesitems abbinata alla dropdown, voglio che sul cambio di cella sia selezionato l'item trovato
                            If ddControl.Visible Then
                                m_IgnoreDDCellEnter = True
                                ' Drop-down rows map one to one to value item indexes, because
                                ' CellValueNeeded serves row N from item N. Column 1 is the
                                ' visible display column.
                                ddControl.CurrentCell = ddControl.Item(1, a_OurIndex)
                                m_IgnoreDDCellEnter = False
                            End If
                        End If
                        a_Datefound = True
                        Exit For
                    End If

                    a_OurIndex += 1
                Next

                ' Per non eseguire qui il return True e permettere che la key sia inserita anche se non è gestita nei valueItems
                ' marcata come checkbox (poiche' si reverte al valore precedente via Value Change da parte del checkbox)
                If m_AllowComboEdit And Not a_Datefound Then
                    Return False
                End If
            End If

            Return True
        End If

        ' Verifica di utilizzo AutoCompletion con DDL e con Marquee- ( A seguito di notifica 3834 )
        If m_AutoCompletion AndAlso Not m_DropDown Is Nothing AndAlso Not m_DGVControl Is Nothing Then
            m_IgnoreDDCellEnter = True

            If a_OurText = "" Then
                txTxt.Text = a_OurText
                txTxt.SelectionStart = a_NewTextSelStart

                If AutoDropDownInternal Then
                    ' se si utilizza la DDL delle bookmark, facciamola collassare sul primissimo item
                    m_DropDown.Rebind()
                End If
                m_IgnoreDDCellEnter = False
                Return True
            Else
                Dim a_Args = New SGFindDataEventArgs()
                a_Args.ColumnIndex = m_DGVControl.CurrentCellAddress.X
                a_Args.RowIndex = m_DGVControl.CurrentCellAddress.Y
                a_Args.Value = a_OurText
                a_Args.SeekFlags = UnboundFindConstants.dbgSeekPartialEQ ' Cerca dall'inizio della lista - selezionabile da 4 tipi

                m_DropDown.OnUnboundFindData(a_Args)

                If a_Args.NewLocation IsNot Nothing Then
                    If AutoDropDownInternal Then
                        ' se si utilizza la DDL delle bookmark, facciamola collassare sul primissimo item
                        m_DropDown.Rebind()
                        ResizeDDControl()
                    End If
                    m_DropDown.Bookmark = a_Args.NewLocation

                    ' mettiamo in condizione di non auto-editare se la DDL è gestita automaticamente
                    If Not AutoDropDownInternal AndAlso a_Args.FoundValue IsNot Nothing Then
                        txTxt.Text = a_Args.FoundValue.ToString
                        txTxt.SelectionStart = a_NewTextSelStart
                        txTxt.SelectionLength = Len(txTxt.Text) - txTxt.SelectionStart
                    Else
                        txTxt.Text = a_OurText
                        txTxt.SelectionStart = a_NewTextSelStart
                    End If

                    m_IgnoreDDCellEnter = False
                    Return True
                Else
                    If AutoDropDownInternal Then
                        m_DropDown.Rebind()
                    End If
                End If

            End If
            m_IgnoreDDCellEnter = False

        End If

        Return False
    End Function

    Private Sub txTxt_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txTxt.KeyPress

        Dim a_CanEdit As Boolean

        a_CanEdit = False

        ' The grid sees the key first. Clearing KeyChar to NullChar also swallows it.
        RaiseEvent TX_KeyPress(Me, e)
        If e.KeyChar = ControlChars.NullChar Then e.Handled = True
        If e.Handled Then Exit Sub ' traps for the ESC key

        If Not m_LockedExternally Then
            If m_BeforeColEditRaised Then
                ' nothing to do 

            Else

                ' Only printable characters and BackSpace count as edit attempts that raise
                ' BeforeColEdit. Escape is swallowed.
                If e.KeyChar = ChrW(27) Then
                    e.Handled = True
                ElseIf e.KeyChar = ControlChars.Back Then
                    a_CanEdit = True
                ElseIf e.KeyChar >= " "c Then
                    a_CanEdit = True
                End If
            End If
        End If

        If a_CanEdit AndAlso Not CheckBeforeColEdit(e.KeyChar) Then
            e.Handled = True
        End If

        If e.Handled Then Exit Sub

        If Not txTxt.ReadOnly Then
            If m_DropDown IsNot Nothing OrElse m_ValueItems IsNot Nothing Then
                If e.KeyChar >= " "c OrElse e.KeyChar = ControlChars.Back Then
                    ' Space toggles between items only when AllowComboEdit is off or the whole
                    ' text is selected. Otherwise it is typed as an ordinary character.
                    If e.KeyChar = " "c AndAlso (Not m_AllowComboEdit Or txTxt.SelectedText = txTxt.Text) Then
                        e.Handled = ProcessComboKeyOrClipboard(SGTxtProcCmd.Space, "")
                    ElseIf e.KeyChar = ControlChars.Back Then
                        e.Handled = ProcessComboKeyOrClipboard(SGTxtProcCmd.BackSpace, "")
                    Else
                        e.Handled = ProcessComboKeyOrClipboard(SGTxtProcCmd.KeyPress, e.KeyChar)
                    End If
                    ' A key consumed here sets the text itself. The text box is then asked to
                    ' report the change, so the grid still learns of it when the cell is not yet
                    ' dirty.
                    If e.Handled AndAlso Not m_ValueChanged Then
                        txTxt.NotifyTextChanged()
                    End If
                    Exit Sub
                End If
            End If

            If m_DateFormat <> "" Then

            End If
        End If

    End Sub

    Private Sub txTxt_KeyUp(sender As Object, e As KeyEventArgs) Handles txTxt.KeyUp
        Select Case e.KeyCode

            Case Keys.PageDown, Keys.PageUp, Keys.Down, Keys.Up
                If ddControl.Visible OrElse seTree.Visible Then Return ' Keys processed by the DropDown List in the DataGridView class

        End Select
        RaiseEvent TX_KeyUp(Me, e)
    End Sub

    ''' <summary>
    ''' Losing focus always closes any floating list or tree and stops TX_Change until focus
    ''' returns.
    ''' </summary>
    Private Sub txTxt_LostFocus(sender As Object, e As EventArgs) Handles txTxt.LostFocus

        If ddControl.Visible Then
            HideDDControl()
        End If

        If seTree.Visible Then
            HideSETree()
        End If

        m_RaiseChangedEvent = False
    End Sub

    Private Sub txTxt_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles txTxt.PreviewKeyDown

        ' Alt+Enter is forwarded as TX_KeyDown from here. EditingControlWantsInputKey also keeps
        ' it as an input key.
        If e.KeyData = (Keys.Alt Or Keys.Enter) Then
            RaiseEvent TX_KeyDown(Me, New KeyEventArgs(e.KeyData))

        End If

        If Not e.Control Then
            Select Case e.KeyCode
                Case Keys.End, Keys.Home, Keys.Left, Keys.Right
                Case Keys.PageDown, Keys.PageUp, Keys.Down, Keys.Up
                    If ddControl.Visible OrElse seTree.Visible Then
                    End If
            End Select
            Return
        End If

        Select Case e.KeyCode
            ' These Ctrl combinations are marked as input keys so the text box receives them.
            Case Keys.A, Keys.E, Keys.L, Keys.R
                'CTRL+A - CTRL+E - CTRL+L - CTRL+R
                e.IsInputKey = True
                Return
        End Select

    End Sub

    ''' <summary>
    ''' Code that sets the text sets m_IgnoreTxtChange first, so only user edits reach the grid. The
    ''' cell is marked dirty once per edit session, tracked by m_ValueChanged.
    ''' </summary>
    Private Sub txTxt_TextChanged(sender As Object, e As EventArgs) Handles txTxt.TextChanged

        ' Genera Event TX_Change della textbox (Client Area)
        If m_IgnoreTxtChange Then Exit Sub

        If Not IsNothing(m_DGVControl) Then
            ' Se la griglia o il DataSource non consente il cambiamento 
            ' Viene evidenziato solo in questo caso
            If Not m_ValueChanged Then
                m_ValueChanged = True
                m_DGVControl.NotifyCurrentCellDirty(True)
            End If
        End If

        ' ChkState senza cambiare contenuto del SET txt
        If m_CheckBox Then
            m_ChkState = If(Checked, CheckBoxState.CheckedHot, CheckBoxState.UncheckedHot)
            Me.Refresh()
        End If

        ' m_ForceDDOpenInChange is cleared at every key down. The auto drop-down opens here only
        ' if something set the flag after that.
        If m_ForceDDOpenInChange AndAlso AutoDropDownInternal AndAlso Not ddControl.Visible Then
            If Not m_DropDown Is Nothing Then
                ShowAutoDropdown(False)
            Else
                ShowDDControl()
            End If
            m_ForceDDOpenInChange = False
        End If

        If m_RaiseChangedEvent Then
            ' The flag is held during TX_Change so that a handler changing the text does not
            ' re-enter this method.
            m_IgnoreTxtChange = True
            RaiseEvent TX_Change(Me, e)
            m_IgnoreTxtChange = False
        End If

    End Sub

    Private Sub btnBtn_Click(sender As Object, e As EventArgs) Handles btnBtn.Click

        Dim a_ColumnIndex As Integer = Nothing
        Dim a_RowIndex As Integer = Nothing
        Dim a_Args As SGFindDataEventArgs
        Dim a_RowCell As DataGridViewCellEventArgs
        Dim Idx As Integer
        Dim argl As SGBeforeColEditArgs
        Dim LocIdx As Integer
        Dim args As DataGridViewCellEventArgs
        'Click sul button

        If Not IsNothing(m_DGVControl) Then
            a_RowIndex = m_DGVControl.CurrentCellAddress.Y
            a_ColumnIndex = m_DGVControl.CurrentCellAddress.X
        End If

        ' SE IL BOTTONE E' CLICCATO PER UNA ddControl
        If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
            'hide the dd 
            If ddControl.Visible Then
                HideDDControl()
                Exit Sub
            End If
            If seTree.Visible Then
                HideSETree()
                Exit Sub
            End If
            ' se la textbox non e' read-only puo' aprire la ddControl
            ' alzo per prima cosa una before editing a griglia protetta
            If Not m_BeforeColEditRaised Then

                argl = New SGBeforeColEditArgs
                m_BeforeColEditRaised = True
                argl.KeyChar = ControlChars.NullChar
                RaiseEvent TX_BeforeColEdit(Me, argl)
                If argl.Cancel Then
                    m_LockedByBeforeColEdit = True
                Else
                    m_LockedByBeforeColEdit = False
                End If
                txTxt.ReadOnly = m_LockedExternally Or m_LockedByBeforeColEdit
            End If

            If txTxt.ReadOnly Then Exit Sub


            ' open the DropDown control with dynamically built values via ValueItems
            If m_DropDown IsNot Nothing Then

                ' With AutoDropDown, an empty partial seek runs first and positions the list at
                ' its start. The exact seek of the current text then selects the matching row, or
                ' no row if there is none.
                If AutoDropDownInternal Then
                    a_Args = New SGFindDataEventArgs
                    a_Args.ColumnIndex = a_ColumnIndex
                    a_Args.RowIndex = a_RowIndex
                    a_Args.Value = ""
                    a_Args.SeekFlags = UnboundFindConstants.dbgSeekPartialEQ ' Cerca dall'inizio della lista - selezionabile da 4 tipi
                    m_DropDown.OnUnboundFindData(a_Args)
                End If

                m_DropDown.OnDropDownOpen(New SGCellEventArgs(New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex), Nothing))

                m_IgnoreDDCellEnter = True

                a_Args = New SGFindDataEventArgs
                a_Args.ColumnIndex = a_ColumnIndex
                a_Args.RowIndex = a_RowIndex
                a_Args.Value = txTxt.Text
                a_Args.SeekFlags = UnboundFindConstants.dbgSeekEQ ' Valore ESATTO della prossima stringa da cercare
                m_DropDown.OnUnboundFindData(a_Args)

                If a_Args.NewLocation IsNot Nothing Then
                    m_DropDown.Bookmark = a_Args.NewLocation
                End If

                'rebind the grid to the current datasource
                m_DropDown.Rebind()
                ShowDDControl()

                ' automatically hilight/select the "FoundValue" row in the grid.
                If a_Args.NewLocation Is Nothing Then
                    ddControl.ClearSelection()
                    ddControl.CurrentCell = Nothing
                Else
                    m_DropDown.Bookmark = a_Args.NewLocation
                End If

                m_IgnoreDDCellEnter = False

                ' ALTRIMENTI APRE UNA DDCONTROL MANUALE CHE SELEZIONA LE STRINGHE
            ElseIf (m_ShowCBButton OrElse Not m_ValueItems Is Nothing) Then
                a_RowCell = New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex)

                ' The handler may supply the value items now. If there are still none, nothing
                ' opens.
                RaiseEvent TX_InitComboItems(Me, a_RowCell)

                If m_ValueItems Is Nothing Then Exit Sub

                m_IgnoreDDCellEnter = True
                ' in alternativa (quando il programmatore non setta il rowmode manualmente per la colonna combo) setto un rowcount uguale al nr. di elementi nel combo
                ddControl.Rows.Clear()
                ddControl.RowCount = m_ValueItems.Count

                ShowDDControl()

                ' Trovo il record corrispondente al testo nella cella
                LocIdx = -1
                For Idx = 0 To m_ValueItems.Count - 1
                    ' Option Compare Text makes this = comparison, like every string = and <> in
                    ' this file, case-insensitive. The first item that matches without regard to
                    ' case becomes the selected row.
                    If m_ValueItems(Idx).DisplayValue.ToString = txTxt.Text Then
                        'Idx=indice del valuesitems="row"
                        LocIdx = Idx
                        Exit For
                    End If
                Next

                ' se non lo trovo deseleziono tutto
                If LocIdx < 0 Then
                    ddControl.ClearSelection()
                    ddControl.CurrentCell = Nothing
                Else
                    ' seleziono la corretta row
                    If ddControl.CurrentCellAddress.Y <> LocIdx Then
                        ' column, row
                        ddControl.CurrentCell = ddControl.Item(1, LocIdx)
                    End If
                End If
                m_IgnoreDDCellEnter = False
            ElseIf m_DropTree Then
                ' open tree
                Dim tsg = New SGTreeInitEventArgs(seTree.Nodes, a_ColumnIndex, a_RowIndex)

                RaiseEvent TreeInit(Me, tsg)
                If tsg.Nodes.Count = 0 Then Exit Sub
                m_ExpandOnClick = tsg.ExpandOnClick
                m_IgnoreSECellEnter = True
                ShowSEControl()
                Dim nseltree As TreeNode = Nothing
                seTree.BeginUpdate()
                ' Tree node keys must be lowercase dotted full paths. For example, "a.b.c" expands
                ' the nodes keyed "a" and "a.b" and selects "a.b.c". If the last key is missing,
                ' no node is selected and the text stays. An empty text selects the first root.
                If txTxt.Text = "" Then
                    nseltree = seTree.Nodes(0)
                Else
                    Dim x As Integer = 1
                    Dim y As Integer
                    Do
                        Dim n() As TreeNode
                        y = InStr(x, Value, ".", CompareMethod.Text)
                        If y > 0 Then
                            n = seTree.Nodes.Find(Strings.Left(Value, y - 1).ToLower, True)
                            If Not n Is Nothing AndAlso n.Count > 0 Then
                                Dim z As TreeNode = n(0)
                                z.Expand()
                            End If
                            x = y + 1
                        Else
                            n = seTree.Nodes.Find(Value.ToLower, True)
                            If Not n Is Nothing AndAlso n.Count > 0 Then
                                nseltree = n(0)
                            End If
                        End If
                    Loop Until y = 0
                End If
                seTree.EndUpdate()
                If Not nseltree Is Nothing Then
                    seTree.SelectedNode = nseltree
                End If
                seTree.Select()
                m_IgnoreSECellEnter = False
            End If


        Else
            args = New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex)
            RaiseEvent ButtonClick(Me, args)
        End If
    End Sub

    ''' <summary>
    ''' Nasconde la DropDownControl aperta dalla textbox interna del DataGridView
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub HideDDControl()
        Dim Args As DataGridViewCellEventArgs
        Dim a_ColumnIndex As Integer = 0
        Dim a_RowIndex As Integer = 0

        If Not ddControl.Visible Then Exit Sub

        If Not IsNothing(m_DGVControl) Then

            a_RowIndex = m_DGVControl.CurrentCellAddress.Y
            a_ColumnIndex = m_DGVControl.CurrentCellAddress.X

            If Not m_DropDown Is Nothing Then
                m_DropDown.OnDropDownClose(New SGCellEventArgs(New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex), Nothing))
            Else
                Args = New DataGridViewCellEventArgs(a_ColumnIndex, a_RowIndex)
                RaiseEvent TX_ComboClose(Me, Args)
            End If

        End If
        ddControl.Capture = False
        ddControl.Hide()

    End Sub

    ''' <summary>
    ''' Mostra la DDControl
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowDDControl()
        Dim Pos As Point
        Dim target As Rectangle
        Dim Sz As Size
        Dim Rows As Integer
        Dim ItemH As Integer
        Dim Wid As Integer

        ' The list is at most 10 rows high. A count of 0 is treated as 10. With the 24 pixel row
        ' template, 3 rows give 74 pixels and 15 rows give 242. The extra 2 pixels are for the
        ' border.
        If ddControl.Visible Then Exit Sub

        ' The width is the widest of the editor, the value items' preferred width and the
        ' drop-down's own width.
        If VI_ValueItems IsNot Nothing AndAlso VI_ValueItems.PreferredComboWidth > 0 AndAlso VI_ValueItems.PreferredComboWidth > Width Then
            Wid = VI_ValueItems.PreferredComboWidth
        Else
            Wid = Width
        End If

        Rows = ddControl.RowCount

        ' Max ... Rows for DropDown
        ItemH = If((Rows > 0 And Rows < 10), Rows, 10) * ddControl.RowTemplate.Height + 2

        'Larghezza del combo impostata automaticamente
        'Larghezza del combo maggiore come D.C. in questo caso deve essere anche la gridbox
        If Not m_DropDown Is Nothing AndAlso m_DropDown.Width > Wid Then Wid = m_DropDown.Width

        Sz = New Size(Wid, ItemH)
        Pos = New Point(0, Height + 1)
        Pos = PointToScreen(Pos)
        target = System.Windows.Forms.Screen.GetBounds(Pos)

        ' If the list would pass the bottom of the screen holding the editor, it opens upward with
        ' its bottom edge at the editor's top.
        If Pos.Y + Sz.Height > target.Bottom Then
            'Opens up
            Pos = New Point(0, 0 - ItemH)
            Pos = PointToScreen(Pos)
        End If

        ddControl.Location = Pos
        ddControl.Size = Sz

        ddControl.ShowFloating()
        ' Mouse capture routes clicks outside the list to ddControl_MouseDown, which closes it.
        ' HideDDControl releases the capture.
        ddControl.Capture = True

    End Sub

    ''' <summary>
    ''' Fa il resize della DropDownControl in edit quando si aggiungono o rimuovono colonne dinamicamente
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResizeDDControl()
        Dim Pos As Point
        Dim Sz As Size
        Dim Rows As Integer
        Dim ItemH As Integer

        ' Non ci sono dropdown aperte, per cui posso uscire
        If Not ddControl.Visible Then Exit Sub

        ' altezza della dropdown
        Rows = ddControl.RowCount
        ' massimo 10 per il DropDown
        ItemH = If((Rows > 0 And Rows < 10), Rows, 10) * ddControl.RowTemplate.Height + 2
        Sz = New Size(ddControl.Size.Width, ItemH)

        ' ricalcolo le coordinate dello schermo
        Pos = Me.PointToClient(ddControl.Location)

        ' A negative client Y means the list was opened upward. Its location is recomputed so its
        ' bottom stays on the editor's top edge after the height change.
        If Pos.Y < 0 Then
            ddControl.Location = PointToScreen(New Point(0, 0 - ItemH))
        End If

        ddControl.Size = Sz

    End Sub

    Private Sub ddControl_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles ddControl.CellEnter
        ' The flag is set whenever code moves the list's current cell, so only a user move copies
        ' the row text into the cell. If the text is unchanged, the change notification is still
        ' sent.
        If Not m_IgnoreDDCellEnter Then
            ' impostao il testo
            Dim tv As String = System.Convert.ToString(ddControl.Item(e.ColumnIndex, e.RowIndex).Value)
            If tv = txTxt.Text Then
                txTxt.NotifyTextChanged()
            Else
                txTxt.Text = tv
            End If
            txTxt.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' A left click writes the clicked cell's text and always closes the list. An unchanged text is
    ''' not rewritten.
    ''' </summary>
    Private Sub ddControl_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles ddControl.CellMouseClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim tv As String = ddControl.Item(e.ColumnIndex, e.RowIndex).Value.ToString
            If Not txTxt.Text = tv Then
                txTxt.Text = tv
                txTxt.SelectAll()
            End If
            HideDDControl()
        End If
    End Sub

    ''' <summary>
    ''' The list runs in virtual mode, and every value comes from here. Column 0 is the hidden id
    ''' column holding Value, and column 1 holds DisplayValue. Rows beyond the item count stay
    ''' empty.
    ''' </summary>
    Private Sub ddControl_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles ddControl.CellValueNeeded
        If m_DropDown IsNot Nothing Then
            m_DropDown.OnCellValueNeeded(e)
        ElseIf m_ValueItems IsNot Nothing AndAlso m_ValueItems.Count > e.RowIndex Then

            If e.ColumnIndex = 0 Then
                e.Value = m_ValueItems(e.RowIndex).Value
            ElseIf e.ColumnIndex = 1 Then
                e.Value = m_ValueItems(e.RowIndex).DisplayValue
            End If

        End If
    End Sub

    Private Sub HideSETree()
        If Not seTree.Visible Then Exit Sub

        seTree.Capture = False
        seTree.Hide()

    End Sub

    Private Sub ShowSEControl()
        Dim Pos As Point
        Dim target As Rectangle
        Dim Sz As Size
        Dim Wid As Integer
        Dim Hgt As Integer

        If seTree.Visible Then Exit Sub

        Wid = Me.Width
        Hgt = 200
        Sz = New Size(Wid, Hgt)
        Pos = New Point(0, Height + 1)
        Pos = PointToScreen(Pos)
        target = System.Windows.Forms.Screen.GetBounds(Pos)

        If Pos.Y + Sz.Height > target.Bottom Then
            'Opens up
            Pos = New Point(0, 0 - Hgt)
            Pos = PointToScreen(Pos)
        End If

        seTree.Location = Pos
        seTree.Size = Sz

        seTree.ShowFloating()
        seTree.Capture = True
    End Sub

    Private Sub ResizeSEControl()
        Dim Pos As Point
        Dim Sz As Size
        Dim Hgt As Integer

        ' Non ci sono dropdown aperte, per cui posso uscire
        If Not seTree.Visible Then Exit Sub

        ' altezza della dropdown
        Hgt = 200
        Sz = New Size(seTree.Size.Width, Hgt)

        ' ricalcolo le coordinate dello schermo
        Pos = Me.PointToClient(seTree.Location)

        If Pos.Y < 0 Then
            seTree.Location = PointToScreen(New Point(0, 0 - Hgt))
        End If

        seTree.Size = Sz
    End Sub

    Public Sub New()

        InitializeComponent()
        ' Mono's InactiveCaptionText is nearly the colour of its GradientInactiveCaption.
        If SGrid.s_OnMono Then ddControl.DefaultCellStyle.SelectionForeColor = SystemColors.ControlText

        ' AutoSize is off so the text box height follows its anchors, not its font.
        txTxt.AutoSize = False
        btnMaximumSize = btnBtn.MaximumSize
        btnMinimumSize = btnBtn.MinimumSize

        '-------------------------
        ' Disegna il treeview
        Dim TreeImgList As New ImageList()

        ' Replaces the designer image list with 32-bit icons at the system small-icon size. The
        ' key names are the same, so node image keys keep working.
        With TreeImgList
            .ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
            .ImageSize = SystemInformation.SmallIconSize
            .Images.Add("item", New Icon(My.Resources.window_small, .ImageSize))
            .Images.Add("cf", New Icon(My.Resources.folder, .ImageSize))
            .Images.Add("of", New Icon(My.Resources.folder_open, .ImageSize))
            .Images.Add("ofs", New Icon(My.Resources.folder_open_share, .ImageSize))
            .Images.Add("cfs", New Icon(My.Resources.folder_share, .ImageSize))
        End With

        seTree.ImageList = TreeImgList

        AddHandler Me.Layout, AddressOf SGridEditor_Layout

    End Sub

    ''' <summary>
    ''' Places the button at the right edge, sized to the editor's height within the designer's
    ''' limits, the check glyph where SGrid_CellPainting paints it in the cell (offset 3, centred
    ''' vertically, on the side of the text alignment), and the text box in the space left.
    ''' </summary>
    Private Sub SGridEditor_Layout(ByVal sender As Object, ByVal e As LayoutEventArgs)
        Const ofs As Integer = 3
        Dim txLeft As Integer = 0
        Dim txRight As Integer = ClientSize.Width
        If btnBtn.Visible Then
            Dim h As Integer = Math.Max(btnMinimumSize.Height, Math.Min(btnMaximumSize.Height, ClientSize.Height))
            Dim w As Integer = Math.Max(btnMinimumSize.Width, Math.Min(btnMaximumSize.Width, h))
            btnBtn.Bounds = New Rectangle(ClientSize.Width - w, (ClientSize.Height - h) \ 2, w, h)
            txRight = btnBtn.Left
        End If
        m_ChkCanPaint = m_CheckBox
        If m_CheckBox Then
            Using g As Graphics = CreateGraphics()
                m_ChkSize = CheckBoxRenderer.GetGlyphSize(g, m_ChkState)
            End Using
            Dim y As Integer = Math.Max(0, CInt((ClientSize.Height - m_ChkSize.Height - 1) / 2))
            Select Case txTxt.TextAlign
                Case HorizontalAlignment.Right
                    m_ChkLocation = New Point(txRight - m_ChkSize.Width - ofs, y)
                    txRight = m_ChkLocation.X - ofs
                Case HorizontalAlignment.Center
                    m_ChkLocation = New Point(CInt((txRight - 1 - m_ChkSize.Width) / 2), y)
                    txRight = m_ChkLocation.X
                Case Else
                    m_ChkLocation = New Point(ofs, y)
                    txLeft = m_ChkLocation.X + m_ChkSize.Width + ofs
            End Select
        End If
        txTxt.Bounds = New Rectangle(txLeft, 0, Math.Max(0, txRight - txLeft), ClientSize.Height)
        Invalidate()
    End Sub

    Private Sub m_DropDown_DD_GetBookmark(ByVal sender As Object, ByVal e As SGBookmarkEventArgs) Handles m_DropDown.DD_GetBookmark
        ' Only the list's row is known here; SGridDropDown.Bookmark maps it to the bookmark.
        e.RowIndex = DD_RowIndex
    End Sub

    Private Sub m_DropDown_DD_GetRowCount(ByVal sender As Object, ByVal e As SGInternalDDCountEventArgs) Handles m_DropDown.DD_GetRowCount
        e.RowCount = ddControl.RowCount
    End Sub

    Private Sub m_DropDown_DD_GetText(ByVal sender As Object, ByVal e As SGInternalDDValueEventArgs) Handles m_DropDown.DD_GetText
        If ddControl.CurrentCellAddress.Y >= 0 Then
            ' Text comes from the display column and Value from the hidden id column. With no
            ' current row, e keeps its incoming value.
            e.Text = ddControl.CurrentRow.Cells(1).FormattedValue.ToString
        End If
    End Sub

    Private Sub m_DropDown_DD_GetValue(ByVal sender As Object, ByVal e As SGInternalDDValueEventArgs) Handles m_DropDown.DD_GetValue
        ' Definisce la proprieta' VALUE dalla grid nel substitution EDITORE

        If ddControl.CurrentCellAddress.Y >= 0 Then
            e.Value = ddControl.CurrentRow.Cells(0).Value
        End If
    End Sub

    Private Sub m_DropDown_DD_Refresh(ByVal sender As Object, ByVal e As EventArgs) Handles m_DropDown.DD_Refresh
        If ddControl.Visible Then
            ddControl.Refresh()
        End If
    End Sub

    Private Sub m_DropDown_DD_SetBookmark(ByVal sender As Object, ByVal e As SGBookmarkEventArgs) Handles m_DropDown.DD_SetBookmark

        ' Row indexes outside the list are ignored rather than raising.
        If e.RowIndex >= 0 AndAlso e.RowIndex < ddControl.RowCount Then
            ddControl.CurrentCell = ddControl.Item(1, e.RowIndex)
        End If

    End Sub

    Private Sub m_DropDown_DD_SetRowCount(ByVal sender As Object, ByVal e As SGInternalDDCountEventArgs) Handles m_DropDown.DD_SetRowCount

        Dim a_IgnoreDDCellEnter As Boolean

        a_IgnoreDDCellEnter = m_IgnoreDDCellEnter ' salvo il valore del flag di gestione degli ingressi cella
        ' Rows.Clear and setting RowCount can move the current cell and fire CellEnter. The
        ' caller's flag value is saved and restored so this works when nested.
        m_IgnoreDDCellEnter = True                ' Lo metto a True poiche' non voglio propagare il change della cella successivo al change del rowcount
        ddControl.Rows.Clear()                    ' clear della ddl di base
        ddControl.RowCount = e.RowCount           ' RowCount aggiornato dalla linked list
        m_IgnoreDDCellEnter = a_IgnoreDDCellEnter ' ripristino del flag cell enter
    End Sub

    Private Sub ddControl_MouseCaptureChanged(sender As Object, e As EventArgs) Handles ddControl.MouseCaptureChanged

    End Sub

    Private Sub ddControl_MouseDown(sender As Object, e As MouseEventArgs) Handles ddControl.MouseDown
        Dim outside As Boolean
        Dim bInFilterbar As Boolean

        ' Only a click outside the list's client bounds closes it. Clicks inside leave the
        ' selection to the cell click handlers.
        If ddControl.Capture = True And ddControl.Visible = True Then
            If e.X >= 0 And e.X < ddControl.Width And e.Y >= 0 And e.Y < ddControl.Height Then
                outside = True
            End If
            If outside = False And bInFilterbar = False Then
                HideDDControl()
            End If
        End If
    End Sub

#Region "DataGridViewComboBox incoming implementation for SG using this SGEditor as editing control"

    Public Sub ApplyCellStyleToEditingControl(dataGridViewCellStyle As DataGridViewCellStyle) Implements System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        ' Setto il colore della TextBox come il colore della cella

        txTxt.ForeColor = dataGridViewCellStyle.ForeColor
        ' Rows marked as selected use the selection back colour. Otherwise the cell's back colour
        ' is used. The control background copies the text box so no border strip shows.
        If [ReadOnly] Then
            If dataGridViewCellStyle.BackColor = SystemColors.Window Then
                If IsOnSelectedRow Then
                    txTxt.BackColor = dataGridViewCellStyle.SelectionBackColor
                Else
                    txTxt.BackColor = dataGridViewCellStyle.BackColor
                End If
            Else
                If IsOnSelectedRow Then
                    txTxt.BackColor = dataGridViewCellStyle.SelectionBackColor
                Else
                    txTxt.BackColor = dataGridViewCellStyle.BackColor
                End If
            End If
        Else
            If IsOnSelectedRow Then
                txTxt.BackColor = dataGridViewCellStyle.SelectionBackColor
            Else
                txTxt.BackColor = dataGridViewCellStyle.BackColor
            End If
        End If

        Me.BackColor = txTxt.BackColor

        ' Setto l'allineamento del testo come la stringa
        Select Case dataGridViewCellStyle.Alignment
            Case DataGridViewContentAlignment.BottomLeft, DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.TopLeft
                txTxt.TextAlign = HorizontalAlignment.Left
                txTxt.Multiline = True
            Case DataGridViewContentAlignment.BottomCenter, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.TopCenter
                txTxt.TextAlign = HorizontalAlignment.Center
                txTxt.Multiline = True

            ' Right alignments switch the text box to single line. All other alignments keep it
            ' multiline.
            Case DataGridViewContentAlignment.BottomRight, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.TopRight
                txTxt.TextAlign = HorizontalAlignment.Right
                txTxt.Multiline = False

            Case Else
                txTxt.Multiline = True
        End Select

    End Sub

    ' Property Read/Write/Implements
    Public Property EditingControlDataGridView() As System.Windows.Forms.DataGridView Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return m_DGVControl ' Grid
        End Get
        Set(value As DataGridView)
            m_DGVControl = value
        End Set
    End Property

    ' Property Read/Write/Implements
    Public Property EditingControlFormattedValue() As Object Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return txTxt.Text
        End Get
        Set(value As Object)
            ' NOTA: Reimposto TextChanged
            m_IgnoreTxtChange = True
            If Not IsNothing(value) Then
                txTxt.Text = value.ToString()
            Else
                txTxt.Text = ""
            End If
            If m_CheckBox Then
                m_ChkState = If(Checked, CheckBoxState.CheckedHot, CheckBoxState.UncheckedHot)
                Me.Refresh()
            End If
            m_IgnoreTxtChange = False
        End Set
    End Property

    Public Property EditingControlRowIndex() As Integer Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return m_RowIndex
        End Get
        Set(value As Integer)
            m_RowIndex = value
        End Set
    End Property
    Public Property EditingControlValueChanged() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return m_ValueChanged
        End Get
        Set(value As Boolean)
            m_ValueChanged = value
        End Set
    End Property
    ''' <summary>
    ''' Returning True keeps the key in the editor, and returning False lets the grid use it, for
    ''' example to change cell. This must stay in step with txTxt_KeyDown, which skips or suppresses
    ''' the same navigation keys while a list is open. An empty text equals an empty SelectedText,
    ''' so it counts as fully selected, and Left, Right, Home and End then go to the grid.
    ''' </summary>
    Public Function EditingControlWantsInputKey(keyData As System.Windows.Forms.Keys, dataGridViewWantsInputKey As Boolean) As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey

        ' FUNZIONE SINCRONIZZATA CON QUELLA DI TXTXT_KEYDOWN
        ' VENGONO RIPROCESSATI QUI I TASTI
        ' E IL TESTO SELEZIONATO PER FORZARE LE ROUTINE DI KEYDOWN

        Dim m_PartialSelection As Boolean
        Dim m_SelectedText As Boolean
        Dim m_IgnoreShift As Boolean
        Dim m_ControlHome As Boolean
        Dim m_ControlEnd As Boolean

        m_SelectedText = False
        m_IgnoreShift = False
        m_ControlHome = False
        m_ControlEnd = False

        Dim a_Handled As Boolean

        ' Verifica dell'utilizzo di una keys tra CTRL ALT e SHIFT con : HOME, LEFT, UP, END, RIGHT, DOWN
        ' e determinazione della posizione del cursore alla chiamata dell'evento
        m_IgnoreShift = (keyData And Keys.Shift) = Keys.Shift

        If txTxt.Text = txTxt.SelectedText Then

            m_SelectedText = True

        ElseIf txTxt.Text <> txTxt.SelectedText AndAlso txTxt.SelectionLength > 0 Then

            m_PartialSelection = True

        ElseIf txTxt.SelectionLength = 0 Then

            ' m_ControlEnd is set when the caret has no selection at position 0, and m_ControlHome
            ' when it has no selection at the end of the text. They are used by the Left and Right
            ' cases below.
            If txTxt.SelectionStart = 0 Then
                m_ControlEnd = True
            ElseIf txTxt.SelectionStart = txTxt.TextLength Then
                m_ControlHome = True
            End If

        End If

        If keyData = (Keys.Alt Or Keys.Enter) Then
            Return True
        End If

        Select Case keyData And Keys.KeyCode
            Case Keys.PageUp, Keys.PageDown, Keys.Up, Keys.Down
                If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
                    'ALT+DOWN Activate DropDown
                    If btnBtn.Visible AndAlso keyData = (Keys.Alt Or Keys.Down) Then
                        Me.InvokeOnClick(btnBtn, EventArgs.Empty)
                        Return True
                    End If
                End If


                'DropDown Visible
                If ddControl.Visible Then

                    Dim a_Raise As Boolean
                    a_Raise = m_RaiseChangedEvent
                    m_RaiseChangedEvent = False

                    ' TX_Change is muted while the list moves its current row, so keyboard
                    ' browsing of the list does not raise change events. The previous flag is
                    ' restored afterwards.
                    a_Handled = ddControl.ProcessKey(keyData And Keys.KeyCode)
                    m_RaiseChangedEvent = a_Raise
                    Return a_Handled

                ElseIf seTree.Visible Then

                    If (keyData And Keys.KeyCode) = Keys.Down Then

                        m_IgnoreSECellEnter = True

                        If Not seTree.SelectedNode Is Nothing Then
                            If Not seTree.SelectedNode.NextVisibleNode Is Nothing Then
                                seTree.SelectedNode = seTree.SelectedNode.NextVisibleNode
                            End If
                        End If
                        m_IgnoreSECellEnter = False
                        Return True
                    ElseIf (keyData And Keys.KeyCode) = Keys.Up Then
                        m_IgnoreSECellEnter = True

                        If Not seTree.SelectedNode Is Nothing Then
                            If Not seTree.SelectedNode.PrevVisibleNode Is Nothing Then
                                seTree.SelectedNode = seTree.SelectedNode.PrevVisibleNode
                            End If
                        End If
                        m_IgnoreSECellEnter = False
                        Return True
                    ElseIf (keyData And Keys.KeyCode) = Keys.PageDown Then

                        m_IgnoreSECellEnter = True
                        Dim PageSize As Integer
                        Dim CurNode As TreeNode
                        ' CInt rounds half to even. For example, with the 200 pixel tree and an
                        ' ItemHeight of 16, 12.5 gives a page of 12 nodes. The walk stops early at
                        ' the first or last visible node.
                        PageSize = CInt(seTree.Height / seTree.ItemHeight)

                        CurNode = seTree.SelectedNode
                        If Not CurNode Is Nothing Then

                            For i As Integer = 1 To PageSize
                                If CurNode.NextVisibleNode IsNot Nothing Then
                                    CurNode = CurNode.NextVisibleNode
                                Else
                                    Exit For
                                End If
                            Next

                            m_IgnoreSECellEnter = True
                            seTree.SelectedNode = CurNode
                            m_IgnoreSECellEnter = False
                        End If
                        Return True
                    ElseIf (keyData And Keys.KeyCode) = Keys.PageUp Then
                        m_IgnoreSECellEnter = True
                        Dim PageSize As Integer
                        Dim CurNode As TreeNode
                        PageSize = CInt(seTree.Height / seTree.ItemHeight)

                        CurNode = seTree.SelectedNode
                        If Not CurNode Is Nothing Then

                            For i As Integer = 1 To PageSize
                                If CurNode.PrevVisibleNode IsNot Nothing Then
                                    CurNode = CurNode.PrevVisibleNode
                                Else
                                    Exit For
                                End If
                            Next

                            m_IgnoreSECellEnter = True
                            seTree.SelectedNode = CurNode
                            m_IgnoreSECellEnter = False
                        End If
                        Return True
                    End If
                Else

                    Return Not dataGridViewWantsInputKey
                End If

            Case Keys.Right
                If seTree.Visible Then
                    If Not seTree.SelectedNode Is Nothing Then
                        If seTree.SelectedNode.Nodes.Count > 0 Then
                            m_IgnoreSECellEnter = True
                            If Not seTree.SelectedNode.IsExpanded Then
                                seTree.SelectedNode.Expand()
                            Else
                                seTree.SelectedNode = seTree.SelectedNode.NextVisibleNode
                            End If
                            m_IgnoreSECellEnter = False
                        End If
                        Return True
                    End If
                Else
                    ' VB And binds tighter than Or. The grid takes Right when the caret is at the
                    ' end, when all text is selected, or when a partial selection exists without
                    ' Shift. Shift+Right keeps extending a partial selection inside the text box.
                    Return Not (m_ControlHome Or m_SelectedText Or m_PartialSelection And Not m_IgnoreShift)
                End If
            Case Keys.Left
                If seTree.Visible Then
                    If Not seTree.SelectedNode Is Nothing Then
                        If seTree.SelectedNode.IsExpanded Then
                            seTree.SelectedNode.Collapse()
                        Else
                            If Not seTree.SelectedNode.Parent Is Nothing Then
                                m_IgnoreSECellEnter = True
                                seTree.SelectedNode = seTree.SelectedNode.Parent
                                m_IgnoreSECellEnter = False
                            End If
                        End If

                        Return True
                    End If
                Else
                    ' The grid takes Left only when the caret is at position 0 or the whole text
                    ' is selected.
                    Return Not (m_ControlEnd Or m_SelectedText)
                End If

            Case Keys.Subtract
                If seTree.Visible Then
                    If Not seTree.SelectedNode Is Nothing AndAlso seTree.SelectedNode.IsExpanded AndAlso seTree.SelectedNode.Nodes.Count > 0 Then
                        seTree.SelectedNode.Collapse()
                    End If
                End If
            Case Keys.Add
                If seTree.Visible Then
                    If Not seTree.SelectedNode Is Nothing AndAlso seTree.SelectedNode.Nodes.Count > 0 Then
                        seTree.SelectedNode.Expand()
                    End If
                End If
            ' With the drop-down open, Escape must reach txTxt_KeyDown, which cancels the edit and
            ' closes the list. An open tree is simply hidden here.
            Case Keys.Escape
                If ddControl.Visible Then
                    Return True
                ElseIf seTree.Visible Then
                    HideSETree()
                    Return True
                End If
            Case Keys.End, Keys.Home
                Return Not m_SelectedText
            Case Keys.F2
                If keyData = Keys.F2 Then
                    Return True
                End If
            Case Keys.F4

                ' Activate DropDown
                If keyData = Keys.F4 Then
                    If m_ShowDDButton OrElse m_ShowCBButton OrElse m_DropTree Then
                        Me.InvokeOnClick(btnBtn, EventArgs.Empty)
                        Return True
                    End If
                End If
        End Select

        Return Not dataGridViewWantsInputKey
    End Function

    Public ReadOnly Property EditingPanelCursor() As System.Windows.Forms.Cursor Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property
    Public Function GetEditingControlFormattedValue(context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object Implements System.Windows.Forms.IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return txTxt.Text
    End Function

    Public Sub InitializeEditingControl()
        m_BeforeColEditRaised = False
        m_LockedByBeforeColEdit = False
        m_RaiseChangedEvent = True
    End Sub

    Public Sub PrepareEditingControlForEdit(selectAll As Boolean) Implements System.Windows.Forms.IDataGridViewEditingControl.PrepareEditingControlForEdit
        m_BeforeColEditRaised = False
        m_LockedByBeforeColEdit = False
        m_RaiseChangedEvent = True

        With txTxt

            'Assegnazione focus su textbox controllata. 
            'Sostituita istruzione SetFocus che in alcuni casi andava a sostituire il focus su altri controlli della maschera.
            '-------------------------------------------------------------- 
            Dim hCtlHasFocus As IntPtr
            ' Focus moves to the text box only when no window has focus or the focused window
            ' belongs to no control in this process. Focus already on another control of the form
            ' is left alone.
            hCtlHasFocus = GetFocus() 'Ottengo handle del controllo con focus
            If hCtlHasFocus <> IntPtr.Zero Then
                Dim ActiveCtl As Control = Nothing
                ActiveCtl = Control.FromHandle(hCtlHasFocus)

                If ActiveCtl Is Nothing Then
                    'Handle non appartiene alla used application quindi imposto focus 
                    'All'editing control
                    SetFocus(txTxt.Handle)
                End If
            Else
                'Focus al momento non posizionato sull'applicazione 
                'E'lo posiziono sull'editing control
                SetFocus(txTxt.Handle)
            End If
            '-------------------------------------------------------------- 

            ' Se rientro sullo stesso campo con lo stesso testo e la stessa riga, mantengo la selezione precedente
            If NeedSelectAll OrElse tSelectedTextBeforeLostFocus = "" OrElse tTextBeforeLostFocus <> txTxt.Text OrElse tRowIndexBeforeLostFocus <> Me.EditingControlRowIndex Then
                .SelectAll()
            End If
        End With

    End Sub
    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property
#End Region

#Region "EDITOR MASCHERE"

#Region "File VB6.UI.cls"

#Region "Date Functions"

    <DllImport("oleaut32.dll", EntryPoint:="VarFormat", CharSet:=CharSet.Unicode)> _
    Private Shared Function VarFormat(ByRef expr As Object, ByVal format As String, ByVal firstDay As Integer, ByVal firstWeek As Integer, ByVal flags As Integer, <MarshalAs(UnmanagedType.BStr)> ByRef result As String) As Integer
    End Function

    ' VB6 wannabe function - just like original - able to format all VB datatypes
    <DebuggerNonUserCode()> _
    Private Function Vb6Format(ByVal expr As Object, ByVal format As String) As String
        Dim a_Return As Integer
        Dim a_Result As String

        a_Result = ""
        ' Nothing yields an empty string. A failing VarFormat HRESULT is raised as a COMException
        ' carrying that code.
        If IsNothing(expr) Then Return a_Result
        a_Return = VarFormat(expr, format, 0, 0, 0, a_Result)
        If a_Return <> 0 Then
            Throw New COMException("Format error", a_Return)
        End If
        Return a_Result

    End Function

    ' restituisce la forma breve dell'attuale formato data supportato dal sistema operativo
    ' N.B.: restituisce dd/mm/yyyy per la localizzazione italiana + altri paesi
    Private Function GetSystemDateFormat() As String
        ' Computed once per process and shared. An empty value means not yet computed. The OLE
        ' Automation day 1 is formatted as a short date, and its day, month and year parts are
        ' swapped for dd, mm and yyyy placeholders.
        If (SystemDateFormat = "") Then
            SystemDateFormat = DateTime.FromOADate(1).ToShortDateString()
            SystemDateFormat = SystemDateFormat.Replace("31", "dd").Replace("12", "mm").Replace("1899", "yyyy")
        End If
        Return SystemDateFormat
    End Function

    ' restituisce il carattere separatore dei valori data in base al formato di sistema (ie.: "/" = ita o "-" = eng)
    Private Function GetDateSeparator() As String
        ' In VB format strings "/" stands for the locale's date separator, so formatting today
        ' with it alone yields that separator. The result is cached across instances.
        If (m_DateSeparator = "") Then
            m_DateSeparator = Vb6Format(Today, "/")
        End If
        Return m_DateSeparator
    End Function

#End Region

    Private Function DF_KeyPress(ByVal e As KeyPressEventArgs) As Boolean

        Return True

    End Function

#End Region


    Private Sub seTree_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles seTree.AfterExpand
        RaiseEvent TreeAfterExpand(sender, e)
    End Sub

    Private Sub seTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles seTree.AfterSelect
        ' Writes the dotted FullPath, using the tree's "." separator, for leaves or when
        ' ExpandOnClick is off. The tree closes only for selections not made by code or the
        ' keyboard, so arrow keys browse without closing it.
        If e.Node.Nodes.Count = 0 OrElse (Not m_ExpandOnClick) Then
            txTxt.Text = e.Node.FullPath
            txTxt.SelectAll()
            If Not m_IgnoreSECellEnter Then
                HideSETree()
            End If
        End If
    End Sub

    Private Sub SETree_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles seTree.MouseDown
        Dim outside As Boolean
        Dim bInFilterbar As Boolean

        ' Under mouse capture, a press outside the tree's bounds closes it.
        If seTree.Capture = True AndAlso seTree.Visible = True Then
            ' Controllo se e all'interno delle tre possibilita'
            ' - oltre la linked list
            ' - oltre edit della filterbar (proprieta' inFiltebar)
            ' - atri controlli windows
            ' se cosi non fosse chiudo la ddl cosi come lo faccio nel caso di combocall b

            If e.X >= 0 AndAlso e.X < seTree.ClientRectangle.Width AndAlso e.Y >= 0 AndAlso e.Y < seTree.ClientRectangle.Height Then
                outside = True
            End If
            If e.X >= 0 AndAlso e.X < seTree.Width AndAlso e.Y >= 0 AndAlso e.Y < seTree.Height Then
                outside = True
            End If
            If outside = False AndAlso bInFilterbar = False Then
                HideSETree()
            End If
        End If
        If seTree.HitTest(e.X, e.Y) IsNot Nothing Then
            m_withMouse = True
        End If
    End Sub

#Region "CheckBox"
    ''' <summary>
    ''' Disegna il checkbox sul bordo sinistro del controllo visibile sul datagrid
    ''' </summary>
    ''' <param name="g">grafica del controllo</param>
    ''' <param name="p">coordinate del punto in alto a sinistra</param>
    ''' <param name="s">stato: unchecked/checked/disabled-unchecked/disabled-checked</param>
    Private Sub DrawCheckBox(ByVal g As Graphics, ByVal p As Point, ByVal s As CheckBoxState)
        CheckBoxRenderer.DrawCheckBox(g, p, New System.Drawing.Rectangle(0, 0, 0, 0), "", Font, False, s)
    End Sub
    Private Sub DrawCheckBoxInternal(ByVal g As Graphics)
        If m_ChkCanPaint Then DrawCheckBox(g, m_ChkLocation, m_ChkState)
    End Sub
    ''' <summary>
    ''' Hit testing uses the same painted checkbox rectangle, and always fails while painting is
    ''' disabled.
    ''' </summary>
    Friend Function CheckBoxHitTest(ByVal Location As Point) As Boolean
        If m_ChkCanPaint Then
            With New Rectangle(m_ChkLocation, m_ChkSize)
                If .Contains(Location) Then Return True
            End With
        End If
        Return False
    End Function

#End Region

    Private Sub SGridEditor_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint

        Dim g As SGrid
        g = TryCast(m_DGVControl, SGrid)
        ' The top and bottom accent lines are drawn only for an SGrid in normal data mode with the
        ' current-row accent enabled.
        If g IsNot Nothing AndAlso g.DataMode = SGridDataModeConstants.DataModeNormal AndAlso SGrid.g_AccentCurrentRow Then
            Using p = New Pen(Brushes.DeepSkyBlue)
                e.Graphics.DrawLine(p, 0, 0, Width - 1, 0)
                e.Graphics.DrawLine(p, 0, Height - 1, Width - 1, Height - 1)
            End Using
        End If

        If m_CheckBox AndAlso m_ChkCanPaint Then
            DrawCheckBoxInternal(e.Graphics)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Imposta il checkbox nella cella della griglia
    ''' </summary>
    ''' <param name="Toggle">True inverti il test del controllo, False si basa sullo stato</param>
    ''' <param name="State"></param>
    ''' <returns>Risultato dell'impostazione - che poi e' lo stesso state passato su state=true</returns>
    Friend Function SetChkState(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal Toggle As Boolean, ByVal State As Boolean) As Boolean
        If Not m_CheckBox Then
            Return False
        End If
        If txTxt.ReadOnly Then
            Return Checked
        End If
        If CheckBeforeColEdit(ColumnIndex, RowIndex, ControlChars.NullChar) Then
            Dim g As SGrid
            Dim _R As Boolean = If(Toggle, Not Checked, State)
            If m_ValueItems IsNot Nothing AndAlso m_ValueItems.Count > 0 Then
                txTxt.Text = m_ValueItems.FindDisplayValue(_R).ToString
            Else
                txTxt.Text = If(_R, "1", "0")
            End If
            txTxt.SelectAll()
            g = TryCast(m_DGVControl, SGrid)
            If g IsNot Nothing Then
                g.ForceCellCommit()
            End If
        End If
        Return Checked
    End Function
#End Region

    '''-------------------------------------------------------------------------
    ''' <summary>
    ''' Handles the event OnMouseClick: toggles the checkbox state on a left click
    ''' </summary>
    ''' <param name="e">Eventarguments for click</param>
    ''' <remarks></remarks>
    '''-------------------------------------------------------------------------
    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A left click toggles the checkbox only when the cell is editable. Any other click keeps
        ' the base behaviour.
        If m_CheckBox AndAlso Not txTxt.ReadOnly AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Dim _C As Integer = -1
            Dim _R As Integer = -1
            If Not IsNothing(m_DGVControl) Then
                _R = m_DGVControl.CurrentCellAddress.Y
                _C = m_DGVControl.CurrentCellAddress.X
            End If
            SetChkState(_R, _C, True, False)
        Else
            MyBase.OnMouseClick(e)
        End If
    End Sub

End Class
