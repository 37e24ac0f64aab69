''' <summary>
''' One term of a polynomial: coefficient times var^exponent.
''' </summary>
Public Class Term

    Friend coefficient As Complex
    Friend var As String
    Friend exponent As Integer

    Public Sub New(ByVal coefficient As Complex, ByVal var As String, ByVal exponent As Integer)
        Me.coefficient = coefficient
        Me.var = var
        Me.exponent = exponent
    End Sub

    Public Function ToComplex() As Complex
        Return coefficient
    End Function
End Class
