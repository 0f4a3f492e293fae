''' <summary>
''' Models a normal distribution with mean Media and standard deviation Sigma, optionally truncated
''' to [Xmin, Xmax], where an infinite bound means no truncation on that side. The constructor
''' stores FNorAc at the standardized bounds as Pmin and Pmax. Distribucion rescales into that
''' interval and DistribucionInversa maps probabilities into it. The moment properties add
''' correction terms built from exp(−z²/2) at each finite bound, divided by √(2π) and by Pmax −
''' Pmin.
''' </summary>
Public Class INormal : Inherits GenRandom : Implements IRandom

    Private mvarMedia As Double = 0
    Private mvarSigma As Double = 1
    Private mvarXmin As Double = Double.NegativeInfinity
    Private mvarXmax As Double = Double.PositiveInfinity
    Private mvarTruncadaIzquierda As Boolean = False
    Private mvarTruncadaDerecha As Boolean = False
    Private mvarPmin As Double = 0
    Private mvarPmax As Double = 1

    Public Sub New(ByVal Media As Double, ByVal Sigma As Double, Optional ByVal Xmin As Double = Double.NegativeInfinity, Optional ByVal Xmax As Double = Double.PositiveInfinity)
        Dim Z As Double
        If Xmax = Xmin Then Throw New InvalidCastException("Xmax y Xmin tienen que ser diferentes")
        If Sigma <= 0 Then Throw New InvalidCastException("Sigma tiene que ser positiva")
        mvarMedia = Media
        mvarSigma = Sigma

        ' Bounds are only ordered, not clamped, so passing them swapped still gives a valid range.
        mvarXmax = Math.Max(Xmax, Xmin)
        mvarXmin = Math.Min(Xmax, Xmin)

        ' The truncation flags start False and are only set for finite bounds; an untruncated side
        ' keeps Pmin = 0 or Pmax = 1.
        If mvarXmin <> Double.NegativeInfinity Then
            mvarTruncadaIzquierda = True
            Z = (mvarXmin - Media) / Sigma
            mvarPmin = FNorAc(Z)
        End If
        If mvarXmax <> Double.PositiveInfinity Then
            mvarTruncadaDerecha = True
            Z = (mvarXmax - Media) / Sigma
            mvarPmax = FNorAc(Z)
        End If
    End Sub

    Public Function DistribucionInversa(ByVal prob As Double) As Double Implements IRandom.DistribucionInversa
        Dim P As Double
        Dim Z As Double

        ' Maps prob linearly into [Pmin, Pmax] so samples fall inside the truncation range, then
        ' unstandardizes. Untruncated, with FNorInv(0.5) = 0, prob = 0.5 returns Media.
        P = mvarPmin + prob * (mvarPmax - mvarPmin)
        Z = FNorInv(P)
        Return mvarMedia + mvarSigma * Z
    End Function

    Public ReadOnly Property Momento1() As Double Implements IRandom.Momento1
        Get
            Dim Factor As Double
            Dim m1 As Double
            Dim m0 As Double
            Dim Zmin As Double, m1min As Double
            Dim Zmax As Double, m1max As Double
            If mvarTruncadaIzquierda = True Or mvarTruncadaDerecha = True Then
                Factor = mvarPmax - mvarPmin
                ' The truncated mean is Media plus Sigma·(φ(zmin) − φ(zmax)) / (Pmax − Pmin) with
                ' φ(z) = exp(−z²/2)/√(2π), and an open side contributes 0. For Media 0, Sigma 1,
                ' Xmin 0 and FNorAc(0) = 0.5, this gives 1/√(2π)/0.5 ≈ 0.798.
                m1 = (mvarSigma / Math.Sqrt(2 * Math.PI)) / Factor
                m1min = 0
                If mvarTruncadaIzquierda = True Then
                    Zmin = (mvarXmin - mvarMedia) / mvarSigma
                    m1min = Math.Exp(-Zmin ^ 2 / 2)
                End If
                m1max = 0
                If mvarTruncadaDerecha = True Then
                    Zmax = (mvarXmax - mvarMedia) / mvarSigma
                    m1max = Math.Exp(-Zmax ^ 2 / 2)
                End If
                m0 = m1 * (m1min - m1max)
                Return mvarMedia + m0
            Else
                Return mvarMedia
            End If
        End Get
    End Property

    Public ReadOnly Property Momento2() As Double Implements IRandom.Momento2
        Get
            Dim Factor As Double
            Dim m2 As Double
            Dim m1 As Double
            Dim Zmin As Double, m2min As Double
            Dim Zmax As Double, m2max As Double
            If mvarTruncadaIzquierda = True Or mvarTruncadaDerecha = True Then
                Factor = mvarPmax - mvarPmin
                m2 = (mvarSigma / Math.Sqrt(2 * Math.PI)) / Factor
                m2min = 0
                If mvarTruncadaIzquierda = True Then
                    Zmin = (mvarXmin - mvarMedia) / mvarSigma
                    ' Each finite bound adds (z·Sigma + 2·Media)·exp(−z²/2) to the correction. In
                    ' the half-normal case above, the lower term is 0, so E[X²] stays 1.
                    m2min = (Zmin * mvarSigma + 2 * mvarMedia) * Math.Exp(-Zmin ^ 2 / 2)
                End If
                m2max = 0
                If mvarTruncadaDerecha = True Then
                    Zmax = (mvarXmax - mvarMedia) / mvarSigma
                    m2max = (Zmax * mvarSigma + 2 * mvarMedia) * Math.Exp(-Zmax ^ 2 / 2)
                End If
                m1 = mvarMedia ^ 2 + mvarSigma ^ 2 + m2 * (m2min - m2max)
                Return m1
            Else
                Return mvarMedia ^ 2 + mvarSigma ^ 2
            End If
        End Get
    End Property

    Public ReadOnly Property Momento3() As Double Implements IRandom.Momento3
        Get
            Dim Factor As Double
            Dim m3 As Double
            Dim m2 As Double
            Dim m3max As Double, Zmax As Double
            Dim m3min As Double, Zmin As Double
            If mvarTruncadaIzquierda = True Or mvarTruncadaDerecha = True Then
                Factor = mvarPmax - mvarPmin
                m3 = (mvarSigma / Math.Sqrt(2 * Math.PI)) / Factor
                m3min = 0
                If mvarTruncadaIzquierda = True Then
                    Zmin = (mvarXmin - mvarMedia) / mvarSigma
                    ' Each finite bound contributes (3·Media² + 3·Sigma·Media·z + 2·Sigma² +
                    ' z²·Sigma²)·exp(−z²/2) to the correction of Media³ + 3·Sigma²·Media. In the
                    ' half-normal case this term is 2, giving E[X³] = 0.798 × 2 ≈ 1.596.
                    m3min = (3 * mvarMedia ^ 2 + 3 * mvarSigma * mvarMedia * Zmin + 2 * mvarSigma ^ 2 + Zmin ^ 2 * mvarSigma ^ 2) * Math.Exp(-Zmin ^ 2 / 2)
                End If
                m3max = 0
                If mvarTruncadaDerecha = True Then
                    Zmax = (mvarXmax - mvarMedia) / mvarSigma
                    m3max = (3 * mvarMedia ^ 2 + 3 * mvarSigma * mvarMedia * Zmax + 2 * mvarSigma ^ 2 + Zmax ^ 2 * mvarSigma ^ 2) * Math.Exp(-Zmax ^ 2 / 2)
                End If
                m2 = mvarMedia ^ 3 + 3 * mvarSigma ^ 2 * mvarMedia + m3 * (m3min - m3max)
                Return m2
            Else
                Return mvarMedia ^ 3 + 3 * mvarSigma ^ 2 * mvarMedia
            End If
        End Get
    End Property


    Public ReadOnly Property MiNombre() As String Implements IRandom.MiNombre
        Get
            Return "Normal"
        End Get
    End Property

    Public Function Distribucion(ByVal x As Double) As Double Implements IRandom.Distribucion
        If x <= mvarXmin Then Return 0
        If x >= mvarXmax Then Return 1
        Dim Z As Double, Fx As Double, Fz As Double
        Z = (x - mvarMedia) / mvarSigma
        Fx = FNorAc(Z)
        If (mvarTruncadaIzquierda Or mvarTruncadaDerecha) = False Then Return Fx


        ' Rescales the untruncated CDF into the truncated range and clamps it to [0, 1]. For the
        ' half-normal at x = 1, FNorAc(1) ≈ 0.841 gives (0.841 − 0.5) / 0.5 ≈ 0.683.
        Fz = (Fx - mvarPmin) / (mvarPmax - mvarPmin)
        Fz = Math.Max(0, Fz)
        Fz = Math.Min(1, Fz)
        Return Fz
    End Function

    Public ReadOnly Property Xmax() As Double Implements IRandom.Xmax
        Get
            Return mvarXmax
        End Get
    End Property

    Public ReadOnly Property Xmin() As Double Implements IRandom.Xmin
        Get
            Return mvarXmin
        End Get
    End Property
End Class
