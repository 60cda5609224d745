Imports EvneVex
Imports EvneVex.ModImpresiones

Public Class BasesTests

    Private Const Contador As String = "INSERT INTO counters (econgroup_id, client_id, serialnumber, readdate, counterclass_id, readvalue, ip, model, details) VALUES (1, @p0, @p1, @p2, 10, 500, '127.0.0.9', 'M', '')"

    <Fact>
    Public Sub CrearBasesSiembraSistemaCreaClienteYNoResiembra()
        NuevaCarpeta()
        CreateDatabase()
        Dim sys = Cfg.sysDbFullPath
        Assert.Equal(10, Filas(sys, "SELECT id FROM oidclasses").Count)
        Assert.Equal(101, Filas(sys, "SELECT id FROM oids").Count)
        Assert.Equal({"10|Mono", "20|Color", "30|Digitalizacion", "40|Contador total", "50|Insumos", "60|SysData"},
                     Filas(sys, "SELECT id, name FROM counterclasses ORDER BY id"))
        Assert.Equal(10, Filas(sys, "SELECT id FROM brands").Count)
        Assert.Equal({"control", "counters", "supplies", "valorOid"},
                     Filas(Cfg.clientDbFullPath, "SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY name"))

        ' Removing one brand and adding one counter before the second CreateDatabase shows that a
        ' repeat call neither reseeds the system base (brands stay at 9, not 10) nor rebuilds the
        ' client base (the counter row survives).
        Exec(sys, "DELETE FROM brands WHERE id = @p0", 10)
        Exec(Cfg.clientDbFullPath, Contador, 1, "SN1", Now.ToString("yyyy-MM-dd HH:mm:ss"))
        CreateDatabase()
        Assert.Equal(9, Filas(sys, "SELECT id FROM brands").Count)
        Assert.Single(Filas(Cfg.clientDbFullPath, "SELECT id FROM counters"))
    End Sub

    <Fact>
    Public Sub PurgaPorDiasCon30FueraDeRangoYVaciaInsumos()
        NuevaCarpeta()
        CreateDatabase()
        Dim cli = Cfg.clientDbFullPath
        ' Rows are aged 3, 10, 20 and 40 days. With purgeDays at 45 only D40 goes, so the cutoff
        ' falls between 20 and 40 days rather than at 45. With 7, only D3 is left.
        For Each d In {3, 10, 20, 40}
            Exec(cli, Contador, 1, "D" & d, Now.AddDays(-d).ToString("yyyy-MM-dd HH:mm:ss"))
        Next
        Exec(cli, "INSERT INTO valorOid VALUES (1, 74, '127.0.0.2', @p0, 0)", "100")
        ' The valorOid row outlives both purges while supplies is 0, and is cleared by the purge
        ' that runs with supplies at 1.
        Cfg("supplies") = "0"
        Cfg("purgeDays") = "45"
        PurgeOldRecords()
        Assert.Equal({"D10", "D20", "D3"}, Filas(cli, "SELECT serialnumber FROM counters ORDER BY serialnumber"))
        Cfg("purgeDays") = "7"
        PurgeOldRecords()
        Assert.Equal({"D3"}, Filas(cli, "SELECT serialnumber FROM counters"))
        Assert.Single(Filas(cli, "SELECT valor FROM valorOid"))
        Cfg("supplies") = "1"
        PurgeOldRecords()
        Assert.Empty(Filas(cli, "SELECT valor FROM valorOid"))
    End Sub

    <Fact>
    Public Sub ContadorUnoPorDiaYClaseOBorraDuplicadosConEliminarDuplicados()
        NuevaCarpeta()
        CreateDatabase()
        Dim m As New clsMaquina(0, "SN1") With {.IP = "127.0.0.9", .Model = "M"}
        Const Lecturas As String = "SELECT counterclass_id, readvalue FROM counters ORDER BY id"
        ' Without eliminarDuplicados, a second reading of the same class on the same day replaces
        ' the first. So 100 then 150 for class 40 leaves one row of 150, beside the class 10 row.
        SaveCounter(m, 40, 100)
        SaveCounter(m, 40, 150)
        SaveCounter(m, 10, 50)
        Assert.Equal({"40|150", "10|50"}, Filas(Cfg.clientDbFullPath, Lecturas))

        Exec(Cfg.clientDbFullPath, "DELETE FROM counters")
        Cfg("eliminarDuplicados") = "1"
        ' With eliminarDuplicados at 1, different values are kept as separate rows. Saving 100
        ' again, equal to an existing row of the same machine, leaves only the 200 row.
        SaveCounter(m, 40, 100)
        SaveCounter(m, 40, 200)
        Assert.Equal({"40|100", "40|200"}, Filas(Cfg.clientDbFullPath, Lecturas))
        SaveCounter(m, 40, 100)
        Assert.Equal({"40|200"}, Filas(Cfg.clientDbFullPath, Lecturas))
        ' El mismo valor de otra máquina no es un duplicado
        SaveCounter(New clsMaquina(0, "SN2") With {.IP = "127.0.0.8", .Model = "M"}, 40, 200)
        Assert.Equal({"40|200", "40|200"}, Filas(Cfg.clientDbFullPath, Lecturas))
    End Sub

    <Fact>
    Public Sub VersionEnLaFilaDeControl()
        NuevaCarpeta()
        CreateDatabase()
        ' Two calls leave a single control row with id 1 and the last version, plus the host name
        ' and an SQLite 3 version.
        UpdateVersion("1.0")
        UpdateVersion("2.0")
        Dim control = Filas(Cfg.clientDbFullPath, "SELECT id, version, hostname, sqlite_version FROM control")
        Assert.Single(control)
        Assert.Matches("^1\|2\.0\|" & Environment.MachineName & "\|3\.[0-9.]+$", control(0))
    End Sub

    <Fact>
    Public Sub ExportaCabeceraYContadoresConGrupoClaseYCliente()
        NuevaCarpeta()
        CreateDatabase()
        Exec(Cfg.sysDbFullPath, "INSERT INTO econgroups VALUES (1, @p0, 1, '2026-01-01', 'prueba')", "Grupo")
        Exec(Cfg.sysDbFullPath, "INSERT INTO clients VALUES (1, 1, @p0, @p0, '0', 1, '2026-01-01', 'prueba')", "Cliente")
        Exec(Cfg.clientDbFullPath, Contador, 1, "SN1", "2026-12-01 10:00:00")
        ' ExportarCSV writes a counters.*.csv file into the test folder, with a header and one
        ' line per counter. It turns the group and client ids into names from the system base, and
        ' class 10 into Mono.
        Call New ServicioPrueba().ExportarCSV()
        Dim lineas = File.ReadAllLines(Directory.GetFiles(Carpeta, "counters.*.csv").Single)
        Assert.Equal(2, lineas.Length)
        Assert.Equal("Id;Grupo_Economico;Cliente;Nro_Serie;Fecha_Lectura;Clase_Contador;Valor;IP;Modelo", lineas(0))
        Assert.StartsWith("1;Grupo;Cliente;SN1;", lineas(1))
        Assert.EndsWith(";Mono;500;127.0.0.9;M", lineas(1))
    End Sub

End Class
