''' <summary>
''' Reads a typed polynomial: numbers, one variable name, the imaginary unit i, + - * / ^, unary
''' signs, parentheses, blanks and implicit multiplication (2x, 3(x+1), (x-1)(x+2)). ^ binds
''' tighter than a unary sign and is right-associative. Evaluate throws on a syntax error.
''' </summary>
Public Class parseMatrix

    Public Class Result
        Public eMtx As exprMatrix
    End Class

    ''' <summary>
    ''' The parse state lives in the instance and is reset by each Evaluate, so one parser must not
    ''' run two parses at once.
    ''' </summary>
    Private s As String
    Private pos As Integer
    ''' <summary>
    ''' var holds the first variable name seen, and any later different name is refused.
    ''' </summary>
    Private var As String

    Public Function Evaluate(ByVal expression As String) As Result
        ' Blanks are removed first, so "2 x" reads the same as "2x".
        s = String.Concat(expression.Where(Function(ch) Not Char.IsWhiteSpace(ch)))
        pos = 0
        var = Nothing
        Dim e As exprMatrix = Sum()
        ' Anything left over is an error, for example "x#" or a stray ")".
        If pos < s.Length Then Throw New FormatException("Unexpected '" & s(pos) & "'.")
        Return New Result With {.eMtx = e}
    End Function

    Private Function Peek() As Char
        ' The null character matches none of the tests below, so every loop stops at the end of
        ' the text.
        Return If(pos < s.Length, s(pos), ControlChars.NullChar)
    End Function

    Private Shared Function Join(ByVal a As exprMatrix, ByVal b As exprMatrix, ByVal value As Polynomial, Optional ByVal isPolynomial As Boolean = True) As exprMatrix
        ' The result is a polynomial only if both operands were and this step keeps it one; once
        ' False, the flag stays False for the whole expression.
        Return New exprMatrix(value, a.IsPolynomial AndAlso b.IsPolynomial AndAlso isPolynomial)
    End Function

    ' sum := product (('+' | '-') product)*
    Private Function Sum() As exprMatrix
        Dim e As exprMatrix = Product()
        Do While Peek() = "+"c OrElse Peek() = "-"c
            pos += 1
            Dim minus As Boolean = s(pos - 1) = "-"c
            Dim e2 As exprMatrix = Product()
            e = Join(e, e2, If(minus, e.value - e2.value, e.value + e2.value))
        Loop
        Return e
    End Function

    ' product := unary (('*' | '/') unary | power)*, the last being implicit multiplication
    Private Function Product() As exprMatrix
        Dim e As exprMatrix = Unary()
        Do
            Dim op As Char = Peek()
            If op = "*"c OrElse op = "/"c Then
                pos += 1
                Dim e2 As exprMatrix = Unary()
                If op = "*"c Then
                    e = Join(e, e2, e.value * e2.value)
                Else
                    ' A division by an expression in the variable must leave no remainder.
                    Dim hasRemainder As Boolean
                    ' "(x^2-1)/(x-1)" divides exactly to x+1, while "x/(x+1)" leaves remainder -1
                    ' and is marked as not a polynomial; dividing by a constant always keeps the
                    ' flag.
                    Dim q As Polynomial = Polynomial.Divide(e.value, e2.value, hasRemainder)
                    e = Join(e, e2, q, e2.value.Degree = 0 OrElse Not hasRemainder)
                End If
            ElseIf op = "("c OrElse op = "."c OrElse Char.IsLetterOrDigit(op) Then
                Dim e2 As exprMatrix = Power()
                e = Join(e, e2, e.value * e2.value)
            Else
                Return e
            End If
        Loop
    End Function

    ' unary := ('-' | '+') unary | power
    Private Function Unary() As exprMatrix
        If Peek() = "-"c OrElse Peek() = "+"c Then
            pos += 1
            Dim minus As Boolean = s(pos - 1) = "-"c
            Dim e As exprMatrix = Unary()
            ' Because Unary parses its operand with Power, "-x^2" is -(x^2), and signs can repeat,
            ' as in "--x".
            Return If(minus, New exprMatrix(New Polynomial(-1.0) * e.value, e.IsPolynomial), e)
        End If
        Return Power()
    End Function

    ' power := primary ('^' unary)?
    Private Function Power() As exprMatrix
        Dim b As exprMatrix = Primary()
        If Peek() <> "^"c Then Return b
        pos += 1
        ' The exponent is read by Unary, which calls Power again, so ^ is right-associative:
        ' "2^3^2" is 2^9 = 512, and "x^-1" is accepted for parsing.
        Dim e As exprMatrix = Unary()
        Dim n As Complex = e.value.ToComplexArrayCoefficients(0)
        If e.value.Degree = 0 AndAlso n.pIm.Sign = 0 AndAlso n.pRe.ToDouble >= 0 AndAlso
                n.pRe.ToDouble = Math.Floor(n.pRe.ToDouble) Then
            Dim r As New Polynomial(1.0)
            ' A whole, non-negative, real constant exponent is applied by repeated multiplication,
            ' and exponent 0 gives 1.
            For k As Integer = 1 To CInt(n.pRe.ToDouble)
                r *= b.value
            Next
            Return Join(b, e, r)
        End If
        ' Any other power is a polynomial only between constants.
        Dim bValue As Complex = b.value.ToComplexArrayCoefficients(0)
        ' Only the constant coefficients are used here, so "x^-1" computes 0^-1, and the result is
        ' flagged as not a polynomial.
        Return Join(b, e, New Polynomial(bValue ^ n), b.value.Degree = 0 AndAlso e.value.Degree = 0)
    End Function

    ' primary := '(' sum ')' | number | name, where the name i is the imaginary unit
    Private Function Primary() As exprMatrix
        Dim start As Integer = pos
        If Peek() = "("c Then
            pos += 1
            Dim e As exprMatrix = Sum()
            If Peek() <> ")"c Then Throw New FormatException("Missing ')'.")
            pos += 1
            Return e
        End If
        If Char.IsDigit(Peek()) OrElse Peek() = "."c Then
            ' Digits and dots are gathered together, and Double.Parse then throws on a text like
            ' "1.2.3".
            Do While Char.IsDigit(Peek()) OrElse Peek() = "."c
                pos += 1
            Loop
            Return New exprMatrix(New Polynomial(Double.Parse(s.Substring(start, pos - start), Globalization.CultureInfo.InvariantCulture)), True)
        End If
        ' Letters are read greedily, so "xy" is one name, while "2x" stops the number at the
        ' letter and multiplies implicitly.
        Do While Char.IsLetter(Peek())
            pos += 1
        Loop
        Dim name As String = s.Substring(start, pos - start)
        ' An empty name means no operand stands here, as at the end of "x^2+" or in an empty text.
        If name = "" Then Throw New FormatException("Missing operand.")
        If name = "i" Then Return New exprMatrix(New Polynomial(Complex.i), True)
        If var IsNot Nothing AndAlso name <> var Then Throw New FormatException("A second variable: " & name & ".")
        var = name
        Return New exprMatrix(New Polynomial(name, 1), True)
    End Function
End Class

''' <summary>
''' A parsed value: the polynomial and whether the expression was one.
''' </summary>
Public Class exprMatrix

    Public ReadOnly IsPolynomial As Boolean
    ''' <summary>
    ''' The value is kept even when IsPolynomial is False, so callers must check the flag before
    ''' using it.
    ''' </summary>
    Friend ReadOnly value As Polynomial

    Public Sub New(ByVal value As Polynomial, ByVal isPolynomial As Boolean)
        Me.value = value
        Me.IsPolynomial = isPolynomial
    End Sub

    Public Function ToPolynomial() As Polynomial
        ' The caller gets a copy with its own coefficient list.
        Return New Polynomial(value)
    End Function
End Class
