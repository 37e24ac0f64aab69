''' <summary>
''' Finds complex roots of a one-variable polynomial and adds at most one root per FindRoots call
''' outside the linear case. Each root deflates the working polynomial p, so a later call searches
''' the remaining factor. FindRoots bounds the roots with UBounds, tries a fixed set of start
''' points, and passes pairs of points to Bisection. Bisection narrows a region whose ends have
''' values of opposite real and imaginary sign, and may finish with Newton steps. findOpositesSigns
''' provides that sign test both for bracketing and for IsValid, which also requires a residual
''' within accuracy scaled by the bound. Failed pairs are kept in listOfFailed until the next
''' FindRoots call, and ToString lists the accumulated roots.
''' </summary>
Public Class ComplexBisectionRootFinder

    Public initialPolynomial As Polynomial
    Public rounding As Integer
    Public p As Polynomial
    Public bSort As Boolean
    ''' <summary>
    ''' Target residual and step size; FindRoots replaces any value above 1e-15 or below zero with
    ''' 1e-15, so only values in that range survive.
    ''' </summary>
    Public accuracy As Double = 10 ^ -15

    Private sVar As String
    Private initialDegree As Integer
    Private degree As Integer
    ''' <summary>
    ''' Roots found so far, in the order found; they accumulate across FindRoots calls and are what
    ''' GetRoots and ToString report.
    ''' </summary>
    Friend roots As New List(Of Complex)
    Private sr As SortRoots = New SortRoots
    ''' <summary>
    ''' Root bound set by FindRoots and read by IsValid and Bisection, so both depend on FindRoots
    ''' having set it.
    ''' </summary>
    Private upper As Complex

    ''' <summary>
    ''' Polled in FindRoots' start-point loop and in Bisection's ring search to end the search
    ''' early; FindRoots clears it on entry.
    ''' </summary>
    Public cancel As Boolean
    ''' <summary>
    ''' Capacity of listOfFailed, which has lstLn + 1 rows because VB array bounds are inclusive.
    ''' </summary>
    Private lstLn As Integer = 300
    Private nItems As Integer = 0
    ''' <summary>
    ''' Each used row holds the original start point and bound of a Bisection call whose result
    ''' failed IsValid.
    ''' </summary>
    Private listOfFailed(lstLn)() As Complex


    '###############################################################
    'variables
    '###############################################################

    Dim D1 As Polynomial, D2 As Polynomial, D3 As Polynomial
    ''' <summary>
    ''' Coefficients of the first three derivatives, filled by FindRoots and used only in
    ''' Bisection's Newton test and Newton steps.
    ''' </summary>
    Dim c1() As Complex, c2() As Complex, c3() As Complex

    Friend Sub New(p As Polynomial)
        Try
            Me.p = New Polynomial(p)
            initialPolynomial = New Polynomial(p)
            initialDegree = CInt(p.Degree)
            ' A constant leaves sVar unset; FindRoots returns before it needs sVar in that case.
            If initialDegree = 0 Then
                Exit Sub
            End If
            sVar = p.GetVars(0)
            Exit Sub
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Shared Function ParseFromString(ByVal strPolynomial As String) As ComplexBisectionRootFinder
        Try
            Dim arrStr() As String

            arrStr = Split(strPolynomial, "=")
            strPolynomial = arrStr(0)
            If arrStr.Length > 2 Then Throw New Exception("Error, n/a.")
            If arrStr.Length = 2 Then
                ' An empty or blank right-hand side leaves the left alone; otherwise "x^2=4"
                ' becomes "x^2-(4)".
                If Trim(arrStr(1)).Length Then
                    strPolynomial = arrStr(0) & "-(" & arrStr(1) & ")"
                End If
            End If

            '###########################################################################
            'parse string

            Dim m As New parseMatrix

            Dim r As parseMatrix.Result

            Try
                r = m.Evaluate(strPolynomial)
            Catch ex As Exception
                ' Any parse failure is replaced by a generic syntax message, so the parser's own
                ' error text is lost.
                Throw New Exception("n/a. Please, verify the syntax.")
            End Try

            If r.eMtx.IsPolynomial = False Then Throw New Exception("n/a: not a polynomial")

            ' The parsed expression must be a polynomial and, as checked next, one without complex
            ' coefficients; both failures throw the same message.
            Dim p As Polynomial = r.eMtx.ToPolynomial

            '###########################################################################

            If p.IsComplex Then Throw New Exception("n/a: not a polynomial")

            Return New ComplexBisectionRootFinder(p)
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public ReadOnly Property GetInitialPolynomial As Polynomial
        Get
            Return New Polynomial(initialPolynomial)
        End Get
    End Property
    Public ReadOnly Property GetPolynomial As Polynomial
        Get
            Return New Polynomial(p)
        End Get
    End Property

    Public ReadOnly Property GetRoots() As Complex()
        Get
            Return roots.ToArray
        End Get
    End Property
    ''' <summary>
    ''' Appends c only if no entry differs from it by zero, so bounds gains no duplicates.
    ''' </summary>
    Private Sub AddBound(ByVal c As Complex, ByRef bounds As List(Of Complex))
        For i As Integer = 0 To bounds.Count - 1
            If (bounds(i) - c).IsZero = True Then
                Exit Sub
            End If
        Next
        bounds.Add(New Complex(c))
    End Sub

    Friend Function FindRoots() As Complex()
        Try
            cancel = False
            ' For example 1e-10 and -1 both become 1e-15, while 1e-20 and 0 are kept.
            If accuracy > 10 ^ -15 OrElse accuracy < 0 Then accuracy = 10 ^ -15
            ' Resetting the count forgets the failed pairs recorded by earlier calls.
            nItems = 0
            Dim c() As Complex = p.ToComplexArrayCoefficients
            degree = CInt(p.Degree)
            If degree < 1 Then Exit Try
            ' A linear polynomial is solved directly: 2x-6 gives -(-6)/2 = 3, and p is left as the
            ' constant 0.
            If degree = 1 Then
                roots.Add(-c(0) / c(1))
                p = New Polynomial(0.0)
                Exit Try
            End If
            D1 = New Polynomial(p)
            D1 = D1.Derivative(sVar)

            D2 = New Polynomial(D1)
            D2 = D2.Derivative(sVar)

            D3 = New Polynomial(D2)
            D3 = D3.Derivative(sVar)

            c1 = D1.ToComplexArrayCoefficients
            c2 = D2.ToComplexArrayCoefficients
            c3 = D3.ToComplexArrayCoefficients

            Dim found As Boolean = False
            Dim res As Complex = Complex.zero
            ' The bound itself is tried first; for x^2-4x+3 it is 5, which is not a root, so the
            ' fixed candidates follow.
            upper = UBounds(p)
            upper.opModulo()
            Dim z As New Complex(upper)

            If IsValid(z) Then
                res = z
                found = True
            Else
                ' Candidates are ±i, ±1 and points built from the bound, its reciprocal and its
                ' negation; entries 2 and 3 (1 and -1) also serve as the far ends for Bisection.
                Dim pt() As Complex = {Complex.i, -Complex.i, Complex.one, -Complex.one,
                                    New Complex(upper), upper * Complex.i, upper * -Complex.i,
                                New Complex(1 / upper.pRe, upper.pIm), New Complex(upper.pRe, 1 / upper.pIm),
                                New Complex(-upper.pRe, New Rational(0.0)), New Complex(New Rational(0.0), -upper.pRe),
                                New Complex(-upper.pRe, upper.pIm), New Complex(1 / upper), New Complex(-1 / upper),
                                New Complex(-upper)}

                For i As Integer = 0 To pt.Length - 1
                    If cancel Then Exit Try

                    If IsValid(pt(i)) Then
                        found = True
                        res = pt(i)
                        Exit For
                    End If
                    ' Exit For inside this loop leaves only the inner loop; the check after it
                    ' leaves the outer one.
                    For j As Integer = 2 To 3
                        If Bisection(p, degree, New Complex(pt(i)), New Complex(pt(j)), res) Then
                            If IsValid(res) Then
                                found = True
                                Exit For
                            End If
                        End If
                    Next
                    If found Then Exit For
                Next

            End If


            If found Then
                FoundRoot(res, p)
                If p Is Nothing Then Exit Try

                degree = CInt(p.Degree)
                If degree = 0 Then Exit Try
            Else
                ' With no root found, p becomes the constant 0, so any later call returns at the
                ' degree check.
                p = New Polynomial(0.0)
            End If

        Catch ex As Exception
            Throw
        End Try
        Return roots.ToArray
    End Function
    Public Sub AddItemToListOfFailed(ByVal a As Complex, ByVal b As Complex)
        For i As Integer = 0 To nItems - 1
            If (listOfFailed(i)(0) - a).IsZero = True AndAlso (listOfFailed(i)(1) - b).IsZero = True Then Exit Sub
        Next


        ' When full, capacity doubles, e.g. from 300 to 600, keeping existing rows.
        If nItems >= lstLn Then
            lstLn += lstLn
            ReDim Preserve listOfFailed(lstLn)
        End If

        ReDim Preserve listOfFailed(nItems)(1)

        listOfFailed(nItems)(0) = a
        listOfFailed(nItems)(1) = b


        nItems += 1
    End Sub
    Public Sub FoundRoot(ByVal root As Complex, ByRef p As Polynomial)
        p = AddRoot(root)
    End Sub
    Public Function IsValid(ByRef root As Complex) As Boolean
        ' A NaN component or the exact origin is never accepted, so zero cannot pass this test.
        If root.ToString.IndexOf("NaN") > -1 Then Return False
        If root.IsZero Then Return False

        Dim c() As Complex = p.ToComplexArrayCoefficients

        Dim r As Complex = Polynomial.EvalComplexFromCoefficients(c, root)

        Dim y As Double = r.opModulo
        If Double.IsNaN(y) OrElse Double.IsInfinity(y) Then Return False

        Dim a As New Complex(root)

        ' Besides a small residual, the point must pass the sign-change search on circles around
        ' the point halfway between it and the origin.
        If findOpositesSigns(p, c, a, Complex.zero, a) = False Then Return False
        ' The tolerance scales with the bound: accuracy 1e-15 and a bound of 5 give 5e-15; the
        ' 1e-300 keeps it positive when accuracy is 0.
        Dim r1 As Double = accuracy * upper.opModulo + 10 ^ -300
        If y <= r1 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function AddRoot(ByVal root As Complex) As Polynomial
        Try
            ' The root is recorded before dividing, so it stays in roots even if the division or
            ' reduction throws and the exception is caught below.
            roots.Add(root)
            Dim x As New Polynomial(p.GetVars(0), 1)
            ' Divides p by (x - root), lowering its degree by one.
            p /= (x - New Polynomial(root))

            If p.Degree <> 0 Then
                Dim reduc As New List(Of Term)
                p.Reduce(reduc)
                ' The reduced term list replaces p only when it has more than one term.
                If reduc.Count > 1 Then p = New Polynomial(reduc)
                degree = CInt(p.Degree)
            End If
        Catch ex As Exception

        End Try
        Return p
    End Function
    Public Function UBounds(ByVal p As Polynomial) As Complex
        ' Starts tiny so the first coefficient sets it; for degree at least 1 the result is at
        ' least 1.
        Dim res As New Complex(1.0E-100)
        Dim n As Integer = p.Degree
        Dim lda As Complex = p.LeadingTerm.ToComplex
        Dim c() As Complex = p.ToComplexArrayCoefficients
        For i As Integer = n - 1 To 0 Step -1
            Dim dq As Double = c(i).opModulo
            If res.opModulo < (1 + dq / lda.opModulo) Then
                ' The bound is 1 + |c(i)/lead| at its largest; for x^2-4x+3 it is 5.
                res = New Complex(1 + dq / lda.opModulo)
            End If
        Next

        Return res
    End Function
    Public Function Bisection(ByVal p As Polynomial, ByVal i As Integer, ByVal a As Complex, ByVal bound As Complex, ByRef result As Complex) As Boolean
        result = Complex.zero
        Dim p0 As Complex, p1 As Complex, p2 As Complex


        Dim d As Complex = Nothing
        Dim cnt As Integer
        Dim rAccuracy As Rational = New Rational(accuracy)
        ' cnt caps Newton steps: accuracy 1e-15 and degree 3 give CInt(22.5 + 15) = 38, later cut
        ' to 15, while accuracy 0 gives -1.
        If accuracy = 0.0 Then
            cnt = -1
        Else
            cnt = CInt(-1.5 * Math.Log10(accuracy) + 5 * degree)
        End If
        Dim sf1, sf2, df2 As Rational
        Dim iteration As Integer = 0

        Dim delta As Rational = ((upper.pRe ^ 2.0 + upper.pIm ^ 2.0) ^ 0.5)

        Dim bConverge As Boolean = False

        ' Zero parts of the start are replaced by 1; the start i becomes 1+i.
        If a.pRe.Sign = 0 Then a.pRe = New Rational(1.0)
        If a.pIm.Sign = 0 Then a.pIm = New Rational(1.0)

        Dim bound1 As New Complex(a)
        If bound.IsZero = False Then
            bound1 = bound
        End If


        ' Pairs that already failed are rejected without searching again.
        For iz As Integer = 0 To nItems - 1
            If (listOfFailed(iz)(0) - a).IsZero = True AndAlso (listOfFailed(iz)(1) - bound1).IsZero = True Then Return False
        Next
        ' The original ends are kept so that a failure can be recorded against them.
        Dim a1 As New Complex(a)
        Dim b1 As New Complex(bound1)

        Try
            'cit. Alefeld GE, Potra FA, Shi Y (1994) ACM Transactions on Mathematical Software (TOMS) 20: 123-127 ACM.

            '  Algorithm R

            Dim coef() As Complex = p.ToComplexArrayCoefficients

            ' The ends must first form a bracket: one end is replaced by a point whose value
            ' differs in sign from the other end's value in both real and imaginary parts.
            If findOpositesSigns(p, coef, a, bound1, d) = False Then
                Return False
            End If

            p0 = Polynomial.EvalComplexFromCoefficients(coef, a)
            p1 = Polynomial.EvalComplexFromCoefficients(coef, bound1)

            sf1 = ((p0.pRe ^ 2.0 + p0.pIm ^ 2.0) ^ 0.5)
            sf2 = ((p1.pRe ^ 2.0 + p1.pIm ^ 2.0) ^ 0.5)

            ' An exact zero at either end skips the search, and the end with the smaller residual
            ' is returned.
            If sf1.ToDouble = 0.0 OrElse sf2.ToDouble = 0.0 Then
                Exit Try
            End If


            Dim nmax As Integer
            If accuracy = 0.0 Then
                nmax = 100
            Else
                ' Number of radius steps: accuracy 1e-15 and degree 3 give CInt(15.48) = 15.
                nmax = CInt(-Math.Log10(accuracy) + Math.Log10(degree))
            End If

            Dim deltaX2, deltaX3 As Rational
            Do
                bConverge = False

                Dim mid As Complex = (a + bound1) / 2.0
                Dim dd As Complex = (a - bound1) / (1.2)

                ' Ring radii are multiples of delta, and the largest stays below |a - bound1| /
                ' 1.2.
                delta = ((dd.pRe ^ 2.0 + dd.pIm ^ 2.0) ^ 0.5) / CDbl(nmax)
                ' Coinciding ends return the midpoint, because sf1 set to zero selects a.
                If delta.ToDouble = 0 Then
                    a = mid
                    sf1 = delta
                    Exit Try
                End If
                For R As Double = delta.ToDouble To delta.ToDouble * (nmax - 1) Step delta.ToDouble
                    For T As Double = (2 * Math.PI / 5) To 2 * Math.PI Step (2 * Math.PI / 5)
                        iteration += 1
                        d = mid + Complex.FromModuleAndAngle(R, T)
                        p2 = Polynomial.EvalComplexFromCoefficients(coef, d)
                        df2 = ((p2.pRe ^ 2.0 + p2.pIm ^ 2.0) ^ 0.5)
                        ' A point with a smaller residual than one end, whose signs oppose the
                        ' other end's value in both parts, replaces that end, keeping the bracket
                        ' and moving the midpoint.
                        If df2 < sf2 AndAlso p2.pRe.Sign <> p0.pRe.Sign AndAlso p2.pIm.Sign <> p0.pIm.Sign Then
                            bound1 = d

                            sf2 = df2
                            p1 = p2
                            bConverge = True


                            mid = (a + bound1) / 2.0


                        ElseIf df2 < sf1 AndAlso p2.pRe.Sign <> p1.pRe.Sign AndAlso p2.pIm.Sign <> p1.pIm.Sign Then
                            a = d
                            sf1 = df2
                            p0 = p2
                            bConverge = True


                            mid = (a + bound1) / 2.0

                        End If

                        If cancel Then Exit Try

                    Next
                Next

                ' A full ring pass with no replacement ends the search.
                If bConverge = False Then Exit Try


                deltaX2 = a.pRe - bound1.pRe
                If deltaX2.Sign = -1 Then deltaX2.OpChgSgn()
                deltaX3 = a.pIm - bound1.pIm
                If deltaX3.Sign = -1 Then deltaX3.OpChgSgn()
                ' Stops once both coordinate gaps are within accuracy.
                If (deltaX2 - rAccuracy).Sign < 1 AndAlso (deltaX3 - rAccuracy).Sign < 1 Then
                    Exit Try
                End If

                d = (a + bound1) / 2.0

                Dim z1 As Complex = Polynomial.EvalComplexFromCoefficients(coef, d)
                Dim z2 As Complex = Polynomial.EvalComplexFromCoefficients(c1, d)
                Dim z3 As Complex = d - z1 / z2

                ' These tests compare second- and third-derivative terms with a tenth of the lower
                ' derivative at the Newton point z3; if dz is also below 1, plain Newton steps
                ' take over.
                If (Polynomial.EvalComplexFromCoefficients(c2, (d + z3) / 2.0) * (d - z3)).opModulo < 0.1 * Polynomial.EvalComplexFromCoefficients(c1, z3).opModulo Then
                    If (Polynomial.EvalComplexFromCoefficients(c3, (d + z3) / 2.0) * (d - z3)).opModulo < 0.1 * Polynomial.EvalComplexFromCoefficients(c2, z3).opModulo Then
                        Dim dz As Double = (d - z3).opModulo * (Polynomial.EvalComplexFromCoefficients(c1, d) * Polynomial.EvalComplexFromCoefficients(c2, z3) / (Polynomial.EvalComplexFromCoefficients(c1, z3) ^ New Complex(2.0))).opModulo
                        If dz < 1 Then
                            ' Newton runs at most 15 steps; the body runs at least once, so with
                            ' accuracy 0 (cnt -1) it takes one step and cnt stays nonzero, and the
                            ' outer loop goes on.
                            If cnt > 15 Then cnt = 15

                            Do
                                d -= (Polynomial.EvalComplexFromCoefficients(coef, d)) / (Polynomial.EvalComplexFromCoefficients(c1, d))
                                cnt -= 1
                            Loop While cnt > 0
                            a = d
                            ' sf1 of zero makes the Newton result a the returned end; Continue Do
                            ' jumps to the loop test, which ends once cnt has reached 0.
                            sf1 = New Rational(0.0)
                            Continue Do
                        ElseIf iteration > 5000 Then
                            Exit Try
                        End If
                    End If
                End If

            Loop While cnt <> 0

        Catch ex As Exception

            Throw
        End Try

        ' Returns the end with the smaller residual modulus.
        If sf1 < sf2 Then
            result = a
        Else
            result = bound1
        End If
        Dim boolValid As Boolean = IsValid(result)

        ' Failure is recorded against the original ends, not the narrowed ones.
        If boolValid = False Then
            AddItemToListOfFailed(a1, b1)
        End If
        Return boolValid
    End Function


    Public Function findOpositesSigns(ByVal p As Polynomial, ByVal coefficients() As Complex, ByRef a As Complex, ByRef b As Complex, ByRef m As Complex, Optional ByVal lessThanOne As Boolean = False) As Boolean
        Dim i As Integer
        Dim c2 As Complex
        Dim fa As Complex, fm As Complex, fb As Complex

        ' Test points lie on circles around the midpoint, with radii from |a-b|/2 down to about a
        ' fifth of it in tenth steps, at sixteenth-turn angles.
        c2 = (a + b) / 2.0
        Dim d2 As Complex = (a - b) / 2.0

        ' With i starting at 1, the loop body runs once.
        i = 1

        Do
            fa = Polynomial.EvalComplexFromCoefficients(coefficients, a)
            fb = Polynomial.EvalComplexFromCoefficients(coefficients, b)

            ' Equal ends give no circle, so False is returned.
            If d2.opModulo = 0.0 Then Exit Do
            For Q As Double = d2.opModulo To d2.opModulo / 5 Step (-d2.opModulo / 10)
                For T As Double = 0.0 To 2 * Math.PI Step Math.PI / 8
                    Dim ddx As Complex = Complex.FromModuleAndAngle(Q, T)
                    m = c2 + ddx
                    fm = Polynomial.EvalComplexFromCoefficients(coefficients, m)
                    ' A point whose value differs in sign from f(a) in both parts becomes the new
                    ' b; failing that, one that opposes f(b) becomes the new a.
                    If fm.pRe.Sign <> fa.pRe.Sign AndAlso fm.pIm.Sign <> fa.pIm.Sign Then
                        b = m
                        Return True
                    ElseIf fm.pRe.Sign <> fb.pRe.Sign AndAlso fm.pIm.Sign <> fb.pIm.Sign Then
                        a = m
                        Return True
                    End If
                Next
            Next
            c2 = (a + b) / 2.0
            d2 = (a - b) / 2.0
            i -= 1
        Loop While i > 0 AndAlso (a.opModulo - b.opModulo <> 0)
        Return False
    End Function


    Public Overrides Function ToString() As String
        ' Sorting with sr acts on this array, so the order in roots is unchanged.
        Dim v() As Complex = roots.ToArray
        If bSort Then
            Array.Sort(v, sr)
        End If
        Dim str As String = ""
        If rounding < 0 Then rounding = 15

        For i As Integer = 0 To roots.Count - 1
            Dim cCur As New Complex(v(i))
            ' A rounding of 15 or more prints values unrounded, and so does a negative rounding
            ' (none was requested), which has already become 15.
            If rounding < 15 Then
                Dim dec As Double = Math.Round(cCur.pRe.ToDouble, rounding)
                Dim deCm As Double = Math.Round(cCur.pIm.ToDouble, rounding)
                cCur = New Complex(dec, deCm)
            End If

            ' Each root is printed as its 1-based number, a period and its value, one per line.
            str &= (i + 1).ToString & ". " & cCur.ToString & vbNewLine

        Next
        Return str
    End Function
End Class
