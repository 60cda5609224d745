''' <summary>
''' Máquina del parque: el dispositivo con los datos de su registro en la base de sistema.
''' ID 0 indica un número de serie que no está registrado.
''' </summary>
Public Class clsMaquina
    Inherits clsDevice

    Public ID As Long
    Public idArticulo As Long
    Public idGrupoEmpresario As Long
    Public idEmpresa As Long
    Public Colores As Long
    Public Mask As String = ""
    Public Gateway As String = ""
    Public Marca As String = ""
    Public Estado As Boolean
    Public Duplex As Boolean

    Public Sub New(ByVal ID As Long, ByVal SN As String)
        MyBase.New(SN)
        Me.ID = ID
    End Sub
End Class
