<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEnterKey
	Inherits System.Windows.Forms.Form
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
	Public WithEvents CMD_OK As System.Windows.Forms.Button
	Public WithEvents CMD_Cancel As System.Windows.Forms.Button
	Public WithEvents TXT_SN As System.Windows.Forms.TextBox
	Public WithEvents LAB_REGISTER As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmEnterKey))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.TXT_SN = New System.Windows.Forms.TextBox()
        Me.LAB_REGISTER = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Check_OFFLINE = New System.Windows.Forms.CheckBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label_CODE = New System.Windows.Forms.Label()
        Me.Label_CODE_ANSWER = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'CMD_OK
        '
        Me.CMD_OK.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_OK.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_OK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_OK.Location = New System.Drawing.Point(127, 104)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_OK.Size = New System.Drawing.Size(89, 25)
        Me.CMD_OK.TabIndex = 2
        Me.CMD_OK.Tag = "FrmEnterKey_OK"
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = False
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.BackColor = System.Drawing.SystemColors.Control
        Me.CMD_Cancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMD_Cancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CMD_Cancel.Location = New System.Drawing.Point(220, 104)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMD_Cancel.Size = New System.Drawing.Size(89, 25)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Tag = "FrmEnterKey_Cancel"
        Me.CMD_Cancel.Text = "Άκυρο"
        Me.CMD_Cancel.UseVisualStyleBackColor = False
        '
        'TXT_SN
        '
        Me.TXT_SN.AcceptsReturn = True
        Me.TXT_SN.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_SN.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_SN.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_SN.Location = New System.Drawing.Point(12, 35)
        Me.TXT_SN.MaxLength = 0
        Me.TXT_SN.Name = "TXT_SN"
        Me.TXT_SN.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_SN.Size = New System.Drawing.Size(298, 20)
        Me.TXT_SN.TabIndex = 0
        '
        'LAB_REGISTER
        '
        Me.LAB_REGISTER.BackColor = System.Drawing.SystemColors.Control
        Me.LAB_REGISTER.Cursor = System.Windows.Forms.Cursors.Default
        Me.LAB_REGISTER.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LAB_REGISTER.Location = New System.Drawing.Point(12, 59)
        Me.LAB_REGISTER.Name = "LAB_REGISTER"
        Me.LAB_REGISTER.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LAB_REGISTER.Size = New System.Drawing.Size(297, 33)
        Me.LAB_REGISTER.TabIndex = 3
        Me.LAB_REGISTER.Tag = "FrmEnterKey_Register"
        Me.LAB_REGISTER.Text = "Καταχωρήστε τον κωδικό ενεργοποίησης του EdgeGrinding"
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Button1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Button1.Location = New System.Drawing.Point(12, 104)
        Me.Button1.Name = "Button1"
        Me.Button1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Button1.Size = New System.Drawing.Size(109, 25)
        Me.Button1.TabIndex = 5
        Me.Button1.Tag = "DEACTIVATE"
        Me.Button1.Text = "Απενεργοποίηση"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Check_OFFLINE
        '
        Me.Check_OFFLINE.AutoSize = True
        Me.Check_OFFLINE.Location = New System.Drawing.Point(12, 12)
        Me.Check_OFFLINE.Name = "Check_OFFLINE"
        Me.Check_OFFLINE.Size = New System.Drawing.Size(59, 17)
        Me.Check_OFFLINE.TabIndex = 6
        Me.Check_OFFLINE.Text = "Off line"
        Me.Check_OFFLINE.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(6, 46)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox1.Size = New System.Drawing.Size(286, 166)
        Me.TextBox1.TabIndex = 7
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(3, 293)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox2.Size = New System.Drawing.Size(289, 100)
        Me.TextBox2.TabIndex = 8
        '
        'Label_CODE
        '
        Me.Label_CODE.AutoSize = True
        Me.Label_CODE.Location = New System.Drawing.Point(8, 15)
        Me.Label_CODE.Name = "Label_CODE"
        Me.Label_CODE.Size = New System.Drawing.Size(37, 13)
        Me.Label_CODE.TabIndex = 9
        Me.Label_CODE.Text = "CODE"
        '
        'Label_CODE_ANSWER
        '
        Me.Label_CODE_ANSWER.AutoSize = True
        Me.Label_CODE_ANSWER.Location = New System.Drawing.Point(5, 277)
        Me.Label_CODE_ANSWER.Name = "Label_CODE_ANSWER"
        Me.Label_CODE_ANSWER.Size = New System.Drawing.Size(88, 13)
        Me.Label_CODE_ANSWER.TabIndex = 10
        Me.Label_CODE_ANSWER.Text = "CODE ANSWER"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Button2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.TextBox1)
        Me.GroupBox2.Controls.Add(Me.TextBox2)
        Me.GroupBox2.Controls.Add(Me.Label_CODE_ANSWER)
        Me.GroupBox2.Controls.Add(Me.Label_CODE)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 144)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(298, 399)
        Me.GroupBox2.TabIndex = 12
        Me.GroupBox2.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(6, 218)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(286, 51)
        Me.Label1.TabIndex = 11
        Me.Label1.Tag = "FrmEnterKey_Register"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(208, 15)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(83, 25)
        Me.Button2.TabIndex = 12
        Me.Button2.Text = "Αντιγραφή"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'FrmEnterKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(320, 549)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.Check_OFFLINE)
        Me.Controls.Add(Me.TXT_SN)
        Me.Controls.Add(Me.LAB_REGISTER)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmEnterKey"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "FrmEnterKey_Caption"
        Me.Text = "Ενεργοποίηση EdgeGrinding"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Button1 As Windows.Forms.Button
    Friend WithEvents Check_OFFLINE As Windows.Forms.CheckBox
    Friend WithEvents TextBox1 As Windows.Forms.TextBox
    Friend WithEvents TextBox2 As Windows.Forms.TextBox
    Friend WithEvents Label_CODE As Windows.Forms.Label
    Friend WithEvents Label_CODE_ANSWER As Windows.Forms.Label
    Friend WithEvents GroupBox2 As Windows.Forms.GroupBox
    Public WithEvents Label1 As Windows.Forms.Label
    Friend WithEvents Button2 As Windows.Forms.Button
#End Region
End Class
