''' <summary>
''' One river, holding its name and a Reach array that stays Nothing until it is assigned.
''' </summary>
Public Structure Riverdata

    Public Reach() As ReachData
    Public RiverName As String

End Structure
