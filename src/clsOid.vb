''' <summary>
''' Un OID de la base de sistema, con el factor por el que se multiplica su lectura
''' </summary>
Public Class clsOid

    ''' <summary>
    ''' Clase de OID: cada valor es el id de oidclasses que siembra CreateSystemDatabase
    ''' </summary>
    Public Enum tipoOid
        toGenerico = 0
        toNroDeSerie = 1
        toModelo = 2
        toDuplex = 3
        toTPC = 4
        toColores = 5
        toMarca = 6
    End Enum

    Public ID As Long
    Public OID As String
    Public Factor As Long

    Public Sub New(ByVal ID As Long, ByVal OID As String, ByVal Nombre As String, ByVal Factor As Long, ByVal Tipo As tipoOid)
        Me.ID = ID
        Me.OID = OID
        Me.Factor = Factor
    End Sub
End Class
