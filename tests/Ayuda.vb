Imports System.Data.SQLite
Imports System.Reflection

' Todas las pruebas comparten My.Settings: no corren en paralelo.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Carpeta, configuración y bases de cada prueba, y acceso a las bases por SQL con parámetros.
''' </summary>
Module Ayuda

    ''' <summary>Carpeta de los servidores de la central que levanta stubs/standins.sh</summary>
    Public ReadOnly Central As String = If(Environment.GetEnvironmentVariable("EVNEVEX_CENTRAL"), "/var/lib/evnevex/central")

    Public ReadOnly Property Cfg As Global.EvneVex.My.MySettings
        Get
            Return Global.EvneVex.My.MySettings.Default
        End Get
    End Property

    Public Carpeta As String

    ''' <summary>
    ''' Vuelve a la configuración de EvneVex.exe.config (que se copia como la de las pruebas: el
    ''' runner corre sin AppDomain propio, para que el servicio encuentre su ensamblado de entrada)
    ''' y lleva logs y bases a una carpeta nueva.
    ''' </summary>
    Public Sub NuevaCarpeta()
        For Each s In XDocument.Load(GetType(Ayuda).Assembly.Location & ".config").Descendants("setting")
            Cfg(s.@name) = s.<value>.Value
        Next
        Carpeta = Path.Combine(Path.GetTempPath, "evnevex-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Carpeta)
        For Each par In {"logFullPath:EvneVex.log", "sysLogFullPath:EvneVexSys.log", "countersFullPath:counters",
                         "sysDbFullPath:System.db", "clientDbFullPath:Client.db", "insumosDbFullPath:Insumos.db"}
            Cfg(par.Split(":")(0)) = Path.Combine(Carpeta, par.Split(":")(1))
        Next
        Cfg("connStringSystem") = "Data Source=" & Cfg.sysDbFullPath & ";Version=3;"
        Cfg("connStringClient") = "Data Source=" & Cfg.clientDbFullPath & ";Version=3;"
        Cfg("connStringInsumos") = "Data Source=" & Cfg.insumosDbFullPath & ";Version=3;"
    End Sub

    Public Function Leer(ByVal archivo As String) As String
        Return If(File.Exists(archivo), File.ReadAllText(archivo), "")
    End Function

    Public Sub Exec(ByVal db As String, ByVal sql As String, ByVal ParamArray valores() As Object)
        Filas(db, sql, valores)
    End Sub

    ''' <summary>Cada fila, con sus columnas unidas por "|"</summary>
    Public Function Filas(ByVal db As String, ByVal sql As String, ByVal ParamArray valores() As Object) As List(Of String)
        Dim lista As New List(Of String)
        Using cn As New SQLiteConnection("Data Source=" & db & ";Version=3;")
            cn.Open()
            Using cm = cn.CreateCommand
                cm.CommandText = sql
                For i As Integer = 0 To valores.Length - 1
                    cm.Parameters.AddWithValue("@p" & i, valores(i))
                Next
                Using rs = cm.ExecuteReader
                    While rs.Read
                        Dim cols As New List(Of String)
                        For c As Integer = 0 To rs.FieldCount - 1
                            cols.Add(rs(c).ToString)
                        Next
                        lista.Add(String.Join("|", cols))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Da de alta la impresora A de los stand-ins (serie LXA0001, artículo 1, cliente 1, grupo 1)
    ''' en la base de sistema, con las clases de contador y las consultas indicadas como
    ''' (oid, factor, clase).
    ''' </summary>
    Public Sub RegistrarImpresoraA(ByVal clases() As Integer, ByVal ParamArray consultas()() As Integer)
        Dim db = Cfg.sysDbFullPath
        Exec(db, "INSERT INTO econgroups VALUES (1, @p0, 1, '2026-01-01', 'prueba')", "Grupo")
        Exec(db, "INSERT INTO clients VALUES (1, 1, @p0, @p0, '0', 1, '2026-01-01', 'prueba')", "Cliente")
        Exec(db, "INSERT INTO articles VALUES (1, @p0, 1)", "Lexmark CX725")
        Exec(db, "INSERT INTO machines VALUES (1, @p0, 1, 1, 1, 1, @p1, '', '', 1, '2026-01-01', 'prueba')", "LXA0001", "127.0.0.2")
        For Each c In clases
            Exec(db, "INSERT INTO machine_counterclasses (machine_id, counterclass_id) VALUES (1, @p0)", c)
        Next
        For Each q In consultas
            Exec(db, "INSERT INTO consultas (article_id, duplex, oid_id, factor, counterclass_id) VALUES (1, 1, @p0, @p1, @p2)", q(0), q(1), q(2))
        Next
    End Sub

    Public Sub Procesar(ByVal ip As String)
        With New Global.EvneVex.clsIPCheckSnmpSharpNet
            .IP = ip
            .ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver1
            .SnmpGetTimeout = 2000
            .Communities = {"public"}
            .Procesar()
        End With
    End Sub

End Module

''' <summary>
''' El servicio, con OnStart y OnStop a mano y su temporizador detenido tras cada paso.
''' </summary>
Class ServicioPrueba
    Inherits Global.EvneVex.EvneVex

    ''' <summary>OnStart; devuelve si dejó el temporizador en marcha</summary>
    Public Function Iniciar() As Boolean
        OnStart(Nothing)
        Iniciar = Temporizador.Enabled
        Temporizador.Enabled = False
    End Function

    Public Sub Detener()
        OnStop()
    End Sub

    Public ReadOnly Property Temporizador As System.Timers.Timer
        Get
            Return Campo("timerBroadcast")
        End Get
    End Property

    Public Property Campo(ByVal nombre As String) As Object
        Get
            Return GetType(Global.EvneVex.EvneVex).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
        End Get
        Set(value As Object)
            GetType(Global.EvneVex.EvneVex).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Me, value)
        End Set
    End Property

    ''' <summary>Un disparo del temporizador, como el que programa OnStart</summary>
    Public Sub Tick()
        GetType(Global.EvneVex.EvneVex).GetMethod("timerBroadcast_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Me, {Nothing, Nothing})
        Temporizador.Enabled = False
    End Sub

End Class
