''' <summary>
''' The rules of Lexer and Parser that the calculation jobs rest on, and their error messages,
''' which KCalc shows in a modal box.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Lexes, parses and evaluates as KCalc.solve does.
    ''' </summary>
    Private Shared Function evaluate(ByVal text As String, ByVal base As Lexer.NumberBase) As Double
        Dim tokens As ArrayList = New Lexer(text, "+-*/(),^=", "//", "/*", "*/", base).analyse()
        Dim prop As New PropertyHolder
        prop.aUnit = PropertyHolder.AngleUnit.DEG
        Return New Parser(tokens).parse(New Hashtable).eval(prop)
    End Function

    ''' <summary>
    ''' Minus and divide group to the left: (8-3)-2 is 3. ^ groups to the right: 2^(3^2) is 512.
    ''' Comments are skipped, and an unclosed block runs to the end. In hex, "Cos" still names the
    ''' function, and an unassigned B reads as 0.
    ''' </summary>
    <Theory>
    <InlineData("8-3-2", Lexer.NumberBase.DEC, 3)>
    <InlineData("24/4/2", Lexer.NumberBase.DEC, 3)>
    <InlineData("2^3^2", Lexer.NumberBase.DEC, 512)>
    <InlineData("8-(3-2)", Lexer.NumberBase.DEC, 7)>
    <InlineData("1E-2", Lexer.NumberBase.DEC, 0.01)>
    <InlineData("1+2 // 5", Lexer.NumberBase.DEC, 3)>
    <InlineData("1+ /* 5 */ 2", Lexer.NumberBase.DEC, 3)>
    <InlineData("1+/* 5 */2", Lexer.NumberBase.DEC, 3)>
    <InlineData("1+2 /* 5", Lexer.NumberBase.DEC, 3)>
    <InlineData("Cos(0)", Lexer.NumberBase.HEX, 1)>
    <InlineData("B+1", Lexer.NumberBase.DEC, 1)>
    Public Sub ExpressionsFollowTheRules(ByVal text As String, ByVal base As Lexer.NumberBase, ByVal expected As Double)
        Assert.Equal(expected, evaluate(text, base), 12)
    End Sub

    <Theory>
    <InlineData("2+", Lexer.NumberBase.DEC, "Right operand is missing")>
    <InlineData("Foo(1)", Lexer.NumberBase.DEC, "Unknown function")>
    <InlineData("Sin(1,2)", Lexer.NumberBase.DEC, "invalid number of arguments")>
    <InlineData("12", Lexer.NumberBase.BIN, "Digit larger than allowed for base")>
    <InlineData("1G", Lexer.NumberBase.HEX, "string ""G""")>
    <InlineData("1+2)", Lexer.NumberBase.DEC, "Syntax error")>
    <InlineData("3 = 4", Lexer.NumberBase.DEC, "Assignment to non variable")>
    Public Sub ErrorsNameTheirCause(ByVal text As String, ByVal base As Lexer.NumberBase, ByVal message As String)
        ' ThrowsAny also accepts derived exception types, so only the message ties each case to
        ' its cause.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() evaluate(text, base))
        Assert.Contains(message, ex.Message)
    End Sub

    <Fact>
    Public Sub BevelEdgesScaleTheLightnessWithinRange()
        ' SlateGray scaled by 0.7 keeps its hue within 2 degrees and its lightness to 2 places. A
        ' factor of 3 clamps the lightness to 1, which gives opaque white.
        Dim c As Color = Color.SlateGray
        Assert.InRange(RGBHSL.ModifyBrightness(c, 0.7).GetHue(), c.GetHue() - 2, c.GetHue() + 2)
        Assert.Equal(c.GetBrightness() * 0.7, RGBHSL.ModifyBrightness(c, 0.7).GetBrightness(), 2)
        Assert.Equal(Color.White.ToArgb(), RGBHSL.ModifyBrightness(c, 3).ToArgb())
    End Sub

End Class
