''' <summary>
''' Metadata of a hazard file: the intensities it describes and its geographic bounds.
''' </summary>
Public Class MetadatosCAPRA
    ''' <summary>
    ''' One entry per intensity, from index 0.
    ''' </summary>
    Public mvarIntensidades() As IntensidadCAPRA = {}
    ''' <summary>
    ''' A new instance holds the empty box, which the first grid added replaces.
    ''' </summary>
    Public WestBound As Double = Double.PositiveInfinity
    Public EastBound As Double = Double.NegativeInfinity
    Public NorthBound As Double = Double.NegativeInfinity
    Public SouthBound As Double = Double.PositiveInfinity

    Private Const Etiqueta As String = "MetadatosCAPRA"

    ''' <summary>
    ''' Number of intensities described.
    ''' </summary>
    Public ReadOnly Property NumInt() As Integer
        Get
            Return mvarIntensidades.Length
        End Get
    End Property

    Public Sub IgualaCon(ByVal other As MetadatosCAPRA)
        mvarIntensidades = other.mvarIntensidades.Select(Function(i) New IntensidadCAPRA With {.Descripcion = i.Descripcion}).ToArray()
        WestBound = other.WestBound : EastBound = other.EastBound
        NorthBound = other.NorthBound : SouthBound = other.SouthBound
    End Sub

    ''' <summary>
    ''' Writes the block: a tag, the intensity count and descriptions, then the four bounds as
    ''' doubles (so new bounds keep the block's length).
    ''' </summary>
    Public Sub escribirBinario(ByVal bw As BinaryWriter)
        bw.Write(Etiqueta)
        bw.Write(NumInt)
        For Each i In mvarIntensidades
            bw.Write(i.Descripcion)
        Next
        bw.Write(WestBound) : bw.Write(EastBound) : bw.Write(NorthBound) : bw.Write(SouthBound)
    End Sub

    ''' <summary>
    ''' Reads a block written by escribirBinario; False when it is malformed.
    ''' </summary>
    Public Function leerBinario(ByVal br As BinaryReader) As Boolean
        Try
            If br.ReadString() <> Etiqueta Then Return False
            Dim n As Integer = br.ReadInt32()
            If n < 0 Or n > br.BaseStream.Length - br.BaseStream.Position Then Return False
            ReDim mvarIntensidades(n - 1)
            For k = 0 To n - 1
                mvarIntensidades(k) = New IntensidadCAPRA With {.Descripcion = br.ReadString()}
            Next
            WestBound = br.ReadDouble() : EastBound = br.ReadDouble()
            NorthBound = br.ReadDouble() : SouthBound = br.ReadDouble()
            Return True
        Catch ex As EndOfStreamException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows the metadata in a dialog; the values can be changed only when allowEdit.
    ''' </summary>
    Public Sub Display(ByVal allowEdit As Boolean)
        Dim campos As New List(Of TextBox)
        Dim nombres As New List(Of String) From {"West", "East", "North", "South"}
        Dim valores As New List(Of String) From {CStr(WestBound), CStr(EastBound), CStr(NorthBound), CStr(SouthBound)}
        For k = 0 To NumInt - 1
            nombres.Add("Intensity " & (k + 1))
            valores.Add(mvarIntensidades(k).Descripcion)
        Next
        Using f As New Form With {.Text = "Metadata", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
            Dim tabla As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
            For k = 0 To nombres.Count - 1
                tabla.Controls.Add(New Label With {.Text = nombres(k), .AutoSize = True})
                Dim t As New TextBox With {.Text = valores(k), .ReadOnly = Not allowEdit, .Width = 200}
                campos.Add(t)
                tabla.Controls.Add(t)
            Next
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            tabla.Controls.Add(ok)
            f.Controls.Add(tabla)
            f.AcceptButton = ok
            If f.ShowDialog() = DialogResult.OK And allowEdit Then
                WestBound = CDbl(campos(0).Text) : EastBound = CDbl(campos(1).Text)
                NorthBound = CDbl(campos(2).Text) : SouthBound = CDbl(campos(3).Text)
                For k = 0 To NumInt - 1
                    mvarIntensidades(k).Descripcion = campos(4 + k).Text
                Next
            End If
        End Using
    End Sub
End Class

''' <summary>
''' Description of one intensity of a hazard file.
''' </summary>
Public Class IntensidadCAPRA
    Public Descripcion As String = ""
End Class
