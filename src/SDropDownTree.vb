Option Compare Text

''' <summary>
''' The editor's floating tree of a DropTree cell; it draws its nodes' text itself.
''' </summary>
Public Class SDropDownTree
    Inherits TreeView

    ''' <summary>
    ''' SFloating.ShowFloating sets this once, after the tree has left its parent. CreateParams
    ''' reads it, so every handle made from then on gets the popup styles.
    ''' </summary>
    Private m_Floating As Boolean

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Return FloatingParams(MyBase.CreateParams, m_Floating)
        End Get
    End Property

    Public Sub ShowFloating()
        ' The lambda runs only on the first show: SetTopLevel and then RecreateHandle rebuild the
        ' window with the floating CreateParams.
        SFloating.ShowFloating(Me, m_Floating, Sub()
                                                   SetTopLevel(True)
                                                   RecreateHandle()
                                               End Sub)
    End Sub

    Protected Overrides Sub OnDrawNode(ByVal e As DrawTreeNodeEventArgs)
        ' The base call runs first. The highlight fill and the text are then drawn over it, in
        ' HighlightText colour on a selected node.
        MyBase.OnDrawNode(e)
        Dim selected As Boolean = (e.State And TreeNodeStates.Selected) = TreeNodeStates.Selected
        If selected Then e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
        TextRenderer.DrawText(e.Graphics, e.Node.Text, If(e.Node.NodeFont, Font), e.Bounds,
                              If(selected, SystemColors.HighlightText, ForeColor),
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub

End Class
