''' <summary>
''' Supplies fixed user-facing message and label strings in Spanish or English. Every property works
''' the same way: it reads My.Application.UICulture on each access, keeps the first two characters
''' of its IETF tag and returns the Spanish text when they are "es", and the English text otherwise.
''' Nothing is cached or stored, so the language follows whatever UI culture is current at the
''' moment of the call, and any instance gives the same results. Two properties also take arguments
''' that are spliced into the text: the default indexed ErrorPolygon and ErrorSection.
''' </summary>
Public Class RecursosIdiomas

    Public ReadOnly Property ErrorNx() As String
        'LABEL para mensaje de error
        Get
            ' Mid counts from 1, so Mid(tag, 1, 2) takes the language subtag: "es-MX" and "es-ES"
            ' both yield "es" and get Spanish, while "en-US" yields "en" and falls to Case Else.
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Nx incorrecto"
                Case Else
                    Return "Incorrect Nx"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same shape as ErrorNx and differs only in naming Ny in the text.
    ''' </summary>
    Public ReadOnly Property ErrorNy() As String
        'LABEL para mensaje de error
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Ny incorrecto"
                Case Else
                    Return "Incorrect Ny"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Message naming the geometry file pattern; the plan and flow messages below follow the same
    ''' form, each with its own pattern.
    ''' </summary>
    Public ReadOnly Property InexistentGeometry() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "No existe archivo de geometría (*.g*)"

                Case Else
                    Return "Geometry file (*.g*) does not exist"
            End Select
        End Get
    End Property

    Public ReadOnly Property InexistentPlan() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "No existe archivo de planes de gasto (*.p*)"

                Case Else
                    Return "Plan file (*.p*) does not exist"
            End Select
        End Get
    End Property

    Public ReadOnly Property InexistentFlow() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "No existe archivo de gasto estacionario (*.f*)"

                Case Else
                    Return "Flow file (*.f*) does not exist"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' North and South are separate localized hemisphere words, and InvalidHemis below is the
    ''' matching error text.
    ''' </summary>
    Public ReadOnly Property North() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Norte"

                Case Else
                    Return "North"
            End Select
        End Get
    End Property


    Public ReadOnly Property South() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Sur"
                Case Else
                    Return "South"
            End Select
        End Get
    End Property

    Public ReadOnly Property InvalidHemis() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Hemisferio no válido"
                Case Else
                    Return "Invalid hemisphere"
            End Select
        End Get
    End Property


    Public ReadOnly Property InvalidZoneUTM() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Zona UTM no válido"
                Case Else
                    Return "Invalid UTM zone"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Status text returned when a project is used before being set up.
    ''' </summary>
    Public ReadOnly Property ProjectNotInitiated() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "No se ha inicializado el proyecto"
                Case Else
                    Return "The project have not been initiated"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' LabelHECRASBegins and LabelHECRASEnds form a start and finish pair of status texts, and only
    ''' the start text ends with an ellipsis.
    ''' </summary>
    Public ReadOnly Property LabelHECRASBegins() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Inicia ejecución HEC-RAS..."
                Case Else
                    Return "Initiating HEC-RAS execution..."
            End Select
        End Get
    End Property
    Public ReadOnly Property LabelHECRASEnds() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Finaliza ejecución HEC-RAS"
                Case Else
                    Return "HEC-RAS execution finished"
            End Select
        End Get
    End Property

    Public ReadOnly Property ErrorSteadyFlowAnalysis() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Error en el análisis de flujo estacionario"
                Case Else
                    Return "Error in steady flow analysis"
            End Select
        End Get
    End Property


    ''' <summary>
    ''' Pairs with LabelExtractingResultsEnds further down.
    ''' </summary>
    Public ReadOnly Property LabelExtractingResults() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Extrayendo resultados..."
                Case Else
                    Return "Extracting results..."
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Default makes this the class indexer: for an instance r, r("P1") is the same as
    ''' r.ErrorPolygon("P1"), giving "Error, the polygon P1 is complex" under an English culture. ID
    ''' is inserted unchanged, with one space on each side.
    ''' </summary>
    Default Public ReadOnly Property ErrorPolygon(ByVal ID As String) As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Error, el polígono " & ID & " es complejo"
                Case Else
                    Return "Error, the polygon " & ID & " is complex"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Failure counterpart of the two extraction labels, and it adds a prompt to verify the model.
    ''' </summary>
    Public ReadOnly Property ErrorExtractingResults() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Error al extraer resultados del HEC-RAS. Verificar modelo"
                Case Else
                    Return "Error extracting results from HEC-RAS. Verify model"
            End Select
        End Get
    End Property


    Public ReadOnly Property LabelExtractingResultsEnds() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Extracción de resultados terminada"
                Case Else
                    Return "Extracting results finished"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Both texts end with a space, so a scenario name can be appended directly: "Creating scenario
    ''' " &amp; "S1" gives "Creating scenario S1".
    ''' </summary>
    Public ReadOnly Property LabelCreatingScenario() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Creando escenario "
                Case Else
                    Return "Creating scenario "
            End Select
        End Get
    End Property

    Public ReadOnly Property LabelAMECreated() As String
        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "AME creado"
                Case Else
                    Return "AME created "
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This is not the default property, so it must be called by name. The arguments are
    ''' concatenated in order, so ErrorSection("1", "2", "P") gives "Verify sections 1 and 2-
    ''' Polygon P is complex", with no space before the hyphen and two after it.
    ''' </summary>
    Public ReadOnly Property ErrorSection(ByVal IDsec1 As String, ByVal IDsec2 As String, ByVal IDpol As String) As String

        Get
            Select Case Mid(My.Application.UICulture.IetfLanguageTag, 1, 2)
                Case "es"
                    Return "Verificar seccciones " & IDsec1 & " y " & IDsec2 & "-  Polígono " & IDpol & " es complejo"
                Case Else
                    Return "Verify sections " & IDsec1 & " and " & IDsec2 & "-  Polygon " & IDpol & " is complex"
            End Select
        End Get

    End Property

End Class
