''' <summary>
''' One reach, holding its name and an RSData array that stays Nothing until it is assigned.
''' </summary>
Public Structure ReachData

    Public RS() As RSData
    Public ReachName As String

End Structure
