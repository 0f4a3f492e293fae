''' <summary>
''' A topography-like grid of values (a grid file as ModGRN writes it) read for interpolation.
''' </summary>
Public Class ModTopo
    Private mvarGrid As New ModGRN(TipoVariable.Float_4)

    ''' <summary>
    ''' Reads the grid file; returns the error messages, empty on success.
    ''' </summary>
    Public Function IniciaTopo(ByVal path As String) As ArrayList
        Dim errores As New ArrayList
        If Not File.Exists(path) Then
            errores.Add("File not found: " & path)
            Return errores
        End If
        Try
            mvarGrid.ReadGRNFromFile(path)
        Catch ex As Exception
            errores.Add("Error reading " & path & ": " & ex.Message)
        End Try
        Return errores
    End Function

    Public Function SacaAltitud(ByVal p As PointType, Optional ByVal how As TipoInterpolacion = TipoInterpolacion.BiLineal) As Double
        Return mvarGrid.GetZValue(p, how)
    End Function

    Public ReadOnly Property GeneralHeader() As GridHeader
        Get
            Return mvarGrid.MyGridHeader
        End Get
    End Property
End Class
