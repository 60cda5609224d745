''' <summary>
''' Holds one device's identifying and status values in private fields, each read and written
''' through a matching property. The constructor sets every field that a property exposes, so
''' reading a property before any assignment gives an empty string, zero, False or the Desconocido
''' state rather than Nothing, when no arguments are passed.
''' </summary>
Public Class clsDevice
    Private _SN As String
    Private _IP As String
    Private _Model As String
    Private _Proveedor As String
    Private _IdEstado As Long
    Private _Accesible As Boolean

    Private _LastTPC As Long

    Private _idTrabajo As Long
    Private _Posicion As Long
    Private _Observaciones As String
    ''' <summary>
    ''' These properties declare no type, so they are Object; each setter converts the assigned
    ''' value to its backing field's type.
    ''' </summary>
    Public Property SN
        Get
            Return Me._SN
        End Get
        Set(value)
            Me._SN = value
        End Set
    End Property
    Public Property IP
        Get
            Return Me._IP
        End Get
        Set(value)
            Me._IP = value
        End Set
    End Property
    Public Property Model
        Get
            Return Me._Model
        End Get
        Set(value)
            Me._Model = value
        End Set
    End Property
    Public Property Proveedor
        Get
            Return Me._Proveedor
        End Get
        Set(value)
            Me._Proveedor = value
        End Set
    End Property
    Public Property Accesible
        Get
            Return Me._Accesible
        End Get
        Set(value)
            Me._Accesible = value
        End Set
    End Property
    Public Property IdEstado
        Get
            Return Me._IdEstado
        End Get
        Set(value)
            Me._IdEstado = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the _LastTPC field under a shorter public name.
    ''' </summary>
    Public Property TPC
        Get
            Return Me._LastTPC
        End Get
        Set(value)
            Me._LastTPC = value
        End Set
    End Property
    Public Property Observaciones
        Get
            Return Me._Observaciones
        End Get
        Set(value)
            Me._Observaciones = value
        End Set
    End Property
    ''' <summary>
    ''' Every argument is optional, so New() gives empty serial, address and model.
    ''' </summary>
    Public Sub New(Optional sSN As String = "", Optional sIP As String = "", Optional sModel As String = "")
        Me._IP = sIP
        Me._Model = sModel
        Me._SN = sSN
        Me._Proveedor = ""
        Me._IdEstado = clsDb.Devices_State.Desconocido
        ' A new device counts as not accessible, with TPC zero, until a caller sets otherwise.
        Me._Accesible = False
        Me._LastTPC = 0
        Me._Observaciones = ""
    End Sub

End Class
