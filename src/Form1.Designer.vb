Partial Class Form1
    Inherits System.Windows.Forms.Form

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
