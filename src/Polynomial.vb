''' <summary>
''' A polynomial in one variable with Complex coefficients: c(k) is the coefficient of var^k.
''' Exact zero leading coefficients are trimmed, so the zero polynomial has one coefficient.
''' </summary>
Public Class Polynomial

    Private var As String
    Private c As List(Of Complex)

    ''' <summary>
    ''' The list is kept, not copied, so every caller passes a list it owns; trailing exact zeros
    ''' are dropped, for example {3, 0, 0} becomes {3}.
    ''' </summary>
    Private Sub New(ByVal var As String, ByVal coefficients As List(Of Complex))
        Me.var = var
        c = coefficients
        Do While c.Count > 1 AndAlso c(c.Count - 1).IsZero
            c.RemoveAt(c.Count - 1)
        Loop
        ' Only an empty list reaches this, since the loop stops at one coefficient; it gives the
        ' zero polynomial.
        If c.Count = 0 Then c.Add(Complex.zero)
    End Sub

    Public Sub New(ByVal p As Polynomial)
        ' ToList gives the copy its own list, so trimming or changing one polynomial's
        ' coefficients leaves the other alone.
        Me.New(p.var, p.c.ToList)
    End Sub

    Public Sub New(ByVal value As Double)
        Me.New(New Complex(value))
    End Sub

    Public Sub New(ByVal value As Complex)
        Me.New(Nothing, New List(Of Complex) From {value})
    End Sub

    ''' <summary>var^exponent; a Nothing var (a constant's) throws no error.</summary>
    Public Sub New(ByVal var As String, Optional ByVal exponent As Integer = 1)
        ' Exponent 2 gives {0, 0, 1}, which is var^2; exponent 0 gives {1}, a constant that still
        ' keeps the name.
        Me.New(var, Enumerable.Repeat(Complex.zero, exponent).Append(Complex.one).ToList)
    End Sub

    ''' <summary>The sum of the terms.</summary>
    Public Sub New(ByVal terms As List(Of Term))
        Me.New(0.0)
        For Each t As Term In terms
            ' Each term is var^exponent times a constant, added to the running sum; Me cannot be
            ' reassigned, so its fields take the sum's values.
            Dim sum As Polynomial = Me + New Polynomial(t.var, t.exponent) * New Polynomial(t.coefficient)
            var = sum.var
            c = sum.c
        Next
    End Sub

    Public ReadOnly Property Degree As Integer
        Get
            Return c.Count - 1
        End Get
    End Property

    Public Function GetVars() As String()
        ' A constant reports no variable even when var holds a name.
        If Degree = 0 Then Return New String() {}
        Return New String() {var}
    End Function

    Public Function IsComplex() As Boolean
        Return c.Exists(Function(a) a.pIm.Sign <> 0)
    End Function

    Public Function ToComplexArrayCoefficients() As Complex()
        Return c.Select(Function(a) New Complex(a)).ToArray
    End Function

    Public Function Derivative(ByVal var As String) As Polynomial
        Dim d As New List(Of Complex)
        ' A derivative in another variable leaves d empty, and the constructor turns that into the
        ' zero polynomial.
        If var = Me.var Then
            For k As Integer = 1 To Degree
                ' Coefficient k moves down to k - 1 times k: x^3-6x^2+11x-6 gives 3x^2-12x+11.
                d.Add(c(k) * CDbl(k))
            Next
        End If
        Return New Polynomial(Me.var, d)
    End Function

    Public Function LeadingTerm() As Term
        Return New Term(c(Degree), var, Degree)
    End Function

    ''' <summary>Adds the non-zero terms to the list.</summary>
    Public Sub Reduce(ByVal terms As List(Of Term))
        ' Terms are added in ascending order of exponent.
        For k As Integer = 0 To Degree
            If Not c(k).IsZero Then terms.Add(New Term(c(k), var, k))
        Next
    End Sub

    ''' <summary>The value at z, by Horner's rule.</summary>
    Public Shared Function EvalComplexFromCoefficients(ByVal c() As Complex, ByVal z As Complex) As Complex
        ' The array must hold at least one coefficient; for {-6, 11, -6, 1} at z = 0, r goes 1,
        ' -6, 11, -6.
        Dim r As Complex = c(c.Length - 1)
        For k As Integer = c.Length - 2 To 0 Step -1
            r = r * z + c(k)
        Next
        Return r
    End Function

    ''' <summary>The variable of a result: a constant takes the other's; two names throw.</summary>
    Private Shared Function VarOf(ByVal a As Polynomial, ByVal b As Polynomial) As String
        ' A constant takes the other's name, even a Nothing one, so mixing constants never throws.
        If a.Degree = 0 Then Return b.var
        If b.Degree = 0 OrElse a.var = b.var Then Return a.var
        Throw New ArgumentException("Two variables: " & a.var & " and " & b.var & ".")
    End Function

    Public Shared Operator +(ByVal a As Polynomial, ByVal b As Polynomial) As Polynomial
        Dim s As New List(Of Complex)
        For k As Integer = 0 To Math.Max(a.Degree, b.Degree)
            ' Past the end of the shorter polynomial, the longer one's coefficient is taken alone;
            ' these are the same Complex objects, not copies.
            s.Add(If(k > a.Degree, b.c(k), If(k > b.Degree, a.c(k), a.c(k) + b.c(k))))
        Next
        Return New Polynomial(VarOf(a, b), s)
    End Operator

    Public Shared Operator -(ByVal a As Polynomial, ByVal b As Polynomial) As Polynomial
        Return a + New Polynomial(-1.0) * b
    End Operator

    Public Shared Operator *(ByVal a As Polynomial, ByVal b As Polynomial) As Polynomial
        Dim v As String = VarOf(a, b)
        ' The degrees add, and each product a(j)b(k) goes to s(j+k); (x-1)(x+1) gives {-1, 0, 1}.
        Dim s As List(Of Complex) = Enumerable.Repeat(Complex.zero, a.Degree + b.Degree + 1).ToList
        For j As Integer = 0 To a.Degree
            For k As Integer = 0 To b.Degree
                s(j + k) += a.c(j) * b.c(k)
            Next
        Next
        Return New Polynomial(v, s)
    End Operator

    ''' <summary>The quotient of long division; the remainder is dropped.</summary>
    Public Shared Operator /(ByVal a As Polynomial, ByVal b As Polynomial) As Polynomial
        Return Divide(a, b, False)
    End Operator

    ''' <summary>Long division; hasRemainder tells whether a non-zero remainder was left.</summary>
    Friend Shared Function Divide(ByVal a As Polynomial, ByVal b As Polynomial, ByRef hasRemainder As Boolean) As Polynomial
        Dim v As String = VarOf(a, b)
        Dim n As Integer = b.Degree
        Dim r As List(Of Complex) = a.c.ToList
        ' With at least one slot, a divisor of higher degree leaves the loop unrun, so the
        ' quotient is 0 and the remainder is all of a.
        Dim q As List(Of Complex) = Enumerable.Repeat(Complex.zero, Math.Max(a.Degree - n + 1, 1)).ToList
        For k As Integer = a.Degree - n To 0 Step -1
            ' Each step cancels r(k+n). That entry is not updated afterwards, but it is never read
            ' again. A zero divisor gives NaN or Infinity quotients, not an exception.
            q(k) = r(k + n) / b.c(n)
            For j As Integer = 0 To n - 1
                r(k + j) -= q(k) * b.c(j)
            Next
        Next
        ' The remainder is r(0 .. n-1), so x^3-6x^2+11x-6 over x^2-x leaves 6x-6. With a constant
        ' divisor n is 0, so Take(0) is empty and the flag is False.
        hasRemainder = r.Take(n).Any(Function(z) Not z.IsZero)
        Return New Polynomial(v, q)
    End Function

    ''' <summary>For example "x^3-6*x^2+11*x-6"; a complex coefficient stands in parentheses.</summary>
    Public Overrides Function ToString() As String
        Dim s As String = ""
        For k As Integer = Degree To 0 Step -1
            ' Zero terms are skipped unless the polynomial is a constant, so the zero polynomial
            ' still prints "0".
            If c(k).IsZero AndAlso Degree > 0 Then Continue For
            Dim a As String = c(k).ToString
            If c(k).pIm.Sign <> 0 Then a = "(" & a & ")"
            If k > 0 Then
                ' A coefficient of 1 is omitted, and -1 shrinks to "-", giving "x" and "-x^2"
                ' rather than "1*x".
                If a = "1" Then
                    a = ""
                ElseIf a = "-1" Then
                    a = "-"
                Else
                    a &= "*"
                End If
                a &= var & If(k > 1, "^" & k, "")
            End If
            ' "+" goes only between terms, because a negative term already brings its own "-".
            If s <> "" AndAlso Not a.StartsWith("-") Then s &= "+"
            s &= a
        Next
        Return s
    End Function
End Class
