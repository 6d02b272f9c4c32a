''' <summary>
''' Values dialog of p_3d_drafting_arrow (Form1.4.vb), reached only from the dormant HTML
''' menu. Nothing sets Frm_OK, so the caller adds nothing.
''' </summary>
Public Class FormArrow
    Inherits System.Windows.Forms.Form

    Public Frm_OK As Boolean
    Public Frm_Param1 As Double
    Public Frm_Param2 As Double
    Public Frm_Param3 As Double
    Public Frm_Param4 As Double
    Public Frm_Param5 As Double

End Class
