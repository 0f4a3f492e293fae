''' <summary>
''' A point mass: a Value with its probability Weight, as returned by the two-point fits in
''' VariableAleatoria.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Structure ProbabilityConcentration
    Dim Value As Double
    Dim Weight As Double

    Sub Fill(ByVal newValue As Double, ByVal newWeight As Double)
        Value = newValue
        Weight = newWeight
    End Sub

    Shared Function MomentosDeConcentraciones(ByVal C() As ProbabilityConcentration, ByVal Moment As Integer) As Double
        Dim Suma As Double = 0
        Dim i As Integer
        Dim nC As Integer = UBound(C)

        ' Arrays are 1-based; element 0 is skipped, giving Σ Weight·Value^Moment over 1..UBound.
        For i = 1 To nC
            Suma += C(i).Weight * C(i).Value ^ Moment
        Next

        Return Suma
    End Function
End Structure
