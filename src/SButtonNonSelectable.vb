Option Compare Text

''' <summary>
''' A button that never takes the focus, so a click leaves the caret in the editor's text box.
''' </summary>
Public Class SButtonNonSelectable
    Inherits Button

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.Selectable, False)
    End Sub

End Class
