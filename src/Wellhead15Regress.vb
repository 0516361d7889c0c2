Partial Public Class Wellhead15

    ''' <summary>
    ''' Fits PolyCoeffs by least squares to the table rows in the working arrays, one coefficient
    ''' per power from 0 to PolyDegree, in the form that CalcBestFitLine and GenerateData evaluate:
    ''' with RegressType 0 pressure as a polynomial in flow, otherwise flow as a polynomial in
    ''' pressure. PolyCoeffs are left as they were when the table is incomplete, has fewer than two
    ''' different flows, or has fewer different points than coefficients.
    ''' </summary>
    Private Sub RegressCoeffs()
        Dim XVals(), YVals() As Double
        Dim NumCoeffs As Short = PolyDegree.Value + 1
        Dim Names(NumCoeffs - 1) As String
        Dim XName As String
        Dim i As Short

        If Errors(4).Current Or Errors(5).Current Then
            hyContainer.Trace("Regression needs complete PQ data with at least 2 different Flow vals")
            Exit Sub
        End If
        If RegressType.Value = 0 Then
            XVals = FlowVals
            YVals = PresVals
            XName = "Flow^"
        Else
            XVals = PresVals
            YVals = FlowVals
            XName = "Pressure^"
        End If
        If XVals.Distinct().Count() < NumCoeffs Then
            hyContainer.Trace("Regression needs at least " & NumCoeffs & " different points for this Polynomial Order")
            Exit Sub
        End If

        PolyCoeffs.SetBounds(NumCoeffs, 0, 0)
        PolyCoeffs.Values = MathNet.Numerics.Fit.Polynomial(XVals, YVals, NumCoeffs - 1)
        For i = 0 To NumCoeffs - 1
            Names(i) = XName & i
        Next i
        PolyCoeffsName.SetBounds(NumCoeffs, 0, 0)
        PolyCoeffsName.Values = Names

        ' Redraws the curves, so ShowInterpolationLineEnum 3 shows the new polynomial.
        SetupPQDataArrays()
    End Sub

End Class
