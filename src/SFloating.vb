Option Compare Text

''' <summary>
''' How SDropDownControl and SDropDownTree float: on first show the control leaves its parent (and
''' is disposed with it), becomes a top-level popup window that never takes the activation, and
''' shows at the screen bounds its caller set, so the keyboard stays in the editor's text box.
''' </summary>
Friend Module SFloating

    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_EX_TOPMOST As Integer = &H8
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000

    Friend Function FloatingParams(ByVal cp As CreateParams, ByVal Floating As Boolean) As CreateParams
        If Floating Then
            cp.Style = WS_POPUP Or WS_BORDER
            cp.ExStyle = cp.ExStyle Or WS_EX_TOPMOST Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE
            cp.Parent = IntPtr.Zero
        End If
        Return cp
    End Function

    ''' <summary>
    ''' MakeTopLevel runs once, after the control has left its parent.
    ''' </summary>
    Friend Sub ShowFloating(ByVal Ctl As Control, ByRef Floating As Boolean, ByVal MakeTopLevel As Action)
        Dim screenBounds As Rectangle = Ctl.Bounds
        If Not Floating Then
            Dim home As Control = Ctl.Parent
            If home IsNot Nothing Then
                home.Controls.Remove(Ctl)
                AddHandler home.Disposed, Sub() Ctl.Dispose()
            End If
            Floating = True
            MakeTopLevel()
        End If
        Ctl.Bounds = screenBounds
        Ctl.Show()
        Ctl.BringToFront()
    End Sub

End Module
