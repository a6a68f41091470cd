''' <summary>
''' A short host program: one form with one SGrid over an in-memory list of people, answering the
''' events a host must answer.
''' </summary>
Module Program
    ''' <summary>
    ''' Visual styles are switched on before the form is built, so the grid and its editor are
    ''' created with them; Application.Run then pumps messages until PeopleForm closes.
    ''' </summary>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New PeopleForm())
    End Sub
End Module

''' <summary>
''' One record of the host's data. Id is the grid bookmark in every handler below, and Member holds
''' 0 or 1 for the check-box column.
''' </summary>
Public Class Person
    Public Id As Integer
    Public Name As String
    Public Status As String
    Public Member As Integer
    Public City As String
    Public Area As String
    Public Note As String
End Class

Public Class PeopleForm
    Inherits Form

    ''' <summary>
    ''' Every record, in the order built. m_View is the subset the grid shows, and grid row n is
    ''' m_View(n). GetRowCount, the read handler and both bookmark handlers therefore index m_View,
    ''' while edits and deletes look records up in m_People.
    ''' </summary>
    Private ReadOnly m_People As New List(Of Person)
    ''' <summary>
    ''' ApplyFilter replaces it as a whole. New and deleted records are added to or removed from
    ''' both lists by hand.
    ''' </summary>
    Private m_View As New List(Of Person)
    Private ReadOnly m_Cities As String() = {"Tallinn", "Tartu", "Narva", "Parnu", "Viljandi", "Rakvere", "Haapsalu", "Kuressaare"}
    ''' <summary>
    ''' The record behind the add-new row. UnboundAddData builds it, and it stays out of both lists
    ''' until AfterUpdate posts it; FindPerson hands it out for a Nothing bookmark.
    ''' </summary>
    Private m_NewPerson As Person
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the grid and the drop-down.
    ''' </summary>
    Private WithEvents Grid As New SGrid
    Private WithEvents Cities As New SGridDropDown
    Private ReadOnly Status As New Label

    Public Sub New()
        Text = "SAFGrid example"
        ClientSize = New Size(760, 420)
        Dim statuses As String() = {"A", "I", "P"}
        Dim areas As String() = {"Europe.North", "Europe.South", "Asia.East", "Asia"}
        ' Ids run from 1 to 300 with no gaps, which UnboundAddData relies on for Max + 1. For i =
        ' 4 the record gets Status statuses(1) = "I", Member 0, City m_Cities(4) = "Viljandi" and
        ' Area areas(0) = "Europe.North".
        For i As Integer = 1 To 300
            m_People.Add(New Person With {.Id = i, .Name = "Person " & i, .Status = statuses(i Mod 3), .Member = i Mod 2,
                         .City = m_Cities(i Mod m_Cities.Length), .Area = areas(i Mod areas.Length), .Note = ""})
        Next
        ' ToList gives the view its own list, so removing from or appending to one list leaves the
        ' other unchanged.
        m_View = m_People.ToList()

        Status.Dock = DockStyle.Bottom
        Status.Text = "Ready"
        Grid.Dock = DockStyle.Fill
        Grid.AllowUserToAddRows = True
        Grid.AllowRowSelect = True
        Grid.MarqueeStyle = MarqueeStyleConstants.dbgFloatingEditor

        ' The Id column is locked because it is the bookmark, and SetField has no case that writes
        ' it.
        Grid.Columns.Add(New SGridColumn With {.DataField = "Id", .HeaderText = "Id", .Locked = True, .Width = 50})
        Grid.Columns.Add(New SGridColumn With {.DataField = "Name", .HeaderText = "Name", .Width = 120})
        Dim statusCol As New SGridColumn With {.DataField = "Status", .HeaderText = "Status", .Width = 90}
        ' The records hold "A", "I" or "P". With Translate on, the grid shows the display text,
        ' ShownText filters by it, and BeforeColUpdate turns an edited display text back into the
        ' code.
        statusCol.ValueItems.Add("A", "Active")
        statusCol.ValueItems.Add("I", "Inactive")
        statusCol.ValueItems.Add("P", "Pending")
        statusCol.ValueItems.Translate = True
        Grid.Columns.Add(statusCol)
        ' Member values 0 and 1 feed the check box; SetField reads an edited value back through
        ' Val.
        Grid.Columns.Add(New SGridColumn With {.DataField = "Member", .HeaderText = "Member", .CheckBox = True, .Width = 70})
        ' The cities list is supplied by the Cities_ handlers further down, not by m_People.
        Cities.ValueField = "Id"
        Cities.DataField = "Name"
        Grid.Columns.Add(New SGridColumn With {.DataField = "City", .HeaderText = "City", .DropDown = Cities, .Width = 110})
        ' Grid_TreeInit builds the tree's nodes.
        Grid.Columns.Add(New SGridColumn With {.DataField = "Area", .HeaderText = "Area", .DropTree = True, .Width = 120})
        Grid.Columns.Add(New SGridColumn With {.DataField = "Note", .HeaderText = "Note", .Button = True, .Width = 120})

        ' Status is added after Grid, so the docked label takes its strip at the bottom before the
        ' Fill grid takes the rest of the form.
        Controls.Add(Grid)
        Controls.Add(Status)
        Grid.FilterBar = True
        Grid.ColumnFooters = True
        Grid.AlternatingRowStyle = True
        ' The footer row is already on here, so column 1's footer can take the row count before
        ' the first bind.
        UpdateFooter()
        ' ReBind makes the grid ask GetRowCount and then read pages through UnboundReadDataEx.
        Grid.ReBind()
    End Sub

    ''' <summary>
    ''' Maps a column's DataField to the record member; a field with no case here, such as an empty
    ''' one, reads Nothing.
    ''' </summary>
    Private Function FieldValue(p As Person, field As String) As Object
        Select Case field
            Case "Id" : Return p.Id
            Case "Name" : Return p.Name
            Case "Status" : Return p.Status
            Case "Member" : Return p.Member
            Case "City" : Return p.City
            Case "Area" : Return p.Area
            Case "Note" : Return p.Note
        End Select
        Return Nothing
    End Function

    ''' <summary>A field as its column shows it: translated value items by their display value.</summary>
    Private Function ShownText(p As Person, c As SGridColumn) As String
        ' Example: Status "I" under the translated Status column gives "Inactive", so the filter
        ' text "inact" matches it although the record holds "I".
        Dim value As Object = FieldValue(p, c.DataField)
        If c.hasValueItems AndAlso c.ValueItems.Translate Then value = c.ValueItems.FindDisplayValue(value)
        Return Convert.ToString(value)
    End Function

    Private Sub SetField(p As Person, field As String, value As Object)
        ' Convert.ToString turns Nothing into an empty string, so clearing a cell stores "".
        ' Member goes through Val: "1" gives 1, while "" or text not starting with a number gives
        ' 0. Id has no case here and is never written.
        Dim text As String = Convert.ToString(value)
        Select Case field
            Case "Name" : p.Name = text
            Case "Status" : p.Status = text
            Case "Member" : p.Member = CInt(Val(text))
            Case "City" : p.City = text
            Case "Area" : p.Area = text
            Case "Note" : p.Note = text
        End Select
    End Sub

    ''' <summary>
    ''' A Nothing bookmark stands for the add-new row. Other bookmarks are Ids looked up in m_People
    ''' rather than m_View, so a record hidden by the filter is still found; an unknown Id gives
    ''' Nothing.
    ''' </summary>
    Private Function FindPerson(bookmark As Object) As Person
        If bookmark Is Nothing Then Return m_NewPerson
        Return m_People.FirstOrDefault(Function(p) p.Id = CInt(bookmark))
    End Function

    ''' <summary>
    ''' Column 1 (Name) carries the count of shown rows. RefreshFooter repaints the footer after
    ''' FooterText changes.
    ''' </summary>
    Private Sub UpdateFooter()
        Grid(1).FooterText = m_View.Count & " rows"
        Grid.RefreshFooter()
    End Sub

    ' ---- data ----
    Private Sub Grid_GetRowCount(sender As Object, e As SGRowCountEventArgs) Handles Grid.GetRowCount
        ' The count is of the filtered view, not of all people.
        e.RowCount = m_View.Count
    End Sub

    Private Sub Grid_UnboundReadDataEx(sender As Object, e As SGFetchDataEventArgs) Handles Grid.UnboundReadDataEx
        ' Clamps the page to the end of the view. FirstRow 250 with RowCount 100 over 300 shown
        ' rows gives 50 rows, and a FirstRow at or past the end gives 0. The array keeps at least
        ' one row even then, and the e.RowCount written back tells how many rows are real.
        Dim rows As Integer = Math.Max(0, Math.Min(e.RowCount, m_View.Count - e.FirstRow))
        ReDim e.Data(Math.Max(rows, 1) - 1, e.Columns.Count)
        For r As Integer = 0 To rows - 1
            Dim p As Person = m_View(e.FirstRow + r)
            ' Column 0 carries the bookmark (the Id); column c + 1 carries the value of
            ' e.Columns(c).
            e.Data(r, 0) = p.Id
            For c As Integer = 0 To e.Columns.Count - 1
                e.Data(r, c + 1) = FieldValue(p, e.Columns(c))
            Next
        Next
        e.RowCount = rows
    End Sub

    Private Sub Grid_BookmarkFromRowIndex(sender As Object, e As SGBookmarkEventArgs) Handles Grid.BookmarkFromRowIndex
        ' An index out of range leaves the bookmark unset.
        If e.RowIndex >= 0 AndAlso e.RowIndex < m_View.Count Then e.Bookmark = m_View(e.RowIndex).Id
    End Sub

    Private Sub Grid_RowIndexFromBookmark(sender As Object, e As SGBookmarkEventArgs) Handles Grid.RowIndexFromBookmark
        ' FindIndex gives -1 for a record that the filter hides or that was deleted.
        e.RowIndex = m_View.FindIndex(Function(p) p.Id = CInt(e.Bookmark))
    End Sub

    ' ---- edits, new records, deletion ----
    Private Sub Grid_BeforeColUpdate(sender As Object, e As SGCellValidatingEventArgs) Handles Grid.BeforeColUpdate
        ' The value goes straight into the record, so the next page read shows it; a Nothing
        ' bookmark edits the pending new record.
        Dim p As Person = FindPerson(e.Bookmark)
        If p Is Nothing Then Return
        Dim col As SGridColumn = Grid(e.ColumnIndex)
        Dim value As Object = e.FormattedValue
        ' A translated column is edited by its display text, so "Pending" becomes "P" before it is
        ' stored.
        If col.hasValueItems AndAlso col.ValueItems.Translate Then value = col.ValueItems.FindRealValue(value)
        SetField(p, col.DataField, value)
    End Sub

    Private Sub Grid_UnboundAddData(sender As Object, e As SGRowEventArgs) Handles Grid.UnboundAddData
        ' The new Id is one above the highest existing one, for example 301 after the first 300.
        ' Member stays 0 and Status starts as "P".
        m_NewPerson = New Person With {.Id = m_People.Max(Function(p) p.Id) + 1, .Name = "", .Status = "P", .City = "", .Area = "", .Note = ""}
        Status.Text = "New record " & m_NewPerson.Id
    End Sub

    ' The new person joins the list once its row is posted.
    Private Sub Grid_AfterUpdate(sender As Object, e As SGCellEventArgs) Handles Grid.AfterUpdate
        ' Only the posting of the pending new row adds a record. m_NewPerson is cleared before the
        ' lists change, so a later AfterUpdate for the same row does not add it twice. The record
        ' joins the end of the view even when the filter would hide it.
        If m_NewPerson IsNot Nothing AndAlso FindPerson(e.Bookmark) Is m_NewPerson Then
            Dim added As Person = m_NewPerson
            m_NewPerson = Nothing
            m_People.Add(added)
            m_View.Add(added)
            Grid.RefreshRow(added.Id)
            UpdateFooter()
        End If
    End Sub

    Private Sub Grid_BeforeDelete(sender As Object, e As SGRowCancelEventArgs) Handles Grid.BeforeDelete
        ' The record leaves both lists before ReBind, so the row count the grid reads again is
        ' already one lower. e.Cancel is left as it is.
        Dim p As Person = FindPerson(e.Bookmark)
        If p Is Nothing Then Return
        m_People.Remove(p)
        m_View.Remove(p)
        Status.Text = "Deleted record " & p.Id
        Grid.ReBind()
        UpdateFooter()
    End Sub

    ' ---- filter bar ----
    ' The rows are narrowed once the user leaves the filter row: a new row count while the filter
    ' cell is being edited would end that edit.
    Private m_FilterPending As Boolean

    Private Sub Grid_FilterChange(sender As Object, e As EventArgs) Handles Grid.FilterChange
        ' Only marks the change; ApplyFilter waits until the user leaves the filter row.
        m_FilterPending = True
    End Sub

    Private Sub Grid_CurrentCellChanged(sender As Object, e As EventArgs) Handles Grid.CurrentCellChanged
        ' FilterActive turns false once the current cell is off the filter row. BeginInvoke runs
        ' ApplyFilter after the cell change has finished, so the new row count does not arrive in
        ' the middle of it.
        If m_FilterPending AndAlso Not Grid.FilterActive Then
            m_FilterPending = False
            BeginInvoke(New MethodInvoker(AddressOf ApplyFilter))
        End If
    End Sub

    Private Sub ApplyFilter()
        ' A record stays when every column's filter text is empty or is found, ignoring case, in
        ' that column's shown text. Example: "pend" under Status and "tar" under City keep the
        ' Pending records in Tartu.
        m_View = m_People.Where(Function(p) Grid.Columns.Cast(Of SGridColumn)().All(
            Function(c) c.FilterText = "" OrElse ShownText(p, c).IndexOf(c.FilterText, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
        ' ApproxCount takes the new count before RefreshData rereads the rows.
        Grid.ApproxCount = m_View.Count
        Grid.RefreshData()
        UpdateFooter()
    End Sub

    ' ---- drop-down of cities ----
    Private Sub Cities_GetRowCount(sender As Object, e As SGRowCountEventArgs) Handles Cities.GetRowCount
        e.RowCount = m_Cities.Length
    End Sub

    Private Sub Cities_UnboundReadDataEx(sender As Object, e As SGFetchDataEventArgs) Handles Cities.UnboundReadDataEx
        ' Same clamp as the grid's reader: with 8 cities, FirstRow 0 and RowCount 50 give 8 rows.
        Dim rows As Integer = Math.Max(0, Math.Min(e.RowCount, m_Cities.Length - e.FirstRow))
        ReDim e.Data(Math.Max(rows, 1) - 1, 2)
        For r As Integer = 0 To rows - 1
            ' Column 0 is the bookmark and column 1 the value, both the city's index; column 2 is
            ' the name shown.
            e.Data(r, 0) = e.FirstRow + r
            e.Data(r, 1) = e.FirstRow + r
            e.Data(r, 2) = m_Cities(e.FirstRow + r)
        Next
        e.RowCount = rows
    End Sub

    Private Sub Cities_UnboundFindData(sender As Object, e As SGFindDataEventArgs) Handles Cities.UnboundFindData
        Dim text As String = Convert.ToString(e.Value)
        ' A partial seek matches the first city that starts with the text; any other seek needs
        ' the whole name to match. Both ignore case. Example: a partial seek for "tar" skips
        ' "Tallinn" and finds "Tartu" at 1.
        Dim i As Integer = Array.FindIndex(m_Cities, Function(c) If(e.SeekFlags = UnboundFindConstants.dbgSeekPartialEQ,
            c.StartsWith(text, StringComparison.OrdinalIgnoreCase), String.Equals(c, text, StringComparison.OrdinalIgnoreCase)))
        If i >= 0 Then
            ' The index is the bookmark, as in the read handler. With no match, both results stay
            ' unset.
            e.NewLocation = i
            e.FoundValue = m_Cities(i)
        End If
    End Sub

    Private Sub Cities_RowIndexFromBookmark(sender As Object, e As SGBookmarkEventArgs) Handles Cities.RowIndexFromBookmark
        ' The bookmark is the index itself.
        e.RowIndex = CInt(e.Bookmark)
    End Sub

    ' ---- tree, button ----
    Private Sub Grid_TreeInit(sender As Object, e As SGTreeInitEventArgs) Handles Grid.TreeInit
        ' The nodes are rebuilt from empty on each call. The keys are lower-case, and the last two
        ' arguments are the image keys for the normal and the selected node.
        e.Nodes.Clear()
        Dim europe As TreeNode = e.Nodes.Add("europe", "Europe", "cf", "of")
        europe.Nodes.Add("europe.north", "North", "item", "item")
        europe.Nodes.Add("europe.south", "South", "item", "item")
        Dim asia As TreeNode = e.Nodes.Add("asia", "Asia", "cf", "of")
        asia.Nodes.Add("asia.east", "East", "item", "item")
    End Sub

    Private Sub Grid_ButtonClick(sender As Object, e As SGCellEventArgs) Handles Grid.ButtonClick
        ' Only reports the click; the record is not changed.
        Status.Text = "Button clicked on record " & Convert.ToString(e.Bookmark)
    End Sub

End Class
