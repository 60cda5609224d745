''' <summary>
''' Clase para definir rango de ips
''' </summary>
Public Class clsIpRange
    Dim _Prefijo As String 'e.j. 192.168.1
    Dim _Desde As Long 'e.j. 1
    Dim _Hasta As Long 'e.j. 255

    Public ReadOnly Property Prefijo
        Get
            Return _Prefijo
        End Get
    End Property
    Public ReadOnly Property Desde
        Get
            Return _Desde
        End Get
    End Property
    Public ReadOnly Property Hasta
        Get
            Return _Hasta
        End Get
    End Property

    ''' <summary>
    ''' The defaults cover 1 to 255, and both bounds are stored exactly as given, with no check of
    ''' their order or range.
    ''' </summary>
    Public Sub New(ByVal sPrefijo As String, Optional ByVal Desde As Long = 1, Optional ByVal Hasta As Long = 255)
        _Prefijo = sPrefijo
        _Desde = Desde
        _Hasta = Hasta
        ' A missing trailing dot is added, so "192.168.1" is stored as "192.168.1." while
        ' "10.0.0." stays unchanged.
        If Not _Prefijo.EndsWith(".") Then _Prefijo &= "."
    End Sub
End Class
