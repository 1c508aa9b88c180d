<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FolderViewer
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents CloseBtn As System.Windows.Forms.Button
	Public WithEvents OpenFileBtn As System.Windows.Forms.Button
	Public WithEvents _lvFiles_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lvFiles_ColumnHeader_2 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvFiles As System.Windows.Forms.ListView
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FolderViewer))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.CloseBtn = New System.Windows.Forms.Button
		Me.OpenFileBtn = New System.Windows.Forms.Button
		Me.lvFiles = New System.Windows.Forms.ListView
		Me._lvFiles_ColumnHeader_1 = New System.Windows.Forms.ColumnHeader
		Me._lvFiles_ColumnHeader_2 = New System.Windows.Forms.ColumnHeader
		Me.SuspendLayout()
		Me.CloseBtn.BackColor = System.Drawing.SystemColors.Control
		Me.CloseBtn.Cursor = System.Windows.Forms.Cursors.Default
		Me.CloseBtn.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CloseBtn.Location = New System.Drawing.Point(472, 328)
		Me.CloseBtn.Name = "CloseBtn"
		Me.CloseBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CloseBtn.Size = New System.Drawing.Size(89, 25)
		Me.CloseBtn.TabIndex = 2
		Me.CloseBtn.Text = "Close"
		Me.CloseBtn.UseVisualStyleBackColor = False
		Me.OpenFileBtn.BackColor = System.Drawing.SystemColors.Control
		Me.OpenFileBtn.Cursor = System.Windows.Forms.Cursors.Default
		Me.OpenFileBtn.ForeColor = System.Drawing.SystemColors.ControlText
		Me.OpenFileBtn.Location = New System.Drawing.Point(472, 8)
		Me.OpenFileBtn.Name = "OpenFileBtn"
		Me.OpenFileBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.OpenFileBtn.Size = New System.Drawing.Size(89, 25)
		Me.OpenFileBtn.TabIndex = 1
		Me.OpenFileBtn.Text = "Open File"
		Me.OpenFileBtn.UseVisualStyleBackColor = False
		Me.lvFiles.BackColor = System.Drawing.SystemColors.Window
		Me.lvFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._lvFiles_ColumnHeader_1, Me._lvFiles_ColumnHeader_2})
		Me.lvFiles.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lvFiles.LabelEdit = True
		Me.lvFiles.Location = New System.Drawing.Point(8, 8)
		Me.lvFiles.Name = "lvFiles"
		Me.lvFiles.Size = New System.Drawing.Size(457, 345)
		Me.lvFiles.TabIndex = 0
		Me.lvFiles.UseCompatibleStateImageBehavior = False
		Me.lvFiles.View = System.Windows.Forms.View.Details
		Me._lvFiles_ColumnHeader_1.Text = "Filename"
		Me._lvFiles_ColumnHeader_1.Width = 330
		Me._lvFiles_ColumnHeader_2.Tag = "TS"
		Me._lvFiles_ColumnHeader_2.Text = "Date"
		Me._lvFiles_ColumnHeader_2.Width = 100
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(566, 361)
		Me.Controls.Add(Me.CloseBtn)
		Me.Controls.Add(Me.OpenFileBtn)
		Me.Controls.Add(Me.lvFiles)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "FolderViewer"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "   Folder Viewer"
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
