' Makes a DataGridView text cell carry its own editing settings (buttons, check box, drop-down,
' value items, date format, locks, auto-drop) and hand them to the SGridEditor that edits it.
' InitializeEditingControl fills the editor from the cell when the grid is CellBased, or else from
' the owning SGridColumn, and remembers the editor on whichever one supplied the settings. While
' the cell holds that editor, most setters call ReloadEditor so changes reach it at once;
' DetachEditingControl and Dispose drop the reference again. Separately, style attribute events
' from the cell's SGridStyle are translated into its DataGridViewCellStyle.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms

Public Class SGridCell : Inherits DataGridViewTextBoxCell
    Private m_DataField As String

    Private m_Button As Boolean
    Private m_CBButton As Boolean
    Private m_Locked As Boolean
    ''' <summary>
    ''' Created on first read of ValueItems; WithEvents lets any ItemsChanged on it re-push the
    ''' settings to an open editor.
    ''' </summary>
    Private WithEvents m_ValueItems As SGValueItems
    ''' <summary>
    ''' Replaced each time the cell changes grid; being WithEvents, reassigning it moves the
    ''' AttributeChanged handler to the new style automatically.
    ''' </summary>
    Private WithEvents m_Style As SGridStyle
    ''' <summary>
    ''' Set only by the Editor property, which InitializeEditingCtrl uses in CellBased mode; Nothing
    ''' means no live editor, and ReloadEditor, Text and PositionEditingControl all test for that.
    ''' </summary>
    Private m_Editor As SGridEditor
    Private m_DateFormat As String
    Private m_DropDown As SGridDropDown
    Private m_DropTree As Boolean
    Private m_AutoDropDown As Boolean
    Private m_CheckBox As Boolean
    '
    ' config
    '
    Public Property DataField() As String
        Get
            Return m_DataField
        End Get
        Set(ByVal Value As String)
            m_DataField = Value
        End Set
    End Property


    ''' <summary>
    ''' Copies the cell's current settings onto its attached editor and does nothing when none is
    ''' attached. The assignments match the CellBased branch of InitializeEditingControl, so a
    ''' setting added to one must be added to the other. It assumes the cell sits in an SGrid
    ''' whenever an editor is attached.
    ''' </summary>
    Private Sub ReloadEditor()
        If m_Editor Is Nothing Then Exit Sub
        Dim dgv = DirectCast(DataGridView, SGrid)
        '   try to set properties, at least once, at best several times...
        '   there are other places where this is intended to be reset
        m_Editor.Button = Button
        m_Editor.CBButton = ComboButton
        ' The editor is read-only if either the cell or the whole grid is locked.
        m_Editor.ReadOnly = Locked Or dgv.Locked
        ' The drop button shows unless there is no DropDown and the cell either has no value items
        ' or is a check box. Example: no DropDown, three value items, CheckBox False gives
        ' Not(True AndAlso False) = True, shown; with CheckBox True it gives Not(True AndAlso
        ' True) = False, hidden.
        m_Editor.DD_ShowDDButton = Not ((IsNothing(DropDown)) AndAlso (Not hasValueItems OrElse CheckBox))
        m_Editor.DD_DropDown = DropDown
        m_Editor.SE_DropTree = DropTree
        ' Testing hasValueItems first hands the editor Nothing for an empty list and avoids the
        ' lazy creation in the ValueItems getter.
        If hasValueItems Then
            m_Editor.VI_ValueItems = ValueItems
        Else
            m_Editor.VI_ValueItems = Nothing
        End If

        m_Editor.AllowComboEdit = AllowComboEdit
        m_Editor.AutoCompletion = AutoCompletion
        m_Editor.AutoDropDown = AutoDropDown
        m_Editor.CheckBox = CheckBox
        m_Editor.DateFormat = DateFormat
    End Sub

    ''' <summary>
    ''' Only the reference is dropped; the editor object itself is not disposed here.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_Editor IsNot Nothing Then
            m_Editor = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region "SGrid specific extentions"

    Private _AllowComboEdit As Boolean
    Private _AutoCompletion As Boolean
    Private _AllowAutoDrop As Boolean
    ''' <summary>
    ''' Nothing means no per-cell override, so AutoDropDown falls back to the grid-wide default.
    ''' </summary>
    Private _ForceAutoDrop As Boolean?
    Private _EditMask As String
    Private _EditMaskUpdate As Boolean
    Private _FetchStyle As Boolean

    ''' <summary>
    ''' Reading or writing Style gives the cell a style of its own, so using this property makes
    ''' HasStyle true.
    ''' </summary>
    Public Property Alignment As DataGridViewContentAlignment
        Get
            Return Me.Style.Alignment
        End Get
        Set(ByVal value As DataGridViewContentAlignment)
            Me.Style.Alignment = value
        End Set
    End Property

    ''' <summary>
    ''' This and the next three setters do not call ReloadEditor, so a change reaches an open editor
    ''' only at the next InitializeEditingControl or the next reload triggered by another setter.
    ''' </summary>
    Public Property AllowComboEdit As Boolean
        Get
            Return _AllowComboEdit
        End Get
        Set(value As Boolean)
            _AllowComboEdit = value
        End Set
    End Property

    Public Property AutoCompletion As Boolean
        Get
            Return _AutoCompletion
        End Get
        Set(value As Boolean)
            _AutoCompletion = value
        End Set
    End Property

    Public Property AllowAutoDrop As Boolean
        Get
            Return _AllowAutoDrop
        End Get
        Set(value As Boolean)
            _AllowAutoDrop = value
        End Set
    End Property

    Public Property ForceAutoDrop As Boolean?
        Get
            Return _ForceAutoDrop
        End Get
        Set(value As Boolean?)
            _ForceAutoDrop = value
        End Set
    End Property

    ''' <summary>
    ''' Example: AllowAutoDrop False gives False whatever else is set; AllowAutoDrop True with
    ''' ForceAutoDrop Nothing gives SGrid.gAutoDropdown; with ForceAutoDrop False it gives False.
    ''' </summary>
    Public ReadOnly Property AutoDropDown As Boolean
        Get
            If Not AllowAutoDrop Then
                Return False
            End If
            If ForceAutoDrop IsNot Nothing Then
                Return ForceAutoDrop
            End If
            Return SGrid.gAutoDropdown
        End Get
    End Property

    ''' <summary>
    ''' Each setter from here that calls ReloadEditor makes the change visible in an editor that is
    ''' already open on this cell.
    ''' </summary>
    Public Property Button As Boolean
        Get
            Return m_Button
        End Get
        Set(ByVal Value As Boolean)
            m_Button = Value
            ReloadEditor()
        End Set
    End Property
    Public Property CheckBox As Boolean
        Get
            Return m_CheckBox
        End Get
        Set(ByVal Value As Boolean)
            m_CheckBox = Value
            ReloadEditor()
        End Set
    End Property

    Public Property ComboButton As Boolean
        Get
            Return m_CBButton
        End Get
        Set(ByVal Value As Boolean)
            m_CBButton = Value
            ReloadEditor()

        End Set
    End Property

    Public Property DateFormat As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal Value As String)
            m_DateFormat = Value
            ReloadEditor()
        End Set
    End Property

    ''' <summary>
    ''' The cell's column and row indices are stamped on the drop-down at assignment time, so they
    ''' reflect where the cell is when this runs.
    ''' </summary>
    Public Property DropDown As SGridDropDown
        Get
            Return m_DropDown
        End Get
        Set(ByVal Value As SGridDropDown)
            m_DropDown = Value
            If Not m_DropDown Is Nothing Then
                m_DropDown.DD_AttachedToColumn = ColumnIndex
                m_DropDown.DD_AttachedToRow = RowIndex
            End If
            ReloadEditor()
        End Set
    End Property

    Public Property DropTree As Boolean
        Get
            Return m_DropTree
        End Get
        Set(ByVal Value As Boolean)
            m_DropTree = Value
            ReloadEditor()
        End Set
    End Property

    Public Property EditMask As String
        Get
            Return _EditMask
        End Get
        Set(ByVal value As String)
            _EditMask = value
        End Set
    End Property

    Public Property EditMaskUpdate As Boolean
        Get
            Return _EditMaskUpdate
        End Get
        Set(ByVal value As Boolean)
            _EditMaskUpdate = value
        End Set
    End Property

    Public Property FetchStyle As Boolean
        Get
            Return _FetchStyle
        End Get
        Set(ByVal value As Boolean)
            _FetchStyle = value
        End Set
    End Property

    ''' <summary>
    ''' The style's "Locked" attribute also writes m_Locked, but that path does not reload the
    ''' editor.
    ''' </summary>
    Public Property Locked As Boolean
        Get
            Return m_Locked
        End Get
        Set(ByVal Value As Boolean)
            m_Locked = Value
            ReloadEditor()
        End Set
    End Property

    ''' <summary>
    ''' The format string lives in the cell's own Style, so setting it also gives the cell a style
    ''' of its own.
    ''' </summary>
    Public Property NumberFormat As String
        Get
            Return MyBase.Style.Format
        End Get
        Set(ByVal Value As String)
            MyBase.Style.Format = Value
        End Set
    End Property

#Region "SGrid ValueItems"

    Private _OwnerDraw As Boolean

    <Obsolete("Milleks seda asja üldse näpitakse? Tuleb teisiti teha", False)>
    Public Property OwnerDraw As Boolean
        Get
            Return _OwnerDraw
        End Get
        Set(ByVal Value As Boolean)
            _OwnerDraw = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing while the cell is not part of an SGrid.
    ''' </summary>
    Public ReadOnly Property SGStyle As SGridStyle
        Get
            Return Me.m_Style
        End Get
    End Property

#End Region

#Region "DataGridView things"

    ''' <summary>
    ''' While the cell's editor is attached this reads and writes the editor's uncommitted text;
    ''' otherwise it uses EditedFormattedValue and Value. In column mode the editor is held by the
    ''' column, so this falls to the second path.
    ''' </summary>
    Public Property Text As String
        Get
            If m_Editor IsNot Nothing Then
                Return m_Editor.Text
            Else
                Return EditedFormattedValue.ToString
            End If
        End Get
        Set(ByVal value As String)
            If m_Editor IsNot Nothing Then
                m_Editor.Text = value
            Else
                Me.Value = value
            End If
        End Set
    End Property

#End Region

#Region "ValueItems Handling"

    ''' <summary>
    ''' Reading this allocates an empty list on a cell that had none; use hasValueItems to test
    ''' without allocating.
    ''' </summary>
    Public ReadOnly Property ValueItems As SGValueItems
        Get
            If m_ValueItems Is Nothing Then
                m_ValueItems = New SGValueItems
            End If
            Return m_ValueItems
        End Get
    End Property

    ''' <summary>
    ''' Any change to the items re-pushes all settings, so an open editor sees the new list.
    ''' </summary>
    Private Sub m_ValueItems_ItemsChanged(sender As Object, e As EventArgs) Handles m_ValueItems.ItemsChanged
        ReloadEditor()
    End Sub

    Public ReadOnly Property hasValueItems As Boolean
        Get
            If IsNothing(m_ValueItems) OrElse m_ValueItems.Count <= 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
#End Region
#End Region
#Region "SGridEditor"

    ''' <summary>
    ''' A plain assignment; unlike the other setters it does not push settings, because
    ''' InitializeEditingControl has already set them on the editor.
    ''' </summary>
    Friend Property Editor As SGridEditor
        Get
            Return m_Editor
        End Get
        Set(ByVal Value As SGridEditor)
            m_Editor = Value
        End Set
    End Property

#End Region
#Region "Style Handling"

    ''' <summary>
    ''' Like SGridColumn, a cell gets its own style, based on the grid's "Normal" style, when it
    ''' joins an SGrid, and drops it when it leaves.
    ''' </summary>
    Protected Overrides Sub OnDataGridViewChanged()
        MyBase.OnDataGridViewChanged()
        Dim grid As SGrid = TryCast(DataGridView, SGrid)
        ' Leaving an SGrid, or joining a plain DataGridView, leaves the cell without an
        ' SGridStyle.
        m_Style = If(grid Is Nothing, Nothing, New SGridStyle(grid.Styles, "Normal", True))
    End Sub

    Private Sub m_Style_AttributeChanged(sender As Object, e As StyleChangeEventArgs) Handles m_Style.AttributeChanged
        Dim Bold As FontStyle
        ' A font attribute starts from the font the cell shows when it has none of its own yet.
        If e.AttrName.StartsWith("Font") AndAlso Style.Font Is Nothing Then Style.Font = InheritedStyle.Font
        ' Bold holds the whole FontStyle flag set, taken from the cell's own font if it has one,
        ' else from the inherited font; the Font_ cases below add or clear one flag and rebuild
        ' the font from it.
        Bold = If(HasStyle AndAlso Style.Font IsNot Nothing, Style.Font.Style, InheritedStyle.Font.Style)

        Select Case e.AttrName
            Case "BackColor"
                Me.Style.BackColor = CType(e.AttrValue, Color)
            Case "ForeColor"
                Me.Style.ForeColor = CType(e.AttrValue, Color)
            Case "BorderColor"
            Case "Font"
                Me.Style.Font = CType(e.AttrValue, Font)
            Case "Font_Bold"
                If CBool(e.AttrValue) Then
                    Bold = Bold Or FontStyle.Bold
                Else
                    ' Example: a font with Bold Or Italic and Font_Bold False leaves Italic only.
                    Bold = Bold And (Not FontStyle.Bold)
                End If
                Me.Style.Font = New Font(Me.Style.Font, Bold)
            Case "Font_Italic"
                If CBool(e.AttrValue) Then
                    Bold = Bold Or FontStyle.Italic
                Else
                    Bold = Bold And (Not FontStyle.Italic)
                End If
                Me.Style.Font = New Font(Me.Style.Font, Bold)
            Case "Font_Name"
                ' The name change is taken as the whole font of the sending style, not just its
                ' name.
                Me.Style.Font = CType(sender, SGridStyle).Font
            Case "Font_Size"
                ' The font is rebuilt from the current name and flags with the new size, so bold
                ' or italic already set survive.
                Me.Style.Font = New Font(Me.Style.Font.Name, CSng(e.AttrValue), Bold)
            Case "Font_Strikethrough"
                If CBool(e.AttrValue) Then
                    Bold = Bold Or FontStyle.Strikeout
                Else
                    Bold = Bold And (Not FontStyle.Strikeout)
                End If
                Me.Style.Font = New Font(Me.Style.Font, Bold)
            Case "Locked"
                ' The field is written directly, bypassing the Locked setter and its ReloadEditor.
                m_Locked = CBool(e.AttrValue)
            Case "Alignment"
                ' The value arrives as something convertible to Integer and is cast to the
                ' alignment enumeration.
                Me.Style.Alignment = CType(CInt(e.AttrValue), DataGridViewContentAlignment)
        End Select

    End Sub
#End Region

#Region "Inherited members"
    Public Overrides ReadOnly Property EditType As System.Type
        Get
            'return Type of the editing control that SGridCell uses
            Return GetType(SGridEditor)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType As System.Type
        Get
            'Set Value Type to String
            Return GetType(String)
        End Get
    End Property

    ''' <summary>
    ''' Mono parses the edited text with a converter for the type of the value the cell holds
    ''' (a Boolean rejects "1"); .NET parses it with the cell's ValueType, String.
    ''' </summary>
    Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As System.ComponentModel.TypeConverter, ByVal valueTypeConverter As System.ComponentModel.TypeConverter) As Object
        If SGrid.s_OnMono AndAlso valueTypeConverter Is Nothing Then valueTypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(ValueType)
        Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
    End Function

    ''' <summary>
    ''' Also the text an editor starts with when InitializeEditingControl gets no initial value.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultNewRowValue As Object
        Get
            Return ""
        End Get
    End Property

    Public Overrides Sub PositionEditingControl(ByVal setLocation As Boolean, ByVal setSize As Boolean, _
                                                ByVal cellBounds As Rectangle, ByVal cellClip As Rectangle, _
                                                ByVal cellStyle As DataGridViewCellStyle, _
                                                ByVal singleVerticalBorderAdded As Boolean, _
                                                ByVal singleHorizontalBorderAdded As Boolean, _
                                                ByVal isFirstDisplayedColumn As Boolean, _
                                                ByVal isFirstDisplayedRow As Boolean)
        MyBase.PositionEditingControl(setLocation, setSize, _
                                      cellBounds, cellClip, cellStyle, _
        singleVerticalBorderAdded, singleHorizontalBorderAdded, _
                                      isFirstDisplayedColumn, isFirstDisplayedRow)
        ' After the base sizes and places the editor, the editor re-runs its own layout for the
        ' new bounds.
        If m_Editor IsNot Nothing Then
            m_Editor.PerformLayout()
        End If
    End Sub

    ''' <summary>
    ''' Both the column's and the cell's editor references are cleared first, so ReloadEditor and
    ''' Text stop targeting a control that is being detached.
    ''' </summary>
    Public Overrides Sub DetachEditingControl()
        Dim SGCol As SGridColumn = CType(OwningColumn, SGridColumn)
        If SGCol IsNot Nothing AndAlso SGCol.Editor IsNot Nothing Then
            SGCol.Editor = Nothing
        End If

        If m_Editor IsNot Nothing Then
            m_Editor = Nothing
        End If

        If DataGridView.EditingControl IsNot Nothing Then
            ' Mono removes the editing control that has the focus and gives the focus to no control.
            Dim keepKeyboard As Boolean = SGrid.s_OnMono AndAlso DataGridView.EditingControl.ContainsFocus
            MyBase.DetachEditingControl()
            ' Puts the keyboard focus back on the grid after Mono leaves no control focused.
            If keepKeyboard Then DataGridView.Focus()
        End If
    End Sub

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, _
                                                  ByVal initialFormattedValue As Object, _
                                                  ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)
        Dim ctl As SGridEditor
        Dim Col As SGridColumn

        ' Layout is suspended only around the base call, which may re-enter this method.
        Me.DataGridView.EditingControl.SuspendLayout()

        'on the next line also leads to  "InitializeEditingControl", quite possibly again...
        'also the Style is created in GetFormattedValue, because FormatProvider is needed there
        'during InitializeEditingControl the Style Object is just copied and not created...

        'this very much leads to a code spiral (i.e. reenter to InitializeEditingControl)
        'this seems to keep repetitive if the control is added to some other row that has never been entered...
        'bizarre to trace the problem down... The question is when "else if null" (below the behavior changes and then flutters..)
        'likely the differing behaviors below are one trigger for reentering InitializeEditingControl
        ' Mono's DataGridViewTextBoxCell puts a text box of its own in place of the grid's editing
        ' control here (and disposes the SGridEditor), so its base is called only on .NET.
        If Not SGrid.s_OnMono Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)

        Me.DataGridView.EditingControl.ResumeLayout()

        ' Relies on EditType having made the grid create an SGridEditor.
        ctl = CType(Me.DataGridView.EditingControl, SGridEditor)
        ' The editor's own initialization runs before any setting is copied onto it.
        ctl.InitializeEditingControl()

        'Set the value of the editing control initial value  of SGridCell
        Col = CType(OwningColumn, SGridColumn)
        Dim dgv As SGrid = DirectCast(DataGridView, SGrid)

        'Value Item
        If dgv.CellBased Then
            ' In CellBased mode the settings come from this cell, and the editor is stored on the
            ' cell so later setters and value item changes reach it.
            ctl.SuspendLayout()
            ctl.Button = Me.Button
            ctl.CBButton = Me.ComboButton
            ' Equivalent to Locked Or dgv.Locked, as in ReloadEditor.
            ctl.ReadOnly = Not (Locked = False AndAlso dgv.Locked = False)
            ctl.DD_ShowDDButton = Not ((IsNothing(Me.DropDown)) AndAlso (Not Me.hasValueItems OrElse Me.CheckBox))
            ctl.DD_DropDown = Me.DropDown
            ctl.SE_DropTree = Me.DropTree

            If hasValueItems Then
                ctl.VI_ValueItems = ValueItems
            Else
                ctl.VI_ValueItems = Nothing
            End If

            ctl.AllowComboEdit = AllowComboEdit
            ctl.AutoCompletion = AutoCompletion
            ctl.AutoDropDown = AutoDropDown
            ctl.CheckBox = CheckBox
            ctl.DateFormat = DateFormat

            Editor = ctl
            ctl.ResumeLayout()
        Else
            ' Otherwise the settings come from the owning column, and the editor is stored on the
            ' column, leaving the cell's own reference Nothing.
            ctl.SuspendLayout()
            ctl.Button = Col.Button
            ctl.CBButton = Col.ComboButton

            ' An active filter makes the editor writable even when column or grid is locked.
            ' Example: grid Locked True, FilterActive True gives Not(True) = False, editable.
            ctl.ReadOnly = Not (dgv.FilterActive OrElse (Col.Locked = False AndAlso dgv.Locked = False))
            ctl.DD_ShowDDButton = Not ((IsNothing(Col.DropDown)) AndAlso (Not Col.hasValueItems OrElse Col.CheckBox))
            ' This needs a current row. SelBookmarks is keyed by data row.
            ctl.IsOnSelectedRow = dgv.SelBookmarks.ContainsKey(dgv.DBRowNum(dgv.CurrentRow.Index))
            ' The drop-down and drop tree settings come from the column as well, so a drop-down
            ' set on this cell is not used in this mode.
            ctl.DD_DropDown = Col.DropDown
            ctl.SE_DropTree = Col.DropTree

            If Col.hasValueItems Then
                ctl.VI_ValueItems = Col.ValueItems
            Else
                ctl.VI_ValueItems = Nothing
            End If

            ctl.AllowComboEdit = Col.AllowComboEdit
            ctl.AutoCompletion = Col.AutoCompletion
            ctl.AutoDropDown = Col.AutoDropDown

            ctl.CheckBox = Col.CheckBox

            ctl.DateFormat = Col.DateFormat

            ' DetachEditingControl clears this reference again.
            Col.Editor = ctl

            ctl.ResumeLayout()

        End If

        ' A null initial value becomes DefaultNewRowValue, an empty string, so the editor always
        ' receives a String.
        If initialFormattedValue Is Nothing Then
            ctl.Value = CStr(DefaultNewRowValue)
        Else
            ctl.Value = CType(initialFormattedValue, String)
        End If
    End Sub


#End Region
End Class
