''' <summary>
''' Values dialog of view_plane_by_face (Form1.6.vb), reached only from the dormant HTML
''' menu. Nothing sets Frm_OK, so the caller adds nothing.
''' </summary>
Public Class FormPlane
    Inherits System.Windows.Forms.Form

    Public Frm_OK As Boolean
    Public Frm_Param1 As Double
    Public Frm_Param2 As Double
    Public Frm_Param3 As Double
    Public Frm_Param4 As Double

End Class
