''' <summary>
''' A host program's part, as the tests play it: a shown form with one SGrid over an in-memory
''' table, answering the data events, and input through the X server (xdotool), as a user gives it.
''' </summary>
Public Class GridHost
    Implements IDisposable

    Public ReadOnly Form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = Point.Empty, .ClientSize = New Size(700, 500)}
    Public ReadOnly Grid As New SGrid With {.Dock = DockStyle.Fill}
    ''' <summary>Each row: its bookmark "K" & index, then one value a column name.</summary>
    Public ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    ''' <summary>FirstRow of every UnboundReadDataEx the grid raised.</summary>
    Public ReadOnly Fetches As New List(Of Integer)
    Public ReadOnly Log As New List(Of String)
    Public LastFetch As SGFetchDataEventArgs
    Public Closed As Boolean

    Public Sub New(rowCount As Integer, ParamArray columns As String())
        Me.New(False, rowCount, columns)
    End Sub

    ''' <summary>A host whose grid keeps or drops the add-new row, set up in a designer's order.</summary>
    Public Sub New(allowAdding As Boolean, rowCount As Integer, ParamArray columns As String())
        For Each c As String In columns
            Grid.Columns.Add(New SGridColumn With {.DataField = c, .HeaderText = c, .Width = 90})
        Next
        For r As Integer = 0 To rowCount - 1
            Dim row As New Dictionary(Of String, Object) From {{"", "K" & r}}
            For Each c As String In columns
                row(c) = c & r
            Next
            Rows.Add(row)
        Next
        AddHandler Grid.GetRowCount, Sub(s, e) e.RowCount = If(Closed, 0, Rows.Count)
        AddHandler Grid.UnboundReadDataEx, AddressOf ReadData
        AddHandler Grid.BookmarkFromRowIndex, Sub(s, e)
                                                  Log.Add("BookmarkFromRowIndex")
                                                  If e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count Then e.Bookmark = Rows(e.RowIndex)("")
                                              End Sub
        AddHandler Grid.RowIndexFromBookmark, Sub(s, e)
                                                  Log.Add("RowIndexFromBookmark")
                                                  e.RowIndex = Rows.FindIndex(Function(r) r("").Equals(e.Bookmark))
                                              End Sub
        AddHandler Grid.BeforeColEdit, Sub(s, e) Log.Add("BeforeColEdit")
        AddHandler Grid.Change, Sub(s, e) Log.Add("Change")
        AddHandler Grid.BeforeColUpdate, Sub(s, e) Log.Add("BeforeColUpdate " & Convert.ToString(e.FormattedValue))
        AddHandler Grid.AfterColUpdate, Sub(s, e) Log.Add("AfterColUpdate")
        AddHandler Grid.BeforeUpdate, Sub(s, e) Log.Add("BeforeUpdate " & Convert.ToString(e.Bookmark))
        AddHandler Grid.AfterUpdate, Sub(s, e) Log.Add("AfterUpdate")
        AddHandler Grid.BeforeRowColChange, Sub(s, e) Log.Add("BeforeRowColChange")
        AddHandler Grid.RowColChange, Sub(s, e) Log.Add("RowColChange")
        AddHandler Grid.SelChange, Sub(s, e) Log.Add("SelChange")
        Grid.AllowUserToAddRows = allowAdding
        Grid.MarqueeStyle = MarqueeStyleConstants.dbgFloatingEditor
        Form.Controls.Add(Grid)
        Form.Show()
        Xdo("mousemove 350 300")
        Grid.Focus()
        Grid.ReBind()
        Pump()
    End Sub

    Private Sub ReadData(sender As Object, e As SGFetchDataEventArgs)
        Fetches.Add(e.FirstRow)
        LastFetch = e
        Dim n As Integer = Math.Max(0, Math.Min(e.RowCount, Rows.Count - e.FirstRow))
        ReDim e.Data(Math.Max(n, 1) - 1, e.Columns.Count)
        For r As Integer = 0 To n - 1
            e.Data(r, 0) = Rows(e.FirstRow + r)("")
            For c As Integer = 0 To e.Columns.Count - 1
                e.Data(r, c + 1) = Rows(e.FirstRow + r)(e.Columns(c))
            Next
        Next
        e.RowCount = n
    End Sub

    ''' <summary>The value the grid shows in a cell.</summary>
    Public Function Shown(col As Integer, row As Integer) As String
        Return Convert.ToString(Grid.Item(col, row).FormattedValue)
    End Function

    ''' <summary>Makes a cell current, as a click on it does, and lets the grid settle.</summary>
    Public Sub MoveTo(col As Integer, row As Integer)
        Grid.CurrentCell = Grid.Item(col, row)
        Pump()
    End Sub

    ''' <summary>The style a cell is painted with, once the grid has set it.</summary>
    Public Function PaintedStyle(col As Integer, row As Integer) As DataGridViewCellStyle
        Dim style As DataGridViewCellStyle = Nothing
        Dim seen As DataGridViewCellPaintingEventHandler =
            Sub(s, e)
                If e.ColumnIndex = col AndAlso e.RowIndex = row Then style = e.CellStyle.Clone()
            End Sub
        AddHandler Grid.CellPainting, seen
        Grid.InvalidateCell(col, row)
        Pump()
        RemoveHandler Grid.CellPainting, seen
        Return style
    End Function

    ''' <summary>The colour on screen at a point of the grid, once the grid has painted.</summary>
    Public Function PixelAt(p As Point) As Integer
        Pump()
        Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(Grid.PointToScreen(p), Point.Empty, New Size(1, 1))
            End Using
            Return bmp.GetPixel(0, 0).ToArgb()
        End Using
    End Function

    Public Function CellCenter(col As Integer, row As Integer) As Point
        Dim r As Rectangle = Grid.GetCellDisplayRectangle(col, row, False)
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    Public Sub Click(p As Point, Optional modifiers As String = "", Optional button As Integer = 1)
        ClickScreen(Grid.PointToScreen(p), modifiers, button)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
        Pump()
    End Sub

    ' ---- input through the X server ----
    Shared Sub New()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
    End Sub

    ''' <summary>
    ''' Runs the application's message loop for a while, as Application.Run does for a host, so
    ''' that keys go through the controls' key preprocessing too.
    ''' </summary>
    Public Shared Sub Pump(Optional ms As Integer = 80)
        Dim loopContext As New ApplicationContext
        Using t As New Timer With {.Interval = ms}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   loopContext.ExitThread()
                               End Sub
            t.Start()
            Application.Run(loopContext)
        End Using
    End Sub

    Public Shared Sub Xdo(args As String)
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
        Pump()
    End Sub

    ''' <summary>xdotool key names, such as "Tab", "shift+Up", "ctrl+Home".</summary>
    Public Shared Sub Key(ParamArray keys As String())
        Xdo("key --delay 30 " & String.Join(" ", keys))
    End Sub

    Public Shared Sub TypeText(text As String)
        Xdo("type --delay 30 '" & text & "'")
    End Sub

    Public Shared Sub ClickScreen(p As Point, Optional modifiers As String = "", Optional button As Integer = 1, Optional repeat As Integer = 1)
        If modifiers <> "" Then Xdo("keydown " & modifiers)
        Xdo("mousemove " & p.X & " " & p.Y & " click --repeat " & repeat & " " & button)
        If modifiers <> "" Then Xdo("keyup " & modifiers)
        Pump(150)
    End Sub

End Class
