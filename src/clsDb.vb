Public Class clsDb
    ''' <summary>
    ''' Estado de un dispositivo
    ''' </summary>
    Public Enum Devices_State
        Desconocido
    End Enum
End Class
