Partial Public Class SGrid
    Protected Overrides Sub Dispose(disposing As Boolean)
        m_Disposing = True
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents GridToolTip As ToolTip

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.GridToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RowTemplate
        '
        Me.RowTemplate.Height = 24
        '
        'ShowCellToolTips
        '
        Me.ShowCellToolTips = False
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
