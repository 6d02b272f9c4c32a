Public Class CalculatorTests

    ' Typed values in TextBox1 go through modCalc.TextCalculator before they become coordinates.
    <Fact>
    Public Sub TypedArithmeticIsEvaluated()
        Dim sResult As String = "", sError As String = ""
        Assert.True(modCalc.TextCalculator("10*2+5", sResult, True, sError))
        Assert.Equal(25.0, Val(sResult))
        ' A result beyond the Double range is refused, not returned as Infinity.
        Assert.False(modCalc.TextCalculator("10^400", sResult, True, sError))
    End Sub

End Class
