Imports EvneVex.ModImpresiones

''' <summary>
''' Contra las impresoras de los stand-ins: A (LXA0001) en 127.0.0.2, B (CNB1234567) en
''' 127.0.0.3, un equipo SNMP que no es impresora en 127.0.0.4, y nada en 127.0.0.5.
''' </summary>
Public Class ImpresorasTests

    <Fact>
    Public Sub BuscaEnLosRangosYGuardaLasImpresoras()
        NuevaCarpeta()
        CreateDatabase()
        Cfg("snmpProtocolVersion") = "3"
        Dim s As New ServicioPrueba
        s.Iniciar()
        s.UpdateDevices()
        Assert.Equal({"CNB1234567|40|6789|127.0.0.3|HP_LaserJet_M404", "LXA0001|40|12345|127.0.0.2|Lexmark_CX725"},
                     Filas(Cfg.clientDbFullPath, "SELECT serialnumber, counterclass_id, readvalue, ip, model FROM counters ORDER BY serialnumber"))
        Dim log = Leer(Cfg.logFullPath)
        Assert.Contains(";DEVICE;127.0.0.4;-;No es una impresora", log)
        Assert.Contains(";SNMP;127.0.0.5;public;Es una impresora?;1.3.6.1.2.1.43.10.2.1.4.1.1;Timeout", log)
        Assert.Contains(";DEVICE;127.0.0.5;-;No es una impresora", log)
        Assert.Contains(";SNMP;127.0.0.2;public;GetPrinterManufacturer;1.3.6.1.2.1.43.8.2.1.14.1.1;Lexmark International", log)
        ' Un modelo o una serie sin letras ni dígitos queda vacío
        Assert.Equal("", Normalize("---"))
    End Sub

    <Fact>
    Public Sub RegistradaSumaPorClaseConFactoresYDesconocidaSeDescarta()
        NuevaCarpeta()
        CreateDatabase()
        ' Mono = total - color; Color = color
        RegistrarImpresoraA({10, 20}, {23, 1, 10}, {22, -1, 10}, {22, 1, 20})
        Cfg("supplies") = "0"
        Cfg("persistUnknownDevices") = "0"
        Procesar("127.0.0.2")
        Procesar("127.0.0.3")
        Assert.Equal({"LXA0001|10|8345|1", "LXA0001|20|4000|1"},
                     Filas(Cfg.clientDbFullPath, "SELECT serialnumber, counterclass_id, readvalue, client_id FROM counters ORDER BY counterclass_id"))
        Assert.Contains(";DEVICE;127.0.0.3;CNB1234567;Impresora desconocida;No persistir", Leer(Cfg.logFullPath))
    End Sub

    <Fact>
    Public Sub InsumosYDatosDeSistemaConMarcaDeLecturaFallida()
        NuevaCarpeta()
        CreateDatabase()
        ' 74 y 75: capacidad de los insumos 1 y 2; la impresora A no tiene el 2
        RegistrarImpresoraA({}, {74, 1, 50}, {75, 1, 50})
        Procesar("127.0.0.2")
        Assert.Equal({"74|15000", "75|-999999", "90|Mesa de ayuda", "91|Oficina 1", "106|"},
                     Filas(Cfg.clientDbFullPath, "SELECT stc_oids_id, valor FROM valorOid WHERE stc_machines_id = 1 ORDER BY stc_oids_id"))

        ' Niveles de insumos: una fila por OID y día
        Dim m = GetDevice("LXA0001")
        SaveSupplies(m, "1.3.6.1.2.1.43.11.1.1.9.1.1", 7500)
        SaveSupplies(m, "1.3.6.1.2.1.43.11.1.1.9.1.2", 900)
        SaveSupplies(m, "1.3.6.1.2.1.43.11.1.1.9.1.1", 7400)
        Assert.Equal({"1.3.6.1.2.1.43.11.1.1.9.1.1|7400", "1.3.6.1.2.1.43.11.1.1.9.1.2|900"},
                     Filas(Cfg.clientDbFullPath, "SELECT oid, readvalue FROM supplies ORDER BY oid"))
    End Sub

End Class
