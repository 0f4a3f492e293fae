' Groups twenty-one public Double fields in one Friend value type, so assigning a Parametros
' copies every field and new instances start at zero.
#Region "Estructura Parametros"

Friend Structure Parametros

    Public fi As Double
    Public nu As Double
    Public a, b As Double
    Public A1, A2, J2, J4, J6 As Double
    Public alfa, beta, gama As Double
    Public lambda, deltalambda As Double
    Public zeta, eta, tau, xi As Double
    Public SenHxi, Bfi As Double
    Public fi_final As Double

End Structure

#End Region
