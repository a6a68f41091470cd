' Keeps a grid column's editing settings and pushes them into a shared SGridEditor, and maps a
' per-column style object onto the column's DefaultCellStyle. Each setting setter that affects
' editing calls ReloadEditor, which copies the column's flags, drop-down, value items and date
' format onto the attached editor, combined with grid state. Joining a grid creates the style
' object, whose AttributeChanged events become DefaultCellStyle changes. Changes to the value-item
' list also reload the editor. Text and Value read and write the current row's cell through the
' owning grid. Option Compare Text makes every string comparison and Select Case here
' case-insensitive.
Option Compare Text

Imports System.Windows.Forms.DataGridView
Imports System.Windows.Forms.DataGridView.HitTestInfo

Public Class SGridColumn : Inherits DataGridViewColumn
#Disable Warning BC40000 ' Tüüp või liige on aegunud. Lisateabe saamiseks lülitage suvand Vaata nõuannet sisse.
    ''' <summary>
    ''' m_Locked is written both by the Locked property, which reloads the editor, and by the
    ''' style's "Locked" attribute, which does not.
    ''' </summary>
    Private m_Button, m_CBButton, m_Locked As Boolean
    ''' <summary>
    ''' WithEvents ties m_ValueItems_ItemsChanged to whatever list is stored here, including the one
    ''' the ValueItems getter creates lazily.
    ''' </summary>
    Private WithEvents m_ValueItems As SGValueItems
    ''' <summary>
    ''' WithEvents moves the AttributeChanged handler to each new style object that
    ''' OnDataGridViewChanged assigns.
    ''' </summary>
    Private WithEvents m_Style As SGridStyle
    ''' <summary>
    ''' When this is Nothing, ReloadEditor does nothing, so settings changed while no editor is
    ''' attached are only stored on the column.
    ''' </summary>
    Private m_Editor As SGridEditor
    Private m_AutoDropDown As Boolean
    Friend Property Editor() As SGridEditor
        Get
            Return m_Editor
        End Get
        Set(value As SGridEditor)
            m_Editor = value
        End Set
    End Property

    ''' <summary>
    ''' When an editor is attached, the column must belong to an SGrid with a current row, because
    ''' the grid's Locked flag and CurrentRow are read without checks.
    ''' </summary>
    Private Sub ReloadEditor()
        If m_Editor Is Nothing Then Exit Sub
        Dim sg As SGrid = CType(Me.DataGridView, SGrid)
        ' Layout is suspended so the many property assignments below are applied as one batch.
        m_Editor.SuspendLayout()
        m_Editor.Button = Me.Button
        m_Editor.CBButton = Me.ComboButton
        ' The editor is read-only if either the column or the whole grid is locked.
        m_Editor.[ReadOnly] = Me.Locked Or sg.Locked
        ' The button shows when a drop-down exists, or when there are value items and the column
        ' is not a checkbox. With no DropDown and 3 value items, CheckBox False gives True and
        ' CheckBox True gives False.
        m_Editor.DD_ShowDDButton = If(IsNothing(Me.DropDown) AndAlso (Not Me.hasValueItems OrElse Me.CheckBox), False, True)
        m_Editor.DD_DropDown = Me.DropDown
        m_Editor.SE_DropTree = Me.DropTree

        ' SelBookmarks is keyed by data row, so this marks whether the edited row is among the
        ' selected rows.
        m_Editor.IsOnSelectedRow = sg.SelBookmarks.ContainsKey(sg.DBRowNum(sg.CurrentRow.Index))

        ' An existing but empty list reaches the editor as Nothing, the same as no list at all.
        If hasValueItems Then
            m_Editor.VI_ValueItems = Me.ValueItems
        Else
            m_Editor.VI_ValueItems = Nothing
        End If

        m_Editor.AllowComboEdit = Me.AllowComboEdit
        m_Editor.AutoCompletion = Me.AutoCompletion
        m_Editor.AutoDropDown = Me.AutoDropDown
        m_Editor.CheckBox = Me.CheckBox
        m_Editor.DateFormat = Me.DateFormat
        m_Editor.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Only the reference is dropped. The editor itself is not disposed here.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If m_Editor IsNot Nothing Then
            m_Editor = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Public Properties
    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set
            ' A null template passes. Any other template must be an SGridCell or derive from it.
            If (Value IsNot Nothing) AndAlso Not GetType(SGridCell).IsAssignableFrom(Value.[GetType]()) Then
                Throw New InvalidCastException("Must be a SGridCell")
            End If
            MyBase.CellTemplate = Value
        End Set
    End Property


    ''' <summary>
    ''' Every column starts with an SGridCell template, an empty filter text and focus allowed.
    ''' </summary>
    Public Sub New()
        MyBase.New(New SGridCell)
        m_FilterText = ""
        AllowFocus = True
    End Sub

    ''' <summary>
    ''' Runs when the column is added to or removed from a grid. A detached column has no Style, and
    ''' each attach builds a fresh one from the grid's Styles under the name "Normal".
    ''' </summary>
    Protected Overrides Sub OnDataGridViewChanged()
        MyBase.OnDataGridViewChanged()

        If Me.DataGridView Is Nothing Then
            m_Style = Nothing
        Else
            ' CType throws if the host grid is not an SGrid.
            m_Style = New SGridStyle(CType(Me.DataGridView, SGrid).Styles, "Normal", True)
        End If
    End Sub

    ''' <summary>
    ''' A host that is not an SGrid makes CType throw. The exception is caught and Nothing is
    ''' returned, and a detached column also yields Nothing.
    ''' </summary>
    Public ReadOnly Property SGrid() As SGrid
        Get
            Try
                Return CType(Me.DataGridView, SGrid)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A detached column counts as having no filter bar.
    ''' </summary>
    Private ReadOnly Property hasFilterBar() As Boolean
        Get
            If IsNothing(Me.SGrid) Then Return False

            Return Me.SGrid.FilterBar
        End Get
    End Property

    ''' <summary>
    ''' Unlike ValueItems, this never creates the list. It is True only when a list exists with at
    ''' least one item.
    ''' </summary>
    Public ReadOnly Property hasValueItems() As Boolean
        Get
            Return Not IsNothing(m_ValueItems) AndAlso m_ValueItems.Count > 0
        End Get
    End Property

    Public Overloads Property Alignment() As DataGridViewContentAlignment
        Get
            Return DefaultCellStyle.Alignment
        End Get
        Set
            DefaultCellStyle.Alignment = Value
        End Set
    End Property

    Private _AllowFocus As Boolean
    Public Property AllowFocus() As Boolean
        Get
            Return _AllowFocus
        End Get
        Set(ByVal value As Boolean)
            _AllowFocus = value
        End Set
    End Property


    ''' <summary>
    ''' Shadows the base member, so the name is only an alias for Resizable.
    ''' </summary>
    Public Shadows Property AllowSizing() As DataGridViewTriState
        Get
            Return Me.Resizable
        End Get
        Set(ByVal value As DataGridViewTriState)
            Me.Resizable = value
        End Set
    End Property


    Private _AllowComboEdit As Boolean
    Public Property AllowComboEdit() As Boolean
        Get
            Return _AllowComboEdit
        End Get
        Set(ByVal value As Boolean)
            _AllowComboEdit = value
        End Set
    End Property


    Private _AutoCompletion As Boolean
    Public Property AutoCompletion() As Boolean
        Get
            Return _AutoCompletion
        End Get
        Set(ByVal value As Boolean)
            _AutoCompletion = value
        End Set
    End Property


    Private _AllowAutoDrop As Boolean
    Public Overloads Property AllowAutoDrop() As Boolean
        Get
            Return _AllowAutoDrop
        End Get
        Set(ByVal value As Boolean)
            _AllowAutoDrop = value
        End Set
    End Property

    Private _ForceAutoDrop As Boolean?
    Public Overloads Property ForceAutoDrop() As Boolean?
        Get
            Return _ForceAutoDrop
        End Get
        Set(value As Boolean?)
            _ForceAutoDrop = value
        End Set
    End Property

    ''' <summary>
    ''' The settings are checked in order. AllowAutoDrop False always gives False, a set
    ''' ForceAutoDrop comes next, and the grid-wide gAutoDropdown is used last. For example,
    ''' AllowAutoDrop True with ForceAutoDrop False gives False even when the grid says True.
    ''' Reaching the last step requires an SGrid.
    ''' </summary>
    Public Overloads ReadOnly Property AutoDropDown() As Boolean
        Get
            If Not AllowAutoDrop Then Return False

            If ForceAutoDrop IsNot Nothing Then
                ' ForceAutoDrop is known to be non-null here, so converting Boolean? to Boolean is
                ' defined.
                Return ForceAutoDrop
            End If

            Return SGrid.gAutoDropdown
        End Get
    End Property

    Public Overloads Property Button() As Boolean
        Get
            Return m_Button
        End Get
        Set(ByVal value As Boolean)
            m_Button = value
            ReloadEditor()
        End Set
    End Property


    Private _ButtonPicture As Object

    <Obsolete("Not implemented")>
    Public Property ButtonPicture() As Object
        Get
            Return _ButtonPicture
        End Get
        Set(ByVal value As Object)
            _ButtonPicture = value
        End Set
    End Property

    Public Overloads Property Caption() As String
        Get
            Return Me.HeaderText
        End Get
        Set(ByVal value As String)
            Me.HeaderText = value
        End Set
    End Property

    ''' <summary>
    ''' Same as the base Index, which is -1 while the column is not in a grid.
    ''' </summary>
    Public ReadOnly Overloads Property ColIndex() As Integer
        Get
            Return Index
        End Get
    End Property


    Private m_CheckBox As Boolean
    Public Overloads Property CheckBox() As Boolean
        Get
            Return m_CheckBox
        End Get
        Set(ByVal value As Boolean)
            m_CheckBox = value
            ReloadEditor()
        End Set
    End Property

    Public Overloads Property ComboButton() As Boolean
        Get
            Return m_CBButton
        End Get
        Set(ByVal value As Boolean)
            m_CBButton = value
            ReloadEditor()
        End Set
    End Property

    Private _DataChanged As Boolean

    <Obsolete("Veeru DataChanged tuleb asendada jooksva celli DataChanged'iga")>
    Public Overloads Property DataChanged As Boolean
        Get
            Return _DataChanged
        End Get
        Set(value As Boolean)
            _DataChanged = value
        End Set
    End Property

    ' Veeru Id
    Public Property DataField As String
        Get
            Return MyBase.DataPropertyName
        End Get
        Set(value As String)
            MyBase.DataPropertyName = value
            ' The name follows a non-empty new field name. Setting "" keeps an existing name.
            ' Because of Option Compare Text, "Price" to "price" counts as equal, so Name is not
            ' changed and the grid is not notified.
            If Me.Name = "" OrElse (Me.Name <> value AndAlso value <> "") Then
                Me.Name = value
                If Not Me.DataGridView Is Nothing Then
                    Dim sg = TryCast(Me.DataGridView, SGrid)
                    If Not sg Is Nothing Then
                        ' The grid is told only when the column's Name actually changed.
                        sg.NotifyColumnChanged()
                    End If
                End If
            End If
        End Set
    End Property


    Private _DataWidth As Integer
    Public Property DataWidth() As Integer
        Get
            Return _DataWidth
        End Get
        Set(ByVal value As Integer)
            _DataWidth = value
        End Set
    End Property


    Private m_DateFormat As String
    Public Overloads Property DateFormat() As String
        Get
            Return m_DateFormat
        End Get
        Set(ByVal value As String)
            m_DateFormat = value
            ReloadEditor()
        End Set
    End Property

    Public DesignWidth As Integer

    Private m_DropDown As SGridDropDown
    Public Overloads Property DropDown() As SGridDropDown
        Get
            Return m_DropDown
        End Get
        Set(ByVal value As SGridDropDown)
            ' The drop-down is tied to this column's current Index and to row -1. If the column is
            ' not yet in a grid, the recorded index is -1.
            m_DropDown = value
            If m_DropDown IsNot Nothing Then
                m_DropDown.DD_AttachedToColumn = Index
                m_DropDown.DD_AttachedToRow = -1
            End If
            ReloadEditor()
        End Set
    End Property

    Private m_DropTree As Boolean
    Public Property DropTree() As Boolean
        Get
            Return m_DropTree
        End Get
        Set(value As Boolean)
            m_DropTree = value
            ReloadEditor()
        End Set
    End Property

    Private _EditMask As String
    Public Overloads Property EditMask() As String
        Get
            Return _EditMask
        End Get
        Set(ByVal value As String)
            _EditMask = value
        End Set
    End Property


    Private _EditMaskUpdate As Boolean
    Public Overloads Property EditMaskUpdate() As Boolean
        Get
            Return _EditMaskUpdate
        End Get
        Set(ByVal value As Boolean)
            _EditMaskUpdate = value
        End Set
    End Property


    Private _FetchStyle As Boolean
    Public Property FetchStyle() As Boolean
        Get
            Return _FetchStyle
        End Get
        Set(ByVal value As Boolean)
            _FetchStyle = value
        End Set
    End Property

    Private m_FilterText As String
    Public Property FilterText() As String
        Get
            ' Without a filter bar the getter returns "" and the setter drops the value, so text
            ' set while the bar is off is lost.
            If Me.hasFilterBar Then Return m_FilterText
            Return ""
        End Get
        Set(ByVal value As String)
            If Me.hasFilterBar Then m_FilterText = value
        End Set
    End Property

    Private _FooterAlignment As DataGridViewContentAlignment
    Public Overloads Property FooterAlignment() As DataGridViewContentAlignment
        Get
            Return _FooterAlignment
        End Get
        Set(ByVal value As DataGridViewContentAlignment)
            _FooterAlignment = value
        End Set
    End Property


    Private _FooterText As String
    Public Overloads Property FooterText() As String
        Get
            Return _FooterText
        End Get
        Set(ByVal value As String)
            _FooterText = value
        End Set
    End Property


    Private _HeadBackColor As Color
    Public Overloads Property HeadBackColor() As Color
        Get
            Return _HeadBackColor
        End Get
        Set(ByVal value As Color)
            _HeadBackColor = value
        End Set
    End Property


    Private _HeadForeColor As Color
    Public Overloads Property HeadForeColor() As Color
        Get
            Return _HeadForeColor
        End Get
        Set(ByVal value As Color)
            _HeadForeColor = value
        End Set
    End Property

    Public ReadOnly Overloads Property Left() As Integer
        Get
            ' Left and Top use the visible part of the column's display rectangle, so they require
            ' an SGrid host.
            Return SGrid.GetColumnDisplayRectangle(Index, True).Left
        End Get
    End Property

    Public Overloads Property Locked() As Boolean
        Get
            Return m_Locked
        End Get
        Set(ByVal value As Boolean)
            m_Locked = value
            ReloadEditor()
        End Set
    End Property

    Public Overloads Property NumberFormat() As String
        Get
            Return DefaultCellStyle.Format
        End Get
        Set(ByVal value As String)
            DefaultCellStyle.Format = value
        End Set
    End Property

    Public ReadOnly Overloads Property Style() As SGridStyle
        Get
            Return m_Style
        End Get
    End Property

    ''' <summary>
    ''' The source is chosen in order. With no current row the result is "". Next comes the attached
    ''' editor's text, then the grid's SCells in cell-based mode, and otherwise the cell's
    ''' EditedFormattedValue, which includes uncommitted edits.
    ''' </summary>
    Shadows Property Text() As String
        Get
            If Me.SGrid.CurrentRow Is Nothing Then Return ""

            If m_Editor IsNot Nothing Then Return m_Editor.Text
            If Me.SGrid.CellBased Then
                Return Me.SGrid.SCells(Index, Me.SGrid.CurrentRow.Index).Text
            Else
                Dim o = Me.SGrid.CurrentRow.Cells(Index).EditedFormattedValue
                If o Is Nothing Then Return ""
                Return o.ToString()
            End If
        End Get
        Set(ByVal value As String)
            If Me.SGrid.CurrentRow Is Nothing Then Exit Property

            If m_Editor IsNot Nothing Then
                m_Editor.Text = value
            ElseIf Me.SGrid.CellBased Then
                Me.SGrid.SCells(Index, Me.SGrid.CurrentRow.Index).Text = value
            Else
                ' The string is stored as the cell's raw Value, not parsed through the cell's
                ' format.
                Me.SGrid.CurrentRow.Cells(Index).Value = value
            End If
        End Set
    End Property

    Public ReadOnly Overloads Property Top() As Integer
        Get
            Return Me.SGrid.GetColumnDisplayRectangle(Index, True).Top
        End Get
    End Property


    ''' <summary>
    ''' Unlike Text, this does not check for a current row, so the grid must have one.
    ''' </summary>
    Public Overloads Property Value() As Object
        Get
            Return Me.SGrid.CurrentRow.Cells(Index).Value
        End Get
        Set(ByVal value As Object)
            Me.SGrid.CurrentRow.Cells(Index).Value = value
        End Set
    End Property

    Public ReadOnly Property ValueItems As SGValueItems
        Get
            ' Creating the list here also attaches the ItemsChanged handler through WithEvents.
            If m_ValueItems Is Nothing Then
                m_ValueItems = New SGValueItems
            End If

            Return m_ValueItems
        End Get
    End Property

#Enable Warning BC40000 ' Tüüp või liige on aegunud. Lisateabe saamiseks lülitage suvand Vaata nõuannet sisse.

    ''' <summary>
    ''' Turns a style attribute change into the matching DefaultCellStyle setting. Attribute names
    ''' are compared case-insensitively.
    ''' </summary>
    Private Sub m_Style_AttributeChanged(ByVal sender As Object, ByVal e As StyleChangeEventArgs) Handles m_Style.AttributeChanged
        Dim fst As FontStyle

        ' The current font styles are captured first, so a change to one flag keeps the others. A
        ' font attribute starts from the font the column shows when it has none of its own yet.
        ' Mono gives a column's inherited style no font; the grid's font is the one shown there.
        If e.AttrName.StartsWith("Font") AndAlso Me.DefaultCellStyle.Font Is Nothing Then Me.DefaultCellStyle.Font = If(SGrid.s_OnMono AndAlso InheritedStyle.Font Is Nothing, DataGridView.Font, InheritedStyle.Font)
        ' With no font available, fst stays at its default of no style flags.
        If Me.DefaultCellStyle.Font IsNot Nothing Then fst = Me.DefaultCellStyle.Font.Style
        Select Case e.AttrName
            Case "BackColor"
                Me.DefaultCellStyle.BackColor = CType(e.AttrValue, Color)
            Case "ForeColor"
                Me.DefaultCellStyle.ForeColor = CType(e.AttrValue, Color)
            ' BorderColor is accepted but has no effect on the column.
            Case "BorderColor"
            Case "Font"
                Me.DefaultCellStyle.Font = CType(e.AttrValue, Font)
            Case "Font_Bold"
                If CBool(e.AttrValue) Then
                    fst = fst Or FontStyle.Bold
                Else
                    fst = fst And Not FontStyle.Bold
                End If
                ' Font(prototype, style) keeps the family and size and replaces only the style
                ' flags.
                Me.DefaultCellStyle.Font = New Font(Me.DefaultCellStyle.Font, fst)
            Case "Font_Italic"
                If CBool(e.AttrValue) Then
                    fst = fst Or FontStyle.Italic
                Else
                    fst = fst And Not FontStyle.Italic
                End If
                Me.DefaultCellStyle.Font = New Font(Me.DefaultCellStyle.Font, fst)
            Case "Font_Name"
                ' The whole font is taken from the sending style object rather than from
                ' AttrValue.
                Me.DefaultCellStyle.Font = CType(sender, SGridStyle).Font
            Case "Font_Size"
                ' The font is rebuilt from its name, the new size and the captured style flags, so
                ' bold or italic survive a size change.
                Me.DefaultCellStyle.Font = New Font(Me.DefaultCellStyle.Font.Name, CType(e.AttrValue, Single), fst)
            Case "Font_Strikethrough"
                If CBool(e.AttrValue) Then
                    fst = fst Or FontStyle.Strikeout
                Else
                    fst = fst And Not FontStyle.Strikeout
                End If
                Me.DefaultCellStyle.Font = New Font(Me.DefaultCellStyle.Font, fst)
            Case "Locked"
                ' Only the field is set, without ReloadEditor. The editor's ReadOnly catches up at
                ' the next setting that reloads it.
                m_Locked = CBool(e.AttrValue)
            Case "Alignment"
                ' AttrValue is converted to an integer first and then cast to the alignment
                ' enumeration.
                Me.DefaultCellStyle.Alignment = CType(CInt(e.AttrValue), DataGridViewContentAlignment)
        End Select
    End Sub

    ''' <summary>
    ''' Reloading here keeps DD_ShowDDButton and VI_ValueItems in step when the list becomes empty
    ''' or gets its first item.
    ''' </summary>
    Private Sub m_ValueItems_ItemsChanged(sender As Object, e As EventArgs) Handles m_ValueItems.ItemsChanged
        ReloadEditor()
    End Sub

End Class 'SGridColumn
