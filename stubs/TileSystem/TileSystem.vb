' Stand-in for Microsoft.MapPoint.TileSystem, the map-tile helper that Crisis.Graph2.Graficas
' calls: the Web Mercator tile system with 256-pixel tiles and an Earth radius of 6378137 m.
' Only the members Graficas calls.
Namespace Microsoft.MapPoint

    Public NotInheritable Class TileSystem
        Private Const EarthRadius As Double = 6378137
        Private Const TileSize As Integer = 256

        ''' <summary>
        ''' Width and height of the whole map at this level, in pixels.
        ''' </summary>
        Public Shared Function MapSize(ByVal levelOfDetail As Integer) As UInteger
            Return CUInt(TileSize) << levelOfDetail
        End Function

        ''' <summary>
        ''' Metres on the ground that one pixel covers at this latitude and level.
        ''' </summary>
        Public Shared Function GroundResolution(ByVal latitude As Double, ByVal levelOfDetail As Integer) As Double
            Return System.Math.Cos(latitude * System.Math.PI / 180) * 2 * System.Math.PI * EarthRadius / MapSize(levelOfDetail)
        End Function

        Public Shared Sub TileXYToPixelXY(ByVal tileX As Integer, ByVal tileY As Integer, ByRef pixelX As Integer, ByRef pixelY As Integer)
            pixelX = tileX * TileSize
            pixelY = tileY * TileSize
        End Sub

        ''' <summary>
        ''' Latitude and longitude in degrees of a pixel; pixel Y grows southward.
        ''' </summary>
        Public Shared Sub PixelXYToLatLong(ByVal pixelX As Integer, ByVal pixelY As Integer, ByVal levelOfDetail As Integer, ByRef latitude As Double, ByRef longitude As Double)
            Dim size As Double = MapSize(levelOfDetail)
            Dim x As Double = System.Math.Min(System.Math.Max(pixelX, 0), size - 1) / size - 0.5
            Dim y As Double = 0.5 - System.Math.Min(System.Math.Max(pixelY, 0), size - 1) / size
            latitude = 90 - 360 * System.Math.Atan(System.Math.Exp(-y * 2 * System.Math.PI)) / System.Math.PI
            longitude = 360 * x
        End Sub

        ''' <summary>
        ''' The quadkey of a tile: one digit (0-3) a level, from level 1 down to levelOfDetail.
        ''' </summary>
        Public Shared Function TileXYToQuadKey(ByVal tileX As Integer, ByVal tileY As Integer, ByVal levelOfDetail As Integer) As String
            Dim key As New System.Text.StringBuilder
            For i = levelOfDetail To 1 Step -1
                Dim mask As Integer = 1 << (i - 1)
                key.Append(CChar(CStr(If((tileX And mask) <> 0, 1, 0) + If((tileY And mask) <> 0, 2, 0))))
            Next
            Return key.ToString()
        End Function
    End Class
End Namespace
