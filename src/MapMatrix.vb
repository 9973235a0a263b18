''' <summary>
''' Holds an integer grid whose cells all start at -1 once constructed.
''' </summary>
Public Class MapMatrix
    Public TempValue(0, 0) As Integer

    Public Sub New(ByVal x As Integer, ByVal y As Integer)
        ' Upper bounds are inclusive, so New(2, 3) gives 3 by 4 cells.
        ReDim TempValue(x, y)
        Dim a, b
        For a = 0 To x
            For b = 0 To y
                TempValue(a, b) = -1
            Next
        Next
    End Sub
End Class
