''' <summary>
''' A real number as the engine uses it: built from a Double and read back with ToDouble, with
''' Double semantics throughout (1 / 0 is Infinity).
''' </summary>
Public Class Rational

    ''' <summary>
    ''' This is the only state; every operator returns a new Rational, and only OpChgSgn changes an
    ''' existing one.
    ''' </summary>
    Private value As Double

    Public Sub New(ByVal value As Double)
        Me.value = value
    End Sub

    Public Function ToDouble() As Double
        Return value
    End Function

    ''' <summary>1, -1 or 0; NaN counts as 0.</summary>
    Public ReadOnly Property Sign As Integer
        Get
            ' NaN fails both comparisons, so it falls through to 0, as -0.0 does.
            If value > 0 Then Return 1
            If value < 0 Then Return -1
            Return 0
        End Get
    End Property

    Public Sub OpChgSgn()
        ' Unlike unary minus, this changes the object in place, so every holder of this Rational
        ' sees the new sign.
        value = -value
    End Sub

    ''' <summary>
    ''' This conversion lets Complex pass plain Doubles where Rational parts are expected.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal d As Double) As Rational
        Return New Rational(d)
    End Operator

    Public Shared Operator +(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.value + b.value)
    End Operator

    Public Shared Operator -(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.value - b.value)
    End Operator

    Public Shared Operator -(ByVal a As Rational) As Rational
        Return New Rational(-a.value)
    End Operator

    Public Shared Operator /(ByVal a As Rational, ByVal b As Rational) As Rational
        Return New Rational(a.value / b.value)
    End Operator

    Public Shared Operator ^(ByVal a As Rational, ByVal exponent As Double) As Rational
        ' The VB ^ operator on Doubles follows Math.Pow, so 4 ^ 0.5 is 2 and a negative base with
        ' a fractional exponent gives NaN.
        Return New Rational(a.value ^ exponent)
    End Operator

    Public Shared Operator <(ByVal a As Rational, ByVal b As Rational) As Boolean
        ' Any comparison with NaN is False, so NaN is neither less than nor greater than anything.
        Return a.value < b.value
    End Operator

    Public Shared Operator >(ByVal a As Rational, ByVal b As Rational) As Boolean
        Return a.value > b.value
    End Operator
End Class
