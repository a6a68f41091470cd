<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SGridEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
            ' A disposed editor lets go of the drop-down's events.
            If disposing Then m_DropDown = Nothing
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SGridEditor))
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.ImgList = New System.Windows.Forms.ImageList(Me.components)
        Me.seTree = New Mellaria.SAF.SAFGrid.SDropDownTree
        Me.ddControl = New Mellaria.SAF.SAFGrid.SDropDownControl
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.btnBtn = New Mellaria.SAF.SAFGrid.SButtonNonSelectable
        Me.txTxt = New Mellaria.SAF.SAFGrid.SGridEditorTextBox
        CType(Me.ddControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgList
        '
        Me.ImgList.ImageStream = CType(resources.GetObject("ImgList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImgList.TransparentColor = System.Drawing.Color.Magenta
        Me.ImgList.Images.SetKeyName(0, "item")
        Me.ImgList.Images.SetKeyName(1, "cf")
        Me.ImgList.Images.SetKeyName(2, "cfs")
        Me.ImgList.Images.SetKeyName(3, "of")
        Me.ImgList.Images.SetKeyName(4, "ofs")
        '
        'seTree
        '
        Me.seTree.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.seTree.DrawMode = System.Windows.Forms.TreeViewDrawMode.OwnerDrawText
        Me.seTree.HideSelection = False
        Me.seTree.ImageIndex = 0
        Me.seTree.ImageList = Me.ImgList
        Me.seTree.Location = New System.Drawing.Point(32, 151)
        Me.seTree.Name = "seTree"
        Me.seTree.PathSeparator = "."
        Me.seTree.SelectedImageIndex = 0
        Me.seTree.Size = New System.Drawing.Size(121, 97)
        Me.seTree.TabIndex = 4
        Me.seTree.TabStop = False
        Me.seTree.Visible = False
        '
        'ddControl
        '
        Me.ddControl.AllowUserToAddRows = False
        Me.ddControl.AllowUserToDeleteRows = False
        Me.ddControl.AllowUserToResizeRows = False
        Me.ddControl.BackgroundColor = System.Drawing.SystemColors.Window
        Me.ddControl.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.ddControl.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.ddControl.ColumnHeadersVisible = False
        Me.ddControl.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(186, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.InactiveCaptionText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ddControl.DefaultCellStyle = DataGridViewCellStyle7
        Me.ddControl.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.ddControl.Location = New System.Drawing.Point(0, 54)
        Me.ddControl.MultiSelect = False
        Me.ddControl.Name = "ddControl"
        Me.ddControl.ReadOnly = True
        Me.ddControl.RowHeadersVisible = False
        Me.ddControl.RowTemplate.Height = 24
        Me.ddControl.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.ddControl.Size = New System.Drawing.Size(240, 55)
        Me.ddControl.TabIndex = 3
        Me.ddControl.TabStop = False
        Me.ddControl.VirtualMode = True
        Me.ddControl.Visible = False
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "id"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Visible = False
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.HeaderText = "data"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'btnBtn
        '
        Me.btnBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBtn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnBtn.Image = My.Resources.Resources._3dots_low
        Me.btnBtn.Location = New System.Drawing.Point(228, 0)
        Me.btnBtn.MaximumSize = New System.Drawing.Size(25, 25)
        Me.btnBtn.MinimumSize = New System.Drawing.Size(20, 14)
        Me.btnBtn.Name = "btnBtn"
        Me.btnBtn.Size = New System.Drawing.Size(20, 16)
        Me.btnBtn.TabIndex = 2
        Me.btnBtn.TabStop = False
        Me.btnBtn.UseMnemonic = False
        Me.btnBtn.UseVisualStyleBackColor = True
        Me.btnBtn.Visible = False
        '
        'txTxt
        '
        Me.txTxt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txTxt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txTxt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.txTxt.Location = New System.Drawing.Point(0, 0)
        Me.txTxt.Multiline = True
        Me.txTxt.Name = "txTxt"
        Me.txTxt.Size = New System.Drawing.Size(210, 15)
        Me.txTxt.TabIndex = 1
        Me.txTxt.WordWrap = False
        '
        'SGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.Controls.Add(Me.seTree)
        Me.Controls.Add(Me.ddControl)
        Me.Controls.Add(Me.btnBtn)
        Me.Controls.Add(Me.txTxt)
        Me.DoubleBuffered = True
        Me.Name = "SGridEditor"
        Me.Size = New System.Drawing.Size(281, 307)
        CType(Me.ddControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txTxt As SGridEditorTextBox
    Friend WithEvents btnBtn As SButtonNonSelectable
    Friend WithEvents ddControl As SDropDownControl
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents seTree As SDropDownTree
    Friend WithEvents ImgList As System.Windows.Forms.ImageList

End Class
