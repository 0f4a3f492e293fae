''' <summary>
''' The orientation Poligono.PonSentido gives an outline.
''' </summary>
Public Enum TipoSentido
    Horario = -1
    Antihorario = 1
End Enum
