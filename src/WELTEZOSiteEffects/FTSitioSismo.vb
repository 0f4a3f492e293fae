Imports WELTEZO.FileTypes


''' <summary>
''' Implementación del concepto de funciones de transferencia de sitio en WELTEZO.
''' 
''' Sistema de coordenadas:
'''     Se utiliza una malla para indentificar los efetos de sitio en todas sus magnitudes.
''' </summary>
''' <remarks>En las funciones de transferencia de sitio, se consideran tres peculiaridades.
''' <list type="bullet">
''' <item><description>Existe variación espacial de ellas en el área del sismo.</description></item>
''' <item><description>Las debidas a baja calidad geotécnica tienen eficiencia lineal, mientras 
''' que las de las capas neógenas y paleógenas tienen eficiencia que varía no linealmente con la
''' aceleración base.</description></item>
''' <item><description>Dado que son funciones de las aceleraciones de energías bajas, tienden a
''' separarse de la unidad en la medida en que los terrenos tienen componentes
''' tectónicas, especialmente en el espectro de energías altas, estando este fuera de
''' los intereses evidentes en zona no sísmicas.</description></item>
''' </list>
''' </remarks>
<CLSCompliant(True)> _
Public Class FTSitioSismo
    Implements IREfectosSitio

    ''' <summary>
    ''' Arrays are used from index 1. Index 0 exists in every dimension but lookups and the XML
    ''' export skip it, so each count is the upper bound of its dimension.
    ''' </summary>
    Private mvarTs As Double = 0.0
    Private mvarSuelo As Byte = 0
    ''' <summary>
    ''' Indexed as (quake type, acceleration level, period), with values kept in single
    ''' precision.
    ''' </summary>
    Private mvarFT As Single(,,)
    Private mvarPeriodos As Double()
    ''' <summary>
    ''' Acceleration levels must be in ascending order, or GetAmplitude cannot find the interval
    ''' that brackets a requested level.
    ''' </summary>
    Private mvarAcel As Double()

    ''' <summary> Crea una función que será nula en todos sus puntos
    ''' </summary>
    ''' <remarks>Para que resulte útil, debe, al menos, cambiarse su tamaño</remarks>
    Public Sub New()
    End Sub


    ''' <summary>Crea una nueva función de transferencia para un grupo de tipos de sismo y para
    ''' un sitio determinado </summary>
    ''' <param name="newNumTipos">Número de tipos de sismo que se analizan en el estudio de
    ''' amenaza</param>
    ''' <param name="newNumNiveles">Número de niveles de aceleración que se utilizaron para
    ''' la curva de amenaza de sitio.</param>
    ''' <param name="newNumPeriodos">Número de períodos de cada FT</param>
    ''' <remarks>Se crean las variables necesarias para aceptar las funciones 
    ''' de transferencia de cada tipo de amenaza. No se puede cambiar después el número de 
    ''' niveles o de períodos</remarks>
    Public Sub New(ByVal newNumTipos As Integer, ByVal newNumNiveles As Integer, ByVal newNumPeriodos As Integer)
        mvarTs = 0.0
        mvarSuelo = 0
        ' ReDim fills the array with zeros, so the function starts out null. Each size given
        ' becomes an upper bound, which leaves one extra slot at index 0.
        ReDim mvarFT(newNumTipos, newNumNiveles, newNumPeriodos)
        ReDim mvarPeriodos(newNumPeriodos)
        ReDim mvarAcel(newNumNiveles)
    End Sub


    Public Sub New(ByVal newNumTipos As Integer, ByVal newAcel() As Double, ByVal newPeriods() As Double)
        mvarTs = 0.0
        mvarSuelo = 0
        Dim ACCELNum As Integer
        Dim PeriodNum As Integer
        Dim i1 As Integer, i2 As Integer

        ' Element 0 of each input array is copied but not counted. For example, newAcel = {0,
        ' 0.1, 0.3} gives two levels.
        ACCELNum = UBound(newAcel)
        PeriodNum = UBound(newPeriods)
        ReDim mvarFT(newNumTipos, ACCELNum, PeriodNum)
        ReDim mvarPeriodos(PeriodNum)
        ReDim mvarAcel(ACCELNum)
        For i1 = 0 To PeriodNum
            mvarPeriodos(i1) = newPeriods(i1)
        Next
        For i2 = 0 To ACCELNum
            mvarAcel(i2) = newAcel(i2)
        Next
        HazNula()
    End Sub

    Public Property PeriodoDeSitio() As Double
        Get
            Return mvarTs
        End Get
        Set(ByVal Value As Double)
            mvarTs = Value
        End Set
    End Property

    Public Property TipoDeSuelo() As Byte
        Get
            Return mvarSuelo
        End Get
        Set(ByVal Value As Byte)
            mvarSuelo = Value
        End Set
    End Property

    ''' <summary>Número de períodos, tanto en períodos de retorno como espaciales</summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            If mvarFT Is Nothing Then Return 0
            ' This count comes from the curve array, not from mvarPeriodos, so both must be
            ' sized alike.
            Return UBound(mvarFT, 3)
        End Get
    End Property
    ''' <summary>Número de niveles de aceleración</summary>
    Public ReadOnly Property NumNiveles() As Integer
        Get
            If mvarFT Is Nothing Then Return 0
            Return UBound(mvarFT, 2)
        End Get
    End Property
    ''' <summary>Número de tipos de sismo que se utilizan</summary>
    Public ReadOnly Property NumTiposSismo() As Integer
        Get
            If mvarFT Is Nothing Then Return 0
            Return UBound(mvarFT, 1)
        End Get
    End Property

    ''' <summary>
    ''' Provee el valor del período de la variable espacialmente invariante
    ''' </summary>
    ''' <value>Período que se recupera</value>
    ''' <returns>Valor del campo correspondiente al período solicitado</returns>
    Default Public ReadOnly Property Periodo(ByVal index As Integer) As Double
        Get
            ' Valid indices run from 1 to NumPeriodos. Index 0 is stored but rejected here.
            If index > 0 And index <= NumPeriodos Then

                Periodo = mvarPeriodos(index)
            Else
                Throw New IndexOutOfRangeException("From Periodo")
            End If
        End Get

    End Property

    Public Sub SetFTValue( _
                ByVal iTipo As Integer, _
                ByVal iNivel As Integer, _
                ByVal iPeriodo As Integer, _
                ByVal z As Double)

        If iTipo < 1 Or iTipo > NumTiposSismo Then Throw New IndexOutOfRangeException
        If iNivel < 1 Or iNivel > NumNiveles Then Throw New IndexOutOfRangeException
        If iPeriodo < 1 Or iPeriodo > NumPeriodos Then Throw New IndexOutOfRangeException

        ' The value is narrowed to Single, so the Double passed in loses precision.
        mvarFT(iTipo, iNivel, iPeriodo) = CSng(z)

    End Sub

    Public Function GetFTValue( _
                ByVal iTipo As Integer, _
                ByVal iNivel As Integer, _
                ByVal iPeriodo As Integer) As Single
        ' Value to 3D variable mus be a single type variable.
        If iTipo < 1 Or iTipo > NumTiposSismo Then Throw New IndexOutOfRangeException
        If iNivel < 1 Or iNivel > NumNiveles Then Throw New IndexOutOfRangeException
        If iPeriodo < 1 Or iPeriodo > NumPeriodos Then Throw New IndexOutOfRangeException
        GetFTValue = mvarFT(iTipo, iNivel, iPeriodo)

    End Function

    ''' <summary>Vuelve todas las FT iguales a la unidad</summary>
    Public Sub HazUnitaria()
        Dim i As Integer, j As Integer, k As Integer

        ' Index 0 cells are set too, although no lookup reads them.
        For k = 0 To NumPeriodos
            For j = 0 To NumNiveles
                For i = 0 To NumTiposSismo
                    mvarFT(i, j, k) = 1
                Next
            Next
        Next
    End Sub
    ''' <summary>Vuelve todas las FT iguales a cero
    ''' </summary>
    ''' <remarks>El uso principal es para acumular las FT de varios orígenes en una sola</remarks>
    Public Sub HazNula()
        Dim i As Integer, j As Integer, k As Integer

        For k = 0 To NumPeriodos
            For j = 0 To NumNiveles
                For i = 0 To NumTiposSismo
                    mvarFT(i, j, k) = 0
                Next
            Next
        Next
    End Sub
    Public Sub Iguala(ByVal ES As FTSitioSismo)
        Dim i2 As Integer, k2 As Integer, j2 As Integer, i1 As Integer

        ' Arrays are copied element by element, so later changes to ES do not reach this
        ' object. TipoDeSuelo is not copied and keeps its present value.
        mvarTs = ES.mvarTs
        ReDim mvarFT(ES.NumTiposSismo, ES.NumNiveles, ES.NumPeriodos)
        For k2 = 0 To ES.NumPeriodos
            For j2 = 0 To ES.NumNiveles
                For i2 = 0 To ES.NumTiposSismo
                    mvarFT(i2, j2, k2) = ES.mvarFT(i2, j2, k2)
                Next
            Next
        Next


        ReDim mvarAcel(ES.NumNiveles)
        For i1 = 0 To ES.NumNiveles
            mvarAcel(i1) = ES.mvarAcel(i1)
        Next

        ReDim mvarPeriodos(ES.NumPeriodos)
        For i1 = 0 To ES.NumPeriodos
            mvarPeriodos(i1) = ES.mvarPeriodos(i1)
        Next
    End Sub
    ''' <summary>Proporciona la amplificación respecto a la intensidad básica
    ''' </summary>
    ''' <param name="JPeriodo">Periodo para el que se pide (1..NumPeriodos)</param>
    ''' <param name="nivelAceleracion">Nivel de aceleración de roca básica para el cual se pide la 
    ''' aceleración</param>
    ''' <param name="TipoSismo">Valor del TipoSismo para la FT requerida, con 0 para el promedio 
    ''' de todos los tipos</param>
    ''' <returns>La amplificación</returns>
    Public Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0, Optional ByVal TipoSismo As Integer = 0) As Double Implements IREfectosSitio.GetAmplitude

        Dim i1 As Integer, i2 As Integer, jmin As Integer, jmax As Integer

        ' Type 0 averages over types 1 to NumTiposSismo. Any other value selects that one
        ' type, and an out-of-range type raises IndexOutOfRangeException at the array access.
        If TipoSismo = 0 Then
            i1 = 1 : i2 = NumTiposSismo
        Else
            i1 = TipoSismo : i2 = TipoSismo
        End If
        If NumNiveles = 1 Then
            jmin = 1
            jmax = 1
        Else

            ' Levels outside the table are clamped to the first or last level, with no
            ' extrapolation.
            Select Case nivelAceleracion
                Case Is <= mvarAcel(1)
                    jmin = 1
                    jmax = 1
                Case Is >= mvarAcel(NumNiveles)
                    jmin = NumNiveles
                    jmax = NumNiveles
                Case Else
                    For j = 1 To NumNiveles - 1
                        ' A value equal to a level falls in the interval below it with weight
                        ' 1 on the upper end, which gives the same result as that level.
                        If nivelAceleracion > mvarAcel(j) And nivelAceleracion <= mvarAcel(j + 1) Then
                            jmin = j
                            jmax = jmin + 1
                            Exit For
                        End If
                    Next
            End Select
        End If
        If jmin = jmax Then
            GetAmplitude = 0
            For i = i1 To i2
                ' JPeriodo is used directly as the period index, from 1 to NumPeriodos.
                GetAmplitude = GetAmplitude + mvarFT(i, jmax, JPeriodo)
            Next
            ' The sum is divided by the number of types added, so type 0 gives a plain mean.
            Return GetAmplitude / (i2 - i1 + 1)
        Else
            ' Coeficiente de ponderación de jmax
            Dim w As Double = (nivelAceleracion - mvarAcel(jmin)) / (mvarAcel(jmax) - mvarAcel(jmin))
            ' For example, levels 0.1 and 0.3 with nivelAceleracion = 0.15 give w = 0.25. The
            ' result is then 0.75 of the lower curve plus 0.25 of the upper one, averaged over
            ' the chosen types.
            Dim wmin = 1 - w
            Dim vmin As Double
            Dim vmax As Double
            GetAmplitude = 0.0
            For i = i1 To i2
                vmin = mvarFT(i, jmin, JPeriodo)
                vmax = mvarFT(i, jmax, JPeriodo)
                GetAmplitude = GetAmplitude + wmin * vmin + w * vmax
            Next
            Return GetAmplitude / (i2 - i1 + 1)
        End If

    End Function

    ''' <summary>
    ''' Rellena un objeto FT siguiendo los criterios de utilizar
    ''' bajos factores de amplificación en roca y fijando factores
    ''' unitarios en suelo europeo; los datos pueden hacerse 
    ''' arriana
    ''' </summary>
    ''' <param name="Suelo">Tipo de suelo que se emplea</param>
    ''' <param name="Testr">Para indicar los períodos solicitados</param>
    ''' <returns> Funciones de transferencia de sitio</returns>
    ''' <remarks>Códigos de salida para el parámetro Suelo. 
    ''' 0 - Desconocido (se emplean los valores de Roca)
    ''' 1 - Unitarios. No se hace nada, ya que el objeto ya puede salir uson distintota 
    ''' de roca
    ''' 2 - Suelo europeo: según CEN 2002, ponemos la misma FT para todos los niveles de 
    '''     aceleración
    ''' 3, 4 - Roca, ISC y México
    ''' </remarks>
    Public Shared Function FTFuera( _
                            ByVal Suelo As Byte, _
                            ByVal Testr() As Double _
                            ) As FTSitioSismo
        Dim i As Integer, j As Integer, k As Integer
        ' Upper bound 1 gives exactly one acceleration level, so with one type there is a
        ' single value per period.
        Dim Testr2() As Double = {0.0, 1.0}

        ' Testr follows the same convention: element 0 is ignored and periods 1 to
        ' UBound(Testr) are filled.
        Dim reply = New FTSitioSismo(1, Testr2, Testr)

        '   Tabla 13.1 del WELTEZO1, o tablas 26.11.1 de la ISC
        '   y tablas 26.11.6-2 de la IRC
        Select Case Suelo

            Case 1
                ' Todas las FT unitarias
                reply.HazUnitaria()
                reply.mvarSuelo = 1

            Case 2
                ' Suelo europeo. Ponemos todos los FT iguales
                For k = 1 To reply.NumPeriodos
                    For j = 1 To reply.NumNiveles
                        For i = 1 To reply.NumTiposSismo
                            ' At period 0 this evaluates to 1.0 / 1.0 / (1.0 / 1.0) = 1.
                            reply.mvarFT(i, j, k) = CSng( _
                                        (1.0 + 23.0 * (reply.mvarPeriodos(k) ^ 1.8)) _
                                            / (1.0 + 22.0 * (reply.mvarPeriodos(k) ^ 3.35)) _
                                                / ((1.0 + 25 * reply.mvarPeriodos(k) ^ 1.5) _
                                                    / (1.00 + 35.0 * reply.mvarPeriodos(k) ^ 2.94)))
                        Next
                    Next
                Next
                reply.mvarSuelo = 2
            Case 0, 3, 4
                ' Roca, o sin definir suelo
                For k = 1 To reply.NumPeriodos
                    For j = 1 To reply.NumNiveles
                        For i = 1 To reply.NumTiposSismo
                            ' At period 0 this gives 0.9, which the final pass raises to 1.
                            reply.mvarFT(i, j, k) = CSng( _
                                        (0.9 + 8.6 * (reply.mvarPeriodos(k) ^ 1.2)) _
                                            / (1.0 + 5.0 * (reply.mvarPeriodos(k) ^ 2.8)) _
                                                / ((1.0 + 25 * reply.mvarPeriodos(k) ^ 1.5) _
                                                    / (1.00 + 35.0 * reply.mvarPeriodos(k) ^ 2.94)))
                        Next
                    Next
                    reply.mvarSuelo = 3
                Next
        End Select

        ' Las reduciones solo aplican una vez
        For k = 1 To reply.NumPeriodos
            For j = 1 To reply.NumNiveles
                For i = 1 To reply.NumTiposSismo
                    ' Every amplification is floored at 1, so the result never deamplifies. A
                    ' soil code outside 0 to 4 leaves the zeros from construction, and this
                    ' pass turns them into ones.
                    If reply.mvarFT(i, j, k) < 1 Then reply.mvarFT(i, j, k) = 1
                Next
            Next
        Next

        Return reply

    End Function

    ''' <summary>
    ''' Acceder a los períodos del espectro de respuesta, que son
    ''' constantes para todos los puntos
    ''' </summary>
    ''' <remarks>Se realiza en dos momentos. Primero se iguala el tamaño
    ''' y después se cargan en orden los valores de los períodos.
    ''' Valor input: primer período. Valor output: período i-ésimo
    ''' </remarks>
    Public Property PeriodosXml() As Double()
        Get
            ' This returns the internal array itself, so any writes by the caller change this
            ' object.
            Return mvarPeriodos
        End Get
        Set(ByVal value As Double())
            ' Only the period values are replaced. The curve array keeps its size, and
            ' NumPeriodos still reports that size.
            ReDim mvarPeriodos(UBound(value))
            Dim i1 As Integer
            For i1 = 0 To UBound(value)
                mvarPeriodos(i1) = value(i1)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Acceder a las aceleraciones del espectro de respuesta, que son
    ''' constantes para todos los puntos
    ''' </summary>
    ''' <remarks>El mismo comentario que para Períodos</remarks>
    Public Property NivelesXml() As Double()
        Get
            Return mvarAcel
        End Get
        Set(ByVal value As Double())
            ReDim mvarAcel(UBound(value))
            Dim i1 As Integer
            For i1 = 0 To UBound(value)
                mvarAcel(i1) = value(i1)
            Next
        End Set
    End Property

    ''' <summary>Manejar las curvas de amplificación para cada aceleración y
    ''' tipo de sismo como Property para permitir su manejo en XML</summary>
    Public Property CurvasAmplificacion() As List(Of FTSimple)
        Get
            ' One entry is made per type and level pair. Amplificacion(0) stays 0, and periods
            ' start at index 1.
            Dim reply As New List(Of FTSimple)
            Dim i1 As Integer, i2 As Integer
            Dim A As FTSimple
            For i1 = 1 To NumTiposSismo
                For i2 = 1 To NumNiveles
                    A = New FTSimple()
                    A.IDTipoSismo = i1
                    A.IDNivelAceleracion = i2
                    ReDim A.Amplificacion(NumPeriodos)
                    For i3 = 1 To NumPeriodos
                        A.Amplificacion(i3) = mvarFT(i1, i2, i3)
                    Next
                    reply.Add(A)
                Next
            Next
            Return reply
        End Get
        Set(ByVal value As List(Of FTSimple))
            Dim maxTipoSismo As Integer = 0
            Dim A As FTSimple
            For Each A In value
                maxTipoSismo = Math.Max(maxTipoSismo, A.IDTipoSismo)
            Next
            ' Only the type dimension comes from the list. Levels and periods take the sizes of
            ' NivelesXml and PeriodosXml, which must be set first, and all previous values are
            ' discarded.
            ReDim mvarFT(maxTipoSismo, UBound(mvarAcel), UBound(mvarPeriodos))
            Dim cubo(maxTipoSismo, NumNiveles, NumPeriodos) As Boolean
            Dim ii As Integer, jj As Integer, kk As Integer
            For ii = 1 To NumTiposSismo
                For jj = 1 To NumNiveles
                    For kk = 1 To NumPeriodos
                        cubo(ii, jj, kk) = False
                    Next
                Next
            Next
            For Each A In value
                ' Entries with levels or types beyond the current sizes are skipped, and so
                ' are periods beyond NumPeriodos. With duplicate entries, the last one wins.
                If A.IDNivelAceleracion <= NumNiveles And A.IDTipoSismo <= NumTiposSismo Then
                    For kk = 1 To A.NumPeriodos
                        If kk <= NumPeriodos Then
                            mvarFT(A.IDTipoSismo, A.IDNivelAceleracion, kk) = CSng(A.Amplificacion(kk))
                            cubo(A.IDTipoSismo, A.IDNivelAceleracion, kk) = True
                        End If
                    Next
                End If
            Next
            ' Every cell from index 1 in all three dimensions must have been given. The array
            ' has already been replaced when this exception is raised.
            For ii = 1 To NumTiposSismo
                For jj = 1 To NumNiveles
                    For kk = 1 To NumPeriodos
                        If Not cubo(ii, jj, kk) Then
                            Throw New Exception("No se han dado todos los elementos en una FT por puntos")
                        End If
                    Next
                Next
            Next
        End Set
    End Property
End Class

''' <summary>Almacena las amplificaciones para un tipo de sismo y un nivel de aceleración</summary>
<CLSCompliant(True)> _
Public Class FTSimple
    Public IDTipoSismo As Integer = 1
    Public IDNivelAceleracion As Integer = 1
    Public Amplificacion() As Double
    ''' <summary>Número de períodos, tanto en períodos de retorno como espaciales</summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            ' Same convention as FTSitioSismo: index 0 is not counted.
            If Amplificacion Is Nothing Then Return 0
            Return UBound(Amplificacion)
        End Get
    End Property

End Class
