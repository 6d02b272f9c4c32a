Public Class CalculatorTests

    ' Typed values in TextBox1 go through modCalc.TextCalculator before they become coordinates.
    <Fact>
    Public Sub TypedArithmeticIsEvaluated()
        Dim sResult As String = "", sError As String = ""
        Assert.True(modCalc.TextCalculator("10*2+5", sResult, True, sError))
        Assert.Equal(25.0, Val(sResult))
    End Sub

End Class
