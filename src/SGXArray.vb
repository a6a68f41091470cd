' Holds a two-dimensional grid of cell values and per-cell styles, plus a per-row style array, all
' sized from the row and column upper bounds in m_RowsUB and m_ColsUB. The cell arrays are indexed
' column first, then row, so the cell accessors swap their Row and Col arguments when indexing.
' ReDimArray changes the bounds and must run before cells beyond them can be stored. Clear and
' ClearStyles rebuild the arrays at the current bounds. Out-of-range reads give Nothing and
' out-of-range writes are dropped.
Option Compare Text
Option Strict On
Option Explicit On 

Public Class SGXArray

    ''' <summary>
    ''' Both upper bounds start at 0, matching the single-cell arrays below, so a new instance
    ''' reports one row and one column.
    ''' </summary>
    Dim m_RowsUB As Integer
    Dim m_ColsUB As Integer
    Dim m_Data(,) As System.Object = New System.Object(0, 0) {}
    Dim m_Styles(,) As SGridStyle = New SGridStyle(0, 0) {}

    Dim m_RowStyles() As SGridStyle = New SGridStyle(0) {}

#Region " Props & functions for translating Bound IBS functions to Unbound IBS... "


    ''' <summary>
    ''' Dimension 1 gives the row count and 2 the column count; any other value gives 0. For
    ''' example, after ReDimArray(9, 4), Count(1) is 10 and Count(2) is 5.
    ''' </summary>
    Default Public ReadOnly Property Count(ByVal Dimension As Integer) As Integer
        Get
            Select Case Dimension
                Case 1
                    Count = m_RowsUB + 1
                Case 2
                    Count = m_ColsUB + 1
                Case Else
                    Count = 0
            End Select
        End Get
    End Property

    Public ReadOnly Property UpperBound(ByVal Dimension As Integer) As Integer
        Get
            Select Case Dimension
                Case 1
                    UpperBound = m_RowsUB
                Case 2
                    UpperBound = m_ColsUB
                Case Else
                    UpperBound = 0
            End Select
        End Get

    End Property

    Public Property Value(ByVal Row As Integer, ByVal Col As Integer) As System.Object
        Get

            Value = Nothing

            Try

                ' Only the upper bounds are checked here; a negative index throws and the Catch
                ' turns it into Nothing.
                If m_Data.GetUpperBound(0) >= Col AndAlso m_Data.GetUpperBound(1) >= Row Then
                    Value = m_Data.GetValue(Col, Row)
                    Exit Property
                End If

            Catch

                Value = Nothing

            End Try


        End Get
        Set(ByVal value As System.Object)
            Try
                ' Out-of-range or negative positions throw inside SetValue and are swallowed, so
                ' the write is lost without notice.
                m_Data.SetValue(value, Col, Row)
            Catch
            End Try

        End Set
    End Property

    Friend Property Style(ByVal Row As Integer, ByVal Col As Integer) As SGridStyle
        Get

            Try

                If m_Styles.GetUpperBound(0) >= Col AndAlso m_Styles.GetUpperBound(1) >= Row Then
                    Style = m_Styles(Col, Row)
                    Exit Property
                Else
                    Style = Nothing
                    Exit Property
                End If
            Catch

                Style = Nothing

            End Try

        End Get
        Set(ByVal value As SGridStyle)

            Try
                If m_Styles.GetUpperBound(0) >= Col AndAlso m_Styles.GetUpperBound(1) >= Row Then
                    m_Styles(Col, Row) = value
                End If
            Catch

            End Try

        End Set
    End Property


    Friend Property RowStyle(ByVal Row As Integer) As SGridStyle
        Get

            Try

                ' A negative Row throws on indexing and falls to the Catch.
                RowStyle = If(Row < m_RowStyles.Count, m_RowStyles(Row), Nothing)

            Catch

                RowStyle = Nothing

            End Try

        End Get
        Set(ByVal value As SGridStyle)

            Try

                If Row < m_RowStyles.Count() Then
                    m_RowStyles.SetValue(value, Row)
                End If

            Catch

            End Try


        End Set
    End Property


#End Region

#Region " Export & Import functions... "


    Sub ReDimArray(ByVal RowUB As Integer, ByVal ColUB As Integer)

        Dim newArray(,) As System.Object
        Dim newStylesArray(,) As SGridStyle

        ' Identical bounds leave the arrays untouched.
        If ColUB = m_ColsUB AndAlso RowUB = m_RowsUB Then Exit Sub

        If m_Data.Length < 1 Then

            ReDim m_Data(ColUB, RowUB)

            ReDim m_Styles(ColUB, RowUB)
            ReDim m_RowStyles(RowUB)

        Else

            ' ReDim Preserve may only change the last dimension, which here is rows, so a column
            ' change copies the overlapping block out and back by hand.
            If ColUB <> m_ColsUB Then

                ' TempColUB bounds dimension 1 (rows) and TempRowUB bounds dimension 0 (columns).
                ' For example, going from upper bounds 9,4 to RowUB 19, ColUB 2 copies columns 0
                ' to 2 of rows 0 to 9; every other cell becomes Nothing.
                Dim TempColUB As Integer = Math.Min(m_RowsUB, RowUB)
                Dim TempRowUB As Integer = Math.Min(m_ColsUB, ColUB)

                ReDim newArray(TempRowUB, TempColUB)

                ReDim newStylesArray(TempRowUB, TempColUB)

                For Row As Integer = 0 To TempRowUB
                    For Col As Integer = 0 To TempColUB

                        newArray(Row, Col) = m_Data(Row, Col)

                        newStylesArray(Row, Col) = m_Styles(Row, Col)
                    Next
                Next

                ' A plain ReDim empties the array, which is why the overlap was saved first.
                ReDim m_Data(ColUB, RowUB)

                ReDim m_Styles(ColUB, RowUB)

                For Row As Integer = 0 To TempRowUB
                    For Col As Integer = 0 To TempColUB

                        m_Data(Row, Col) = newArray(Row, Col)
                        m_Styles(Row, Col) = newStylesArray(Row, Col)
                    Next
                Next


            Else

                ' Only the row bound changed, so Preserve resizes the last dimension in place,
                ' dropping rows past a smaller RowUB.
                ReDim Preserve m_Data(ColUB, RowUB)

                ReDim Preserve m_Styles(ColUB, RowUB)

            End If


            ' This runs in both branches, so the row styles keep one entry per row.
            ReDim Preserve m_RowStyles(RowUB)

        End If


        m_RowsUB = RowUB
        m_ColsUB = ColUB


    End Sub

    Sub Clear()

        ' The bounds stay; every value, cell style and row style is discarded.
        ReDim m_Data(m_ColsUB, m_RowsUB)

        ReDim m_Styles(m_ColsUB, m_RowsUB)
        ReDim m_RowStyles(m_RowsUB)

    End Sub

    ''' <summary>
    ''' Only styles are reset; cell values survive.
    ''' </summary>
    Friend Sub ClearStyles()

        ReDim m_Styles(m_ColsUB, m_RowsUB)
        ReDim m_RowStyles(m_RowsUB)

    End Sub


#End Region

End Class
