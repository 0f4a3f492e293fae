' Builds wind-type site effects from two sources that OpenRead loads from one base name: an
' exposure-factor grid read from the ".ft" file, and an urban-area region set built from a shape
' whose ID_RUG attribute gives the area type. Every problem is collected as text in the returned
' list, and any entry at all makes OpenRead call Close, which sets both sources to Nothing.
' GetSiteEffectsFromGrid, MyGridHeader and the other queries therefore depend on an OpenRead that
' returned an empty list. For each point, the interpolated altitude is scaled by an area-dependent
' exposure factor and wrapped in an EfectosDeSitioViento.
Imports Crisis.Geometry
''' <summary>
''' Implementación de efectos de sitio hidrometeorológicos
''' </summary>
<CLSCompliant(True)> _
Public Class MallaESHidro
    Implements IMallaEfectosSitio
    Private mvarFactoresExposicion As New FileTypes.ModTopo
    Private mvarAreasUrbanas As New FileTypes.claseRegion
    Private ID_RUGIndex As Integer

    Public Function OpenRead(ByVal fileBaseName As String) As System.Collections.ArrayList Implements IMallaEfectosSitio.OpenRead
        Dim FTFileName As String = fileBaseName & ".ft"
        Dim reply As New ArrayList
        ' A new ModTopo is created because an earlier Close may have left this field as Nothing.
        mvarFactoresExposicion = New FileTypes.ModTopo
        Dim myErrors = mvarFactoresExposicion.IniciaTopo(FTFileName)
        If myErrors.Count > 0 Then
            reply.Add("Error desde creación de MallaESHidro " & FTFileName)
            reply.AddRange(myErrors)
        End If
        ' Sacamos ahora la malla de áreas urbanas
        Dim sh As New FileTypes.Shape
        If Not sh.OpenRead(fileBaseName) Then
            reply.Add("Error abriendo el shape de MallaESHidro " & fileBaseName)
        Else
            Dim ixID_RUG As Integer = sh.GetFieldIndex("ID_RUG")
            ' Only a positive field index counts as found. Any other value adds the missing-field
            ' message.
            If ixID_RUG > 0 Then
                Me.ID_RUGIndex = ixID_RUG
                Dim errores As New ArrayList
                mvarAreasUrbanas = FileTypes.claseRegion.CreaDeShape(sh, 1000, "ID_RUG", errores)
                reply.AddRange(errores)
            Else
                reply.Add("El shape de áreas urbanas no contiene el campo ID_RUG")
            End If
        End If
        ' Messages passed back from CreaDeShape also count, so a non-empty list discards both
        ' sources.
        If reply.Count > 0 Then
            Close()
        End If
        Return reply
    End Function

    Public Sub Close() Implements IMallaEfectosSitio.Close
        If Not Me.mvarAreasUrbanas Is Nothing Then
            Me.mvarAreasUrbanas = Nothing
        End If
        If Not Me.mvarFactoresExposicion Is Nothing Then
            Me.mvarFactoresExposicion = Nothing
        End If
    End Sub

    ''' <summary>Como la malla es espacial, hay que dársela completa</summary>
    Public Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal Parametros() As Double) As IREfectosSitio _
        Implements IMallaEfectosSitio.GetSiteEffectsFromGrid
        ' Sacamos la altitud
        Dim Altitud As Double = Me.mvarFactoresExposicion.SacaAltitud(punto, FileTypes.TipoInterpolacion.Bilineal)
        Altitud /= 10 'km
        ' Sacamos el tipo de área urban
        Dim AreaUrbana = Me.mvarAreasUrbanas.SacaAtributoPreferido(punto)
        Dim AA, BB As Double
        Dim tipoArea As Byte
        ' With no attribute at the point, the type falls to SinDefinir. No case below matches it,
        ' so AA and BB keep their default value of 0.
        If AreaUrbana Is Nothing Then
            tipoArea = FileTypes.TipoDeAreasUrbanas.SinDefinir
        Else
            tipoArea = CType(AreaUrbana, Byte)
        End If
        Select Case tipoArea
            Case FileTypes.TipoDeAreasUrbanas.Suburbana ' Suburbana, campestre
                AA = 0.099
                BB = 245.0
            Case FileTypes.TipoDeAreasUrbanas.Urbana ' Campestre
                AA = 0.128
                BB = 315.0
            Case FileTypes.TipoDeAreasUrbanas.Rural ' Rural
                AA = 0.156
                BB = 390.0
            Case FileTypes.TipoDeAreasUrbanas.ConstruccionAlta ' Superurbano
                AA = 0.17
                BB = 455.0
        End Select
        ' Ahora sacamos la popsición del edificio, que es una de las pocas
        ' amplificaciones dependientes del período
        ' Primero sacamos la longitud de curvatura
        Dim UU As Double = CSng(2 / 3 * Parametros(1))
        Dim X As Double
        ' X grows with UU between a floor at 10 and a cap at BB. For example, with Urbana and
        ' Parametros(1) = 600, UU is 400, which is at or above BB = 315, so X = 1.56.
        If UU <= 10 Then
            X = CSng(1.56 * ((10 / BB) ^ AA))
        ElseIf UU < BB Then
            X = CSng(1.56 * ((UU / BB) ^ AA))
        Else
            X = 1.56
        End If
        ' La exposición, resulta Y
        Dim Y = X * Altitud
        ' The factor ignores period, acceleration level and type, because EfectosDeSitioViento
        ' returns the same value for every query.
        Return New EfectosDeSitioViento(Y)
    End Function

    Public ReadOnly Property MyGridHeader() As FileTypes.GridHeader Implements IMallaEfectosSitio.MyGridHeader
        Get
            Return mvarFactoresExposicion.GeneralHeader
        End Get
    End Property

    ''' <summary>
    ''' Returns 0.0 for every point.
    ''' </summary>
    Public ReadOnly Property PeriodoDeSitio(ByVal posicion As PointType) As Double Implements IMallaEfectosSitio.PeriodoDeSitio
        Get
            Return 0.0
        End Get
    End Property
End Class
