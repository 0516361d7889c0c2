Module modInterpolate

    ''' <summary>
    ''' Reads each NewYVals entry linearly off the segment of neighbouring points around its
    ''' NewXVals entry. XVals come sorted ascending, each paired with the YVals entry of the same
    ''' index, and two points with the same X make no segment. Beyond either end of the table the
    ''' end segment is extended, so extrapolated values are filled too. Returns 0 when every entry
    ''' is filled, or 1 when there are fewer than two distinct X.
    ''' </summary>
    Public Function Interpolate(XVals() As Double, YVals() As Double, NewXVals() As Double, NewYVals() As Double) As Short
        Dim i, j, LB, UB As Integer
        LB = LBound(XVals)
        UB = UBound(XVals)
        If XVals(LB) = XVals(UB) Then
            Interpolate = 1
            Exit Function
        End If

        For i = LBound(NewXVals) To UBound(NewXVals)
            ' j is the first point above the new X, or above the lowest X when the new X is below
            ' the table; past the top of the table it is the last point that starts a segment.
            j = LB + 1
            Do While j < UB And XVals(j) <= Math.Max(NewXVals(i), XVals(LB))
                j = j + 1
            Loop
            Do While XVals(j - 1) = XVals(j)
                j = j - 1
            Loop
            NewYVals(i) = YVals(j - 1) + (NewXVals(i) - XVals(j - 1)) * (YVals(j) - YVals(j - 1)) / (XVals(j) - XVals(j - 1))
        Next i
        Interpolate = 0
    End Function

End Module
