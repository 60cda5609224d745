''' <summary>
''' Checks the service's file transfers against the FTP server serving the Central folder.
''' AutomaticUpdate(True) replaces the system database with the remote file that sysRemoteFilename
''' names and logs the copy, or logs Error 4 when that file is missing. EliminarArchivosEnviados
''' deletes the date-stamped copies and the gzipped log but keeps the live databases.
''' </summary>
Public Class EnvioTests

    <Fact>
    Public Sub DescargaLaBaseDeSistemaOError4()
        NuevaCarpeta()
        Dim nombre = Guid.NewGuid.ToString("N") & ".db"
        File.WriteAllText(Path.Combine(Central, "sistema", nombre), "datos nuevos")
        File.WriteAllText(Cfg.sysDbFullPath, "datos viejos")
        Cfg("sysRemoteFilename") = "ftp://127.0.0.1:2121/sistema/" & nombre
        Dim s As New ServicioPrueba
        s.AutomaticUpdate(True)
        Assert.Equal("datos nuevos", File.ReadAllText(Cfg.sysDbFullPath))
        Assert.Contains("La copia finalizó OK", Leer(Cfg.logFullPath))

        Cfg("sysRemoteFilename") = "ftp://127.0.0.1:2121/sistema/falta-" & nombre
        s.AutomaticUpdate(True)
        Assert.Contains("Error 4: falló la descarga", Leer(Cfg.logFullPath))
    End Sub

    <Fact>
    Public Sub EliminaLasCopiasEnviadasYDejaLasBases()
        NuevaCarpeta()
        ' Only the names carrying the year-01-02-03-04-05 stamp are removed. EvneVexSys.log, which
        ' the test never writes, also ends up in the folder.
        Dim fecha = Now.Year & "-01-02-03-04-05"
        For Each f In {"EvneVex.log_" & fecha & ".gz", "Client.db." & fecha, "Insumos.db." & fecha, "Client.db", "Insumos.db"}
            File.WriteAllText(Path.Combine(Carpeta, f), "x")
        Next
        Call New ServicioPrueba().EliminarArchivosEnviados()
        Assert.Equal({"Client.db", "EvneVexSys.log", "Insumos.db"},
                     Directory.GetFiles(Carpeta).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Sub

End Class
