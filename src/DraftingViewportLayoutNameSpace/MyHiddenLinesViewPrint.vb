Imports devDept.Eyeshot

''' <summary>
''' Hidden-lines view that Form1 starts with StartWork and later prints into PrintRect of a page.
''' </summary>
Friend Class MyHiddenLinesViewPrint
    Inherits HiddenLinesView

    ''' <summary>
    ''' Area of the page, in page units, that Print fills.
    ''' </summary>
    Public Property PrintRect As RectangleF

    Public Sub New(ByVal settings As HiddenLinesViewSettings)
        MyBase.New(settings)
    End Sub

    ''' <summary>
    ''' Draws the computed view into PrintRect; with no hidden-line result there is nothing to draw.
    ''' </summary>
    Public Sub Print(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
    End Sub

End Class
