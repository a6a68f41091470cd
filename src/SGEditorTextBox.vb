Option Compare Text

#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.ComponentModel

#End Region

''' <summary>
''' Both margins share one 32-bit message argument. Each value must fit in 0..65535, or it spills
''' into the other half.
''' </summary>
Public Class Margins
	Public [Left] As Integer
	Public [Right] As Integer
	
	''' <summary>
	''' Left goes in the low word and Right in the high word. For example, Left 4 and Right 2 give 4
	''' + 2 * 65536 = 131076 (&amp;H20004).
	''' </summary>
	Friend ReadOnly Property LParam() As Integer
		Get
			Return [Left] + [Right] * 65536
		End Get
	End Property
	
End Class

Public Class SGridEditorTextBox
	Inherits TextBox
	
	#Region "Events"
	
	Friend Event BeforePaste As EventHandler(Of CancelEventArgs)
	Friend Event BeforeCut As EventHandler(Of CancelEventArgs)
	
	#End Region
	
	#Region "API Declarations"
	
	<DllImport("user32.dll", EntryPoint:="SendMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
	Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr
		) As IntPtr
	End Function
	
	<DllImport("user32.dll", EntryPoint:="SendMessageA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
	Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer
		) As Integer
	End Function
	
	#End Region
	
	#Region "Constants"
	
	Const WM_CUT As Integer = &H300
	Const WM_COPY As Integer = &H301
	Const WM_PASTE As Integer = &H302
	Const WM_CLEAR As Integer = &H303
	Const WM_MOUSEWHEEL As Integer = &H20A
	Const EM_SETMARGINS As Integer = &HD3
	Const EM_GETMARGINS As Integer = &HD4
	Const EC_LEFTMARGIN As Integer = &H1
	Const EC_RIGHTMARGIN As Integer = &H2
	
	#End Region
	
	#Region "Private Members"
	
	Private m_InternalMargins As New Margins
	Private m_DefaultInternalMargins As New Margins
	
	#End Region

	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

		Select Case m.Msg

	   		' The wheel is sent to the parent so the grid scrolls instead of the editor. Base
	   		' processing is skipped, and a parent must exist.
	   		Case WM_MOUSEWHEEL
				m.Result = SendMessage(Me.Parent.Handle, m.Msg, m.WParam, m.LParam)
				m.Result = IntPtr.Zero
				Exit Sub
				
			Case WM_COPY
				'Allow copy even if read-only
				
			Case WM_CUT, WM_CLEAR
				' The host is asked only when something would really be removed. Otherwise the
				' message goes to the base control unchanged.
				If [ReadOnly] = False AndAlso SelectionLength > 0 Then
					Dim args As New CancelEventArgs
					RaiseEvent BeforeCut(Me, args)
					' A cancelled message is swallowed so the text box never sees it.
					If args.Cancel Then
						'Diable cut and clear if Grid is read-only
						m.Result = IntPtr.Zero
						Exit Sub
					End If
				End If
				
			Case WM_PASTE
				If [ReadOnly] = False Then
					Dim args As New CancelEventArgs
					RaiseEvent BeforePaste(Me, args)
					If args.Cancel Then
						'Disable paste if Grid is read-only
						m.Result = IntPtr.Zero
						Exit Sub
					End If
				End If
				
		End Select

		MyBase.WndProc(m)

	End Sub
	
	''' <summary>
	''' Mono's TextBox cuts and pastes for Ctrl+X, Shift+Delete, Ctrl+V and Shift+Insert by itself,
	''' where the Windows edit control sends itself WM_CUT and WM_PASTE; they are sent here, so
	''' WndProc asks the host first.
	''' </summary>
	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
		Dim clip As Integer = 0
		Select Case keyData
			Case Keys.Control Or Keys.X, Keys.Shift Or Keys.Delete
				clip = WM_CUT
			Case Keys.Control Or Keys.V, Keys.Shift Or Keys.Insert
				clip = WM_PASTE
		End Select
		If SGrid.s_OnMono AndAlso clip <> 0 Then
			SendMessage(Handle, clip, IntPtr.Zero, IntPtr.Zero)
			Return True
		End If
		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function

	''' <summary>
	''' Mono's TextBox leaves WM_CUT, WM_CLEAR and WM_PASTE to the default window procedure, which
	''' ignores them; the Windows edit control cuts, clears and pastes, and when read-only only
	''' copies for WM_CUT.
	''' </summary>
	Protected Overrides Sub DefWndProc(ByRef m As Message)
		If SGrid.s_OnMono AndAlso m.Msg = WM_CUT Then
			If [ReadOnly] Then Copy() Else Cut()
		ElseIf SGrid.s_OnMono AndAlso m.Msg = WM_CLEAR Then
			If Not [ReadOnly] Then SelectedText = ""
		ElseIf SGrid.s_OnMono AndAlso m.Msg = WM_PASTE Then
			If Not [ReadOnly] Then Paste()
		Else
			MyBase.DefWndProc(m)
		End If
	End Sub

	Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
		MyBase.OnFontChanged(e)
		'Have to set/read internal margins when font is changed
		'otherwise WM_PAINT msg is generated which causes
		'problem with painting text - fixes bug:
		'Text in Editors is mirror image of actual string
		Dim hl As Integer
		' A reply of zero leaves the recorded defaults as they were. Otherwise it holds the
		' margins Windows chose for the new font.
		hl = SendMessage(Handle, EM_GETMARGINS, 0, 0)
		If hl <> Nothing Then
			m_DefaultInternalMargins.Left = hl And &HFFFF
			' The high word is the right margin. For example, &H50003 gives Left 3 and Right 5.
			m_DefaultInternalMargins.Right = (hl And &HFFFF0000) \ 65536
		End If
		' Our own margins are applied again because the font change replaced them.
		SendMessage(Handle, EM_SETMARGINS, (EC_LEFTMARGIN Or EC_RIGHTMARGIN), m_InternalMargins.LParam)
	End Sub
	
	Public ReadOnly Property DefaultInternalMargins() As Margins
		Get
			Return m_DefaultInternalMargins
		End Get
	End Property
	
	''' <summary>
	''' Values are copied, so changing M later has no effect on the editor. M must not be Nothing.
	''' </summary>
	Public Sub SetInternalMargins(ByVal M As Margins)
		m_InternalMargins.Left = M.Left
		m_InternalMargins.Right = M.Right
		SendMessage(Handle, EM_SETMARGINS, (EC_LEFTMARGIN Or EC_RIGHTMARGIN), m_InternalMargins.LParam)
	End Sub
	
	Public Sub SetInternalMargins(ByVal Value As Integer)
		m_InternalMargins.Left = Value
		m_InternalMargins.Right = Value
		SendMessage(Handle, EM_SETMARGINS, (EC_LEFTMARGIN Or EC_RIGHTMARGIN), m_InternalMargins.LParam)
	End Sub
	
	Public Sub NotifyTextChanged()
		' Handlers receive Nothing as the event argument and must not use it.
		OnTextChanged(Nothing)
	End Sub
	
End Class
