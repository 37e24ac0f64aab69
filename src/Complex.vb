''' <summary>
''' A complex number with Rational parts. Arithmetic follows Double semantics: a division by zero
''' gives NaN or Infinity parts, never an exception.
''' </summary>
Public Class Complex

    ''' <summary>
    ''' The parts are public and Rational has the in-place OpChgSgn, so a Complex is only as
    ''' constant as its callers leave it; every constructor builds new Rational objects rather than
    ''' keeping the ones passed in.
    ''' </summary>
    Public pRe As Rational
    Public pIm As Rational

    ''' <summary>
    ''' These shared instances are used as the seed values of Polynomial's coefficient lists, so
    ''' changing a part of one would change every polynomial built from it.
    ''' </summary>
    Public Shared ReadOnly zero As New Complex(0.0, 0.0)
    Public Shared ReadOnly one As New Complex(1.0, 0.0)
    Public Shared ReadOnly i As New Complex(0.0, 1.0)

    Public Sub New(ByVal c As Complex)
        Me.New(c.pRe, c.pIm)
    End Sub

    Public Sub New(ByVal re As Double, Optional ByVal im As Double = 0.0)
        pRe = New Rational(re)
        pIm = New Rational(im)
    End Sub

    Public Sub New(ByVal re As Rational, ByVal im As Rational)
        Me.New(re.ToDouble, im.ToDouble)
    End Sub

    Public Function opModulo() As Double
        ' For example, parts 3 and 4 give Sqrt(9 + 16) = 5.
        Return Math.Sqrt(pRe.ToDouble ^ 2 + pIm.ToDouble ^ 2)
    End Function

    Public ReadOnly Property IsZero As Boolean
        Get
            ' A -0.0 part counts as zero, but a NaN part does not, so a NaN coefficient is never
            ' trimmed from a Polynomial.
            Return pRe.ToDouble = 0 AndAlso pIm.ToDouble = 0
        End Get
    End Property

    Public Shared Function FromModuleAndAngle(ByVal modulus As Double, ByVal angle As Double) As Complex
        ' Modulus 2 and angle Pi/2 give about (0, 2); the real part comes out as a tiny non-zero
        ' value from rounding in Cos.
        Return New Complex(modulus * Math.Cos(angle), modulus * Math.Sin(angle))
    End Function

    Private Function ToNumerics() As System.Numerics.Complex
        Return New System.Numerics.Complex(pRe.ToDouble, pIm.ToDouble)
    End Function

    Private Shared Function FromNumerics(ByVal z As System.Numerics.Complex) As Complex
        Return New Complex(z.Real, z.Imaginary)
    End Function

    ''' <summary>
    ''' This conversion is what lets Polynomial.Derivative write c(k) * CDbl(k).
    ''' </summary>
    Public Shared Widening Operator CType(ByVal d As Double) As Complex
        Return New Complex(d)
    End Operator

    Public Shared Operator +(ByVal a As Complex, ByVal b As Complex) As Complex
        Return New Complex(a.pRe + b.pRe, a.pIm + b.pIm)
    End Operator

    Public Shared Operator -(ByVal a As Complex, ByVal b As Complex) As Complex
        Return New Complex(a.pRe - b.pRe, a.pIm - b.pIm)
    End Operator

    Public Shared Operator -(ByVal a As Complex) As Complex
        Return New Complex(-a.pRe, -a.pIm)
    End Operator

    Public Shared Operator *(ByVal a As Complex, ByVal b As Complex) As Complex
        ' Products, quotients and powers follow System.Numerics.Complex exactly, so Complex.one /
        ' Complex.zero gives NaN parts, as the tests check.
        Return FromNumerics(a.ToNumerics * b.ToNumerics)
    End Operator

    Public Shared Operator /(ByVal a As Complex, ByVal b As Complex) As Complex
        Return FromNumerics(a.ToNumerics / b.ToNumerics)
    End Operator

    Public Shared Operator ^(ByVal a As Complex, ByVal b As Complex) As Complex
        Return FromNumerics(System.Numerics.Complex.Pow(a.ToNumerics, b.ToNumerics))
    End Operator

    ''' <summary>"3", "-2i", "1.5+0.5i", "1-i" in the current culture; a zero part never shows as -0.</summary>
    Public Overrides Function ToString() As String
        Dim re As Double = pRe.ToDouble
        Dim im As Double = pIm.ToDouble
        ' Adding 0.0 turns -0.0 into 0, so (-0.0, -0.0) prints "0".
        If im = 0 Then Return (re + 0.0).ToString
        ' A zero real part is left out, and the sign of im then carries the minus: (-0.0, -2)
        ' gives "-2i", while (1.5, 0.5) gives "1.5" & "+" & "0.5i".
        Dim s As String = If(re = 0, "", re.ToString & If(im < 0, "", "+"))
        If im = 1 Then Return s & "i"
        If im = -1 Then Return s & "-i"
        Return s & im.ToString & "i"
    End Function
End Class
