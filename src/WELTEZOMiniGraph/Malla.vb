''' <summary>
''' A grid that MiniGRAPH fills cell by cell with the colours of Ce.
''' </summary>
Public Class Malla
    Public grd As FileTypes.ModGRN
    Public Ce As Crisis.Graph2.ColorStructure
End Class
