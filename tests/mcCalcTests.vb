''' <summary>
''' Checks mcCalc only through evaluate and ok. The tests cover precedence, left-to-right folding,
''' nested parentheses, unary signs, decimals that start with a point, exponent notation, spaces,
''' and inputs that must leave ok False. Each test builds its own instance. The first test evaluates
''' "hello" before a valid expression to show that every call resets ok.
''' </summary>
Public Class mcCalcTests

    <Fact>
    Public Sub 乗除算は加減算より先に左から計算し括弧はその前に計算する()
        Dim 計算装置 As New mcCalc

        計算装置.evaluate("hello")
        Assert.Equal(14.0, 計算装置.evaluate("2+3*4"))
        Assert.True(計算装置.ok)
        Assert.Equal(3.0, 計算装置.evaluate("10-4-3"))
        Assert.Equal(1.0, 計算装置.evaluate("8/4/2"))
        Assert.Equal(20.0, 計算装置.evaluate("(2+3)*4"))
        Assert.Equal(12.0, 計算装置.evaluate("2*(3+(4-1))"))
    End Sub

    <Fact>
    Public Sub 符号と小数と指数表記と空白を読む()
        Dim 計算装置 As New mcCalc

        Assert.Equal(2.0, 計算装置.evaluate("-3+5"))
        Assert.Equal(104.0, 計算装置.evaluate("100--4"))
        Assert.Equal(-6.0, 計算装置.evaluate("2*-3"))
        Assert.Equal(-5.0, 計算装置.evaluate("-(2+3)"))
        Assert.Equal(1.5, 計算装置.evaluate(".5+1"))
        Assert.Equal(3.0, 計算装置.evaluate(" 1.5 * 2 "))
        Assert.Equal(100.0, 計算装置.evaluate("1E+20/1E+18"))
        Assert.True(計算装置.ok)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("hello")>
    <InlineData("12 apples")>
    <InlineData("3+")>
    <InlineData("3 4")>
    <InlineData("(1+2")>
    <InlineData("1+2)")>
    Public Sub 式でなければokはFalse(ByVal 式 As String)
        Dim 計算装置 As New mcCalc

        計算装置.evaluate(式)
        Assert.False(計算装置.ok)
    End Sub

End Class
