Imports EvneVex

Public Class ServicioTests

    <Fact>
    Public Sub InicioRegistraLaConfiguracionAcotadaYArrancaElTemporizador()
        NuevaCarpeta()
        ' Both values are out of bounds. The log shows 5 minutes raised to 15 and 500 updates a
        ' day cut to 100, while the range comes from the copied configuration file.
        Cfg("timeBetweenAttempts") = "5"
        Cfg("checkTimesByDay") = "500"
        Assert.True(New ServicioPrueba().Iniciar())
        Assert.Matches("Servicio .+ iniciado", Leer(Cfg.sysLogFullPath))
        Dim log = Leer(Cfg.logFullPath)
        Assert.Contains(";CONFIG;-;Tiempo entre actualizaciones: 15 minutos", log)
        Assert.Contains(";CONFIG;-;Cantidad de actualizaciones diarias: 100", log)
        Assert.Contains(";CONFIG;-;Rango: 127.0.0.2 - 127.0.0.5", log)
    End Sub

    <Fact>
    Public Sub RangosUnoPorSegmentoYError1SiNoSonValidos()
        NuevaCarpeta()
        Dim s As New ServicioPrueba
        Dim rangos = Function(texto As String) (From r As clsIpRange In s.ParseIpRanges(texto) Select r.Prefijo & r.Desde & "-" & r.Hasta).ToArray
        ' A range across third octets 1 to 3 becomes one range per segment, each with the same
        ' host bounds 5 to 9.
        Assert.Equal({"10.0.1.5-9", "10.0.2.5-9", "10.0.3.5-9"}, rangos("10.0.1.5-10.0.3.9"))
        Assert.Equal({"10.0.1.5-9", "10.0.2.5-9", "10.0.3.5-9", "10.0.4.1-2"}, rangos("10.0.1.5 - 10.0.3.9, 10.0.4.1 - 10.0.4.2"))
        ' An address with a non-numeric part yields no ranges and an Error 1 naming that address.
        ' A range whose second octet differs yields none and an Error 1 quoting the whole text.
        Assert.Empty(s.ParseIpRanges("10.0.1.x-10.0.1.9"))
        Assert.Contains("Error 1: falló la interpretación del rango de IP:10.0.1.x", Leer(Cfg.logFullPath))
        Assert.Empty(s.ParseIpRanges("10.0.1.5-10.1.1.9"))
        Assert.Contains("Error 1: falló la interpretación de los rangos de IPs:10.0.1.5-10.1.1.9", Leer(Cfg.logFullPath))
    End Sub

    <Fact>
    Public Sub DetenerRegistraEnAmbosLogs()
        NuevaCarpeta()
        Call New ServicioPrueba().Detener()
        Assert.Matches("Servicio .+ detenido", Leer(Cfg.sysLogFullPath))
        Assert.Matches(";CONFIG;-;Servicio .+ detenido", Leer(Cfg.logFullPath))
    End Sub

    <Fact>
    Public Sub ElCicloEsperaAlDiaLaHoraLaCantidadYElIntervalo()
        NuevaCarpeta()
        Dim dias = {"do", "lu", "ma", "mi", "ju", "vi", "sa"}
        ' Weekday gives 1 for Sunday, so index 0 is do. checkDays lists every day but today, so
        ' the first tick stops at the day check.
        Dim hoy = dias(Weekday(Now) - 1)
        Cfg("checkDays") = String.Join(",", dias.Where(Function(d) d <> hoy))
        Dim s As New ServicioPrueba
        s.Iniciar()
        s.Tick()
        Assert.Contains("Día no habilitado para realizar actualizaciones", Leer(Cfg.logFullPath))

        ' The private fields are then set to walk the remaining gates in order. An hour from 24 is
        ' never reached, and a done count equal to the daily limit ends the day. With the count
        ' back at 0, the interval still has 15 minutes to run, so no update starts.
        s.Campo("_checkDays") = hoy
        s.Campo("_checkHourFrom") = 24L
        s.Tick()
        Assert.Contains("Aun no es la hora de inicio de actualizaciones", Leer(Cfg.logFullPath))

        s.Campo("_checkHourFrom") = 0L
        s.Campo("actualizacionesHechasHoy") = s.Campo("_checkTimesByDay")
        s.Tick()
        Assert.Contains("Ya se realizaron todas las actualizaciones del día", Leer(Cfg.logFullPath))

        s.Campo("actualizacionesHechasHoy") = 0L
        s.Tick()
        Assert.Contains("Faltan 15 minutos hasta la próxima actualización", Leer(Cfg.logFullPath))
        Assert.DoesNotContain("Iniciando actualización de lecturas", Leer(Cfg.logFullPath))

        ' Un ciclo que falla (la carpeta de la base del cliente no existe) deja el temporizador en marcha
        Cfg("sysAutomaticUpdates") = "0"
        Cfg("clientDbFullPath") = Path.Combine(Carpeta, "falta", "Client.db")
        ' Setting the minutes since the last update to 15 makes the interval due, and the missing
        ' folder makes the cycle throw out of Tick. The timer is still enabled afterwards.
        s.Campo("minutosDesdeUltimaActualizacion") = 15L
        Assert.ThrowsAny(Of Exception)(AddressOf s.Tick)
        Assert.True(s.Temporizador.Enabled)
        s.Temporizador.Enabled = False
    End Sub

    <Fact>
    Public Sub ElCicloProgramadoLeeEnviaPorMailYFtpYVaciaElLog()
        NuevaCarpeta()
        Dim marca = Guid.NewGuid.ToString("N")
        Dim destino = Path.Combine(Central, "lecturas", marca)
        Directory.CreateDirectory(destino)
        Cfg("subnetRanges") = "127.0.0.4-127.0.0.4"
        Cfg("sysAutomaticUpdates") = "0"
        Cfg("mailSubject") = marca
        Cfg("ftpDir") = "ftp://127.0.0.1:2121/lecturas/" & marca
        Dim s As New ServicioPrueba
        s.Iniciar()
        s.Tick() ' primer disparo del día
        s.Tick()
        ' After both ticks, exactly one update has been counted.
        Assert.Equal(1L, s.Campo("actualizacionesHechasHoy"))

        ' The sent files land in the FTP folder named by the marker. Sorted, the Client.db copy
        ' comes before the gzipped log, and the mail.log section from the marker subject to END
        ' MESSAGE must name each one as an attachment.
        Dim enviados = Directory.GetFiles(destino).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToList
        Assert.Equal(2, enviados.Count)
        Assert.StartsWith("Client.db.", enviados(0))
        Assert.Matches("^EvneVex\.log_[0-9-]+\.gz$", enviados(1))
        Dim correo = Leer(Path.Combine(Central, "mail.log"))
        correo = correo.Substring(correo.IndexOf("Subject: " & marca))
        correo = correo.Substring(0, correo.IndexOf("END MESSAGE"))
        For Each f In enviados
            Assert.Contains("filename=" & f, correo)
        Next
        ' Once the files are sent, the log file is left empty.
        Assert.Equal("", Leer(Cfg.logFullPath))
    End Sub

    <Fact>
    Public Sub ElLogDetalladoSoloConUnoYResetLogLoVacia()
        NuevaCarpeta()
        ' With logDetallado at 0, a WriteLog call flagged True is dropped and an ordinary one is
        ' kept. At 1 both are written, and ResetLog empties the file.
        Cfg("logDetallado") = "0"
        modLog.WriteLog("linea comun")
        modLog.WriteLog("linea de detalle", True)
        Assert.Contains("linea comun", Leer(Cfg.logFullPath))
        Assert.DoesNotContain("linea de detalle", Leer(Cfg.logFullPath))
        Cfg("logDetallado") = "1"
        modLog.WriteLog("linea de detalle", True)
        Assert.Contains("linea de detalle", Leer(Cfg.logFullPath))
        modLog.ResetLog()
        Assert.Equal("", Leer(Cfg.logFullPath))
    End Sub

End Class
