' Defines event-argument classes that carry grid cell, row, selection, style, search and fetch
' details to handlers, most adding a Bookmark object alongside the DataGridView's column and row
' indexes. Many constructors take an existing DataGridView event-args object and copy its indexes
' into the new object, together with the bookmark passed in. Where the source carries more, such
' as a context menu or a formatted value, that is copied as well. Public fields such as
' ToolTipText, Cancel, RowCount, NewLocation or Data are left open for a handler to set.
' Friend-level classes carry key, drop-down and style-change data between the grid's own parts.
Option Compare Text

Public Class SGCellEventArgs
	Inherits DataGridViewCellEventArgs
	Public Bookmark As Object
	
	Public Sub New(ByVal e As DataGridViewCellEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		Bookmark = BKM
	End Sub
	
End Class

Public Class SGCellToolTipTextNeededEventArgs
	Inherits SGCellEventArgs
	Public ToolTipText As String
	
	Public Sub New(ByVal e As DataGridViewCellEventArgs, ByVal BKM As Object)
		MyBase.New(e, BKM)
	End Sub
	
End Class

Public Class SGCellContextMenuStripNeededEventArgs
	Inherits DataGridViewCellContextMenuStripNeededEventArgs
	Public Bookmark As Object
	
	Public Sub New(ByVal e As DataGridViewCellContextMenuStripNeededEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		' The base constructor takes only the column and row, so the menu already chosen for the
		' cell is copied across; without this a handler would start from no menu.
		ContextMenuStrip = e.ContextMenuStrip
		Bookmark = BKM
	End Sub
	
End Class

Public Class SGRowEventArgs
	Inherits DataGridViewRowEventArgs
	Public Bookmark As Object
	
	Public Sub New(ByVal e As DataGridViewRowEventArgs, ByVal BKM As Object)
		MyBase.New(e.Row)
		Bookmark = BKM
	End Sub
	
End Class

Public Class SGRowCancelEventArgs
	Inherits DataGridViewRowCancelEventArgs
	Public Bookmark As Object
	
	Public Sub New(ByVal e As DataGridViewRowCancelEventArgs, ByVal BKM As Object)
		MyBase.New(e.Row)
		Bookmark = BKM
	End Sub
	
End Class

Public Class SGCellCancelEventArgs
	Inherits DataGridViewCellCancelEventArgs
	Public Bookmark As Object
	
	Public Sub New(ByVal e As DataGridViewCellCancelEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		Bookmark = BKM
	End Sub
	
	''' <summary>
	''' These overloads build the same cancelable arguments from plain cell arguments, validating
	''' arguments or raw indexes. In every case only the column and row are copied, so a validating
	''' event's formatted value is not kept here.
	''' </summary>
	Public Sub New(ByVal e As DataGridViewCellEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		Bookmark = BKM
	End Sub
	
	Public Sub New(ByVal e As DataGridViewCellValidatingEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		Bookmark = BKM
	End Sub
	
	Friend Sub New(ByVal ColumnIndex As Integer, ByVal RowIndex As Integer, ByVal BKM As Object)
		MyBase.New(ColumnIndex, RowIndex)
		Bookmark = BKM
	End Sub
	
End Class

''' <summary>
''' Cancelable cell arguments that, unlike SGCellCancelEventArgs, keep the validating event's
''' FormattedValue in a field, so a handler can inspect the value being validated.
''' </summary>
Public Class SGCellValidatingEventArgs
	Inherits DataGridViewCellCancelEventArgs
	
	Public Bookmark As Object
	Public FormattedValue As Object
	
	Public Sub New(ByVal e As DataGridViewCellValidatingEventArgs, ByVal BKM As Object)
		MyBase.New(e.ColumnIndex, e.RowIndex)
		FormattedValue = e.FormattedValue
		Bookmark = BKM
	End Sub
	
End Class

Public Class SGRowColChangeEventArgs
	Inherits EventArgs
	
	''' <summary>
	''' LastCol, LastRow and LastBookmark describe the cell before the move; ColumnIndex, RowIndex
	''' and Bookmark describe the cell after it.
	''' </summary>
	Public LastCol, LastRow As Integer
	Public LastBookmark As Object
	Public ColumnIndex, RowIndex As Integer
	Public Bookmark As Object
	''' <summary>
	''' Stays NoAddNew unless it is set after construction.
	''' </summary>
	Public AddNewMode As SGridAddNewModeConstants = SGridAddNewModeConstants.NoAddNew
	
	Friend Sub New()
		MyBase.New()
	End Sub
	
	Public Sub New(ByVal e As DataGridViewCellEventArgs, ByVal LastColIndex As Integer, ByVal LastRowIndex As Integer, ByVal LastBKM As Object, ByVal NewBKM As Object)
		MyBase.New()
		ColumnIndex = e.ColumnIndex
		RowIndex = e.RowIndex
		LastCol = LastColIndex
		LastRow = LastRowIndex
		LastBookmark = LastBKM
		Bookmark = NewBKM
	End Sub
	
	Public Sub New(ByVal e As DataGridViewCellMouseEventArgs, ByVal LastColIndex As Integer, ByVal LastRowIndex As Integer, ByVal LastBKM As Object, ByVal NewBKM As Object)
		MyBase.New()
		ColumnIndex = e.ColumnIndex
		RowIndex = e.RowIndex
		LastCol = LastColIndex
		LastRow = LastRowIndex
		LastBookmark = LastBKM
		Bookmark = NewBKM
	End Sub
	
	''' <summary>
	''' A key move supplies both positions itself: the key's NewColIndex and NewRowIndex become the
	''' current cell, and its ColIndex and RowIndex become the last one.
	''' </summary>
	Friend Sub New(ByVal e As SGInternalKeyEventArgs, ByVal LastBKM As Object, ByVal NewBKM As Object)
		MyBase.New()
		ColumnIndex = e.NewColIndex
		RowIndex = e.NewRowIndex
		LastCol = e.ColIndex
		LastRow = e.RowIndex
		LastBookmark = LastBKM
		Bookmark = NewBKM
	End Sub
	
	
End Class

Public Class SGFetchStyleEventArgs
	Inherits EventArgs
	Public ColumnIndex As Integer
	Public RowIndex As Integer
	Public Bookmark As Object
	Private m_Style As SGridStyle
	
	Public Sub New(ByVal ColIdx As Integer, ByVal RowIdx As Integer, ByVal BKM As Object, ByVal Style As SGridStyle)
		MyBase.New()
		ColumnIndex = ColIdx
		RowIndex = RowIdx
		Bookmark = BKM
		m_Style = Style
	End Sub
	
	Public ReadOnly Property CellStyle() As SGridStyle
		Get
			Return m_Style
		End Get
	End Property
	
	Friend Sub SetStyle(ByVal Style As SGridStyle)
		m_Style = Style
	End Sub

	''' <summary>
	''' With no style yet, the given object itself is stored; otherwise it is merged into the
	''' existing style through SGridStyle.AddStyle, so repeated calls accumulate onto the first
	''' style stored.
	''' </summary>
	Friend Sub AddStyle(ByVal Style As SGridStyle)
		If m_Style Is Nothing Then
			m_Style = Style
		Else
			m_Style.AddStyle(Style)
		End If
	End Sub
End Class

Public Class SGBookmarkEventArgs
	Inherits EventArgs
	Public Bookmark As Object
	''' <summary>
	''' Stays at minus one until set; the parameterless constructor leaves it there.
	''' </summary>
	Public RowIndex As Integer = -1
	
	Friend Sub New()
		MyBase.New()
	End Sub
	
	Public Sub New(ByVal RowIdx As Integer, ByVal BKM As Object)
		MyBase.New()
		Bookmark = BKM
		RowIndex = RowIdx
	End Sub
	
End Class

Public Class SGSelectionEventArgs
	Inherits EventArgs
	Public Bookmark As Object
	Public RowIndex As Integer = -1
	Public Selected As Boolean
	
	Friend Sub New()
		MyBase.New()
	End Sub
	
	Public Sub New(ByVal RowIdx As Integer, ByVal BKM As Object, ByVal Sel As Boolean)
		MyBase.New()
		Bookmark = BKM
		RowIndex = RowIdx
		Selected = Sel
	End Sub
	
End Class

Public Class SGRowCountEventArgs
	Inherits EventArgs
	''' <summary>
	''' Stays at minus one until a handler supplies a count.
	''' </summary>
	Public RowCount As Integer = -1
End Class

Public Class SGFindDataEventArgs
	Inherits EventArgs
	Public StartLocation As Object
	Public ReadPriorRows As Boolean
	Public IncludeCurrent As Boolean
	''' <summary>
	''' Starts at 1, not 0.
	''' </summary>
	Public Col As Integer = 1
	Public Value As Object
	Public SeekFlags As UnboundFindConstants
	Public NewLocation As Object
	Public FoundValue As Object
	Public ColumnIndex, RowIndex As Integer
End Class

Public Class SGFetchDataEventArgs
	Inherits EventArgs
	Public FirstRow As Integer
	Public RowCount As Integer
	Public Columns As List(Of String)
	Public ColumnIndex() As Integer
	Public Data(,) As Object
End Class

Public Class SGBeforeColEditArgs
	Inherits EventArgs
	Public Cancel As Boolean
	Public KeyChar As Char
End Class

Class SGInternalDDValueEventArgs
	Inherits EventArgs
	Public Text As String
	Public Value As Object
End Class

Class SGInternalDDCountEventArgs
	Inherits EventArgs
	Public RowCount As Integer
End Class

Class SGInternalKeyEventArgs
	Inherits KeyEventArgs
	''' <summary>
	''' ColIndex and RowIndex hold the starting position and NewColIndex and NewRowIndex the target,
	''' as SGRowColChangeEventArgs reads them.
	''' </summary>
	Public ColIndex, RowIndex, NewColIndex, NewRowIndex As Integer
	Public Sub New(ByVal keyData As System.Windows.Forms.Keys)
		MyBase.New(keyData)
	End Sub
End Class

Public Class SGTreeInitEventArgs
	Inherits EventArgs
	Public ExpandOnClick As Boolean
	''' <summary>
	''' ReadOnly fixes only the field; a handler can still add or remove nodes in the collection it
	''' refers to.
	''' </summary>
	Public ReadOnly Nodes As TreeNodeCollection
	Public ReadOnly ColIndex As Integer
	Public ReadOnly RowIndex As Integer
	Public Sub New(ByVal Nodes As TreeNodeCollection, ByVal Col As Integer, ByVal Row As Integer)
		Me.Nodes = Nodes
		RowIndex = Row
		ColIndex = Col
	End Sub 
End Class

Class StyleChangeEventArgs
	Inherits EventArgs
	Public AttrName As String
	Public AttrValue As Object
	Public Sub New(ByVal AttributeName As String, AttributeValue As Object)
		MyBase.New()
		AttrName = AttributeName
		AttrValue = AttributeValue
	End Sub
End Class
