''' <summary>
''' Picks the family VariableAleatoria evaluates; other values make its probability methods throw.
''' </summary>
<Serializable()> _
<CLSCompliant(True)> _
Public Enum TipoDistribucion
    Normal = 1
    LogNormal = 2
    Beta = 3
    Gamma = 4
End Enum
