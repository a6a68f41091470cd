''' <summary>
''' The rules and branches the jobs rest on, a group of related cases a test.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Style names resolve through a parent chain: a style added with a parent name reads any
    ''' property it has not set from that parent, down to Normal. Style objects handed out by
    ''' FetchRowStyle and column styles are expected to follow the same chain.
    ''' </summary>
    <Fact>
    Public Sub StylesInheritFromOwnAttributeNamedParentCloneAndDefaults()
        Using h As New GridHost(4, "A")
            Dim styles As SGridStyles = h.Grid.Styles
            Dim baseStyle As SGridStyle = styles.Add("Base", "Normal")
            Dim child As SGridStyle = styles.Add("Child", "Base")
            ' Only Normal sets anything above Child, so Child reports window colours, unlocked and
            ' NotSet alignment as inherited defaults.
            Assert.Equal(SystemColors.Window, child.BackColor)
            Assert.Equal(SystemColors.WindowText, child.ForeColor)
            Assert.False(child.Locked)
            Assert.Equal(DataGridViewContentAlignment.NotSet, child.Alignment)
            ' These values are set on Base after Child already exists, yet Child must see them, so
            ' inherited values are read on each access rather than copied at Add.
            baseStyle.BackColor = Color.Azure
            baseStyle.Font_Bold = True
            baseStyle.Font_Size = 14
            Assert.Equal(Color.Azure, child.BackColor)
            Assert.True(child.Font.Bold)
            Assert.Equal(14.0F, child.Font.Size)
            ' A value set on the child itself overrides the parent's, and the parent keeps its own
            ' value.
            child.BackColor = Color.Beige
            Assert.Equal(Color.Beige, child.BackColor)
            Assert.Equal(Color.Azure, baseStyle.BackColor)
            ' Font parts combine: the child's own strikeout joins the Bold inherited from Base to
            ' give Bold Or Strikeout.
            child.Font_Strikethrough = True
            Assert.Equal(FontStyle.Bold Or FontStyle.Strikeout, child.Font.Style)
            ' After the parent changes to Normal, the test expects Window even though Beige was
            ' set on Child itself, so Child's own BackColor must be dropped along with Base's
            ' Azure.
            child.Parent = "Normal"
            Assert.Equal(SystemColors.Window, child.BackColor)
            ' "Child" already exists, so the test expects Add to reject "child" and treat style
            ' names without regard to case.
            Assert.Throws(Of ArgumentException)(Function() styles.Add("child"))

            Dim rowStyle As SGridStyle = Nothing
            ' Only the style object passed for row 1 is kept, so later checks look at one known
            ' instance.
            AddHandler h.Grid.FetchRowStyle, Sub(s, e) If e.RowIndex = 1 Then rowStyle = e.CellStyle
            h.Grid.Styles("Normal").ForeColor = Color.Navy
            ' RefetchRow drops the cached row style, and painting row 1 makes the grid raise
            ' FetchRowStyle again with the current Normal values.
            h.Grid.RefetchRow("K1")
            h.PaintedStyle(0, 1)
            Assert.Equal(Color.Navy, rowStyle.ForeColor)
            ' Writing to the fetched style must not leak into Normal, yet Linen set on Normal
            ' afterwards must still show through. The row style is therefore its own object whose
            ' unset properties keep reading from Normal.
            rowStyle.ForeColor = Color.Red
            Assert.Equal(Color.Navy, h.Grid.Styles("Normal").ForeColor)
            h.Grid.Styles("Normal").BackColor = Color.Linen
            Assert.Equal(Color.Linen, rowStyle.BackColor)

            Dim column As SGridColumn = h.Grid(0)
            column.Style.Font_Bold = True
            column.Style.Font_Name = FontFamily.GenericSerif.Name
            column.Style.Font_Size = 15
            ' Column style changes are only seen after RefetchCol, which makes the next paint of
            ' column 0 rebuild its font from name, size and bold.
            h.Grid.RefetchCol(0)
            Dim shown As Font = h.PaintedStyle(0, 2).Font
            ' All three font parts are compared as strings in one assertion, so a failure reports
            ' the whole shown font.
            Assert.Equal({FontFamily.GenericSerif.Name, "15", "True"}, {shown.Name, shown.Size.ToString(), shown.Bold.ToString()})
        End Using
    End Sub

    ''' <summary>
    ''' Display lookups match real values after conversion and without regard to case. A value with
    ''' no match comes back unchanged, and Nothing gives Nothing.
    ''' </summary>
    <Fact>
    Public Sub ValueItemsFindDisplayAndRealValues()
        Dim items As New SGValueItems
        items.Add("a", "Alpha")
        items.Add(2, "Two")
        items.Add(True, "On")
        Assert.Equal("Alpha", items.FindDisplayValue("A"))
        Assert.Equal("Two", items.FindDisplayValue(2))
        ' In Visual Basic True converts to -1, so -1 finds the item added with True. Zero matches
        ' no item, so it is returned as is.
        Assert.Equal("On", items.FindDisplayValue(-1))
        Assert.Equal(0, items.FindDisplayValue(0))
        Assert.Equal("zzz", items.FindDisplayValue("zzz"))
        Assert.Equal("a", items.FindRealValue("ALPHA"))
        Assert.Equal(True, items.FindRealValue("on"))
        Assert.Equal("none", items.FindRealValue("none"))
        Assert.Null(items.FindRealValue(Nothing))
    End Sub

    ''' <summary>
    ''' ReDimArray takes inclusive upper bounds and keeps every value inside both the old and the
    ''' new bounds. New cells read as Nothing.
    ''' </summary>
    <Fact>
    Public Sub XArrayResizesKeepingTheOverlap()
        Dim arr As New SGXArray
        arr.ReDimArray(9, 4)
        For r As Integer = 0 To 9
            For c As Integer = 0 To 4
                arr.Value(r, c) = r * 10 + c
            Next
        Next
        arr.ReDimArray(11, 2)
        ' Upper bounds 11 and 2 give counts of 12 and 3.
        Assert.Equal(12, arr.Count(1))
        Assert.Equal(3, arr.Count(2))
        Assert.Equal(92, arr.Value(9, 2))
        Assert.Null(arr.Value(11, 2))
        ' Column 4 was cut off when the width shrank to upper bound 2, so the old value 34 is
        ' gone.
        Assert.Null(arr.Value(3, 4))
        arr.ReDimArray(4, 2)
        Assert.Equal(4, arr.UpperBound(1))
        Assert.Equal(41, arr.Value(4, 1))
        Assert.Null(arr.Value(5, 1))
        ' Row 20 is past upper bound 4, so the write is ignored and the read gives Nothing rather
        ' than throwing.
        arr.Value(20, 0) = "lost"
        Assert.Null(arr.Value(20, 0))
        arr.ReDimArray(4, 3)
        ' Column 2 stayed inside the bounds through (4, 2), so widening again still finds 42.
        Assert.Equal(42, arr.Value(4, 2))
        arr.Clear()
        Assert.Null(arr.Value(4, 2))
        ' Clear empties the values but keeps the bounds from ReDimArray(4, 3), so there are four
        ' columns.
        Assert.Equal(4, arr.UpperBound(2) + 1)
    End Sub

    ''' <summary>
    ''' Add with an Integer takes a row and looks up its bookmark. Add with an Object takes a
    ''' bookmark and looks up its row, and Add with both uses the given bookmark. Keys are rows, and
    ''' values follow ascending rows, not the order they were added.
    ''' </summary>
    <Fact>
    Public Sub BookmarkSelectionAddsByRowOrBookmarkAndRemoves()
        Using h As New GridHost(120, "A")
            Dim changed As New List(Of String)
            Dim sel As SGBookmarksCollection = h.Grid.SelBookmarks
            sel.Add(3)
            sel.Add(CObj("K110"))
            sel.Add(7, "given")
            Assert.Equal({"K3", "given", "K110"}, sel.Values.ToArray())
            Assert.Equal({3, 7, 110}, sel.Keys.ToArray())
            ' A row already selected cannot be added again.
            Assert.Throws(Of ArgumentException)(Sub() sel.Add(3))
            Assert.True(sel.Remove(7))
            Assert.False(sel.Remove(7))
            Assert.Equal(110, h.Grid.IsSelected("K110"))
            sel.Add(CObj("unknown"))
            ' A bookmark that maps to no row is stored under key -1.
            Assert.True(sel.ContainsKey(-1))
        End Using
    End Sub

    ''' <summary>
    ''' CurrentCellAddress is (column, row). Column 0 cannot take focus, so moves must stop at or
    ''' skip past it.
    ''' </summary>
    <Fact>
    Public Sub NavigationStopsAtTheEdgesAndSkipsColumnsWithoutFocus()
        Using h As New GridHost(3, "A", "B", "C")
            h.Grid(0).AllowFocus = False
            h.MoveTo(1, 0)
            GridHost.Key("Left")
            Assert.Equal(New Point(1, 0), h.Grid.CurrentCellAddress)
            GridHost.Key("Up", "shift+Tab")
            Assert.Equal(New Point(1, 0), h.Grid.CurrentCellAddress)
            ' From column 1 of row 0, two Rights are expected to wrap to column 1 of row 1,
            ' skipping column 0.
            GridHost.Key("Right", "Right")
            Assert.Equal(New Point(1, 1), h.Grid.CurrentCellAddress)
            GridHost.Key("Left", "Home")
            Assert.Equal(New Point(1, 0), h.Grid.CurrentCellAddress)
            h.MoveTo(2, 2)
            GridHost.Key("Tab", "Right", "Down")
            ' At the last row and column, Tab, Right and Down all leave the cell where it is.
            Assert.Equal(New Point(2, 2), h.Grid.CurrentCellAddress)
            h.Grid.Col = 0
            ' Setting Col to the unfocusable column 0 ends on column 1.
            Assert.Equal(1, h.Grid.Col)
            h.Click(h.CellCenter(0, 1))
            Assert.Equal(New Point(1, 1), h.Grid.CurrentCellAddress)
        End Using
    End Sub

    ''' <summary>
    ''' With row select on, shift+Up or shift+Down at the first or last row toggles that row's
    ''' selection instead of moving.
    ''' </summary>
    <Fact>
    Public Sub ShiftArrowsAndInsertFollowTheSelectionRules()
        Using h As New GridHost(5, "A")
            h.Grid.AllowRowSelect = True
            h.MoveTo(0, 0)
            GridHost.Key("shift+Up")
            Assert.Equal({0}, h.Grid.SelBookmarks.Keys.ToArray())
            Assert.Equal(0, h.Grid.CurrentCellAddress.Y)
            GridHost.Key("shift+Up")
            Assert.Empty(h.Grid.SelBookmarks)
            h.MoveTo(0, 4)
            GridHost.Key("shift+Down")
            Assert.Equal({4}, h.Grid.SelBookmarks.Keys.ToArray())
            GridHost.Key("shift+Down")
            Assert.Empty(h.Grid.SelBookmarks)
            Assert.Equal(4, h.Grid.CurrentCellAddress.Y)
            h.MoveTo(0, 1)
            ' Traced from row 1: Insert selects 1 and moves to 2, Insert selects 2 and moves to 3,
            ' Up goes to 2, and Insert clears 2 and moves to 3. This leaves {1} selected with row
            ' 3 current.
            GridHost.Key("Insert", "Insert", "Up", "Insert")
            Assert.Equal({1}, h.Grid.SelBookmarks.Keys.ToArray())
            Assert.Equal(3, h.Grid.CurrentCellAddress.Y)
            ' With a cell in edit, shift+Down leaves the selection unchanged.
            GridHost.TypeText("x")
            GridHost.Key("shift+Down")
            Assert.Equal({1}, h.Grid.SelBookmarks.Keys.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Footers and the filter bar add two rows above the data, so 6 data rows give a RowCount of 8
    ''' and data starts at row 2. Row 0 is the total bar and row 1 is the filter bar.
    ''' </summary>
    <Fact>
    Public Sub BarRowsShiftTheDataRows()
        Using h As New GridHost(6, "A")
            h.Grid.ColumnFooters = True
            h.Grid.FilterBar = True
            Assert.Equal(8, h.Grid.RowCount)
            Assert.Equal("A0", h.Shown(0, 2))
            h.MoveTo(0, 1)
            Assert.True(h.Grid.FilterActive)
            Assert.False(h.Grid.TotalBarActive)
            h.Grid.MoveFirst()
            Assert.Equal(2, h.Grid.CurrentCellAddress.Y)
            Assert.Equal("K0", h.Grid.Bookmark)
            h.Grid.Bookmark = "K3"
            Assert.Equal(5, h.Grid.CurrentCellAddress.Y)
            ' ctrl+Home is expected to stop on the filter bar at row 1, not on the first data row.
            GridHost.Key("ctrl+Home")
            Assert.Equal(1, h.Grid.CurrentCellAddress.Y)
            h.MoveTo(0, 0)
            Assert.True(h.Grid.TotalBarActive)
            h.Grid.FilterBar = False
            Assert.Equal("A0", h.Shown(0, 1))
            Dim fetches As Integer = 0
            ' With the filter bar off, K3 is painted at grid row 4, but the event reports RowIndex
            ' 3. The two paints must raise it only once.
            AddHandler h.Grid.FetchRowStyle, Sub(s, e)
                                                 If e.RowIndex = 3 Then fetches += 1
                                             End Sub
            h.Grid.RefetchRow("K3")
            h.PaintedStyle(0, 4)
            h.PaintedStyle(0, 4)
            Assert.Equal(1, fetches)
        End Using
    End Sub

    ''' <summary>
    ''' Each read 50 rows apart starts one fetch at that row. Rows 549 and 50 then fall inside pages
    ''' already held, so they cost no fetch.
    ''' </summary>
    <Fact>
    Public Sub CacheReadsPagesOnceDropsTheLeastRecentlyUsedAndKeepsEdits()
        Using h As New GridHost(700, "A", "B")
            For p As Integer = 0 To 10
                h.Grid.Item(0, p * 50).FormattedValue.ToString()
            Next
            Assert.Equal(Enumerable.Range(0, 11).Select(Function(p) p * 50).ToArray(), h.Fetches.Distinct().ToArray())
            Dim before As Integer = h.Fetches.Count
            h.Shown(0, 549)
            h.Shown(0, 50)
            Assert.Equal(before, h.Fetches.Count)
            h.Shown(0, 0)
            Assert.Equal(0, h.Fetches.Last())
            h.Shown(0, 60)
            Assert.Equal(before + 1, h.Fetches.Count)

            h.MoveTo(0, 5)
            GridHost.TypeText("edited")
            ' Down commits the edit into the cache only: the grid shows it, but the source row
            ' still holds A5 until RefreshRow drops the cached copy.
            GridHost.Key("Down")
            Assert.Equal("edited", h.Shown(0, 5))
            Assert.Equal("A5", h.Rows(5)("A"))
            h.Grid.RefreshRow("K5")
            Assert.Equal("A5", h.Shown(0, 5))
            h.MoveTo(0, 6)
            GridHost.TypeText("gone")
            GridHost.Key("Tab")
            Assert.True(h.Grid.DataChanged)
            ' Tab stays on the row, so the edit is still pending. Clearing DataChanged discards
            ' it.
            h.Grid.DataChanged = False
            Assert.Equal("A6", h.Shown(0, 6))
            Assert.False(h.Grid.DataChanged)
        End Using
    End Sub

    ''' <summary>
    ''' Once the page holding a row is cached, bookmarks map both ways without calling
    ''' RowIndexFromBookmark or BookmarkFromRowIndex.
    ''' </summary>
    <Fact>
    Public Sub CacheMapsBookmarksAndGivesEmptyCellsPastTheEndAndWhenClosed()
        Using h As New GridHost(60, "A")
            h.Shown(0, 1)
            h.Log.Clear()
            h.Grid.Bookmark = "K40"
            Assert.Equal(40, h.Grid.CurrentCellAddress.Y)
            Assert.DoesNotContain("RowIndexFromBookmark", h.Log)
            Assert.Equal("K40", h.Grid.Bookmark)
            Assert.DoesNotContain("BookmarkFromRowIndex", h.Log)
            ' ApproxCount 65 exceeds the 60 source rows, so row 62 is shown empty. While closed,
            ' cells are empty until ReBind after reopening.
            h.Grid.ApproxCount = 65
            Assert.Equal("", h.Shown(0, 62))
            h.Closed = True
            h.Grid.Close(False)
            h.Grid.RefreshData()
            Assert.Equal("", h.Shown(0, 3))
            h.Closed = False
            h.Grid.ReBind()
            Assert.Equal("A3", h.Shown(0, 3))
        End Using
    End Sub

    ''' <summary>
    ''' With FetchStyle on, FetchCellStyle is raised once per cell until RefetchCol clears it.
    ''' Turning on AlternatingRowStyle also forces a new fetch, and row 2 paints with EvenRow.
    ''' </summary>
    <Fact>
    Public Sub CellStylesAreFetchedOnceUntilRefetchedOrAlternatingChanges()
        Using h As New GridHost(6, "A", "B")
            h.Grid(1).FetchStyle = True
            Dim cellFetches As Integer = 0
            AddHandler h.Grid.FetchCellStyle, Sub(s, e)
                                                  If Convert.ToString(e.Bookmark) = "K2" Then cellFetches += 1
                                              End Sub
            h.Grid.RefetchCol(1)
            h.PaintedStyle(1, 2)
            h.PaintedStyle(1, 2)
            Assert.Equal(1, cellFetches)
            h.Grid.RefetchCol(1)
            h.PaintedStyle(1, 2)
            Assert.Equal(2, cellFetches)
            h.Grid.AlternatingRowStyle = True
            Assert.Equal(h.Grid.Styles("EvenRow").BackColor, h.PaintedStyle(1, 2).BackColor)
            Assert.Equal(3, cellFetches)
        End Using
    End Sub

    <Fact>
    Public Sub DropDownListMovesByKeysAndEscapeRestoresTheCell()
        Using h As New GridHost(3, "A", "B")
            For i As Integer = 1 To 30
                h.Grid(0).ValueItems.Add("v" & i, "Item " & i.ToString("00"))
            Next
            ' With Translate on, the stored v3 is shown as its display text, "Item 03".
            h.Grid(0).ValueItems.Translate = True
            h.Grid(1).ValueItems.Add("x", "Short 1")
            h.Grid(1).ValueItems.Add("y", "Short 2")
            h.Rows(1)("A") = "v3"
            h.Grid.ReBind()
            h.MoveTo(0, 1)
            Dim cell As Rectangle = h.Grid.GetCellDisplayRectangle(0, 1, False)
            ' The click lands near the cell's right edge to open the drop-down list.
            h.Click(New Point(cell.Right - 6, cell.Y + cell.Height \ 2))
            Assert.True(h.Grid.IsDropDownVisible)
            GridHost.Key("Down")
            Assert.Equal("Item 04", h.Grid.Text)
            GridHost.Key("Next")
            Assert.True(String.Compare(h.Grid.Text, "Item 10") >= 0)
            ' Escape closes the list and restores the value the cell had before the list moved.
            GridHost.Key("Escape")
            Assert.False(h.Grid.IsDropDownVisible)
            Assert.Equal("Item 03", h.Shown(0, 1))
            h.MoveTo(1, 1)
            cell = h.Grid.GetCellDisplayRectangle(1, 1, False)
            h.Click(New Point(cell.Right - 6, cell.Y + cell.Height \ 2))
            Dim editor As Control = h.Grid.EditingControl
            ' Clicking a point inside the open list below the editor picks an item and closes the
            ' list.
            GridHost.ClickScreen(editor.PointToScreen(New Point(20, editor.Height + 1 + 24 + 12)))
            Assert.False(h.Grid.IsDropDownVisible)
            Assert.Equal("Short 2", h.Grid.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AFormWithAnEditedGridClosesQuietly()
        ' Not held in Using, since the form is closed and disposed here with an edit pending. Pump
        ' runs queued messages before checking that the grid is disposed.
        Dim h As New GridHost(10, "A", "B")
        h.MoveTo(1, 2)
        GridHost.TypeText("x")
        h.Form.Close()
        h.Form.Dispose()
        GridHost.Pump()
        Assert.True(h.Grid.IsDisposed)
    End Sub

End Class
