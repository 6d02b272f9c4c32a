''' <summary>
''' Window opened by the dead GOOGLE menu handler (Form1.10.vb), which only shows it modally.
''' </summary>
Public Class FormTOPO
    Inherits System.Windows.Forms.Form

End Class
