''' <summary>
''' The jobs of the window, through ComplexBisectionRootFinder as MainWindow joins it.
''' </summary>
Public Class RootFinderTests

    Public Sub New()
        ' The listings compared below are made with the current culture's number format.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("en-US")
    End Sub

    ''' <summary>Parses and searches as MainWindow.FindAllRoots does.</summary>
    Private Shared Function Solve(ByVal text As String) As ComplexBisectionRootFinder
        Dim crf As ComplexBisectionRootFinder = ComplexBisectionRootFinder.ParseFromString(text)
        Dim nOldDegree As Integer = crf.p.Degree
        ' The search repeats while roots remain; a pass that leaves the degree unchanged ends the
        ' loop, so the loop cannot run forever.
        Do While crf.p.Degree > 0 AndAlso Not crf.cancel
            crf.FindRoots()
            If nOldDegree = crf.p.Degree Then Exit Do
            nOldDegree = crf.p.Degree
        Loop
        Return crf
    End Function

    ''' <summary>The listing as DisplayResult shows it.</summary>
    Private Shared Function Listing(ByVal crf As ComplexBisectionRootFinder, ByVal rounding As Integer, ByVal sort As Boolean) As String
        crf.rounding = rounding
        crf.bSort = sort
        ' The lines of the listing are joined with blanks and trimmed so that each test compares
        ' one line.
        Return crf.ToString.Replace(vbCrLf, " ").Trim
    End Function

    <Theory>
    <InlineData("x^3-6x^2+11x-6", "1. 1 2. 2 3. 3")>
    <InlineData("x^2+1", "1. -i 2. i")>
    <InlineData("x^2=4", "1. -2 2. 2")>
    <InlineData("x^2-x-1", "1. -0.618034 2. 1.618034")>
    Public Sub FindsEveryRoot(ByVal text As String, ByVal expected As String)
        ' With sorting on, "x^2+1" lists -i before i, because its two roots share a real part of
        ' 0.
        Assert.Equal(expected, Listing(Solve(text), 6, True))
    End Sub

    <Theory>
    <InlineData("x=1=2", "Error, n/a.")>
    <InlineData("x^2+", "n/a. Please, verify the syntax.")>
    <InlineData("1/x", "n/a: not a polynomial")>
    <InlineData("x^2+i", "n/a: not a polynomial")>
    Public Sub InputErrorsReachTheCaller(ByVal text As String, ByVal message As String)
        ' The messages are compared word for word, because they are what the caller shows the
        ' user.
        Assert.Equal(message, Assert.ThrowsAny(Of Exception)(Sub() Solve(text)).Message)
    End Sub

    <Fact>
    Public Sub RoundsAndSortsTheListing()
        Dim crf As ComplexBisectionRootFinder = Solve("2x^2+3x+5")
        ' The same two roots appear in the order they were found, and then sorted by imaginary
        ' part.
        Assert.Equal("1. -0.75+1.39i 2. -0.75-1.39i", Listing(crf, 2, False))
        Assert.Equal("1. -0.75-1.39i 2. -0.75+1.39i", Listing(crf, 2, True))
        ' "no rounding" (-1) prints the values as found.
        Assert.Equal(Listing(crf, 15, True), Listing(crf, -1, True))
        Assert.Contains("1.39194", Listing(crf, -1, True))
    End Sub

    <Fact>
    Public Sub FindRootsKeepsOnlyAccuraciesUpTo1EMinus15()
        Dim crf As ComplexBisectionRootFinder = ComplexBisectionRootFinder.ParseFromString("x^2-4")
        For Each accuracy As Double In {0.1, -1.0, 1.0E-300}
            crf.accuracy = accuracy
            crf.FindRoots()
            ' After each call, 0.1 and -1.0 both end up as 1e-15, while 1e-300 is kept.
            Assert.Equal(If(accuracy = 1.0E-300, 1.0E-300, 1.0E-15), crf.accuracy)
        Next
    End Sub

    <Fact>
    Public Sub AConstantHasNoRoots()
        ' A constant has degree 0, so Solve never calls FindRoots.
        Assert.Empty(Solve("3").GetRoots)
    End Sub

    <Fact>
    Public Sub UBoundsFollowsItsDocumentedExample()
        Dim crf As ComplexBisectionRootFinder = ComplexBisectionRootFinder.ParseFromString("x^2-4x+3")
        ' The bound is compared as text, so its format matters as well as its value.
        Assert.Equal("5", crf.UBounds(crf.p).ToString)
    End Sub
End Class
