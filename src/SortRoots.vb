''' <summary>
''' Orders roots by real part, then by imaginary part, ascending.
''' </summary>
Public Class SortRoots
    Implements IComparer(Of Complex)

    Public Function Compare(ByVal a As Complex, ByVal b As Complex) As Integer Implements IComparer(Of Complex).Compare
        Dim byRe As Integer = a.pRe.ToDouble.CompareTo(b.pRe.ToDouble)
        If byRe <> 0 Then Return byRe
        Return a.pIm.ToDouble.CompareTo(b.pIm.ToDouble)
    End Function
End Class
