Option Compare Text

''' <summary>
''' The editor's floating list of value items or of a bound SGridDropDown: column 0 holds the value,
''' column 1 the text shown.
''' </summary>
Public Class SDropDownControl
    Inherits DataGridView

    Private m_Floating As Boolean

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Return FloatingParams(MyBase.CreateParams, m_Floating)
        End Get
    End Property

    Public Sub ShowFloating()
        SFloating.ShowFloating(Me, m_Floating, Sub()
                                                   SetTopLevel(True)
                                                   RecreateHandle()
                                               End Sub)
    End Sub

    ''' <summary>
    ''' Up/Down move the current row by one, PageUp/PageDown by the rows that fit, within the list;
    ''' with no current row the first row is taken. Other keys are not handled.
    ''' </summary>
    Public Function ProcessKey(ByVal KeyCode As Keys) As Boolean
        Dim row As Integer = CurrentCellAddress.Y
        Dim pageRows As Integer = Math.Max(1, DisplayedRowCount(False))
        Select Case KeyCode
            Case Keys.Up
                row -= 1
            Case Keys.Down
                row += 1
            Case Keys.PageUp
                row -= pageRows
            Case Keys.PageDown
                row += pageRows
            Case Else
                Return False
        End Select
        If CurrentCellAddress.Y < 0 Then row = 0
        row = Math.Max(0, Math.Min(row, RowCount - 1))
        If RowCount > 0 AndAlso row <> CurrentCellAddress.Y Then CurrentCell = Item(1, row)
        Return True
    End Function

End Class
