''' <summary>
''' Colour palette dialog of file_color_pallete (Form1.8.vb), reached only from the dormant HTML
''' menu. Nothing sets m_fOk, so the current colour is kept.
''' </summary>
Public Class frmPalette
    Inherits System.Windows.Forms.Form

    Public m_fOk As Boolean
    Public m_ColorPickedClr As Color

    Private m_iPalette() As Integer

    ''' <summary>
    ''' Takes the palette read from mypal.pal by PreparePalette.
    ''' </summary>
    Public Sub SetPalette(ByVal iPalArr() As Integer)
        m_iPalette = iPalArr
    End Sub

End Class
