''' <summary>
''' One test a job of ../shared/jobs.md, through the grid as a host program uses it.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub Job01_ShowsUnboundDataPageByPage()
        Using h As New GridHost(300, "A", "B", "C")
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

            h.Rows(3)("A") = "changed"
            h.MoveTo(0, 3)
            h.Grid.RefreshRow()
            Assert.Equal("changed", h.Shown(0, 3))
            h.Grid.RefreshData()
            Assert.Equal("K3", h.Grid.Bookmark)
            Assert.Contains("BookmarkFromRowIndex", h.Log)

            h.Closed = True
            h.Grid.Close(True)
            Assert.Equal(0, h.Grid.ApproxCount)
            h.Closed = False
            h.Grid.ReBind()
            h.MoveTo(0, 1)
            h.Grid.ReOpen("K7")
            Assert.Equal(300, h.Grid.ApproxCount)
            Assert.Equal(7, h.Grid.CurrentCellAddress.Y)
        End Using
    End Sub

    <Fact>
    Public Sub Job02_TypedValueIsPostedThroughTheEvents()
        Using h As New GridHost(20, "A", "B")
            h.MoveTo(0, 2)
            h.Log.Clear()
            GridHost.Key("F2")
            GridHost.Key("ctrl+a")
            GridHost.TypeText("new")
            Assert.True(h.Grid.EditActive)
            Assert.True(h.Grid.DataChanged)
            Assert.Equal("new", h.Grid.Text)
            h.Grid.SelStart = 1
            h.Grid.SelLength = 2
            Assert.Equal("ew", h.Grid.SelText)
            GridHost.Key("Tab")
            Assert.Equal(1, h.Grid.CurrentCellAddress.X)
            Assert.Equal("new", h.Shown(0, 2))
            GridHost.Key("Down")
            Assert.Equal({"BeforeColEdit", "Change", "BeforeColUpdate new", "AfterColUpdate", "BeforeUpdate K2", "AfterUpdate"},
                         h.Log.Where(Function(l) Not l.Contains("RowColChange")).Distinct().ToArray())
            Assert.False(h.Grid.DataChanged)
            Assert.Equal("new", h.Shown(0, 2))
        End Using
    End Sub

End Class
