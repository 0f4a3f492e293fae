Public Module Interpolation
    ''' <summary>
    ''' The intensity whose exceedance rate is target. lnLevels(1..n) are the natural logarithms
    ''' of rising intensity levels and rates(1..n) their falling exceedance rates; ln(level) is
    ''' interpolated linearly against ln(rate) between the two levels whose rates bracket target.
    ''' errorCode is 0 when bracketed, 1 when target is above every rate (the result is 0) and 2
    ''' when it is below every rate (the result is the highest level).
    ''' </summary>
    Public Function AInterpola(ByVal lnLevels() As Double, ByVal rates() As Double, ByVal n As Integer, ByVal target As Double, ByRef errorCode As Integer) As Double
        errorCode = 0
        If target > rates(1) Then
            errorCode = 1
            Return 0
        End If
        For k = 1 To n - 1
            If target >= rates(k + 1) Then
                Dim w As Double = 0
                If rates(k) > rates(k + 1) Then
                    If rates(k + 1) > 0 Then
                        w = (Math.Log(target) - Math.Log(rates(k))) / (Math.Log(rates(k + 1)) - Math.Log(rates(k)))
                    Else
                        ' A zero rate has no logarithm: interpolate linearly in the rate.
                        w = (rates(k) - target) / rates(k)
                    End If
                End If
                Return Math.Exp(lnLevels(k) + w * (lnLevels(k + 1) - lnLevels(k)))
            End If
        Next
        errorCode = 2
        Return Math.Exp(lnLevels(n))
    End Function
End Module
