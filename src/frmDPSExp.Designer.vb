<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDPSExp
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lvCats As System.Windows.Forms.ListView
    Public WithEvents _lvCats_ColumnHeader_1 As System.Windows.Forms.ColumnHeader
    Public WithEvents CancelBtn As System.Windows.Forms.Button
    Public WithEvents Prog As System.Windows.Forms.ProgressBar
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents optXML As System.Windows.Forms.RadioButton
    Friend WithEvents optCSV As System.Windows.Forms.RadioButton
    Friend WithEvents optExcel As System.Windows.Forms.RadioButton
    Friend WithEvents chkOFPP As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Folder As System.Windows.Forms.TextBox
    Friend WithEvents SaveAsBtn As System.Windows.Forms.Button
    Friend WithEvents lblProg As System.Windows.Forms.Label
    Public WithEvents ExportBtn As System.Windows.Forms.Button
    Public WithEvents Button1 As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDPSExp))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lvCats = New System.Windows.Forms.ListView()
        Me._lvCats_ColumnHeader_1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.Prog = New System.Windows.Forms.ProgressBar()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.optXML = New System.Windows.Forms.RadioButton()
        Me.optCSV = New System.Windows.Forms.RadioButton()
        Me.optExcel = New System.Windows.Forms.RadioButton()
        Me.chkOFPP = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Folder = New System.Windows.Forms.TextBox()
        Me.SaveAsBtn = New System.Windows.Forms.Button()
        Me.lblProg = New System.Windows.Forms.Label()
        Me.ExportBtn = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout
        Me.GroupBox2.SuspendLayout
        Me.SuspendLayout
        '
        'lvCats
        '
        Me.lvCats.BackColor = System.Drawing.SystemColors.Window
        Me.lvCats.CheckBoxes = true
        Me.lvCats.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._lvCats_ColumnHeader_1})
        Me.lvCats.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lvCats.FullRowSelect = true
        Me.lvCats.GridLines = true
        Me.lvCats.Location = New System.Drawing.Point(6, 19)
        Me.lvCats.MultiSelect = false
        Me.lvCats.Name = "lvCats"
        Me.lvCats.Size = New System.Drawing.Size(250, 174)
        Me.lvCats.TabIndex = 0
        Me.lvCats.UseCompatibleStateImageBehavior = false
        Me.lvCats.View = System.Windows.Forms.View.Details
        '
        '_lvCats_ColumnHeader_1
        '
        Me._lvCats_ColumnHeader_1.Text = "Category"
        Me._lvCats_ColumnHeader_1.Width = 220
        '
        'CancelBtn
        '
        Me.CancelBtn.BackColor = System.Drawing.SystemColors.Control
        Me.CancelBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.CancelBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CancelBtn.Location = New System.Drawing.Point(315, 372)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CancelBtn.Size = New System.Drawing.Size(113, 25)
        Me.CancelBtn.TabIndex = 10
        Me.CancelBtn.Text = "Cancel"
        Me.CancelBtn.UseVisualStyleBackColor = false
        '
        'Prog
        '
        Me.Prog.Location = New System.Drawing.Point(17, 349)
        Me.Prog.Name = "Prog"
        Me.Prog.Size = New System.Drawing.Size(412, 17)
        Me.Prog.TabIndex = 7
        Me.Prog.Visible = false
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lvCats)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(262, 199)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = false
        Me.GroupBox1.Text = " Notification Category "
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.optXML)
        Me.GroupBox2.Controls.Add(Me.optCSV)
        Me.GroupBox2.Controls.Add(Me.optExcel)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 217)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(262, 49)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = false
        Me.GroupBox2.Text = " Format of export file "
        '
        'optXML
        '
        Me.optXML.AutoSize = true
        Me.optXML.Location = New System.Drawing.Point(172, 19)
        Me.optXML.Name = "optXML"
        Me.optXML.Size = New System.Drawing.Size(47, 17)
        Me.optXML.TabIndex = 2
        Me.optXML.TabStop = true
        Me.optXML.Text = "XML"
        Me.optXML.UseVisualStyleBackColor = true
        '
        'optCSV
        '
        Me.optCSV.AutoSize = true
        Me.optCSV.Location = New System.Drawing.Point(97, 19)
        Me.optCSV.Name = "optCSV"
        Me.optCSV.Size = New System.Drawing.Size(46, 17)
        Me.optCSV.TabIndex = 1
        Me.optCSV.TabStop = true
        Me.optCSV.Text = "CSV"
        Me.optCSV.UseVisualStyleBackColor = true
        '
        'optExcel
        '
        Me.optExcel.AutoSize = true
        Me.optExcel.Location = New System.Drawing.Point(17, 19)
        Me.optExcel.Name = "optExcel"
        Me.optExcel.Size = New System.Drawing.Size(51, 17)
        Me.optExcel.TabIndex = 0
        Me.optExcel.TabStop = true
        Me.optExcel.Text = "Excel"
        Me.optExcel.UseVisualStyleBackColor = true
        '
        'chkOFPP
        '
        Me.chkOFPP.AutoSize = true
        Me.chkOFPP.Location = New System.Drawing.Point(17, 272)
        Me.chkOFPP.Name = "chkOFPP"
        Me.chkOFPP.Size = New System.Drawing.Size(161, 17)
        Me.chkOFPP.TabIndex = 2
        Me.chkOFPP.Text = "One file per payroll reference"
        Me.chkOFPP.UseVisualStyleBackColor = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(14, 292)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(157, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Location for saving of export file"
        '
        'Folder
        '
        Me.Folder.Location = New System.Drawing.Point(17, 310)
        Me.Folder.Name = "Folder"
        Me.Folder.ReadOnly = true
        Me.Folder.Size = New System.Drawing.Size(381, 20)
        Me.Folder.TabIndex = 4
        Me.Folder.TabStop = false
        '
        'SaveAsBtn
        '
        Me.SaveAsBtn.Location = New System.Drawing.Point(404, 307)
        Me.SaveAsBtn.Name = "SaveAsBtn"
        Me.SaveAsBtn.Size = New System.Drawing.Size(25, 23)
        Me.SaveAsBtn.TabIndex = 5
        Me.SaveAsBtn.Text = "..."
        Me.SaveAsBtn.UseVisualStyleBackColor = false
        '
        'lblProg
        '
        Me.lblProg.AutoSize = true
        Me.lblProg.Location = New System.Drawing.Point(14, 333)
        Me.lblProg.Name = "lblProg"
        Me.lblProg.Size = New System.Drawing.Size(39, 13)
        Me.lblProg.TabIndex = 6
        Me.lblProg.Text = "Label2"
        Me.lblProg.Visible = false
        '
        'ExportBtn
        '
        Me.ExportBtn.BackColor = System.Drawing.SystemColors.Control
        Me.ExportBtn.Cursor = System.Windows.Forms.Cursors.Default
        Me.ExportBtn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ExportBtn.Location = New System.Drawing.Point(17, 372)
        Me.ExportBtn.Name = "ExportBtn"
        Me.ExportBtn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ExportBtn.Size = New System.Drawing.Size(113, 25)
        Me.ExportBtn.TabIndex = 8
        Me.ExportBtn.Text = "Export"
        Me.ExportBtn.UseVisualStyleBackColor = false
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Button1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Button1.Location = New System.Drawing.Point(166, 372)
        Me.Button1.Name = "Button1"
        Me.Button1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Button1.Size = New System.Drawing.Size(113, 25)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "Open Folder"
        Me.Button1.UseVisualStyleBackColor = false
        '
        'frmDPSExp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(455, 410)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ExportBtn)
        Me.Controls.Add(Me.lblProg)
        Me.Controls.Add(Me.SaveAsBtn)
        Me.Controls.Add(Me.Folder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.chkOFPP)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.Prog)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "frmDPSExp"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = false
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "   Export Notifications"
        Me.GroupBox1.ResumeLayout(false)
        Me.GroupBox2.ResumeLayout(false)
        Me.GroupBox2.PerformLayout
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
End Class
