''' <summary>
''' Root of a nested tree in which rivers hold reaches and reaches hold RSData entries.
''' </summary>
Public Structure GeomData

    Public Rio() As Riverdata

End Structure
