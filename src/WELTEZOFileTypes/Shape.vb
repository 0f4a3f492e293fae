Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

''' <summary>
''' A polygon shapefile (base.shp with its base.dbf) read whole into memory.
''' </summary>
Public Class Shape
    Private mvarCampos As New List(Of String)
    Private mvarFeatures() As NetTopologySuite.Features.Feature = {}

    Public Function OpenRead(ByVal baseName As String) As Boolean
        Try
            Using reader = Shapefile.OpenRead(baseName & ".shp")
                mvarCampos.Clear()
                For Each f In reader.Fields
                    mvarCampos.Add(f.Name)
                Next
                mvarFeatures = reader.ToArray()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 1-based index of the field called name; 0 when there is none.
    ''' </summary>
    Public Function GetFieldIndex(ByVal name As String) As Integer
        Return mvarCampos.FindIndex(Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase)) + 1
    End Function

    Friend ReadOnly Property Features() As NetTopologySuite.Features.Feature()
        Get
            Return mvarFeatures
        End Get
    End Property
End Class
