''' <summary>
''' Models a lognormal distribution given by its median and Sln, the standard deviation of ln X,
''' optionally truncated to [Xmin, Xmax]. The constructor maps each bound to z = ln(bound / median)
''' / Sln and stores FNorAc at z, z − Sln, z − 2·Sln and z − 3·Sln. The k-th moment scales
''' median^k·exp(k²·Sln²/2) by the ratio of the shifted-by-k difference to the unshifted one.
''' Distribucion and DistribucionInversa use the unshifted pair to rescale probabilities.
''' </summary>
Public Class ILognormal : Inherits GenRandom : Implements IRandom

    Private mvarMedian As Double = 0
    Private mvarSln As Double = 0
    Private mvarXmin As Double = 0
    Private mvarXmax As Double = Double.PositiveInfinity
    Private mvarTruncadaIzquierda As Boolean = False
    Private mvarTruncadaDerecha As Boolean = False
    Private mvarPmin0 As Double = 0
    Private mvarPmin1 As Double = 0
    Private mvarPmin2 As Double = 0
    Private mvarPmin3 As Double = 0
    Private mvarPmax0 As Double = 1
    Private mvarPmax1 As Double = 1
    Private mvarPmax2 As Double = 1
    Private mvarPmax3 As Double = 1

    Public Sub New(ByVal Mediana As Double, ByVal Sln As Double, Optional ByVal Xmin As Double = 0, Optional ByVal Xmax As Double = Double.PositiveInfinity)
        Dim ZminExp As Double
        Dim ZmaxExp As Double

        If Xmax = Xmin Then Throw New InvalidCastException("Xmax y Xmin tienen que ser diferentes")
        If Sln <= 0 Then Throw New InvalidCastException("Sln tiene que ser positiva")
        If Mediana <= 0 Then Throw New InvalidCastException("La mediana tiene que ser positiva")
        ' Negative bounds are clamped to 0 and the pair is then ordered, so passing the bounds
        ' swapped still gives a valid range.
        Xmin = Math.Max(Xmin, 0)
        Xmax = Math.Max(Xmax, 0)

        mvarMedian = Mediana
        mvarSln = Sln
        mvarXmax = Math.Max(Xmax, Xmin)
        mvarXmin = Math.Min(Xmax, Xmin)

        mvarTruncadaIzquierda = False
        ' Skipping a zero lower bound avoids Math.Log(0); the defaults 0 and 1 already describe an
        ' untruncated lower tail.
        If Me.mvarXmin <> 0 Then
            mvarTruncadaIzquierda = True
            ZminExp = Math.Log(mvarXmin / Mediana) / Sln
            mvarPmin0 = FNorAc(ZminExp)
            mvarPmin1 = FNorAc(ZminExp - Sln)
            mvarPmin2 = FNorAc(ZminExp - 2 * Sln)
            mvarPmin3 = FNorAc(ZminExp - 3 * Sln)
        End If

        If mvarXmax <> Double.PositiveInfinity Then
            mvarTruncadaDerecha = True
            ZmaxExp = Math.Log(mvarXmax / Mediana) / Sln
            mvarPmax0 = FNorAc(ZmaxExp)
            mvarPmax1 = FNorAc(ZmaxExp - Sln)
            mvarPmax2 = FNorAc(ZmaxExp - 2 * Sln)
            mvarPmax3 = FNorAc(ZmaxExp - 3 * Sln)
        End If
    End Sub


    Public ReadOnly Property Momento1() As Double Implements IRandom.Momento1
        Get
            Return mvarMedian * Math.Exp(mvarSln * mvarSln / 2) * (mvarPmax1 - mvarPmin1) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property Momento2() As Double Implements IRandom.Momento2
        Get
            ' Exp(2·Sln²) is exp(k²·Sln²/2) for k = 2, and the 9/2 factor in Momento3 is the same
            ' term for k = 3.
            Return Math.Exp(2 * mvarSln * mvarSln) * mvarMedian * mvarMedian * (mvarPmax2 - mvarPmin2) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property Momento3() As Double Implements IRandom.Momento3
        Get
            Return Math.Exp(9 * mvarSln * mvarSln / 2) * mvarMedian * mvarMedian * mvarMedian * (mvarPmax3 - mvarPmin3) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property MiNombre() As String Implements IRandom.MiNombre
        Get
            Return "Lognormal"
        End Get
    End Property

    Public Function Distribucion(ByVal x As Double) As Double Implements IRandom.Distribucion
        If x <= mvarXmin Then Return 0
        If x >= mvarXmax Then Return 1

        ' x is above Xmin, which is never negative, and the median is positive, so the logarithm's
        ' argument is positive here.
        Dim ZExp As Double = Math.Log(x / mvarMedian) / mvarSln
        Dim acum As Double = FNorAc(ZExp)
        If (mvarTruncadaDerecha Or mvarTruncadaIzquierda) = False Then Return acum

        Dim Result As Double = (acum - mvarPmin0) / (mvarPmax0 - mvarPmin0)
        Result = Math.Max(0, Result)
        Result = Math.Min(1, Result)
        Return Result

    End Function

    Public Function DistribucionInversa(ByVal prob As Double) As Double Implements IRandom.DistribucionInversa
        Dim P As Double
        Dim Z As Double
        ' Maps prob linearly into [Pmin0, Pmax0] so the result lands inside the truncation range.
        ' Untruncated, prob = 0.5 gives P = 0.5 and, with FNorInv(0.5) = 0, returns the median.
        P = mvarPmin0 + prob * (mvarPmax0 - mvarPmin0)
        Z = FNorInv(P)
        Return mvarMedian * Math.Exp(mvarSln * Z)
    End Function

    Public ReadOnly Property Xmax() As Double Implements IRandom.Xmax
        Get
            Return Me.mvarXmax
        End Get
    End Property

    Public ReadOnly Property Xmin() As Double Implements IRandom.Xmin
        Get
            Return Me.mvarXmin
        End Get
    End Property
End Class
