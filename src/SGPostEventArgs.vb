' Carries an integer message identifier to handlers of posted events.
Option Compare Text

Public Class SGPostEventArgs
	Inherits EventArgs
	Public MessageID As Integer
	Public Sub New(ByVal MsgID As Integer)
		MyBase.New()
		MessageID = MsgID
	End Sub
End Class
