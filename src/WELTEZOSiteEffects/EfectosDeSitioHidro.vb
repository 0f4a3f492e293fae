<Global.System.CLSCompliant(True)> _
Public Class EfectosDeSitioHidro
    Public FE As Byte
    Public FR As Byte
    ''' <summary>
    ''' Copies both byte values from EH into this instance; passing Nothing throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub Iguala(ByVal EH As EfectosDeSitioHidro)
        FE = EH.FE
        FR = EH.FR
    End Sub
    ''' <summary>
    ''' Any Byte value from 0 to 255 is stored unchecked.
    ''' </summary>
    Public Sub New(ByVal Exposicion As Byte, ByVal Rugosidad As Byte)
        FE = Exposicion
        FR = Rugosidad
    End Sub
End Class
