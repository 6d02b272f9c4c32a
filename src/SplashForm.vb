''' <summary>
''' Start-up splash: shows the product name and closes by itself when Timer1 ticks, or at once on
''' a click.
''' </summary>
Public Class SplashForm

    Private Sub SplashForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = g_ProductName
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        Me.Close()
    End Sub

    Private Sub SplashForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Click, Label1.Click
        Me.Close()
    End Sub

End Class
