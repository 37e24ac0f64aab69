''' <summary>
''' The rules the search rests on: the parser, Polynomial's arithmetic and Complex's display.
''' </summary>
Public Class PolynomialTests

    Public Sub New()
        ' Complex.ToString uses the current culture, so the expected texts depend on this being
        ' fixed.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("en-US")
    End Sub

    Private Shared Function Parse(ByVal text As String) As exprMatrix
        ' A fresh parser is made for each text, since a parser keeps its variable from one parse
        ' to the next.
        Return New parseMatrix().Evaluate(text).eMtx
    End Function

    <Theory>
    <InlineData("-x^2", "-x^2")>
    <InlineData("2^3^2", "512")>
    <InlineData("2x^2+3(x+1)", "2*x^2+3*x+3")>
    <InlineData("x^2-x^2+x", "x")>
    <InlineData("(x^2-1)/(x-1)", "x+1")>
    <InlineData("x/2", "0.5*x")>
    Public Sub ParsesPrecedenceAndImplicitMultiplication(ByVal text As String, ByVal expected As String)
        Dim e As exprMatrix = Parse(text)
        Assert.True(e.IsPolynomial)
        Assert.Equal(expected, e.ToPolynomial.ToString)
    End Sub

    <Theory>
    <InlineData("x/(x+1)")>
    <InlineData("x^-1")>
    Public Sub RefusesWhatIsNotAPolynomial(ByVal text As String)
        Assert.False(Parse(text).IsPolynomial)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("x#")>
    <InlineData("(x")>
    <InlineData("x+y")>
    Public Sub ThrowsOnBadSyntax(ByVal text As String)
        ' Different inputs fail in different places, so any exception type is accepted.
        Assert.ThrowsAny(Of Exception)(Sub() Parse(text))
    End Sub

    <Fact>
    Public Sub DividesAndDifferentiates()
        Dim p As Polynomial = Parse("x^3-6x^2+11x-6").ToPolynomial
        Assert.Equal("x^2-5*x+6", (p / Parse("x-1").ToPolynomial).ToString)
        ' The quotient is x-5; the remainder 6x-6 is dropped by the / operator.
        Assert.Equal("x-5", (p / Parse("x^2-x").ToPolynomial).ToString)
        Assert.Equal("0.5*x^3-3*x^2+5.5*x-3", (p / New Polynomial(2.0)).ToString)
        Assert.Equal("3*x^2-12*x+11", p.Derivative("x").ToString)
        ' Evaluating at zero leaves only the constant coefficient.
        Assert.Equal("-6", Polynomial.EvalComplexFromCoefficients(p.ToComplexArrayCoefficients, Complex.zero).ToString)
    End Sub

    <Fact>
    Public Sub ShowsComplexNumbers()
        Assert.Equal("1.5+0.5i", New Complex(1.5, 0.5).ToString)
        Assert.Equal("1-i", New Complex(1.0, -1.0).ToString)
        ' The -0.0 real part is left out, and only the imaginary part shows.
        Assert.Equal("-2i", New Complex(-0.0, -2.0).ToString)
        Assert.Equal("0", New Complex(-0.0, -0.0).ToString)
        Assert.Contains("NaN", (Complex.one / Complex.zero).ToString)
    End Sub
End Class
