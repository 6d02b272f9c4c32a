Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.viewportLayout1 = New EdgeGrinding.DraftingViewportLayoutNameSpace.DraftingViewportLayout()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ButtonStop = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FILEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OPENToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CREATEGCODEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SIMULATEGCODEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ACTIVATATIONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.EXITToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EDITToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UNDOToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.REDOToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.COPYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PASTEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CUTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DELETEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CANCELToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VIEWToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZOOMINToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZOOMOUTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZOOMWINDOWToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ZOOMFITToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PANToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SELECTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SELECTALLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UNSELECTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.INVERTSELECTIONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BYPOLYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BYBOXENCLOSEDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BYPOLYENCLOSEDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.INFORMATIONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DISTANCEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LENGTHToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AREAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DIAMETERToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PARAMETERSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ABOUTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.viewportLayout1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'viewportLayout1
        '
        Me.viewportLayout1.AllowDrop = True
        Me.viewportLayout1.Controls.Add(Me.WebBrowser1)
        Me.viewportLayout1.Controls.Add(Me.ButtonStop)
        Me.viewportLayout1.Controls.Add(Me.Button1)
        Me.viewportLayout1.Controls.Add(Me.TextBox1)
        Me.viewportLayout1.Controls.Add(Me.Label2)
        Me.viewportLayout1.Controls.Add(Me.Label1)
        Me.viewportLayout1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.viewportLayout1.Location = New System.Drawing.Point(0, 24)
        Me.viewportLayout1.Name = "viewportLayout1"
        Me.viewportLayout1.Size = New System.Drawing.Size(1008, 706)
        Me.viewportLayout1.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(1108, 60)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(100, 20)
        Me.TextBox1.TabIndex = 1
        Me.TextBox1.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(1108, 90)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'ButtonStop
        '
        Me.ButtonStop.Location = New System.Drawing.Point(25, 50)
        Me.ButtonStop.Name = "ButtonStop"
        Me.ButtonStop.Size = New System.Drawing.Size(150, 25)
        Me.ButtonStop.TabIndex = 3
        Me.ButtonStop.Text = "STOP_SIMULATION"
        Me.ButtonStop.UseVisualStyleBackColor = True
        Me.ButtonStop.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1108, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Label1"
        Me.Label1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(1108, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(39, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Label2"
        Me.Label2.Visible = False
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(753, 5)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.ScrollBarsEnabled = False
        Me.WebBrowser1.Size = New System.Drawing.Size(250, 600)
        Me.WebBrowser1.TabIndex = 6
        Me.WebBrowser1.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FILEToolStripMenuItem, Me.EDITToolStripMenuItem, Me.VIEWToolStripMenuItem, Me.SELECTToolStripMenuItem, Me.INFORMATIONToolStripMenuItem, Me.PARAMETERSToolStripMenuItem, Me.ABOUTToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1008, 24)
        Me.MenuStrip1.TabIndex = 7
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FILEToolStripMenuItem
        '
        Me.FILEToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OPENToolStripMenuItem, Me.ToolStripMenuItem1, Me.CREATEGCODEToolStripMenuItem, Me.SIMULATEGCODEToolStripMenuItem, Me.ToolStripMenuItem2, Me.ACTIVATATIONToolStripMenuItem, Me.ToolStripMenuItem3, Me.EXITToolStripMenuItem})
        Me.FILEToolStripMenuItem.Name = "FILEToolStripMenuItem"
        Me.FILEToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.FILEToolStripMenuItem.Text = "FILE"
        '
        'OPENToolStripMenuItem
        '
        Me.OPENToolStripMenuItem.Name = "OPENToolStripMenuItem"
        Me.OPENToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.OPENToolStripMenuItem.Text = "OPEN"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(177, 6)
        '
        'CREATEGCODEToolStripMenuItem
        '
        Me.CREATEGCODEToolStripMenuItem.Name = "CREATEGCODEToolStripMenuItem"
        Me.CREATEGCODEToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.CREATEGCODEToolStripMenuItem.Text = "CREATEGCODE"
        '
        'SIMULATEGCODEToolStripMenuItem
        '
        Me.SIMULATEGCODEToolStripMenuItem.Name = "SIMULATEGCODEToolStripMenuItem"
        Me.SIMULATEGCODEToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.SIMULATEGCODEToolStripMenuItem.Text = "SIMULATEGCODE"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(177, 6)
        '
        'ACTIVATATIONToolStripMenuItem
        '
        Me.ACTIVATATIONToolStripMenuItem.Name = "ACTIVATATIONToolStripMenuItem"
        Me.ACTIVATATIONToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ACTIVATATIONToolStripMenuItem.Text = "ACTIVATATION"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(177, 6)
        '
        'EXITToolStripMenuItem
        '
        Me.EXITToolStripMenuItem.Name = "EXITToolStripMenuItem"
        Me.EXITToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.EXITToolStripMenuItem.Text = "EXIT"
        '
        'EDITToolStripMenuItem
        '
        Me.EDITToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UNDOToolStripMenuItem, Me.REDOToolStripMenuItem, Me.COPYToolStripMenuItem, Me.PASTEToolStripMenuItem, Me.CUTToolStripMenuItem, Me.DELETEToolStripMenuItem, Me.CANCELToolStripMenuItem})
        Me.EDITToolStripMenuItem.Name = "EDITToolStripMenuItem"
        Me.EDITToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.EDITToolStripMenuItem.Text = "EDIT"
        '
        'UNDOToolStripMenuItem
        '
        Me.UNDOToolStripMenuItem.Name = "UNDOToolStripMenuItem"
        Me.UNDOToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.UNDOToolStripMenuItem.Text = "UNDO"
        '
        'REDOToolStripMenuItem
        '
        Me.REDOToolStripMenuItem.Name = "REDOToolStripMenuItem"
        Me.REDOToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.REDOToolStripMenuItem.Text = "REDO"
        '
        'COPYToolStripMenuItem
        '
        Me.COPYToolStripMenuItem.Name = "COPYToolStripMenuItem"
        Me.COPYToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.COPYToolStripMenuItem.Text = "COPY"
        '
        'PASTEToolStripMenuItem
        '
        Me.PASTEToolStripMenuItem.Name = "PASTEToolStripMenuItem"
        Me.PASTEToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.PASTEToolStripMenuItem.Text = "PASTE"
        '
        'CUTToolStripMenuItem
        '
        Me.CUTToolStripMenuItem.Name = "CUTToolStripMenuItem"
        Me.CUTToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.CUTToolStripMenuItem.Text = "CUT"
        '
        'DELETEToolStripMenuItem
        '
        Me.DELETEToolStripMenuItem.Name = "DELETEToolStripMenuItem"
        Me.DELETEToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.DELETEToolStripMenuItem.Text = "DELETE"
        '
        'CANCELToolStripMenuItem
        '
        Me.CANCELToolStripMenuItem.Name = "CANCELToolStripMenuItem"
        Me.CANCELToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.CANCELToolStripMenuItem.Text = "CANCEL"
        '
        'VIEWToolStripMenuItem
        '
        Me.VIEWToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ZOOMINToolStripMenuItem, Me.ZOOMOUTToolStripMenuItem, Me.ZOOMWINDOWToolStripMenuItem, Me.ZOOMFITToolStripMenuItem, Me.PANToolStripMenuItem})
        Me.VIEWToolStripMenuItem.Name = "VIEWToolStripMenuItem"
        Me.VIEWToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.VIEWToolStripMenuItem.Text = "VIEW"
        '
        'ZOOMINToolStripMenuItem
        '
        Me.ZOOMINToolStripMenuItem.Name = "ZOOMINToolStripMenuItem"
        Me.ZOOMINToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ZOOMINToolStripMenuItem.Text = "ZOOMIN"
        '
        'ZOOMOUTToolStripMenuItem
        '
        Me.ZOOMOUTToolStripMenuItem.Name = "ZOOMOUTToolStripMenuItem"
        Me.ZOOMOUTToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ZOOMOUTToolStripMenuItem.Text = "ZOOMOUT"
        '
        'ZOOMWINDOWToolStripMenuItem
        '
        Me.ZOOMWINDOWToolStripMenuItem.Name = "ZOOMWINDOWToolStripMenuItem"
        Me.ZOOMWINDOWToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ZOOMWINDOWToolStripMenuItem.Text = "ZOOMWINDOW"
        '
        'ZOOMFITToolStripMenuItem
        '
        Me.ZOOMFITToolStripMenuItem.Name = "ZOOMFITToolStripMenuItem"
        Me.ZOOMFITToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.ZOOMFITToolStripMenuItem.Text = "ZOOMFIT"
        '
        'PANToolStripMenuItem
        '
        Me.PANToolStripMenuItem.Name = "PANToolStripMenuItem"
        Me.PANToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.PANToolStripMenuItem.Text = "PAN"
        '
        'SELECTToolStripMenuItem
        '
        Me.SELECTToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SELECTALLToolStripMenuItem, Me.UNSELECTToolStripMenuItem, Me.INVERTSELECTIONToolStripMenuItem, Me.BYPOLYToolStripMenuItem, Me.BYBOXENCLOSEDToolStripMenuItem, Me.BYPOLYENCLOSEDToolStripMenuItem})
        Me.SELECTToolStripMenuItem.Name = "SELECTToolStripMenuItem"
        Me.SELECTToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.SELECTToolStripMenuItem.Text = "SELECT"
        '
        'SELECTALLToolStripMenuItem
        '
        Me.SELECTALLToolStripMenuItem.Name = "SELECTALLToolStripMenuItem"
        Me.SELECTALLToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.SELECTALLToolStripMenuItem.Text = "SELECTALL"
        '
        'UNSELECTToolStripMenuItem
        '
        Me.UNSELECTToolStripMenuItem.Name = "UNSELECTToolStripMenuItem"
        Me.UNSELECTToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.UNSELECTToolStripMenuItem.Text = "UNSELECT"
        '
        'INVERTSELECTIONToolStripMenuItem
        '
        Me.INVERTSELECTIONToolStripMenuItem.Name = "INVERTSELECTIONToolStripMenuItem"
        Me.INVERTSELECTIONToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.INVERTSELECTIONToolStripMenuItem.Text = "INVERTSELECTION"
        '
        'BYPOLYToolStripMenuItem
        '
        Me.BYPOLYToolStripMenuItem.Name = "BYPOLYToolStripMenuItem"
        Me.BYPOLYToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.BYPOLYToolStripMenuItem.Text = "BYPOLY"
        '
        'BYBOXENCLOSEDToolStripMenuItem
        '
        Me.BYBOXENCLOSEDToolStripMenuItem.Name = "BYBOXENCLOSEDToolStripMenuItem"
        Me.BYBOXENCLOSEDToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.BYBOXENCLOSEDToolStripMenuItem.Text = "BYBOXENCLOSED"
        '
        'BYPOLYENCLOSEDToolStripMenuItem
        '
        Me.BYPOLYENCLOSEDToolStripMenuItem.Name = "BYPOLYENCLOSEDToolStripMenuItem"
        Me.BYPOLYENCLOSEDToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.BYPOLYENCLOSEDToolStripMenuItem.Text = "BYPOLYENCLOSED"
        '
        'INFORMATIONToolStripMenuItem
        '
        Me.INFORMATIONToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DISTANCEToolStripMenuItem, Me.LENGTHToolStripMenuItem, Me.AREAToolStripMenuItem, Me.DIAMETERToolStripMenuItem})
        Me.INFORMATIONToolStripMenuItem.Name = "INFORMATIONToolStripMenuItem"
        Me.INFORMATIONToolStripMenuItem.Size = New System.Drawing.Size(89, 20)
        Me.INFORMATIONToolStripMenuItem.Text = "INFORMATION"
        '
        'DISTANCEToolStripMenuItem
        '
        Me.DISTANCEToolStripMenuItem.Name = "DISTANCEToolStripMenuItem"
        Me.DISTANCEToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.DISTANCEToolStripMenuItem.Text = "DISTANCE"
        '
        'LENGTHToolStripMenuItem
        '
        Me.LENGTHToolStripMenuItem.Name = "LENGTHToolStripMenuItem"
        Me.LENGTHToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.LENGTHToolStripMenuItem.Text = "LENGTH"
        '
        'AREAToolStripMenuItem
        '
        Me.AREAToolStripMenuItem.Name = "AREAToolStripMenuItem"
        Me.AREAToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.AREAToolStripMenuItem.Text = "AREA"
        '
        'DIAMETERToolStripMenuItem
        '
        Me.DIAMETERToolStripMenuItem.Name = "DIAMETERToolStripMenuItem"
        Me.DIAMETERToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.DIAMETERToolStripMenuItem.Text = "DIAMETER"
        '
        'PARAMETERSToolStripMenuItem
        '
        Me.PARAMETERSToolStripMenuItem.Name = "PARAMETERSToolStripMenuItem"
        Me.PARAMETERSToolStripMenuItem.Size = New System.Drawing.Size(82, 20)
        Me.PARAMETERSToolStripMenuItem.Text = "PARAMETERS"
        '
        'ABOUTToolStripMenuItem
        '
        Me.ABOUTToolStripMenuItem.Name = "ABOUTToolStripMenuItem"
        Me.ABOUTToolStripMenuItem.Size = New System.Drawing.Size(47, 20)
        Me.ABOUTToolStripMenuItem.Text = "ABOUT"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 730)
        Me.Controls.Add(Me.viewportLayout1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.Text = "EdgeGrinding"
        Me.viewportLayout1.ResumeLayout(False)
        Me.viewportLayout1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents viewportLayout1 As DraftingViewportLayoutNameSpace.DraftingViewportLayout
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents ButtonStop As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents ColorDialog1 As ColorDialog
    Friend WithEvents Label2 As Label
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents EDITToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UNDOToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents REDOToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents COPYToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PASTEToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CUTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DELETEToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CANCELToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents VIEWToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZOOMINToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZOOMOUTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZOOMWINDOWToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ZOOMFITToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PANToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SELECTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SELECTALLToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UNSELECTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents INVERTSELECTIONToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BYPOLYToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BYBOXENCLOSEDToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents BYPOLYENCLOSEDToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents INFORMATIONToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DISTANCEToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LENGTHToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AREAToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DIAMETERToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ABOUTToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents PARAMETERSToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FILEToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OPENToolStripMenuItem As ToolStripMenuItem
End Class
