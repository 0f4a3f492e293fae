' Holds one entry of RSData.Perfil, with point arrays, a triangle list, three Double results and
' two PointType values. Copying the structure copies the Doubles but shares the arrays and the
' Rs_Tri list.
Imports Crisis.Geometry
Imports System.Collections.Generic
Public Structure RSResults
    Public Tirante_xyz As Double(,)
    Public Tirante_PointType() As PointType
    Public VelMedia_Pointype() As PointType
    Public Rs_Tri As List(Of Triangulo)
    Public CotaAgua As Double
    Public TiranteMax As Double
    Public VelMedia As Double
    Public EspejoAguaMI, EspejoAguaMD As PointType

End Structure
