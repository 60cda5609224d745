Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.ServiceProcess
Imports SnmpSharpNet
Imports System.IO
Imports System.Data.SQLite
Imports System.Threading
Imports System.Net.Security   ' SslPolicyErrors
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression

Public Class EvneVex

    ''' <summary>
    ''' Holds the IP address strings to query in the current cycle; UpdateDevices clears it and
    ''' refills it from the configured ranges before dispatching checks.
    ''' </summary>
    Public Devices As New Collection
    ''' <summary>
    ''' Drives the whole schedule; each tick handler disables it on entry and re-enables it with a
    ''' new interval, so ticks do not overlap.
    ''' </summary>
    Private timerBroadcast As New System.Timers.Timer
    ''' <summary>
    ''' Only used to build the "minutes remaining" log message in timerBroadcast_Tick.
    ''' </summary>
    Private minutosFaltantes As Long

    ''' <summary>
    ''' Day of the month (Day(Now)) last seen by the tick handler; the starting value 0 never equals
    ''' a real day, so the first enabled tick takes the new-day branch.
    ''' </summary>
    Private diaUltimaActualizacion As Long = 0
    ''' <summary>
    ''' Cycles completed since the current day began; compared against _checkTimesByDay to stop
    ''' further cycles once the daily quota is met.
    ''' </summary>
    Private actualizacionesHechasHoy As Long = 0

    ' Minutos desde el ultimo ciclo de actualizaciones. Se usa para saber cuando ejecutar el proximo ciclo.
    ' Se inicializa con el valor de _timeBetweenAttempts para que ejecute el proximo ciclo cuando se inicia el servicio
    Private minutosDesdeUltimaActualizacion As Long

    ' Variables a cargar desde el archivo de configuracion
    Private _timeBetweenAttempts As Long
    ''' <summary>
    ''' These fields are filled and clamped in OnStart and read by the tick handler, ParseIpRanges
    ''' consumers and the per-IP checkers.
    ''' </summary>
    Private _checkHourFrom As Long
    Private _checkMinutesFrom As Long
    Private _checkTimesByDay As Long
    Private _checkDays As String
    Private _smtp_timeout As Long
    Private _snmp_broadcast_timeout As Long
    Private _snmp_get_timeout As Long
    ''' <summary>
    ''' List of clsIpRange built by ParseIpRanges, one entry per third-octet value, walked by
    ''' UpdateDevices.
    ''' </summary>
    Private _ipRanges As Collection
    ''' <summary>
    ''' Every community string is handed to each per-IP checker; the list comes from splitting the
    ''' setting on commas.
    ''' </summary>
    Private _snmpCommunities() As String
    Private _protocolVersion As SnmpVersion
    ''' <summary>
    ''' Upper bound on concurrent checker threads, enforced by the wait loop in IPCheck against the
    ''' shared activeThreads counter.
    ''' </summary>
    Private _maxThreads As Integer

    Public Sub New()
        InitializeComponent()
    End Sub
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Keeps the timer off while settings are loaded; it is only armed at the end of OnStart,
        ' once every field has its value.
        timerBroadcast.Enabled = False
        Dim snmpProtocolVersion As String

        ' Val returns 0 for empty or non-numeric text, which falls to Case Else, so an unreadable
        ' setting still yields SNMP version 1 and a log message saying so.
        Select Case Val(My.Settings.snmpProtocolVersion)
            Case 1
                Me._protocolVersion = SnmpVersion.Ver1
                snmpProtocolVersion = "V1"
            Case 2
                Me._protocolVersion = SnmpVersion.Ver2
                snmpProtocolVersion = "V2"
            Case 3
                Me._protocolVersion = SnmpVersion.Ver3
                snmpProtocolVersion = "V3"
            Case Else
                Me._protocolVersion = SnmpVersion.Ver1
                snmpProtocolVersion = "Parámetro de configuración incorrecto. Se establece V1 por defecto."
        End Select

        ' Lower-cased here so the lower-case two-letter tokens searched in checkDay match whatever
        ' case the setting was written in.
        Me._checkDays = My.Settings.checkDays.Trim.ToLower
        ' Each numeric setting is clamped into a fixed range, e.g. an empty timeBetweenAttempts
        ' gives Val 0, then Max(Min(0,1440),15) = 15 minutes; a value of 5000 becomes 1440.
        Me._checkHourFrom = Math.Max(Math.Min(Val(My.Settings.checkHourFrom), 23), 0)
        Me._checkMinutesFrom = Math.Max(Math.Min(Val(My.Settings.checkMinutesFrom), 59), 0)
        Me._checkTimesByDay = Math.Max(Math.Min(Val(My.Settings.checkTimesByDay), 100), 1)
        Me._timeBetweenAttempts = Math.Max(Math.Min(Val(My.Settings.timeBetweenAttempts), 1440), 15)
        Me._smtp_timeout = Math.Max(Math.Min(Val(My.Settings.smtpTimeoutSecs), 2000), 1)
        Me._snmp_broadcast_timeout = Math.Max(Math.Min(Val(My.Settings.snmpBroadcastTimeout), 6000), 10)
        Me._snmp_get_timeout = Math.Max(Math.Min(Val(My.Settings.snmpGetTimeout), 6000), 10)
        Me._maxThreads = Math.Max(Math.Min(Val(My.Settings.maxThreads), 1024), 2)
        ' Only the whole string is trimmed, so each element keeps any spaces that surrounded it
        ' between commas.
        Me._snmpCommunities = My.Settings.snmpCommunity.Trim.Split(",")

        WriteSysLog("Servicio " & My.Application.Info.ProductName & " iniciado")
        WriteLog("CONFIG;-;Servicio " & My.Application.Info.ProductName & " iniciado", False)
        WriteLog("CONFIG;-;Versión del servicio: " & My.Application.Info.Version.ToString, False)
        WriteLog("HOST;-;HostName:" & Environment.MachineName, False)
        WriteLog("HOST;-;Sistema Operativo:" & My.Computer.Info.OSFullName, False)

        ' Logs only IPv4 addresses of this host; IPv6 entries returned by the lookup are skipped
        ' by the AddressFamily test.
        Dim hostEntry = Dns.GetHostEntry(Environment.MachineName)
        For Each ip As System.Net.IPAddress In hostEntry.AddressList
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                WriteLog("HOST;-;IP:" & ip.ToString(), False)
            End If
        Next

        WriteLog("CONFIG;-;ID Grupo Empresario: " & My.Settings.idGrupoEmpresario, False)
        WriteLog("CONFIG;-;BD System:" & GetConnectionString("System"), False)
        WriteLog("CONFIG;-;BD Client:" & GetConnectionString("Client"), False)
        WriteLog("CONFIG;-;----------", False)
        WriteLog("CONFIG;-;Persistir insumos: " & IIf(My.Settings.supplies = "1", "SI", "NO"), False)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO", False)
        WriteLog("CONFIG;-;----------", False)
        WriteLog("CONFIG;-;Versión del protocolo SNMP: " & snmpProtocolVersion, False)
        WriteLog("CONFIG;-;----------", False)
        WriteLog("CONFIG;-;Dias de actualizaciones: " & Me._checkDays & " ", False)
        WriteLog("CONFIG;-;   Nota: Indicar las primeras dos letras de cada dia en minusculas separadas por comas.", False)
        WriteLog("CONFIG;-;   Ejemplo: lu,ma,mi,ju,vi,sa,do", False)
        WriteLog("CONFIG;-;Hora inicio de actualizaciones: " & Format(Me._checkHourFrom) & ":" & Format(Me._checkMinutesFrom), False)
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 0 y 23 para la hora y entre 0 y 59 para los minutos", False)
        WriteLog("CONFIG;-;Tiempo entre actualizaciones: " & Format(Me._timeBetweenAttempts) & " minutos", False)
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 15 y 1440", False)
        WriteLog("CONFIG;-;Cantidad de actualizaciones diarias: " & Format(Me._checkTimesByDay), False)
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 1 y 100", False)
        WriteLog("CONFIG;-;----------", False)
        WriteLog("CONFIG;-;Persistir equipos desconocidos: " & IIf(My.Settings.persistUnknownDevices.Trim = "1", "SI", "NO"), False)
        WriteLog("CONFIG;-;----------", False)
        WriteLog("CONFIG;-;Detectar equipos haciendo broadcasting en la comunidad SNMP: " & My.Settings.snmpBroadcastByCommunity.Trim, False)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO", False)
        If My.Settings.snmpBroadcastByCommunity.Trim = "1" Then
            WriteLog("CONFIG;-;Puerto para broadcast (standard: 161): " & Format(My.Settings.snmpBroadcastPort), False)
            WriteLog("CONFIG;-;   Nota: El standard es '161'", False)
            WriteLog("CONFIG;-;Timeout para broadcast: " & Format(Me._snmp_broadcast_timeout), False)
            WriteLog("CONFIG;-;   Nota: Indicar un valor en ms entre 10 y 60000", False)
        End If
        WriteLog("CONFIG;-;Comunidades SNMP en las que se realizarán las búsquedas: ", False)
        For Each i In Me._snmpCommunities
            WriteLog("CONFIG;-;  " & i, False)
        Next
        WriteLog("CONFIG;-;   Nota: Normalmente es 'public'. Separar con ','. Ejemplo: 'public,monitoring'", False)
        WriteLog("CONFIG;-;Detectar equipos haciendo consultas por rangos de IPs: " & My.Settings.snmpBroadcastBySubnets.Trim, False)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO", False)
        If My.Settings.snmpBroadcastBySubnets.Trim = "1" Then
            WriteLog("CONFIG;-;Rangos a los que se consultará: " & My.Settings.subnetRanges.Trim, False)
            WriteLog("CONFIG;-;  Nota: indicar pares de IP (Desde-Hasta) pertenecientes a un mismo segmento separadas por comas.", False)
            WriteLog("CONFIG;-;  Ejemplo: 192.168.0.30 - 192.168.0.50, 192.168.10.200 - 192.168.10.250", False)
        End If
        ' Ranges are parsed whatever the snmpBroadcastBySubnets flag says; UpdateDevices only
        ' walks them when that flag is "1".
        Me._ipRanges = ParseIpRanges(My.Settings.subnetRanges)
        For Each i As clsIpRange In Me._ipRanges
            ' Shows each parsed range as prefix plus first and last host number, one line per
            ' third-octet value produced by ParseIpRanges.
            WriteLog("CONFIG;-;Rango: " & i.Prefijo & i.Desde & " - " & i.Prefijo & i.Hasta, False)
        Next
        WriteLog("CONFIG;-;Timeout para SNMP Get: " & Format(Me._snmp_get_timeout), False)
        WriteLog("CONFIG;-;   Nota: Indicar un valor en ms entre 10 y 60000", False)
        WriteLog("CONFIG;-;------------", False)
        WriteLog("CONFIG;-;Número máximo de threads: " & Format(Me._maxThreads), False)
        WriteLog("CONFIG;-;   Nota: Indicar un valor entero entre 2 y 1024", False)
        WriteLog("CONFIG;-;------------", False)


        WriteLog("CONFIG;-;Envío de mails: " & IIf(My.Settings.sendmailEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
        If My.Settings.sendmailEnable.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para envío de mail: ", False)
            WriteLog("CONFIG;-;  SMTP Server: " & My.Settings.smtpServer, False)
            WriteLog("CONFIG;-;  SMTP Port: " & My.Settings.smtpPort, False)
            WriteLog("CONFIG;-;  SMTP User: " & My.Settings.smtpUser, False)
            WriteLog("CONFIG;-;  SMTP Password: " & "**********", False)
            WriteLog("CONFIG;-;  SMTP SSL Enabled: " & IIf(My.Settings.smtpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
            WriteLog("CONFIG;-;  SMTP Timeout Seconds: " & Format(Me._smtp_timeout), False)
            WriteLog("CONFIG;-;    Nota: Indicar un tiempo entre 1 y 2000 segundos", False)
            WriteLog("CONFIG;-;  From: " & My.Settings.mailFrom, False)
            WriteLog("CONFIG;-;  To: " & My.Settings.mailTo, False)
            WriteLog("CONFIG;-;  Asunto: " & My.Settings.mailSubject, False)
            WriteLog("CONFIG;-;  Cuerpo: " & My.Settings.mailBody, False)
        End If
        WriteLog("CONFIG;-;-----------", False)

        WriteLog("CONFIG;-;Envío de archivos por FTP: " & IIf(My.Settings.sendftpEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
        If My.Settings.sendftpEnable.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para envío de archivos: ", False)
            WriteLog("CONFIG;-;  FTP Dir: " & My.Settings.ftpDir, False)
            WriteLog("CONFIG;-;  FTP User: " & My.Settings.ftpUser, False)
            WriteLog("CONFIG;-;  FTP Password: " & "**********", False)
            WriteLog("CONFIG;-;  FTP SSL Enabled: " & IIf(My.Settings.ftpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
            WriteLog("CONFIG;-;  FTP enviar logs: " & IIf(My.Settings.sendlogftpEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
        End If
        WriteLog("CONFIG;-;-----------", False)

        WriteLog("CONFIG;-;Actualización automática por FTP de datos de sistema: " & IIf(My.Settings.sysAutomaticUpdates.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
        If My.Settings.sysAutomaticUpdates.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para descarga de archivos: ", False)
            WriteLog("CONFIG;-;  FTP Remote file: " & My.Settings.sysRemoteFilename, False)
            WriteLog("CONFIG;-;  FTP User: " & My.Settings.sysUpdateFtpUser, False)
            WriteLog("CONFIG;-;  FTP Password: " & "**********", False)
            WriteLog("CONFIG;-;  FTP SSL Enabled: " & IIf(My.Settings.sysUpdateFtpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"), False)
        End If
        WriteLog("CONFIG;-;-----------", False)

        WriteLog("CONFIG;-;Log detallado: " & Format(My.Settings.logDetallado.Trim), False)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO", False)
        WriteLog("CONFIG;-;-----------", False)
        WriteLog("CONFIG;-;Configuracion SQLite", False)
        WriteLog("CONFIG;-;Cantidad de reintentos por bloqueos: " & Format(My.Settings.reintentos.Trim), False)
        WriteLog("CONFIG;-;Eliminar Duplicados: " & Format(My.Settings.eliminarDuplicados.Trim), False)
        WriteLog("CONFIG;-;Tiempo entre duplicados(minutos): " & Format(My.Settings.tiempoEntreDuplicados.Trim), False)
        WriteLog("CONFIG;-;Cantidad de dias para purgar los contadores: " & My.Settings.purgeDays.Trim, False)
        WriteLog("CONFIG;-;", False)

        ' Resets the schedule state: minutosDesdeUltimaActualizacion starts at the full interval
        ' so the first tick inside the allowed window runs a cycle at once instead of waiting.
        Me.diaUltimaActualizacion = 0
        Me.actualizacionesHechasHoy = 0
        Me.minutosDesdeUltimaActualizacion = _timeBetweenAttempts
        Me.minutosFaltantes = 0

        ' First tick comes 10 seconds after start; from then on the tick handler and Actualizar
        ' set the interval themselves.
        AddHandler timerBroadcast.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf Me.timerBroadcast_Tick)
        timerBroadcast.Interval = 10000
        timerBroadcast.Enabled = True
    End Sub
    Protected Overrides Sub OnStop()
        WriteSysLog("Servicio " & My.Application.Info.ProductName & " detenido")
        WriteLog("CONFIG;-;Servicio " & My.Application.Info.ProductName & " detenido", False)
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list of "from-to" IPv4 pairs into clsIpRange items; pairs that fail
    ''' validation are logged and skipped, so the result may be empty but is never Nothing.
    ''' </summary>
    Public Function ParseIpRanges(ByVal strIpRanges As String) As Collection
        Dim tmpIpRanges As New Collection
        Dim arrIpRanges() As String
        arrIpRanges = strIpRanges.Split(",")
        If arrIpRanges.Count > 0 Then
            For Each r As String In arrIpRanges
                Dim arrRange() As String
                ' A part without exactly one "-" yields a split count other than 2 and is dropped
                ' without any log line.
                arrRange = r.Split("-")
                If arrRange.Count = 2 Then
                    If Not SnmpSharpNet.IpAddress.IsIP(arrRange(0)) Then
                        WriteLog("CONFIG;-;Error 1: falló la interpretación del rango de IP:" & arrRange(0), False)
                    Else
                        If Not SnmpSharpNet.IpAddress.IsIP(arrRange(1)) Then
                            WriteLog("CONFIG;-;Error 1: falló la interpretación del rango de IP:" & arrRange(1), False)
                        Else
                            Dim arrIpSegmentFrom() As String
                            Dim arrIpSegmentTo() As String
                            arrIpSegmentFrom = arrRange(0).Trim.Split(".")
                            arrIpSegmentTo = arrRange(1).Trim.Split(".")
                            ' Both ends must have four octets and share the first two; the third
                            ' and fourth octets may differ and are handled by the loop below.
                            If arrIpSegmentFrom.Length = 4 AndAlso arrIpSegmentTo.Length = 4 AndAlso arrIpSegmentFrom(0) = arrIpSegmentTo(0) AndAlso arrIpSegmentFrom(1) = arrIpSegmentTo(1) Then
                                Dim rangoSegmento3Desde As Long = Val(arrIpSegmentFrom(2))
                                Dim rangoSegmento4Desde As Long = Val(arrIpSegmentFrom(3))
                                Dim rangoSegmento3Hasta As Long = Val(arrIpSegmentTo(2))
                                Dim rangoSegmento4Hasta As Long = Val(arrIpSegmentTo(3))
                                If (rangoSegmento3Desde >= 0) And (rangoSegmento3Hasta <= 255) And (rangoSegmento3Desde <= rangoSegmento3Hasta) And (rangoSegmento4Desde >= 0) And (rangoSegmento4Hasta <= 255) And (rangoSegmento4Desde <= rangoSegmento4Hasta) Then
                                    ' One clsIpRange per third-octet value; the prefix string
                                    ' passed is "a.b.i", the first three octets without a trailing
                                    ' dot.
                                    For i As Long = rangoSegmento3Desde To rangoSegmento3Hasta
                                        Dim prefijoIP As String = arrIpSegmentFrom(0) & "." & arrIpSegmentFrom(1) & "." & Format(i)
                                        Dim rango As New clsIpRange(prefijoIP, rangoSegmento4Desde, rangoSegmento4Hasta)
                                        tmpIpRanges.Add(rango)
                                    Next i
                                Else
                                    WriteLog("CONFIG;-;Error 1: falló la interpretación de los rangos de IPs:" & arrRange(0) & "-" & arrRange(1) & ". Ambos extremos del rango de IPs deben pertenecer al mismo segmento de red. Ejemplo 192.168.xxx.yyy-192.168.zzz.aaa", False)
                                End If
                            Else
                                WriteLog("CONFIG;-;Error 1: falló la interpretación de los rangos de IPs:" & arrRange(0) & "-" & arrRange(1) & ". Ambos extremos del rango de IPs deben pertenecer al mismo segmento de red. Ejemplo 192.168.xxx.yyy-192.168.zzz.aaa", False)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return tmpIpRanges
    End Function

    ''' <summary>
    ''' Returns True when today's (or the given) weekday token appears in _checkDays; Weekday with
    ''' Sunday first gives 1..7, matching the FirstDayOfWeek enum values used in the cases.
    ''' </summary>
    Private Function checkDay(Optional ByVal dayOfW As Long = -1) As Boolean
        Dim bCheck As Boolean = False

        If dayOfW < 0 Then dayOfW = Weekday(Now, FirstDayOfWeek.Sunday)

        Select Case dayOfW
            Case FirstDayOfWeek.Monday      ' 2
                ' InStr is a plain substring search, so a token anywhere in the setting enables
                ' the day, e.g. "lunes" as well as "lu".
                bCheck = InStr(Me._checkDays, "lu", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Tuesday     ' 3
                bCheck = InStr(Me._checkDays, "ma", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Wednesday   ' 4
                bCheck = InStr(Me._checkDays, "mi", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Thursday    ' 5
                bCheck = InStr(Me._checkDays, "ju", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Friday      ' 6
                bCheck = InStr(Me._checkDays, "vi", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Saturday    ' 7
                bCheck = InStr(Me._checkDays, "sa", CompareMethod.Binary) > 0
            Case FirstDayOfWeek.Sunday      ' 1
                bCheck = InStr(Me._checkDays, "do", CompareMethod.Binary) > 0
            Case Else
        End Select
        Return bCheck
    End Function

    ''' <summary>
    ''' Scheduler run on each timer tick; it picks one state per tick (day off, new day, before
    ''' start time, quota met, waiting, or run a cycle) and re-arms the timer accordingly.
    ''' </summary>
    Private Sub timerBroadcast_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Me.timerBroadcast.Enabled = False

        ' On a disabled day the day is recorded and counters reset each minute, so the next
        ' enabled day takes the new-day branch with a fresh quota.
        If Not checkDay() Then
            WriteLog("PROCESS;-;Día no habilitado para realizar actualizaciones", True)
            Me.diaUltimaActualizacion = Day(Now)
            Me.actualizacionesHechasHoy = 0
            Me.minutosDesdeUltimaActualizacion = Me._timeBetweenAttempts
            Me.timerBroadcast.Interval = 1000 * 60  ' 60 segundos
            Me.timerBroadcast.Enabled = True
        Else
            ' Day(Now) is the day of the month, so a change of date is seen the first time the
            ' number differs from the recorded one.
            If Me.diaUltimaActualizacion <> Day(Now) Then
                WriteLog("PROCESS;-;Día habilitado para realizar actualizaciones", True)
                Me.diaUltimaActualizacion = Day(Now)
                Me.actualizacionesHechasHoy = 0
                Me.minutosDesdeUltimaActualizacion = _timeBetweenAttempts
                ' A 100 ms interval makes the next tick re-evaluate almost at once, now falling
                ' into the start-time and quota checks for the new day.
                Me.timerBroadcast.Interval = 100
                Me.timerBroadcast.Enabled = True
            Else
                ' Before the configured start time the counters keep being reset, so the first
                ' tick at or after checkHourFrom:checkMinutesFrom starts a cycle straight away.
                If Hour(Now) < Me._checkHourFrom Or (Hour(Now) = Me._checkHourFrom And Minute(Now) < Me._checkMinutesFrom) Then
                    WriteLog("PROCESS;-;Aun no es la hora de inicio de actualizaciones", True)
                    Me.actualizacionesHechasHoy = 0
                    Me.minutosDesdeUltimaActualizacion = _timeBetweenAttempts
                    Me.timerBroadcast.Interval = 1000 * 60  ' 60 segundos
                    Me.timerBroadcast.Enabled = True
                Else
                    If Me.actualizacionesHechasHoy >= Me._checkTimesByDay Then
                        WriteLog("PROCESS;-;Ya se realizaron todas las actualizaciones del día", True)
                        ' Once the daily quota is reached the handler idles each minute until the
                        ' day changes.
                        Me.minutosDesdeUltimaActualizacion = 0
                        Me.timerBroadcast.Interval = 1000 * 60  ' 60 segundos
                        Me.timerBroadcast.Enabled = True
                    Else
                        ' The counter rises by one per 60-second tick, e.g. with a 30-minute
                        ' interval it goes 0..29 while logging 30..1 minutes left, and the 31st
                        ' tick after a cycle runs the next one.
                        If Me.minutosDesdeUltimaActualizacion < Me._timeBetweenAttempts Then
                            Me.minutosFaltantes = Me._timeBetweenAttempts - Me.minutosDesdeUltimaActualizacion
                            WriteLog("PROCESS;-;Faltan " & Format(Me.minutosFaltantes) & " minutos hasta la próxima actualización", True)
                            Me.minutosDesdeUltimaActualizacion += 1
                            Me.timerBroadcast.Interval = 1000 * 60  ' 60 segundos
                            Me.timerBroadcast.Enabled = True
                        Else
                            ' Actualizar does not return here to re-arm the timer; its Finally
                            ' block sets the 60-second interval and enables it again.
                            Me.minutosDesdeUltimaActualizacion = 0
                            Me.Actualizar()
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' One full cycle: optional system-data download, database check, device reads, removal of
    ''' earlier copies, creation of new timestamped copies, then sending by mail and/or FTP and a
    ''' log reset.
    ''' </summary>
    Private Sub Actualizar()
        Me.timerBroadcast.Enabled = False

        Try
            Dim listaArchivos As New Collection
            ' Runs before CreateDatabase and UpdateDevices, so a newly downloaded system database
            ' is the one in place when readings are taken.
            AutomaticUpdate(My.Settings.sysAutomaticUpdates.Trim = "1")
            WriteLog("PROCESS;-;**************************************", False)
            WriteLog("PROCESS;-;Verificando estado de bases y tablas", False)
            CreateDatabase()
            WriteLog("PROCESS;-;Fin verificación estado de bases y tablas", False)
            WriteLog("PROCESS;-;**************************************", False)
            WriteLog("PROCESS;-;**************************************", False)
            WriteLog("PROCESS;-;Iniciando actualización de lecturas", False)
            UpdateDevices()
            ' Incremented only when UpdateDevices returns; an exception before this point leaves
            ' the daily count unchanged.
            actualizacionesHechasHoy += 1
            WriteLog("PROCESS;-;Finalizó la actualización N°" & Format(Me.actualizacionesHechasHoy) & " del día", False)
            WriteLog("PROCESS;-;**************************************", False)

            ' Deletes this year's timestamped copies left by the previous cycle before new ones
            ' are created below, so the files just sent survive until the next cycle.
            EliminarArchivosEnviados()

            Dim dstClientDbFilename As String

            If Dir(My.Settings.clientDbFullPath, FileAttribute.Normal) = "" Then
                WriteSysLog("  No se encontró el archivo SQLite con las lecturas del cliente:" & My.Settings.clientDbFullPath)
            Else
                ' The copy gets a timestamp down to seconds, which is also the pattern
                ' EliminarArchivosEnviados later looks for.
                dstClientDbFilename = My.Settings.clientDbFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss")
                File.Copy(My.Settings.clientDbFullPath, dstClientDbFilename)
                listaArchivos.Add(dstClientDbFilename)
                ' The log is only compressed when the client database was found; when it is
                ' missing nothing is attached.
                If Dir(My.Settings.logFullPath, FileAttribute.Normal) = "" Then
                    WriteSysLog("  No se encontró el archivo de log:" & My.Settings.logFullPath)
                Else
                    dstClientDbFilename = My.Settings.logFullPath & "_" & Format(Now, "yyyy-MM-dd-HH-mm-ss") & ".gz"
                    ' CompressFile may return the source path unchanged (hidden file or already
                    ' .gz), in which case that path is what gets attached.
                    dstClientDbFilename = CompressFile(My.Settings.logFullPath, dstClientDbFilename)
                    If My.Settings.sendlogftpEnable.Trim = "1" Then
                        listaArchivos.Add(dstClientDbFilename)
                    End If
                End If
            End If

            'Si se debe enviar datos a CD: Datos de cliente y log
            If My.Settings.sendmailEnable = "1" Or My.Settings.sendftpEnable = "1" Then
                WriteSysLog("*********************************************")
                WriteSysLog("Preparando envío de archivos a CD")
                If My.Settings.sendmailEnable = "1" Then
                    WriteSysLog(" Envío por mail")
                    SendMail(listaArchivos)
                End If
                If My.Settings.sendftpEnable = "1" Then
                    WriteSysLog(" Envío por FTP")
                    SendFtp(listaArchivos)
                End If
                WriteSysLog("Fin envío de archivos a CD")
                WriteSysLog("*********************************************")
            End If

            ' The log is reset only when sending is enabled and at least one file was prepared, so
            ' readings are not wiped from the log when nothing went out.
            If ((My.Settings.sendmailEnable = "1") Or (My.Settings.sendftpEnable = "1")) And listaArchivos.Count > 0 Then
                ResetLog()
            End If

        Finally
            ' Runs even if a step above throws, so the schedule keeps ticking every 60 seconds
            ' after a failed cycle.
            Me.timerBroadcast.Interval = 1000 * 60  ' 60 segundos
            Me.timerBroadcast.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Builds the target list, starts one checker thread per address, waits for all of them, then
    ''' records the version and optionally exports the counters.
    ''' </summary>
    Public Sub UpdateDevices()
        Dim ip As String
        Devices.Clear()
        WriteLog("PROCESS;-;Buscando impresoras conectadas", False)
        ' Por rangos de IP
        If My.Settings.snmpBroadcastBySubnets = "1" Then
            For Each i As clsIpRange In Me._ipRanges
                WriteLog("PROCESS;-;Buscando en el rango:" & i.Prefijo & i.Desde.ToString & "-" & i.Prefijo & i.Hasta.ToString, False)
                Dim desde, hasta, contador As Long
                desde = i.Desde
                hasta = i.Hasta

                ' Walks the host numbers of one range inclusively, e.g. Desde 30 and Hasta 50
                ' gives 21 candidate addresses.
                For contador = desde To hasta
                    ip = i.Prefijo & Format(contador, "0")
                    If SnmpSharpNet.IpAddress.IsIP(ip) Then
                        WriteLog("PROCESS;-;Consulta directa a: " & ip, True)
                        Devices.Add(ip)
                    Else
                        WriteLog("PROCESS;-;Error 2: falló la consulta a la IP: " & ip, False)
                    End If
                Next
            Next
        End If

        WriteLog("PROCESS;-;Procesando respuestas de dispositivos en la red", False)
        ' The shared counter is reset before dispatch; IPCheck increments it for each thread
        ' started.
        clsIPCheckSnmpSharpNet.activeThreads = 0
        For Each d As String In Devices
            IPCheck(d)
        Next
        ' Polls once a second and ends only when the shared counter returns to zero, so
        ' UpdateVersion and the export run after all checks finish.
        Do While clsIPCheckSnmpSharpNet.activeThreads > 0
            WriteLog("PROCESS;-;Esperando de fin proceso;Threads activos:" & clsIPCheckSnmpSharpNet.activeThreads.ToString, True)
            Thread.Sleep(1000)
        Loop
        UpdateVersion(My.Application.Info.Version.ToString)
        If My.Settings.export.Trim = "1" Then
            WriteLog("PROCESS;-;Exportando tabla de contadores", False)
            ExportarCSV()
            WriteLog("PROCESS;-;Fin exportación", False)
        End If
        WriteLog("PROCESS;-;Fin del ciclo de lecturas", False)
    End Sub

    ''' <summary>
    ''' Writes every counter row joined with group, class and client names into a new timestamped
    ''' semicolon-separated file next to countersFullPath; errors are logged and the connection is
    ''' still closed.
    ''' </summary>
    Public Sub ExportarCSV()
        Dim cnxCounters As New System.Data.SQLite.SQLiteConnection
        Try
            Dim sqlCmd As SQLiteCommand
            Dim sysDbPath As String

            Dim tmpCsvFilename As String = My.Settings.countersFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss") & ".csv"
            cnxCounters.ConnectionString = GetConnectionString("Client")
            cnxCounters.Open()
            sqlCmd = cnxCounters.CreateCommand

            sqlCmd.CommandType = CommandType.Text
            sysDbPath = GetConnectionString("System")
            ' Keeps the text between the first "=" and the next ";", e.g. "Data
            ' Source=C:\db\sys.db;Version=3;" gives "C:\db\sys.db"; without a ";" after it
            ' Substring throws and the export is logged as failed.
            sysDbPath = sysDbPath.Remove(0, sysDbPath.IndexOf("=") + 1)
            sysDbPath = sysDbPath.Substring(0, sysDbPath.IndexOf(";"))

            ' Attaching the system database as SYS lets one query join client counters with the
            ' lookup tables held there.
            sqlCmd.CommandText = "ATTACH DATABASE @sysDbPath AS SYS"
            sqlCmd.Parameters.AddWithValue("@sysDbPath", sysDbPath)
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Parameters.Clear()
            ' Inner joins drop any counter whose group, class or client id has no match in the
            ' system tables.
            sqlCmd.CommandText = "select c.id, ec.name as Grupo_Economico, cli.name as Cliente, serialnumber as Nro_Serie, readdate as Fecha_Lectura, cc.name as Clase_Contador, readvalue as Valor, ip, model as Modelo from counters c " & _
                                 " inner join SYS.econgroups ec on c.econgroup_id =ec.id " & _
                                 " inner join SYS.counterclasses cc on cc.id =c.counterclass_id " & _
                                 " inner join SYS.clients cli on cli.id =c.client_id "

            Dim sqlReader As SQLiteDataReader = sqlCmd.ExecuteReader
            ' OpenOrCreate plus the seek to the end appends if a file with the same second-stamped
            ' name already exists.
            Dim cf As FileStream = New FileStream(tmpCsvFilename, FileMode.OpenOrCreate, FileAccess.Write)
            Dim sw As StreamWriter = New StreamWriter(cf)
            sw.BaseStream.Seek(0, SeekOrigin.End)

            sw.WriteLine("Id;Grupo_Economico;Cliente;Nro_Serie;Fecha_Lectura;Clase_Contador;Valor;IP;Modelo")
            While sqlReader.Read
                If sqlReader.Item("id") IsNot Nothing Then
                    sw.WriteLine(sqlReader.Item("id") & ";" & _
                                 sqlReader.Item("Grupo_Economico") & ";" & _
                                 sqlReader.Item("Cliente") & ";" & _
                                 sqlReader.Item("Nro_Serie") & ";" & _
                                 sqlReader.Item("Fecha_Lectura") & ";" & _
                                 sqlReader.Item("Clase_Contador") & ";" & _
                                 sqlReader.Item("Valor") & ";" & _
                                 sqlReader.Item("ip") & ";" & _
                                 sqlReader.Item("Modelo"))
                End If
            End While
            sw.Flush()
            sw.Close()
            sw = Nothing
            sqlReader.Close()
            sqlCmd.Dispose()
            sqlCmd = Nothing

        Catch ex As Exception
            WriteLog("PROCESS;-;Error en exportación: " & ex.Message, False)
        End Try

        ' Placed after the Try so the connection is closed whether or not the export failed.
        cnxCounters.Close()
        cnxCounters = Nothing
    End Sub

    Public Sub exportarExcel()
    End Sub

    ''' <summary>
    ''' Throttles and dispatches one SNMP check: waits until fewer than _maxThreads checkers are
    ''' counted, configures a checker and runs its Procesar on a new thread.
    ''' </summary>
    Public Sub IPCheck(ByVal strIP As String)
        ' control a la cantidad de threads activos para no saturar nada
        Do Until clsIPCheckSnmpSharpNet.activeThreads < Me._maxThreads
            ' Busy-waits in 100 ms steps; this blocks the dispatching loop in UpdateDevices, which
            ' is what limits concurrency.
            Thread.Sleep(100)
        Loop
        With New clsIPCheckSnmpSharpNet()
            .IP = strIP
            .ProtocolVersion = Me._protocolVersion
            .SnmpGetTimeout = Me._snmp_get_timeout
            .Communities = Me._snmpCommunities

            Dim newThread = New Thread(AddressOf .Procesar)
            newThread.Name = String.Format("Thread{0}", strIP)
            ' Incremented before Start so the wait loop in UpdateDevices already counts the thread
            ' even if it has not begun running.
            Interlocked.Increment(clsIPCheckSnmpSharpNet.activeThreads)
            newThread.Start()
        End With

    End Sub
    ''' <summary>
    ''' Deletes timestamped copies of the log, client database and supplies database created by
    ''' earlier cycles, matching only files stamped with the current year.
    ''' </summary>
    Public Sub EliminarArchivosEnviados()
        Dim filePath As String = ""
        Dim fileFilter As String = ""
        Dim filename As String = ""
        WriteSysLog("Eliminando archivos enviados previamente")

        Try
            ' Eliminar log enviado previamente
            filePath = My.Computer.FileSystem.GetParentPath(My.Settings.logFullPath)
            ' Builds a pattern from the file name alone, e.g. "C:\logs\app.log" gives
            ' "app.log_<current year>-*", matching the compressed copies named in Actualizar and
            ' Send.
            fileFilter = My.Settings.logFullPath.Substring(filePath.Trim.Length + 1).Trim & "_" & Format(Now, "yyyy") & "-*"
            For Each filename In My.Computer.FileSystem.GetFiles(filePath, FileIO.SearchOption.SearchTopLevelOnly, fileFilter)
                My.Computer.FileSystem.DeleteFile(filename)
                WriteSysLog("  Archivo eliminado:" & filename)
            Next

            ' Eliminar copia de la db cliente enviada previamente
            filePath = My.Computer.FileSystem.GetParentPath(My.Settings.clientDbFullPath)
            fileFilter = My.Settings.clientDbFullPath.Substring(filePath.Trim.Length + 1).Trim & "." & Format(Now, "yyyy") & "-*"
            For Each filename In My.Computer.FileSystem.GetFiles(filePath, FileIO.SearchOption.SearchTopLevelOnly, fileFilter)
                My.Computer.FileSystem.DeleteFile(filename)
                WriteSysLog("  Archivo eliminado:" & filename)
            Next

            ' Eliminar copias de los insumos
            filePath = My.Computer.FileSystem.GetParentPath(My.Settings.insumosDbFullPath)
            fileFilter = My.Settings.insumosDbFullPath.Substring(filePath.Trim.Length + 1).Trim & "." & Format(Now, "yyyy") & "-*"
            For Each filename In My.Computer.FileSystem.GetFiles(filePath, FileIO.SearchOption.SearchTopLevelOnly, fileFilter)
                My.Computer.FileSystem.DeleteFile(filename)
                WriteSysLog("  Archivo eliminado:" & filename)
            Next
        Catch ex As Exception
            WriteSysLog("  Error 3: no fue posible eliminar el archivo : " & filename)
        End Try
        WriteSysLog("Fin eliminación archivos enviados previamente")
    End Sub


    ''' <summary>
    ''' When enabled, downloads the remote system database to a timestamped temporary file and only
    ''' then overwrites sysDbFullPath, so a failed download leaves the current data in place.
    ''' </summary>
    Public Sub AutomaticUpdate(ByVal bFtp As Boolean)
        If (bFtp = True) Then
            WriteSysLog("*********************************************")
            WriteSysLog("Actualización automática de archivos desde CD")
            WriteSysLog("  Descarga desde " & My.Settings.sysRemoteFilename)
            WriteLog("PROCESS;-;*********************************************", False)
            WriteLog("PROCESS;-;Actualización automática de archivos desde CD", False)
            WriteLog("PROCESS;-;  Descarga desde " & My.Settings.sysRemoteFilename, False)

            Dim tmpSysDbFullPath As String = My.Settings.sysDbFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss")
            Dim descargaOk As Boolean = False
            WriteSysLog("  Descarga en archivo temporal " & tmpSysDbFullPath)
            WriteLog("PROCESS;-;  Descarga en archivo temporal " & tmpSysDbFullPath, False)

            Try
                Dim oCred As New NetworkCredential(My.Settings.sysUpdateFtpUser, My.Settings.sysUpdateFtpPass)
                Dim oReq As FtpWebRequest = System.Net.FtpWebRequest.Create(My.Settings.sysRemoteFilename)
                oReq.Credentials = oCred
                oReq.KeepAlive = False
                oReq.UseBinary = True
                oReq.EnableSsl = IIf(My.Settings.sysUpdateFtpSslEnable.Trim = "1", True, False)
                oReq.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
                ' This callback is process-wide, so it also applies to the FTP and SMTP
                ' connections made later in the cycle.
                ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates

                Using oFtpRes As FtpWebResponse = oReq.GetResponse
                    Using oResStrm As Stream = oFtpRes.GetResponseStream
                        Using oFileStm As FileStream = New FileStream(tmpSysDbFullPath, FileMode.Create)
                            Dim oBuf(2047) As Byte
                            Dim iRead As Integer = 0

                            ' Copies in 2 KB chunks until Read returns 0; the final zero-length
                            ' Write is harmless.
                            Do
                                iRead = oResStrm.Read(oBuf, 0, oBuf.Length)
                                oFileStm.Write(oBuf, 0, iRead)
                            Loop Until iRead = 0

                            oResStrm.Close()
                            oFileStm.Flush()
                            oFileStm.Close()
                        End Using
                        oResStrm.Close()
                    End Using
                    oFtpRes.Close()
                End Using
                oReq = Nothing
                descargaOk = True
                WriteSysLog("   La descarga finalizó OK")
                WriteLog("PROCESS;-;   La descarga finalizó OK", False)
            Catch ex As Exception
                WriteSysLog("   Error 4: falló la descarga para actualización automática: " & ex.Message)
                WriteLog("PROCESS;-;   Error 4: falló la descarga para actualización automática: " & ex.Message, False)
            End Try

            ' The copy overwrites the existing system database only after a complete download; the
            ' temporary file stays on disk either way.
            If descargaOk Then
                Try
                    WriteSysLog("    Reemplaza datos de sistema con archivo temporal")
                    WriteLog("PROCESS;-;    Reemplaza datos de sistema con archivo temporal", False)
                    File.Copy(tmpSysDbFullPath, My.Settings.sysDbFullPath, True)
                    WriteSysLog("   La copia finalizó OK")
                    WriteLog("PROCESS;-;   La copia finalizó OK", False)
                Catch ex As Exception
                    WriteSysLog("   Error 5: falló la actualización automática: " & ex.Message)
                    WriteLog("PROCESS;-;   Error 5: falló la actualización automática: " & ex.Message, False)
                End Try
            End If

            WriteSysLog("Fin de actualización automática")
            WriteSysLog("*********************************************")
            WriteLog("PROCESS;-;Fin de actualización automática", False)
            WriteLog("PROCESS;-;*********************************************", False)
        End If
    End Sub

    ''' <summary>
    ''' Standalone send path: copies the client database, adds a compressed log only when
    ''' sendlogftpEnable is "1", and sends by the requested channels without resetting the log.
    ''' </summary>
    Public Sub Send(ByVal bMail As Boolean, ByVal bFtp As Boolean)
        If bMail Or bFtp Then
            WriteSysLog("*********************************************")
            WriteSysLog("Preparando envío de archivos a CD")

            ' Si no encontró la base del cliente no envía nada
            If Dir(My.Settings.clientDbFullPath, FileAttribute.Normal) = "" Then
                WriteSysLog("  No se encontró el archivo SQLite con las lecturas del cliente:" & My.Settings.clientDbFullPath)
            Else
                Dim listaArchivos As New Collection

                Dim dstDbFilename As String

                dstDbFilename = My.Settings.clientDbFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss")
                File.Copy(My.Settings.clientDbFullPath, dstDbFilename)
                listaArchivos.Add(dstDbFilename)

                Dim dstLogFilename As String

                If My.Settings.sendlogftpEnable.Trim = "1" Then
                    If Dir(My.Settings.logFullPath, FileAttribute.Normal) = "" Then
                        WriteSysLog("  No se encontró el archivo de log:" & My.Settings.logFullPath)
                    Else
                        dstLogFilename = My.Settings.logFullPath & "_" & Format(Now, "yyyy-MM-dd-HH-mm-ss") & ".gz"
                        dstLogFilename = CompressFile(My.Settings.logFullPath, dstLogFilename)
                        listaArchivos.Add(dstLogFilename)
                    End If
                End If

                'Si se debe enviar datos a CD: Datos de cliente y log
                If bMail Then
                    WriteSysLog(" Envío por mail")
                    SendMail(listaArchivos)
                End If
                If bFtp Then
                    WriteSysLog(" Envío por FTP")
                    SendFtp(listaArchivos)
                End If
            End If
            WriteSysLog("Fin envío de archivos a CD")
            WriteSysLog("*********************************************")
        End If
    End Sub

    ''' <summary>
    ''' Sends one high-priority plain-text message with every file attached; any failure is logged
    ''' and not rethrown.
    ''' </summary>
    Public Sub SendMail(ByVal files As Collection)

        Try
            Using gMailMsg As New System.Net.Mail.MailMessage(My.Settings.mailFrom, My.Settings.mailTo, My.Settings.mailSubject, My.Settings.mailBody)
                gMailMsg.IsBodyHtml = False
                gMailMsg.Priority = System.Net.Mail.MailPriority.High

                For Each i As String In files
                    gMailMsg.Attachments.Add(New System.Net.Mail.Attachment(i, "application/octet-stream"))
                Next

                Using gMailSmtp As New System.Net.Mail.SmtpClient(My.Settings.smtpServer, CInt(My.Settings.smtpPort))
                    gMailSmtp.UseDefaultCredentials = False
                    gMailSmtp.Credentials = New System.Net.NetworkCredential(My.Settings.smtpUser, My.Settings.smtpPass)
                    gMailSmtp.EnableSsl = IIf(My.Settings.smtpSslEnable.Trim = "1", True, False)
                    ' The setting is in seconds and SmtpClient.Timeout is in milliseconds, e.g. 30
                    ' becomes 30000; the 2000-second cap keeps this within Integer range.
                    gMailSmtp.Timeout = Me._smtp_timeout * 1000
                    gMailSmtp.Send(gMailMsg)
                End Using
            End Using

            WriteSysLog("  Mail enviado")
        Catch ex As Exception
            WriteSysLog("  Error 6: no fue posible enviar el mail a CD: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uploads each file by FTP into ftpDir under its own file name; each file has its own Try, so
    ''' one failed upload does not stop the others.
    ''' </summary>
    Public Sub SendFtp(ByVal files As Collection)
        Dim ftpDir As String = My.Settings.ftpDir.Trim
        ' Adds a trailing "/" so the file name can be appended directly to the directory URL.
        If Not (ftpDir.Substring(ftpDir.Length - 1, 1) = "/") Then ftpDir = ftpDir & "/"

        For Each i In files
            Dim filename As String
            filename = CStr(i)
            filename = filename.Trim
            If Not (Dir(filename, FileAttribute.Normal).Trim.Length > 0) Then
                WriteSysLog("  Error 7: No se encontró el archivo a subir por FTP:" & filename)
            Else
                Dim remoteFilename As String = ""
                ' Uses the part after the last "\" or "/", e.g. "C:\data\client.db.<stamp>"
                ' becomes ftpDir & "client.db.<stamp>"; with no separator the whole name is used.
                If filename.LastIndexOfAny("\/".ToCharArray) > 0 Then
                    remoteFilename = ftpDir & filename.Substring(filename.LastIndexOfAny("\/".ToCharArray) + 1, filename.Length - filename.LastIndexOfAny("\/".ToCharArray) - 1)
                Else
                    remoteFilename = ftpDir & filename.Trim
                End If

                Try
                    Dim oReq As FtpWebRequest = System.Net.FtpWebRequest.Create(remoteFilename)
                    oReq.Credentials = New NetworkCredential(My.Settings.ftpUser, My.Settings.ftpPass)
                    oReq.Method = System.Net.WebRequestMethods.Ftp.UploadFile     'STOR
                    oReq.EnableSsl = IIf(My.Settings.ftpSslEnable.Trim = "1", True, False)
                    ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptValidCertificates

                    ' The whole file is read into memory and written to the request stream in one
                    ' call.
                    Dim oFileData As Byte() = File.ReadAllBytes(filename)
                    Dim oFileStream As System.IO.Stream = oReq.GetRequestStream()
                    oFileStream.Write(oFileData, 0, oFileData.Length)
                    oFileStream.Close()
                    oFileStream.Dispose()

                    WriteSysLog("  Archivo enviado: " & filename & " -> " & remoteFilename)
                Catch ex As Exception
                    WriteSysLog("  Error 8: no fue posible enviar el archivo por FTP a CD: " & ex.Message)
                End Try
            End If


        Next


    End Sub

    ''' <summary>
    ''' Certificate callback that returns True only when SslPolicyErrors is None, so any name, chain
    ''' or missing-certificate error makes the TLS connection fail.
    ''' </summary>
    Public Function AcceptValidCertificates(ByVal sender As Object, ByVal certification As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Gzips srcFilename into dstFilename and returns dstFilename; for a hidden source or one
    ''' already ending in ".gz" nothing is written and the source path is returned.
    ''' </summary>
    Private Function CompressFile(ByVal srcFilename As String, ByVal dstFilename As String) As String
        Dim fileToCompress As New FileInfo(srcFilename)
        Dim buffer As Byte()
        Dim fromFileStream As FileStream
        Dim newFilename As String = srcFilename
        Dim toFileStream As FileStream

        fromFileStream = fileToCompress.OpenRead

        If Not ((File.GetAttributes(fileToCompress.FullName) And FileAttributes.Hidden) = FileAttributes.Hidden) And Not (fileToCompress.Extension = ".gz") Then
            toFileStream = File.Create(dstFilename)

            Dim gzipStream As GZipStream = New GZipStream(toFileStream, CompressionMode.Compress)
            ' ReDim with upper bound 4096 gives 4097 bytes; Read uses buffer.Length, so the whole
            ' array is used.
            ReDim buffer(4096)
            Dim bytesRead As Integer = fromFileStream.Read(buffer, 0, buffer.Length)
            Do While (bytesRead <> 0)
                gzipStream.Write(buffer, 0, bytesRead)
                bytesRead = fromFileStream.Read(buffer, 0, buffer.Length)
            Loop
            ' Closing the GZipStream flushes the compressed trailer and also closes the underlying
            ' output file stream.
            gzipStream.Close()
            newFilename = dstFilename
        End If
        fromFileStream.Close()

        Return newFilename

    End Function

End Class
