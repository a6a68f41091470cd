' Carries a single text message to handlers of debug events.
Option Compare Text

Public Class SGDebugEventArgs
	Inherits EventArgs
	Public Message As String
	Public Sub New(ByVal Msg As String)
		MyBase.New()
		Message = Msg
	End Sub
End Class
