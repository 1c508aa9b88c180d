<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDPS
#Region "Windows Form Designer generated code "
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
	Public WithEvents CMsgBtn As System.Windows.Forms.Button
	Public WithEvents _lvCats_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
	Public WithEvents _lvCats_ColumnHeader_2 As System.Windows.Forms.ColumnHeader
	Public WithEvents lvCats As System.Windows.Forms.ListView
	Public WithEvents CancelBtn As System.Windows.Forms.Button
	Public WithEvents OkBtn As System.Windows.Forms.Button
	Public WithEvents Prog As System.Windows.Forms.ProgressBar
	Public WithEvents cboPayroll As System.Windows.Forms.ComboBox
	Public WithEvents Label2 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDPS))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CMsgBtn = New System.Windows.Forms.Button()
        Me.lvCats = New System.Windows.Forms.ListView()
        Me._lvCats_ColumnHeader_1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me._lvCats_ColumnHeader_2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.OkBtn = New System.Windows.Forms.Button()
        Me.Prog = New System.Windows.Forms.ProgressBar()
        Me.cboPayroll = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ViewOldRTIBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CMsgBtn
        '
        Me.CMsgBtn.BackColor = System.Drawing.SystemColors.Control
        Me.CMsgBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMsgBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMsgBtn.Location = New System.Drawing.Point(322, 6)
        Me.CMsgBtn.Name = "CMsgBtn"
        Me.CMsgBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMsgBtn.Size = New System.Drawing.Size(121, 25)
        Me.CMsgBtn.TabIndex = 2
        Me.CMsgBtn.Text = "Check For Messages"
        Me.CMsgBtn.UseVisualStyleBackColor = False
        '
        'lvCats
        '
        Me.lvCats.BackColor = System.Drawing.SystemColors.Window
        Me.lvCats.CheckBoxes = True
        Me.lvCats.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._lvCats_ColumnHeader_1, Me._lvCats_ColumnHeader_2})
        Me.lvCats.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvCats.FullRowSelect = True
        Me.lvCats.GridLines = True
        Me.lvCats.Location = New System.Drawing.Point(11, 37)
        Me.lvCats.MultiSelect = False
        Me.lvCats.Name = "lvCats"
        Me.lvCats.Size = New System.Drawing.Size(432, 174)
        Me.lvCats.TabIndex = 3
        Me.lvCats.UseCompatibleStateImageBehavior = False
        Me.lvCats.View = System.Windows.Forms.View.Details
        '
        '_lvCats_ColumnHeader_1
        '
        Me._lvCats_ColumnHeader_1.Text = "Category"
        Me._lvCats_ColumnHeader_1.Width = 313
        '
        '_lvCats_ColumnHeader_2
        '
        Me._lvCats_ColumnHeader_2.Text = "No. Messages"
        Me._lvCats_ColumnHeader_2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me._lvCats_ColumnHeader_2.Width = 96
        '
        'CancelBtn
        '
        Me.CancelBtn.BackColor = System.Drawing.SystemColors.Control
        Me.CancelBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.CancelBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CancelBtn.Location = New System.Drawing.Point(330, 217)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CancelBtn.Size = New System.Drawing.Size(113, 25)
        Me.CancelBtn.TabIndex = 6
        Me.CancelBtn.Text = "Cancel"
        Me.CancelBtn.UseVisualStyleBackColor = False
        '
        'OkBtn
        '
        Me.OkBtn.BackColor = System.Drawing.SystemColors.Control
        Me.OkBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.OkBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OkBtn.Location = New System.Drawing.Point(12, 217)
        Me.OkBtn.Name = "OkBtn"
        Me.OkBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OkBtn.Size = New System.Drawing.Size(113, 25)
        Me.OkBtn.TabIndex = 4
        Me.OkBtn.Text = "Retrieve Messages"
        Me.OkBtn.UseVisualStyleBackColor = False
        '
        'Prog
        '
        Me.Prog.Location = New System.Drawing.Point(12, 248)
        Me.Prog.Name = "Prog"
        Me.Prog.Size = New System.Drawing.Size(432, 17)
        Me.Prog.TabIndex = 7
        '
        'cboPayroll
        '
        Me.cboPayroll.BackColor = System.Drawing.SystemColors.Window
        Me.cboPayroll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPayroll.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPayroll.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPayroll.Location = New System.Drawing.Point(59, 6)
        Me.cboPayroll.Name = "cboPayroll"
        Me.cboPayroll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPayroll.Size = New System.Drawing.Size(257, 21)
        Me.cboPayroll.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(8, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(97, 17)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Payroll"
        '
        'ViewOldRTIBtn
        '
        Me.ViewOldRTIBtn.BackColor = System.Drawing.SystemColors.Control
        Me.ViewOldRTIBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.ViewOldRTIBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ViewOldRTIBtn.Location = New System.Drawing.Point(171, 216)
        Me.ViewOldRTIBtn.Name = "ViewOldRTIBtn"
        Me.ViewOldRTIBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ViewOldRTIBtn.Size = New System.Drawing.Size(113, 25)
        Me.ViewOldRTIBtn.TabIndex = 5
        Me.ViewOldRTIBtn.Text = "View Old Messages"
        Me.ViewOldRTIBtn.UseVisualStyleBackColor = False
        '
        'frmDPS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(455, 271)
        Me.Controls.Add(Me.ViewOldRTIBtn)
        Me.Controls.Add(Me.CMsgBtn)
        Me.Controls.Add(Me.lvCats)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.OkBtn)
        Me.Controls.Add(Me.Prog)
        Me.Controls.Add(Me.cboPayroll)
        Me.Controls.Add(Me.Label2)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDPS"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "   Notifications"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents ViewOldRTIBtn As System.Windows.Forms.Button
#End Region 
End Class
