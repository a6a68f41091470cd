''' <summary>
''' One test a job of ../shared/jobs.md, through the grid as a host program uses it.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub Job01_ShowsUnboundDataPageByPage()
        ' The grid reads rows a page at a time. With FirstRow at 120, row 130 lies in the page
        ' that starts at 100. Going back to row 0 must not read page 0 again, so Fetches holds 0
        ' and 100 once each.
        Using h As New GridHost(300, "A", "B", "C")
            ' A column with no DataField and a hidden column are left out of the read. The fetch
            ' asks only for A and B, with their column indexes 0 and 1, and the unnamed column's
            ' cell stays Nothing.
            h.Grid.Columns.Add(New SGridColumn With {.HeaderText = "no name"})
            h.Grid(2).Visible = False
            h.Fetches.Clear()
            h.Grid.ReBind()
            Assert.Equal(300, h.Grid.ApproxCount)
            Assert.Equal("B5", h.Shown(1, 5))
            Assert.Equal({"A", "B"}, h.LastFetch.Columns.ToArray())
            Assert.Equal({0, 1}, h.LastFetch.ColumnIndex)
            Assert.Null(h.Grid.Item(3, 5).Value)
            h.Grid.FirstRow = 120
            GridHost.Pump()
            Assert.Equal("A130", h.Shown(0, 130))
            h.Grid.FirstRow = 0
            GridHost.Pump()
            Assert.Equal("A1", h.Shown(0, 1))
            Assert.Equal({0, 100}, h.Fetches.Distinct().ToArray())
            Assert.Equal(h.Fetches.Count, h.Fetches.Distinct().Count())

            ' The host data changes behind the grid; RefreshRow on the current row rereads it, so
            ' the new value shows.
            h.Rows(3)("A") = "changed"
            h.MoveTo(0, 3)
            h.Grid.RefreshRow()
            Assert.Equal("changed", h.Shown(0, 3))
            ' SelBookmarks is keyed by row index and holds the bookmark that BookmarkFromRowIndex
            ' returned for that row.
            h.Grid.SelBookmarks.Add(280)
            Assert.Equal("K280", h.Grid.SelBookmarks(280))
            Assert.Contains("BookmarkFromRowIndex", h.Log)
            ' Setting Bookmark turns "K290" into row 290 through RowIndexFromBookmark.
            h.Grid.Bookmark = "K290"
            Assert.Equal(290, h.Grid.CurrentCellAddress.Y)
            Assert.Contains("RowIndexFromBookmark", h.Log)

            ' With Closed set, GetRowCount answers 0, which Close(True) is expected to show as an
            ' ApproxCount of 0. ReOpen("K7") then brings back the 300 rows and makes row 7
            ' current.
            h.Closed = True
            h.Grid.Close(True)
            Assert.Equal(0, h.Grid.ApproxCount)
            h.Closed = False
            h.Grid.ReBind()
            h.MoveTo(0, 1)
            h.Grid.ReOpen("K7")
            Assert.Equal(300, h.Grid.ApproxCount)
            Assert.Equal(7, h.Grid.CurrentCellAddress.Y)

            ' The sample point is 4 pixels in from the cell's top right corner, away from the
            ' text, so it reads the marquee's fill colour.
            h.Grid.MarqueeStyle = MarqueeStyleConstants.dbgHighlightCell
            h.MoveTo(1, 2)
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(1, 2, False)
            Assert.Equal(h.Grid.BSelectedColor.ToArgb(), h.PixelAt(New Point(cell.Right - 4, cell.Y + 4)))
        End Using
    End Sub

    <Fact>
    Public Sub Job02_TypedValueIsPostedThroughTheEvents()
        ' One typed value travels through the whole event chain: BeforeColEdit and Change on the
        ' first key, the column events on Tab, and BeforeUpdate with the row's bookmark on Down.
        Using h As New GridHost(20, "A", "B")
            h.MoveTo(0, 2)
            h.Log.Clear()
            GridHost.TypeText("new")
            Assert.True(h.Grid.EditActive)
            Assert.True(h.Grid.DataChanged)
            Assert.Equal("new", h.Grid.Text)
            ' SelStart 1 and SelLength 2 on "new" select "ew".
            h.Grid.SelStart = 1
            h.Grid.SelLength = 2
            Assert.Equal("ew", h.Grid.SelText)
            GridHost.Key("Tab")
            Assert.Equal(1, h.Grid.CurrentCellAddress.X)
            Assert.Equal("new", h.Shown(0, 2))
            GridHost.Key("Down")
            ' Entries that name RowColChange, BeforeRowColChange among them, are dropped and
            ' repeats are folded by Distinct, so only the order of the edit events is compared.
            Assert.Equal({"BeforeColEdit", "Change", "BeforeColUpdate new", "AfterColUpdate", "BeforeUpdate K2", "AfterUpdate"},
                         h.Log.Where(Function(l) Not l.Contains("RowColChange")).Distinct().ToArray())
            Assert.False(h.Grid.DataChanged)
            Assert.Equal("new", h.Shown(0, 2))

            h.Grid.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            Dim eKeys As Integer = 0
            ' In EditOnKeystrokeOrF2 mode the "Z" starts the edit, and the one "e" must reach the
            ' grid's KeyDown exactly once.
            AddHandler h.Grid.KeyDown, Sub(s, e) If e.KeyCode = Keys.E Then eKeys += 1
            ' Vetoes the value "no". Escape drops "Zed" and Down moves on. After "no" is vetoed on
            ' Tab, the test still expects Down to reach row 7.
            AddHandler h.Grid.BeforeColUpdate, Sub(s, e) e.Cancel = Convert.ToString(e.FormattedValue) = "no"
            h.MoveTo(1, 5)
            GridHost.TypeText("Zed")
            Assert.Equal("Zed", h.Grid.Text)
            Assert.Equal(1, eKeys)
            GridHost.Key("Escape", "Down")
            Assert.Equal(6, h.Grid.CurrentCellAddress.Y)
            GridHost.TypeText("no")
            GridHost.Key("Tab", "Down")
            Assert.Equal(7, h.Grid.CurrentCellAddress.Y)
            GridHost.TypeText("x")
            ' Clearing DataChanged from code lets Down leave the row and reach row 8.
            h.Grid.DataChanged = False
            GridHost.Key("Down")
            Assert.Equal(8, h.Grid.CurrentCellAddress.Y)
        End Using
        ' A host with the add-new row, set up in the designer's order.
        Using h As New GridHost(True, 30, "A", "B")
            Assert.Equal("A3", h.Shown(0, 3))
            h.MoveTo(1, 3)
            GridHost.TypeText("typed")
            GridHost.Key("Down")
            Assert.Equal("typed", h.Shown(1, 3))
            ' The host throws on the first CellEnter after this point. The edit on the following
            ' row must still post "v".
            Dim throwOnce As Boolean = True
            AddHandler h.Grid.CellEnter, Sub(s, e)
                                             If throwOnce Then throwOnce = False : Throw New InvalidOperationException("host")
                                         End Sub
            GridHost.Key("Down")
            h.Log.Clear()
            GridHost.TypeText("v")
            GridHost.Key("Down")
            Assert.Contains("BeforeColUpdate v", h.Log)
        End Using
    End Sub

    <Fact>
    Public Sub Job03_NavigatesPastColumnsThatTakeNoFocus()
        ' Column 2 (C) takes no focus, so Tab, arrows, Home/End and Col all skip it. From column
        ' 0, two Tabs land on 3, and a third wraps to column 0 of the next row.
        Using h As New GridHost(30, "A", "B", "C", "D")
            h.Grid(2).AllowFocus = False
            h.MoveTo(0, 0)
            GridHost.Key("Tab", "Tab")
            Assert.Equal(New Point(3, 0), h.Grid.CurrentCellAddress)
            GridHost.Key("Tab")
            Assert.Equal(New Point(0, 1), h.Grid.CurrentCellAddress)
            GridHost.Key("shift+Tab")
            Assert.Equal(New Point(3, 0), h.Grid.CurrentCellAddress)
            ' Home, Down, Right, Right moves from 0 to 1 to 3 on row 1.
            GridHost.Key("Home", "Down", "Right", "Right")
            Assert.Equal(New Point(3, 1), h.Grid.CurrentCellAddress)
            GridHost.Key("ctrl+End")
            Assert.Equal(29, h.Grid.CurrentCellAddress.Y)
            GridHost.Key("ctrl+Home", "End")
            Assert.Equal(New Point(3, 0), h.Grid.CurrentCellAddress)
            ' Return moves to the first column of the next row, from (3, 0) to (0, 1).
            GridHost.Key("Return")
            Assert.Equal(New Point(0, 1), h.Grid.CurrentCellAddress)

            Dim veto As Boolean = True
            ' While veto is set, BeforeRowColChange cancels the move and the row stays 1. Once
            ' veto is cleared, the log holds exactly the two events, in that order.
            AddHandler h.Grid.BeforeRowColChange, Sub(s, e) e.Cancel = veto
            GridHost.Key("Down")
            Assert.Equal(1, h.Grid.CurrentCellAddress.Y)
            veto = False
            h.Log.Clear()
            GridHost.Key("Down")
            Assert.Equal(2, h.Grid.CurrentCellAddress.Y)
            Assert.Equal({"BeforeRowColChange", "RowColChange"}, h.Log.ToArray())

            ' MoveLast gives 29; MovePrevious, MoveFirst and MoveNext then land on 28, 0 and 1.
            h.Grid.MoveLast()
            Assert.Equal(29, h.Grid.CurrentCellAddress.Y)
            h.Grid.MovePrevious()
            h.Grid.MoveFirst()
            h.Grid.MoveNext()
            Assert.Equal(1, h.Grid.CurrentCellAddress.Y)
            ' Asking for column 2 gives column 3, the next one that takes focus.
            h.Grid.Col = 2
            Assert.Equal(3, h.Grid.Col)
            h.Grid.Bookmark = "K20"
            Assert.Equal(20, h.Grid.CurrentCellAddress.Y)
            Assert.Equal("K20", h.Grid.Bookmark)
            Assert.True(h.Grid.ScrollIntoView())
            ' Row counts from the first shown row; for example, row 20 with FirstRow 15 gives 5.
            Assert.Equal(20 - h.Grid.FirstRow, h.Grid.Row)
            h.Grid.FirstRow = 5
            Assert.Equal(5, h.Grid.FirstRow)
            ' A value of 1 freezes column 0 and -1 freezes none. A value of 4, every column, is
            ' expected to leave -1 in place.
            h.Grid.FixedCols = 1
            Assert.Equal(1, h.Grid.FixedCols)
            Assert.True(h.Grid.Columns(0).Frozen)
            h.Grid.FixedCols = -1
            Assert.Equal(-1, h.Grid.FixedCols)
            h.Grid.FixedCols = 4
            Assert.Equal(-1, h.Grid.FixedCols)
            ' Column 3 is widened so the horizontal bar has room to scroll; the two clicks hit its
            ' right arrow.
            h.Grid(3).Width = 600
            Dim bar As HScrollBar = h.Grid.Controls.OfType(Of HScrollBar)().First()
            h.Click(New Point(bar.Right - 8, bar.Top + 8))
            h.Click(New Point(bar.Right - 8, bar.Top + 8))
            Assert.True(h.Grid.LeftCol > 0)
            h.Grid.LeftCol = 2
            Assert.Equal(2, h.Grid.LeftCol)
            ' Columns 0 and 1 are 90 pixels wide each, so LeftCol 2 scrolls 90 + 90 = 180 pixels.
            Assert.Equal(180, h.Grid.HorizontalScrollingOffset)

            ' The filter bar and the footer add two rows above the data, so grid row 4 is data row
            ' 2. FirstRow and Row count data rows only.
            h.Grid.FilterBar = True
            h.Grid.ColumnFooters = True
            h.Grid.FirstDisplayedScrollingRowIndex = 0
            h.MoveTo(0, 4)
            Assert.Equal(0, h.Grid.FirstRow)
            Assert.Equal(2, h.Grid.Row)
        End Using
    End Sub

    <Fact>
    Public Sub Job04_SelectsRowsByBookmark()
        ' Rows are selected by header clicks and keys. SelBookmarks keys are row indexes, and its
        ' values are the bookmarks.
        Using h As New GridHost(30, "A", "B")
            h.Grid.AllowRowSelect = True
            h.MoveTo(0, 2)
            ' The row header point of row r: half the header width in, at the height of the row's
            ' first cell.
            Dim header As Func(Of Integer, Point) = Function(r) New Point(h.Grid.RowHeadersWidth \ 2, h.CellCenter(0, r).Y)
            h.Click(header(3))
            Assert.Equal({3}, h.Grid.SelBookmarks.Keys.ToArray())
            Assert.Equal(3, h.Grid.CurrentCellAddress.Y)
            ' Shift extends the selection from row 3 to 6. Ctrl then takes 4 out, leaving 3, 5 and
            ' 6.
            h.Click(header(6), "shift")
            Assert.Equal({"K3", "K4", "K5", "K6"}, h.Grid.SelBookmarks.Values.ToArray())
            h.Click(header(4), "ctrl")
            Assert.Equal({3, 5, 6}, h.Grid.SelBookmarks.Keys.ToArray())
            ' IsSelected gives the row index of a selected bookmark and -1 for one that is not
            ' selected.
            Assert.Equal(5, h.Grid.IsSelected("K5"))
            Assert.Equal(-1, h.Grid.IsSelected("K4"))
            Assert.Contains("SelChange", h.Log)
            GridHost.Key("Escape")
            Assert.Empty(h.Grid.SelBookmarks)
            ' The top-left corner header selects all 30 rows; Tab to another cell drops the
            ' selection.
            h.Click(New Point(h.Grid.RowHeadersWidth \ 2, h.Grid.ColumnHeadersHeight \ 2))
            Assert.Equal(30, h.Grid.SelBookmarks.Count)
            GridHost.Key("Tab")
            Assert.Empty(h.Grid.SelBookmarks)
            Assert.True(h.Grid.SelectAllRecords())
            Assert.Equal("K29", h.Grid.SelBookmarks(29))
            GridHost.Key("Return")
            h.MoveTo(0, 10)
            ' Shift with the arrows grows and shrinks the selection from row 10. Insert is then
            ' expected to leave only 10 selected while the current row is 12.
            GridHost.Key("shift+Down", "shift+Down", "shift+Down")
            Assert.Equal({10, 11, 12}, h.Grid.SelBookmarks.Keys.ToArray())
            Assert.Equal(12, h.Grid.CurrentCellAddress.Y)
            GridHost.Key("shift+Up")
            Assert.Equal({10, 11}, h.Grid.SelBookmarks.Keys.ToArray())
            GridHost.Key("Insert")
            Assert.Equal({10}, h.Grid.SelBookmarks.Keys.ToArray())
            Assert.Equal(12, h.Grid.CurrentCellAddress.Y)
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(1, 10, False)
            ' A selected row's cell is filled with BSelectedColor. The current row's header,
            ' sampled at x = width\2 - (width\2 - 3) = 3, is filled with HDRSelectedColor.
            Assert.Equal(h.Grid.BSelectedColor.ToArgb(), h.PixelAt(New Point(cell.Right - 4, cell.Y + 4)))
            Assert.Equal(h.Grid.HDRSelectedColor.ToArgb(), h.PixelAt(header(12) - New Size(h.Grid.RowHeadersWidth \ 2 - 3, 0)))

            ' With the filter bar and the footer on, grid row 12 is data row 10, the one left
            ' selected, and the editor is expected to know it.
            h.Grid.FilterBar = True
            h.Grid.ColumnFooters = True
            h.MoveTo(0, 12)
            Assert.True(CType(h.Grid.EditingControl, SGridEditor).IsOnSelectedRow)
        End Using
    End Sub

    <Fact>
    Public Sub Job05_DeletesThroughBeforeAndAfterDelete()
        ' BeforeDelete can veto. The first Delete is cancelled and raises only BeforeDelete; the
        ' second raises BeforeDelete and AfterDelete, both with K4. The host never removes the
        ' row, so K4 is still at row 4.
        Using h As New GridHost(10, "A")
            Dim cancel As Boolean = True
            AddHandler h.Grid.BeforeDelete, Sub(s, e)
                                                h.Log.Add("BeforeDelete " & Convert.ToString(e.Bookmark))
                                                e.Cancel = cancel
                                            End Sub
            AddHandler h.Grid.AfterDelete, Sub(s, e) h.Log.Add("AfterDelete " & Convert.ToString(e.Bookmark))
            h.MoveTo(0, 4)
            h.Log.Clear()
            h.Grid.Delete()
            cancel = False
            h.Grid.Delete()
            Assert.Equal({"BeforeDelete K4", "BeforeDelete K4", "AfterDelete K4"}, h.Log.Where(Function(l) l.Contains("Delete")).ToArray())
            h.Grid.AllowRowSelect = True
            h.Click(New Point(h.Grid.RowHeadersWidth \ 2, h.CellCenter(0, 6).Y))
            h.Log.Clear()
            ' The Delete key on row 6, selected by its header, is expected to log exactly one
            ' delete entry, BeforeDelete K6.
            GridHost.Key("Delete")
            Assert.Equal({"BeforeDelete K6"}, h.Log.Where(Function(l) l.Contains("Delete")).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Job06_AddsRecordsThroughThePlaceholderOrVirtually()
        ' With five rows, row 5 is the add-new placeholder. Visiting it without typing leaves six
        ' rows and NoAddNew. Typing makes the record pending, and Tab raises BeforeInsert before
        ' UnboundAddData; a new placeholder then gives seven rows.
        Using h As New GridHost(5, "A", "B")
            h.Grid.AllowUserToAddRows = True
            h.Grid.ReBind()
            AddHandler h.Grid.BeforeInsert, Sub(s, e) h.Log.Add("BeforeInsert")
            AddHandler h.Grid.UnboundAddData, Sub(s, e) h.Log.Add("UnboundAddData")
            h.Log.Clear()
            h.MoveTo(0, 5)
            Assert.Equal(SGridAddNewModeConstants.AddNewCurrent, h.Grid.AddNewMode)
            GridHost.Key("Up", "Down", "Up")
            Assert.Equal(6, h.Grid.RowCount)
            Assert.Equal(SGridAddNewModeConstants.NoAddNew, h.Grid.AddNewMode)
            h.Log.Clear()
            h.MoveTo(0, 5)
            GridHost.TypeText("xy")
            Assert.Equal(SGridAddNewModeConstants.AddNewPending, h.Grid.AddNewMode)
            GridHost.Key("Tab")
            Assert.Equal({"BeforeInsert", "UnboundAddData"}, h.Log.Where(Function(l) l = "BeforeInsert" Or l = "UnboundAddData").ToArray())
            Assert.Equal(7, h.Grid.RowCount)
            ' The cursor stays on the new record, one column on, and the record is still pending
            ' until its row is posted.
            Assert.Equal(New Point(1, 5), h.Grid.CurrentCellAddress)
            Assert.Equal(SGridAddNewModeConstants.AddNewPending, h.Grid.AddNewMode)
        End Using
        ' AddNewVirtual adds a record row by code and returns its index, 5 here. AddNVCancel drops
        ' it with no Update events, and AddNVCommit gives True once and False when nothing is
        ' pending.
        Using h As New GridHost(5, "A")
            h.MoveTo(0, 0)
            Assert.Equal(5, h.Grid.AddNewVirtual())
            Assert.Equal(6, h.Grid.RowCount)
            Assert.Equal(SGridAddNewModeConstants.AddNewPending, h.Grid.AddNewMode)
            GridHost.TypeText("q")
            h.Log.Clear()
            Assert.True(h.Grid.AddNVCancel())
            GridHost.Pump()
            Assert.Empty(h.Log.Where(Function(l) l.Contains("Update")))
            Assert.Equal(5, h.Grid.RowCount)
            h.Grid.AddNewVirtual()
            Assert.True(h.Grid.AddNVCommit())
            Assert.False(h.Grid.AddNVCommit())
            Assert.Equal(SGridAddNewModeConstants.NoAddNew, h.Grid.AddNewMode)
        End Using
    End Sub

    <Fact>
    Public Sub Job07_FilterBarRowSetsFilterText()
        Using h As New GridHost(10, "A", "B")
            Dim changes As Integer = 0
            AddHandler h.Grid.FilterChange, Sub(s, e) changes += 1
            ' The filter bar is frozen row 0, so data row 0 ("A0") moves to grid row 1. The bar is
            ' painted with FilterBarStyle, the same object as Styles("FilterBar").
            h.Grid.FilterBar = True
            Assert.True(h.Grid.Rows(0).Frozen)
            Assert.Equal("A0", h.Shown(0, 1))
            Assert.Same(h.Grid.Styles("FilterBar"), h.Grid.FilterBarStyle)
            Assert.Equal(h.Grid.FilterBarStyle.BackColor, h.PaintedStyle(1, 0).BackColor)
            h.MoveTo(1, 0)
            Assert.True(h.Grid.FilterActive)
            ' Typing into the filter cell sets the column's FilterText and raises FilterChange. It
            ' is not an edit of data, so DataChanged stays false.
            GridHost.TypeText("b1")
            Assert.Equal("b1", h.Grid(1).FilterText)
            Assert.True(changes > 0)
            Assert.False(h.Grid.DataChanged)
            h.Grid(0).ValueItems.Add("I", "Inactive")
            h.Grid(0).ValueItems.Translate = True
            ' Filter cells complete value items too: "i" becomes "Inactive". Ctrl+A then Delete
            ' empties the cell.
            h.MoveTo(0, 0)
            GridHost.TypeText("i")
            Assert.Equal("Inactive", h.Grid.Text)
            GridHost.Key("ctrl+a", "Delete")
            Assert.Equal("", h.Grid.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Job08_FooterRowShowsFooterTextAndIsNeverEdited()
        ' The footer row sits at grid row 0, shows FooterText and takes no typing. RefreshFooter
        ' shows a changed text, painted in the Heading style's back colour.
        Using h As New GridHost(10, "A", "B")
            h.Grid(0).FooterText = "10 rows"
            h.Grid.ColumnFooters = True
            Assert.Equal("10 rows", h.Shown(0, 0))
            Assert.Equal("A0", h.Shown(0, 1))
            h.MoveTo(0, 0)
            Assert.True(h.Grid.TotalBarActive)
            GridHost.TypeText("x")
            Assert.False(h.Grid.IsCurrentCellInEditMode)
            h.Grid(0).FooterText = "11 rows"
            h.Grid.RefreshFooter()
            Assert.Equal("11 rows", h.Shown(0, 0))
            Assert.Equal(h.Grid.Styles("Heading").BackColor, h.PaintedStyle(1, 0).BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub Job09_StylesReachThePaintedCells()
        Using h As New GridHost(10, "A", "B", "C")
            ' With alternating rows on, row 2 is painted with EvenRow and row 3 with Normal.
            h.Grid.AlternatingRowStyle = True
            Assert.Equal(h.Grid.Styles("EvenRow").BackColor, h.PaintedStyle(0, 2).BackColor)
            Assert.Equal(h.Grid.Styles("Normal").BackColor, h.PaintedStyle(0, 3).BackColor)
            ' A column style reaches the cells once RefetchCol drops their cached styles.
            h.Grid(1).Style.BackColor = Color.Pink
            h.Grid.RefetchCol(1)
            Assert.Equal(Color.Pink, h.PaintedStyle(1, 3).BackColor)
            ' FetchStyle on column 2 makes the grid ask FetchCellStyle for that column's cells,
            ' passing the bookmark. FetchRowStyle is asked for rows and gets the row index.
            h.Grid(2).FetchStyle = True
            Dim rowFetches As Integer = 0
            AddHandler h.Grid.FetchRowStyle, Sub(s, e)
                                                 If e.RowIndex = 4 Then rowFetches += 1 : e.CellStyle.Font_Bold = True
                                             End Sub
            AddHandler h.Grid.FetchCellStyle, Sub(s, e)
                                                  If e.ColumnIndex = 2 AndAlso Convert.ToString(e.Bookmark) = "K5" Then e.CellStyle.ForeColor = Color.Red
                                              End Sub
            h.Grid.RefetchCol(2)
            Assert.Equal(Color.Red, h.PaintedStyle(2, 5).ForeColor)
            Assert.True(h.PaintedStyle(0, 4).Font.Bold)
            ' A row's style is fetched once and kept. A second paint of row 4 does not raise
            ' FetchRowStyle again until RefetchRow("K4") drops the style, which makes the count 2.
            h.PaintedStyle(0, 4)
            Assert.Equal(1, rowFetches)
            h.Grid.RefetchRow("K4")
            h.PaintedStyle(0, 4)
            Assert.Equal(2, rowFetches)
            ' HeadBackColor paints the column's header, row -1.
            h.Grid(0).HeadBackColor = Color.Orange
            Assert.Equal(Color.Orange, h.PaintedStyle(0, -1).BackColor)
            Dim ownerDrawn As Integer = 0
            ' OwnerDrawCell, with Handled set, is raised while the cells paint.
            AddHandler h.Grid.OwnerDrawCell, Sub(s, e)
                                                 ownerDrawn += 1
                                                 e.Handled = True
                                             End Sub
            h.PaintedStyle(1, 1)
            Assert.True(ownerDrawn > 0)
            ' BackgroundColor is mirrored into the NoText style, and the default selection colour
            ' follows BSelectedColor.
            h.Grid.BackgroundColor = Color.Gray
            Assert.Equal(Color.Gray, h.Grid.Styles("NoText").BackColor)
            Assert.Equal(h.Grid.BSelectedColor, h.Grid.DefaultCellStyle.SelectionBackColor)
        End Using
    End Sub

    <Fact>
    Public Sub Job10_ValueItemsTranslateCompleteToggleAndDropDown()
        ' Column A gets the items "A0", "I" and "P", and row 3 is set to "I"; column B gets "B1"
        ' and "N". Row 0 then shows "Active" for "A0".
        Using h As New GridHost(5, "A", "B")
            Dim status As SGridColumn = h.Grid(0)
            status.ValueItems.Add("A0", "Active")
            status.ValueItems.Add("I", "Inactive")
            status.ValueItems.Add("P", "Pending")
            status.ValueItems.Translate = True
            h.Rows(3)("A") = "I"
            Dim yesNo As SGridColumn = h.Grid(1)
            yesNo.ValueItems.Add("B1", "Yes")
            yesNo.ValueItems.Add("N", "No")
            yesNo.ValueItems.Translate = True
            AddHandler h.Grid.InitComboItems, Sub(s, e) h.Log.Add("InitComboItems")
            AddHandler h.Grid.ComboClosed, Sub(s, e) h.Log.Add("ComboClosed")
            h.Grid.ReBind()
            Assert.Equal("Active", h.Shown(0, 0))
            h.MoveTo(0, 2)
            ' Typing "i" completes to "Inactive" and selects the completed part, "nactive", so
            ' further typing replaces it.
            GridHost.TypeText("i")
            Assert.Equal("Inactive", h.Grid.Text)
            Assert.Equal("nactive", h.Grid.SelText)
            GridHost.Key("Tab")
            Assert.Equal("Inactive", h.Shown(0, 2))
            h.MoveTo(1, 1)
            ' Space steps through the value items: row 1's "B1" shows "Yes", then "No", then "Yes"
            ' again.
            GridHost.Key("space")
            Assert.Equal("No", h.Grid.Text)
            GridHost.Key("space")
            Assert.Equal("Yes", h.Grid.Text)
            h.MoveTo(0, 3)
            ' A double click on row 3, which holds "I", steps it to the next item, "Pending". F4
            ' opens the list of items, Up moves back to "Inactive", and Return closes the list and
            ' posts the value.
            GridHost.ClickScreen(h.Grid.PointToScreen(h.CellCenter(0, 3)), repeat:=2)
            Assert.Equal("Pending", h.Grid.Text)
            GridHost.Key("F4")
            Assert.True(h.Grid.IsDropDownVisible)
            Assert.Contains("InitComboItems", h.Log)
            GridHost.Key("Up")
            Assert.Equal("Inactive", h.Grid.Text)
            GridHost.Key("Return")
            Assert.False(h.Grid.IsDropDownVisible)
            Assert.Contains("ComboClosed", h.Log)
            Assert.Equal("Inactive", h.Shown(0, 3))
        End Using
    End Sub

    <Fact>
    Public Sub Job11_CheckBoxGlyphClickAndSpaceToggleAndCommit()
        ' Column B holds "0" in every row, and column C holds True, shown as "Yes" through its
        ' items.
        Using h As New GridHost(5, "A", "B", "C")
            h.Grid(1).CheckBox = True
            h.Grid(2).CheckBox = True
            h.Grid(2).ValueItems.Add(True, "Yes")
            h.Grid(2).ValueItems.Add(False, "No")
            h.Grid(2).ValueItems.Translate = True
            For r As Integer = 0 To 4
                h.Rows(r)("B") = "0"
                h.Rows(r)("C") = True
            Next
            h.Grid.ReBind()
            h.MoveTo(1, 2)
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(1, 2, False)
            ' The point 9 pixels into the cell is on the check glyph. Clicking it turns "0" into
            ' "1" and posts it through BeforeColUpdate.
            h.Click(New Point(cell.X + 9, cell.Y + cell.Height \ 2))
            Assert.Equal("1", h.Shown(1, 2))
            Assert.Contains("BeforeColUpdate 1", h.Log)
            h.MoveTo(2, 3)
            Assert.Equal("Yes", h.Grid.Text)
            ' Space toggles True to False, which is posted as the display text "No".
            GridHost.Key("space")
            Assert.Contains("BeforeColUpdate No", h.Log)

            h.Grid(0).CheckBox = True
            For r As Integer = 0 To 4
                h.Rows(r)("A") = True
            Next
            h.Grid.ReBind()
            h.MoveTo(0, 1)
            Assert.True(CType(h.Grid.EditingControl, SGridEditor).Checked)
            cell = h.Grid.GetCellDisplayRectangle(0, 1, False)
            h.Click(New Point(cell.X + 9, cell.Y + cell.Height \ 2))
            Assert.Equal("0", h.Shown(0, 1))
            ' The pause keeps the second click from counting as a double click, so each click
            ' toggles once: "1" to "0" and back.
            GridHost.Pump(600)
            h.Click(New Point(cell.X + 9, cell.Y + cell.Height \ 2))
            Assert.Equal("1", h.Shown(0, 1))
            ' Vetoes "x"; clicking another cell then keeps the current cell at (0, 3).
            AddHandler h.Grid.BeforeColUpdate, Sub(s, e) e.Cancel = Convert.ToString(e.FormattedValue) = "x"
            h.MoveTo(0, 3)
            GridHost.TypeText("x")
            h.Click(h.CellCenter(1, 4))
            Assert.Equal(New Point(0, 3), h.Grid.CurrentCellAddress)
        End Using
    End Sub

    <Fact>
    Public Sub Job12_BoundDropDownOpensFindsMovesAndWrites()
        ' A bound drop-down whose bookmarks are "C" & index, whose value column holds the index
        ' and whose text column holds the city name.
        Using h As New GridHost(5, "A", "City")
            Dim cities As String() = {"Narva", "Parnu", "Tallinn", "Tartu", "Viljandi"}
            Dim dd As New SGridDropDown With {.ValueField = "Id", .DataField = "Name"}
            AddHandler dd.GetRowCount, Sub(s, e) e.RowCount = cities.Length
            AddHandler dd.UnboundReadDataEx, Sub(s, e)
                                                 Dim n As Integer = Math.Max(0, Math.Min(e.RowCount, cities.Length - e.FirstRow))
                                                 ReDim e.Data(Math.Max(n, 1) - 1, 2)
                                                 For r As Integer = 0 To n - 1
                                                     e.Data(r, 0) = "C" & (e.FirstRow + r)
                                                     e.Data(r, 1) = e.FirstRow + r
                                                     e.Data(r, 2) = cities(e.FirstRow + r)
                                                 Next
                                                 e.RowCount = n
                                             End Sub
            AddHandler dd.UnboundFindData, Sub(s, e)
                                               h.Log.Add("Find " & Convert.ToString(e.Value))
                                               Dim i As Integer = Array.FindIndex(cities, Function(c) c.StartsWith(Convert.ToString(e.Value), StringComparison.OrdinalIgnoreCase))
                                               ' A match sets the bookmark and the text found; no
                                               ' match leaves both unset.
                                               If i >= 0 Then e.NewLocation = "C" & i : e.FoundValue = cities(i)
                                           End Sub
            ' Mid from position 2 strips the leading "C", so "C3" gives 3.
            AddHandler dd.RowIndexFromBookmark, Sub(s, e) e.RowIndex = CInt(Mid(CStr(e.Bookmark), 2))
            AddHandler dd.DropDownOpen, Sub(s, e) h.Log.Add("DropDownOpen")
            AddHandler dd.DropDownClose, Sub(s, e) h.Log.Add("DropDownClose")
            h.Grid(1).DropDown = dd
            h.Rows(1)("City") = "Tallinn"
            h.Grid.ReBind()
            h.MoveTo(1, 1)
            ' F4 opens the list and seeks the cell's current text, "Tallinn", landing on bookmark
            ' C2 with value 2. Down moves to "Tartu" (C3), and Return writes it.
            GridHost.Key("F4")
            Assert.True(h.Grid.IsDropDownVisible)
            Assert.Contains("DropDownOpen", h.Log)
            Assert.Contains("Find Tallinn", h.Log)
            Assert.Equal(5, dd.ApproxCount)
            Assert.Equal("Tallinn", dd.Text)
            Assert.Equal(2, dd.Value)
            Assert.Equal("C2", dd.Bookmark)
            GridHost.Key("Down")
            Assert.Equal("Tartu", h.Grid.Text)
            Assert.Equal("C3", dd.Bookmark)
            GridHost.Key("Return")
            Assert.Contains("DropDownClose", h.Log)
            Assert.Equal("Tartu", h.Shown(1, 1))
            h.MoveTo(1, 2)
            GridHost.Key("F4")
            Assert.True(h.Grid.IsDropDownVisible)
            GridHost.Key("Escape")
            h.MoveTo(1, 4)
            ' Alt+Down opens the list as F4 does.
            GridHost.Key("alt+Down")
            Assert.True(h.Grid.IsDropDownVisible)
            GridHost.Key("Escape")
            ' With automatic dropping forced, typing "vi" opens the list and finds Viljandi,
            ' bookmark C4.
            h.Grid(1).AllowAutoDrop = True
            h.Grid(1).ForceAutoDrop = True
            h.MoveTo(1, 3)
            GridHost.TypeText("vi")
            Assert.True(h.Grid.IsDropDownVisible)
            Assert.Equal("C4", dd.Bookmark)
        End Using
    End Sub

    <Fact>
    Public Sub Job13_DropTreeOpensOnThePathAndWritesTheChosenNode()
        Using h As New GridHost(5, "A", "Area")
            ' The cell values are paths of node texts joined by dots: "Europe.North" opens the
            ' tree with Europe expanded and North current.
            h.Grid(1).DropTree = True
            AddHandler h.Grid.TreeInit, Sub(s, e)
                                            e.Nodes.Clear()
                                            Dim europe As TreeNode = e.Nodes.Add("europe", "Europe")
                                            europe.Nodes.Add("europe.north", "North")
                                            europe.Nodes.Add("europe.south", "South")
                                            e.Nodes.Add("asia", "Asia").Nodes.Add("asia.east", "East")
                                        End Sub
            AddHandler h.Grid.TreeAfterExpand, Sub(s, e) h.Log.Add("TreeAfterExpand " & e.Node.Text)
            h.Rows(2)("Area") = "Europe.North"
            h.Grid.ReBind()
            h.MoveTo(1, 2)
            GridHost.Key("F4")
            Assert.Contains("TreeAfterExpand Europe", h.Log)
            GridHost.Key("Down")
            Assert.Equal("Europe.South", h.Grid.Text)
            ' Down reaches Asia, Right expands it, and Down moves to East, giving "Asia.East".
            GridHost.Key("Down", "Right", "Down")
            Assert.Equal("Asia.East", h.Grid.Text)
            GridHost.Key("Return")
            Assert.Equal("Asia.East", h.Shown(1, 2))
            ' A value that lies on no path is kept: F4, Escape and Down leave "Nowhere" and post
            ' no column update.
            h.Rows(3)("Area") = "Nowhere"
            h.Grid.ReBind()
            h.MoveTo(1, 3)
            h.Log.Clear()
            GridHost.Key("F4", "Escape", "Down")
            Assert.Equal("Nowhere", h.Shown(1, 3))
            Assert.DoesNotContain("AfterColUpdate", h.Log)
            ' An empty value opens the tree on the first node, "Europe".
            h.Rows(1)("Area") = ""
            h.Grid.ReBind()
            h.MoveTo(1, 1)
            GridHost.Key("F4")
            Assert.Equal("Europe", h.Grid.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Job14_ButtonCellRaisesButtonClickWithTheBookmark()
        Using h As New GridHost(5, "A", "B")
            h.Grid(1).Button = True
            Dim clicked As Object = Nothing
            AddHandler h.Grid.ButtonClick, Sub(s, e) clicked = e.Bookmark
            h.MoveTo(1, 3)
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(1, 3, False)
            ' The point 6 pixels in from the right edge is on the cell's button. ButtonClick
            ' carries the row's bookmark, and the editor keeps the focus.
            h.Click(New Point(cell.Right - 6, cell.Y + cell.Height \ 2))
            Assert.Equal("K3", clicked)
            Assert.True(h.Grid.EditingControl.ContainsFocus)
        End Using
    End Sub

    <Fact>
    Public Sub Job15_ArrayModeShowsWritesAndKeepsStyles()
        Using h As New GridHost(0, "A", "B")
            ' ReDimArray takes upper bounds, so 9, 1 gives 10 rows of 2 columns.
            Dim arr As New SGXArray
            arr.ReDimArray(9, 1)
            For r As Integer = 0 To 9
                arr.Value(r, 0) = "a" & r
                arr.Value(r, 1) = "b" & r
            Next
            Dim rowFetches As Integer = 0
            AddHandler h.Grid.FetchRowStyle, Sub(s, e)
                                                 If e.RowIndex = 2 Then rowFetches += 1
                                             End Sub
            ' Setting Array switches the grid to XArray mode, and an edit posted with Tab is
            ' written back into the array.
            h.Grid.Array = arr
            Assert.Equal(SGridDataModeConstants.DataModeXArray, h.Grid.DataMode)
            Assert.Equal(10, h.Grid.ApproxCount)
            Assert.Equal("b3", h.Shown(1, 3))
            h.MoveTo(0, 4)
            GridHost.TypeText("z")
            GridHost.Key("Tab")
            Assert.Equal("z", arr.Value(4, 0))
            ' Painting two cells of row 2 fetches its row style once; RefetchRow(2) makes the next
            ' paint fetch it again.
            h.PaintedStyle(0, 2)
            h.PaintedStyle(1, 2)
            Assert.Equal(1, rowFetches)
            h.Grid.RefetchRow(2)
            h.PaintedStyle(0, 2)
            Assert.Equal(2, rowFetches)
        End Using
    End Sub

    <Fact>
    Public Sub Job16_CellBasedSettingsReachTheEditorAndTheCellStyle()
        Using h As New GridHost(6, "A", "B")
            ' With CellBased on, value items, a button, Locked and a style are each set per cell
            ' through SCells.
            h.Grid.CellBased = True
            Dim clicked As Object = Nothing
            AddHandler h.Grid.ButtonClick, Sub(s, e) clicked = e.Bookmark
            ' Cell (0, 1) holds "A1", which its own value item shows as "One".
            Dim one As SGridCell = h.Grid.SCells(0, 1)
            one.ValueItems.Add("A1", "One")
            one.ValueItems.Translate = True
            h.Grid.InvalidateCell(0, 1)
            Assert.Equal("One", h.Shown(0, 1))
            h.MoveTo(1, 2)
            h.Grid.SCells(1, 2).Button = True
            GridHost.Pump()
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(1, 2, False)
            h.Click(New Point(cell.Right - 6, cell.Y + cell.Height \ 2))
            Assert.Equal("K2", clicked)
            ' A locked cell ignores typing and keeps "B3".
            h.Grid.SCells(1, 3).Locked = True
            h.MoveTo(1, 3)
            GridHost.TypeText("x")
            Assert.Equal("B3", h.Grid.Text)
            Dim styled As SGridCell = h.Grid.SCells(0, 4)
            ' SGStyle settings show through in the cell's Style, including the font name and
            ' weight.
            styled.SGStyle.BackColor = Color.Pink
            styled.SGStyle.ForeColor = Color.Green
            styled.SGStyle.Font_Name = FontFamily.GenericSerif.Name
            styled.SGStyle.Font_Bold = True
            Assert.Equal({Color.Pink, Color.Green}, {styled.Style.BackColor, styled.Style.ForeColor})
            Assert.Equal(FontFamily.GenericSerif.Name, styled.Style.Font.Name)
            Assert.True(styled.Style.Font.Bold)
        End Using
    End Sub

    <Fact>
    Public Sub Job17_NotificationsReachTheHost()
        ' Each notification is driven by real input, and all are checked in the log at the end.
        Using h As New GridHost(40, "A", "B")
            AddHandler h.Grid.FetchCellTips, Sub(s, e) h.Log.Add("FetchCellTips " & Convert.ToString(e.Bookmark))
            Dim menu As New ContextMenuStrip
            menu.Items.Add("Copy")
            AddHandler h.Grid.GetContextMenu, Sub(s, e)
                                                  h.Log.Add("GetContextMenu " & Convert.ToString(e.Bookmark))
                                                  e.ContextMenuStrip = menu
                                              End Sub
            AddHandler h.Grid.DblClick, Sub(s, e) h.Log.Add("DblClick " & Convert.ToString(e.Bookmark))
            AddHandler h.Grid.HeadClick, Sub(s, e) h.Log.Add("HeadClick " & e.ColumnIndex)
            AddHandler h.Grid.ColResize, Sub(s, e) h.Log.Add("ColResize " & e.Column.Index)
            AddHandler h.Grid.RowResize, Sub(s, e) h.Log.Add("RowResize")
            AddHandler h.Grid.KeyDown, Sub(s, e) h.Log.Add("KeyDown " & e.KeyCode.ToString())
            AddHandler h.Grid.PostEvent, Sub(s, e) h.Log.Add("PostEvent " & e.MessageID)
            h.MoveTo(0, 0)
            ' Resting the pointer over cell (1, 3) asks for its tip. A right click on row 5 asks
            ' for the menu, which then shows.
            GridHost.Xdo("mousemove " & h.Grid.PointToScreen(h.CellCenter(1, 3)).X & " " & h.Grid.PointToScreen(h.CellCenter(1, 3)).Y)
            h.Click(h.CellCenter(1, 5), button:=3)
            Assert.True(menu.Visible)
            menu.Close()
            GridHost.ClickScreen(h.Grid.PointToScreen(h.CellCenter(1, 6)), repeat:=2)
            h.Click(New Point(h.CellCenter(1, 0).X, h.Grid.ColumnHeadersHeight \ 2))
            h.Grid.Columns(0).Width = 120
            h.Grid.Rows(2).Height = 40
            GridHost.Key("Down")
            ' PostMsg is expected to return True and to raise PostEvent with the id once the
            ' message loop runs.
            Assert.True(h.Grid.PostMsg(7))
            GridHost.Pump()
            Assert.True(h.Grid.PostMsg(8, True))
            h.Grid.Invalidate()
            GridHost.Pump()
            For Each expected As String In {"FetchCellTips K3", "GetContextMenu K5", "DblClick K6", "HeadClick 1", "ColResize 0", "RowResize", "KeyDown Down", "PostEvent 7", "PostEvent 8"}
                Assert.Contains(expected, h.Log)
            Next
            Dim row, col As Integer
            Dim text As String = Nothing
            ' CellContaining maps a client point to row 4, column 1 and the text "B4".
            Assert.True(h.Grid.CellContaining(h.CellCenter(1, 4).X, h.CellCenter(1, 4).Y, row, col, text))
            Assert.Equal({4, 1}, {row, col})
            Assert.Equal("B4", text)
            Assert.Equal(DataGridViewHitTestType.Cell, h.Grid.PointAt(h.CellCenter(1, 4).X, h.CellCenter(1, 4).Y))
            Assert.Equal("K4", h.Grid.RowBookmark(4))
            Assert.Equal(2, h.Grid.VisibleCols)
            Assert.InRange(h.Grid.VisibleRows, 5, 40)
            Assert.NotEqual(Color.Empty, h.Grid.HDRSelectedColor)
            ' After scrolling to FirstRow 20, a double click on row 25 still reports K25, so
            ' bookmarks follow the data row, not the position on screen.
            h.Grid.FirstRow = 20
            h.MoveTo(1, 25)
            GridHost.ClickScreen(h.Grid.PointToScreen(h.CellCenter(1, 25)), repeat:=2)
            Assert.Contains("DblClick K25", h.Log)
            ' In EditOnKeystrokeOrF2 mode the key that starts the edit raises KeyDown only once.
            h.Grid.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            h.MoveTo(0, 26)
            GridHost.TypeText("z")
            Assert.Equal("z", h.Grid.Text)
            Assert.Single(h.Log.Where(Function(l) l = "KeyDown Z"))
        End Using
    End Sub

    <Fact>
    Public Sub Job18_RowHeightFollowsTheFontAndTheUsersDrag()
        Using h As New GridHost(50, "A", "B")
            h.Grid.AllowUserToAddRows = True
            h.Grid.ReBind()
            ' Setting RowHeight to 0 is expected to give back a height that every row takes.
            h.Grid.RowHeight = 30
            h.Grid.RowHeight = 0
            Assert.Equal(h.Grid.RowHeight, h.Grid.Rows(5).Height)
            h.Grid.FirstRow = 10
            h.MoveTo(1, 12)
            Dim before As Integer = h.Grid.RowHeight
            ' A larger font makes rows taller, the placeholder row included, while FirstRow and
            ' the current cell stay where they were.
            h.Grid.Font = New Font(h.Grid.Font.FontFamily, 16)
            GridHost.Pump()
            Assert.True(h.Grid.RowHeight > before)
            Assert.Equal(h.Grid.RowHeight, h.Grid.Rows(30).Height)
            Assert.Equal(h.Grid.RowHeight, h.Grid.Rows(h.Grid.NewRowIndex).Height)
            Assert.Equal(10, h.Grid.FirstRow)
            Assert.Equal(New Point(1, 12), h.Grid.CurrentCellAddress)
            AddHandler h.Grid.RowResize, Sub(s, e) h.Log.Add("RowResize")
            Dim header As Rectangle = h.Grid.GetCellDisplayRectangle(-1, 14, False)
            Dim p As Point = h.Grid.PointToScreen(New Point(header.X + header.Width \ 2, header.Bottom - 1))
            ' Dragging the bottom edge of row 14's header 12 pixels down raises one RowResize and
            ' sets RowHeight, which every row then takes.
            GridHost.Xdo("mousemove " & p.X & " " & p.Y & " mousedown 1 mousemove " & p.X & " " & (p.Y + 12) & " mouseup 1")
            GridHost.Pump(200)
            Assert.Single(h.Log.Where(Function(l) l = "RowResize"))
            Assert.Equal(h.Grid.Rows(14).Height, h.Grid.RowHeight)
            Assert.True(h.Grid.RowHeight > before)
            Assert.Equal(h.Grid.RowHeight, h.Grid.Rows(40).Height)
            h.Grid.RowHeight = 30
            Assert.Equal(30, h.Grid.Rows(5).Height)
            ' The highlight-cell marquee switches the grid to programmatic editing, so no edit is
            ' open.
            h.Grid.MarqueeStyle = MarqueeStyleConstants.dbgHighlightCell
            Assert.Equal(DataGridViewEditMode.EditProgrammatically, h.Grid.EditMode)
            Assert.False(h.Grid.IsCurrentCellInEditMode)
        End Using
    End Sub

    <Fact>
    Public Sub Job19_EditorTextBoxRulesForPasteCutAndTheWheel()
        Using h As New GridHost(60, "A", "B")
            ' Pasting "pen" into a translated column completes it to "Pending", and cutting there
            ' leaves the value. In a plain column the cut empties the text.
            h.Grid(0).ValueItems.Add("A0", "Active")
            h.Grid(0).ValueItems.Add("P", "Pending")
            h.Grid(0).ValueItems.Translate = True
            h.MoveTo(0, 0)
            Clipboard.SetText("pen")
            GridHost.Key("ctrl+v")
            Assert.Equal("Pending", h.Grid.Text)
            GridHost.Key("ctrl+a", "ctrl+x")
            Assert.Equal("Pending", h.Grid.Text)
            h.MoveTo(1, 0)
            GridHost.Key("ctrl+a", "ctrl+x")
            Assert.Equal("", h.Grid.Text)
            ' A locked column ignores paste and cut, and so does a column whose BeforeColEdit
            ' cancels.
            h.Grid(1).Locked = True
            h.MoveTo(1, 1)
            GridHost.Key("ctrl+v", "ctrl+a", "ctrl+x")
            Assert.Equal("B1", h.Grid.Text)
            h.Grid(1).Locked = False
            AddHandler h.Grid.BeforeColEdit, Sub(s, e) e.Cancel = True
            h.MoveTo(1, 2)
            GridHost.Key("ctrl+v", "ctrl+v", "ctrl+a", "ctrl+x")
            Assert.Equal("B2", h.Grid.Text)
            Dim box As SGridEditorTextBox = h.Grid.EditingControl.Controls.OfType(Of SGridEditorTextBox)().First()
            ' The text box takes margins either per side or as one value for all sides.
            box.SetInternalMargins(New Margins With {.Left = 4, .Right = 2})
            box.SetInternalMargins(3)
            Assert.NotNull(box.DefaultInternalMargins)
            Dim first As Integer = h.Grid.FirstRow
            Dim p As Point = h.Grid.PointToScreen(h.CellCenter(1, 0))
            ' X button 5 is the wheel turning down, so three notches scroll FirstRow forward.
            GridHost.Xdo("mousemove " & p.X & " " & p.Y & " click --repeat 3 5")
            Assert.True(h.Grid.FirstRow > first)
        End Using
    End Sub

End Class
