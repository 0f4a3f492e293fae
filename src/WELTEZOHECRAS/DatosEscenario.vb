''' <summary>
''' One flow profile: its name, the frequency of its scenario and its flow.
''' </summary>
Public Structure DatosEscenario
    Public Nombre As String
    Public Frec As Double
    Public Gasto As Double
End Structure
