Imports System.Drawing
Imports System.IO
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid

''' <summary>
''' Writes three flood-depth scenarios to a hazard file, reads it back, computes hazard maps for
''' two return periods and saves one scenario as a PNG.
''' </summary>
Module Program
    ''' <summary>
    ''' The three scenarios are written in order, so scenario 3 read back below is T500.
    ''' </summary>
    Sub Main()
        Dim dir = Path.Combine(Path.GetTempPath(), "HazardExample")
        Directory.CreateDirectory(dir)
        Dim ameFile = Path.Combine(dir, "flood.ame")

        ' A river along longitude -99: depth falls linearly to 0 at 0.05 degrees from it.
        Dim md As New WELTEZO.MetadatosCAPRA With {.mvarIntensidades = {New WELTEZO.IntensidadCAPRA With {.Descripcion = "Flood depth"}}}
        Dim ame As New AMENormal(Enumeraciones.TipoAmenaza.InundacionCota, 1, 2, WELTEZO.RandomFunctions.TipoDistribucion.LogNormal, TipoVariable.Float_4, md)
        ame.OpenWrite(ameFile)
        ' Each tuple gives the scenario name, its annual frequency and the peak depth on the
        ' river.
        For Each s In {Tuple.Create("T10", 0.1, 0.5), Tuple.Create("T50", 0.02, 1.5), Tuple.Create("T500", 0.002, 3.0)}
            Dim esc As New EscenarioNormal(1, 2, s.Item2, s.Item1, New GridHeader(21, 21, -99.1, -98.9, 19.3, 19.5, 0, 0), TipoVariable.Float_4)
            For i = 1 To 21
                For j = 1 To 21
                    ' With 21 nodes from -99.1 to -98.9, nodes are 0.01 apart and only x matters.
                    ' For example, node i = 8 sits at -99.03, which is 0.03 from the river, so its
                    ' factor is 1 - 0.6 = 0.4, or 1.2 m for T500. Nodes 0.05 or more from the
                    ' river get 0.
                    Dim depth = s.Item3 * Math.Max(0, 1 - Math.Abs(esc.mvarGrids(1, 1).GetCoordinates(i, j).x + 99) / 0.05)
                    esc.mvarGrids(1, 1).SetZValue(i, j, depth)
                    ' The header starts with Zlo = Zhi = 0, and SetZValue widens that range up to
                    ' each scenario's peak.
                    esc.mvarGrids(1, 2).SetZValue(i, j, 0.3 * depth)
                Next
            Next
            ame.AddScenario(esc)
        Next
        ' The file is closed so its writing is finished before it is reopened for reading.
        ame.Close()

        ame.OpenRead(ameFile)
        ' The site lies on node i = 10, where the written depth is 0.8 of the peak.
        Dim site As New PointType(-99.01, 19.4)
        For k = 1 To ame.NumScenarios
            Console.WriteLine("Scenario {0}: frequency {1}/year, depth at ({2}, {3}) = {4:F3} m", ame.ScenarioName(k), ame.Frequency(k), site.x, site.y, ame.GetIntensidad(k, 1, 1, site))
        Next

        ' This grid has nodes 0.02 apart, so node 6 lies at -99.0, right on the river.
        Dim malla As New Crisis.GeneralClasses.Clases.MallaCalculo With {.Nlo = 11, .Nla = 11, .Loi = -99.1, .Lof = -98.9, .Lai = 19.3, .Laf = 19.5}
        Dim periods() As Double = {0, 50, 500}
        Dim maps = ame.ComputeHazardMaps(malla, 1, periods, 20, 0, 5, Nothing)
        ' Only periods(1) and periods(2) are printed, each paired with maps(k).
        For k = 1 To 2
            Console.WriteLine("Return period {0} years: depth on the river {1:F3} m, highest {2:F3} m", periods(k), maps(k).GetZ(6, 6), maps(k).Zhi)
        Next

        Dim png = Path.Combine(dir, "T500.png")
        ame.DrawPureBitMap(400, 400, ame.BoundsXY, 3, 1, 1, ColorStructure.DefaultStructure()).Save(png, Imaging.ImageFormat.Png)
        ame.Close()
        Console.WriteLine("PNG: " & png)
    End Sub
End Module
