''' <summary>
''' One reach entry, holding 2-D coordinate arrays, a name, points, an RSResults array and a
''' polygon.
''' </summary>
Public Structure RSData
    Public LinePoint As Double(,)
    Public Stat_Elev As Double(,)
    Public RSName As String
    Public XS_xyz As Double(,)
    Public XS_pt As Crisis.Geometry.PointType()
    Public Perfil As RSResults()
    Public RS_Polygono As Crisis.Geometry.Poligono
End Structure
