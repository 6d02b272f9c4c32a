''' <summary>
''' About box: program name and version from the assembly information. OK, Enter or Esc closes it.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = g_oTranslator.GetText("ABOUT")
        Label1.Text = My.Application.Info.Title
        Label2.Text = My.Application.Info.Version.ToString
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

End Class
