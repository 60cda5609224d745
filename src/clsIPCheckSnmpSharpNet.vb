''' <summary>
''' Clase para cumplir cada thread
''' </summary>
Public Class clsIPCheckSnmpSharpNet

    ''' <summary>
    ''' OID read by isAPrinter; a device is treated as a printer only when some community returns a
    ''' non-blank value for it.
    ''' </summary>
    Const SNMP_TPC_OID As String = "1.3.6.1.2.1.43.10.2.1.4.1.1"

    ''' <summary>
    ''' La ip que se va a analizar
    ''' </summary>
    Public IP As String

    ''' <summary>
    ''' La versión del protocolo que se va a utilizar
    ''' </summary>
    Public ProtocolVersion As SnmpSharpNet.SnmpVersion

    ''' <summary>
    ''' Timeout en milisegundos para los requests SNMP
    ''' </summary>
    Public SnmpGetTimeout As Long

    ''' <summary>
    ''' Lista de communities que se van a usar en el analisis
    ''' </summary>
    Public Communities() As String


    ''' <summary>
    ''' Shared by every instance, so all threads see a single count; Procesar only reads it for its
    ''' start and end log lines, and lowers it through Interlocked so that concurrent decrements are
    ''' not lost.
    ''' </summary>
    Public Shared activeThreads As Integer = 0
    ''' <summary>
    ''' Nothing is initialised here, so the caller must set IP, ProtocolVersion, SnmpGetTimeout and
    ''' Communities before calling Procesar, because the SNMP helpers read all of them and SNMPGet
    ''' loops over Communities.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Procesa la ip del thread
    ''' </summary>
    Public Sub Procesar()
        ' The count logged here still includes this thread, because the decrement comes only after
        ' all SNMP work has finished.
        WriteLog("THREAD;" & IP & ";Inicio de proceso;Threads activos:" & activeThreads.ToString, True)
        ' A device that fails this test only gets a log line, and no serial, counter or supply
        ' query is made for it.
        If isAPrinter(IP) Then
            ' GetPrinterSN falls back to the trimmed IP when no serial OID answers, so a silent
            ' device is looked up by its address.
            Dim SN As String = GetPrinterSN(IP)
            Dim Maquina As clsMaquina = GetDevice(SN)
            ' A zero ID marks a device that GetDevice did not know; it is skipped unless the
            ' persistUnknownDevices setting, once trimmed, equals "1". Because And does not
            ' short-circuit, both sides are always evaluated.
            If Maquina.ID = 0 And My.Settings.persistUnknownDevices.Trim <> "1" Then
                WriteLog("DEVICE;" & IP & ";" & Maquina.SN.Trim & ";Impresora desconocida;No persistir", False)
            Else
                ' la impresora está registrada, o debe ser creada
                Dim isDirty As Boolean = False

                ' These comparisons must run before Maquina.IP is overwritten below; after that
                ' assignment the IP test would always be false.
                isDirty = isDirty Or Maquina.IP <> IP
                isDirty = isDirty Or Maquina.idGrupoEmpresario <> ModImpresiones.GetIdGrupoEmpresario

                Maquina.IP = IP
                ' Each of these calls queries the device again, one OID and one community at a
                ' time, so an unresponsive device can cost up to one timeout per OID per community
                ' in each call.
                Maquina.Duplex = GetPrinterHasDuplex(IP)
                Maquina.Model = GetPrinterModel(IP)
                Maquina.Marca = GetPrinterMarca(IP)
                Maquina.TPC = GetPrinterTPC(IP)
                Maquina.Colores = GetPrinterColores(IP)

                ' These checks only log. Registration continues below in both cases, so an
                ' unregistered device, or one in another group, still has its counters saved.
                If Not DeviceExists(SN) Then
                    WriteLog("DEVICE;" & IP & ";" & Maquina.SN.Trim & ";Impresora no registrada", False)
                ElseIf Maquina.idGrupoEmpresario <> GetIdGrupoEmpresario() Then
                    WriteLog("DEVICE;" & IP & ";" & Maquina.SN.Trim & ";Impresora asignada a otro grupo empresario", False)
                End If

                ' Counters are saved for every device that reaches this point. Sys data and
                ' supplies are read only when the supplies setting equals 1, and sys data is read
                ' first.
                RegisterCounters(Maquina)

                If My.Settings.supplies = 1 Then
                    RegisterSysData(Maquina)
                    RegisterSupplies(Maquina)
                End If

            End If
        Else
            WriteLog("DEVICE;" & IP & ";-;No es una impresora", True)
        End If
        ' Pairs with the increment that EvneVex.IPCheck makes before it starts the thread, so
        ' the shared count returns to its earlier value when the device has been handled.
        System.Threading.Interlocked.Decrement(activeThreads)
        WriteLog("THREAD;" & IP & ";Fin de proceso;Threads activos:" & activeThreads.ToString, True)
    End Sub

    ''' <summary>
    ''' Returns False for a blank IP without any network traffic. Otherwise SNMPGet returns ""
    ''' whenever every community fails, so any non-blank reply makes the device count as a printer.
    ''' </summary>
    Public Function isAPrinter(ByVal IP As String) As Boolean
        Dim S As String = ""
        If IP.Trim.Length > 0 Then
            ' S is still empty at this point, so the inner condition holds and the Ver3 path
            ' queries the same OID as the other branch.
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, SNMP_TPC_OID, "Es una impresora?"))
                    Return S.Length > 0
                Else
                    Return S.Length > 0
                End If
            Else
                Return SNMPGet(IP, SNMP_TPC_OID, "Es una impresora?").Trim.Length > 0
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries the duplex OIDs in the order GetOIDs gives them and returns True at the first reply
    ''' whose number is 3 or 4. A reply with any other value does not stop the loop, so a later OID
    ''' can still return True.
    ''' </summary>
    Public Function GetPrinterHasDuplex(IP As String) As Boolean
        Dim S As String
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toDuplex)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "CheckHasDuplex"))
                End If
            Else
                S = Trim(SNMPGet(IP, Oid.OID, "CheckHasDuplex"))
            End If
            If S.Length > 0 Then
                ' Val reads the leading number of the text, so "4" gives 4, while a non-numeric
                ' reply such as "noSuchInstance" gives 0 and fails the test.
                If Val(S) = 3 Or Val(S) = 4 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The first OID whose reply is non-empty and is not one of the two no-value markers wins, and
    ''' its reply is passed through Normalize. The marker comparison ignores case.
    ''' </summary>
    Private Function GetPrinterSN(IP As String) As String
        Dim S As String = ""
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toNroDeSerie)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterSN"))
                End If
            Else
                S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterSN"))
            End If

            If S.Length > 0 And S.Trim.ToLower <> "nosuchobject" And S.Trim.ToLower <> "nosuchinstance" Then
                Return Normalize(S)
            End If

        Next
        Return IP.Trim
    End Function
    ''' <summary>
    ''' Returns Val of the first usable reply, or 0 when there is none. A non-numeric reply such as
    ''' "abc" passes the filter and ends the search, but Val turns it into 0.
    ''' </summary>
    Private Function GetPrinterColores(IP As String) As Long
        Dim S As String = ""
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toColores)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterColors"))
                End If
            Else
                S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterColors"))
            End If
            If S.Length > 0 And S.Trim.ToLower <> "nosuchobject" And S.Trim.ToLower <> "nosuchinstance" Then
                Return Val(S)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' The result becomes Maquina.TPC, which RegisterCounters saves whole under class 40 or under
    ''' the single configured class.
    ''' </summary>
    Private Function GetPrinterTPC(IP As String) As Long
        Dim S As String = ""
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toTPC)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterTPC"))
                End If
            Else
                S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterTPC"))
            End If
            If S.Length > 0 And S.Trim.ToLower <> "nosuchobject" And S.Trim.ToLower <> "nosuchinstance" Then
                Return Val(S)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Unlike the other readers, this one also rejects the literal text "null". It returns "" when
    ''' no OID gives a usable reply.
    ''' </summary>
    Private Function GetPrinterModel(IP As String) As String
        Dim S As String = ""
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toModelo)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterModel"))
                End If
            Else
                S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterModel"))
            End If

            If S.Length > 0 And S.Trim.ToLower <> "null" And S.Trim.ToLower <> "nosuchobject" And S.Trim.ToLower <> "nosuchinstance" Then
                Return Normalize(S)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' S has just been cleared, so the OID is queried in both branches below, and the first usable
    ''' reply is normalised and returned.
    ''' </summary>
    Private Function GetPrinterMarca(IP As String) As String
        Dim S As String = ""
        For Each Oid As clsOid In GetOIDs(clsOid.tipoOid.toMarca)
            S = ""
            If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterManufacturer"))
            Else
                If S.Length = 0 Or S.Trim.ToLower = "nosuchobject" Or S.Trim.ToLower = "nosuchinstance" Then
                    S = Trim(SNMPGet(IP, Oid.OID, "GetPrinterManufacturer"))
                End If
            End If
            If S.Length > 0 And S.Trim.ToLower <> "nosuchobject" And S.Trim.ToLower <> "nosuchinstance" Then
                Return Normalize(S)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Without an article (idArticulo &lt;= 0), or when no counter classes are configured, the
    ''' whole TPC is saved under class 40. With one class, the TPC goes to lst.Item(1). With several
    ''' classes, each class saves the sum of its own specific OIDs, with each reading multiplied by
    ''' that OID's Factor.
    ''' </summary>
    Private Sub RegisterCounters(maquina As clsMaquina)

        If maquina.idArticulo <= 0 Then
            SaveCounter(maquina, 40, maquina.TPC)
        Else
            Dim lst = GetClasesContadores(maquina)
            If Not lst.Count > 0 Then
                SaveCounter(maquina, 40, maquina.TPC)
            ElseIf lst.Count = 1 Then
                SaveCounter(maquina, lst.Item(1), maquina.TPC)
            Else
                ' Example: a class with two OIDs that read 1000 and 250, with factors 1 and 2,
                ' saves 1000*1 + 250*2 = 1500.
                For Each IdClaseContador As Long In lst
                    Dim Total As Long = 0
                    For Each Oid As clsOid In GetSpecificOIDs(IdClaseContador, maquina)
                        Dim S As Long = 0
                        If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                            If Not S > 0 Then
                                S = Val(SNMPGet(maquina.IP, Oid.OID, "RegisterCounters"))
                            End If
                        Else
                            S = Val(SNMPGet(maquina.IP, Oid.OID, "RegisterCounters"))
                        End If
                        ' Readings of zero or less add nothing; since Val("") is 0, this includes
                        ' reads where every community failed.
                        If S > 0 Then
                            Total += S * Oid.Factor
                        End If
                    Next
                    ' The total is saved even when it is zero, so a class whose OIDs all fail
                    ' records 0.
                    SaveCounter(maquina, IdClaseContador, Total)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the class-50 OIDs for the device through SNMPGetSupplies, which returns "-999999" when
    ''' no community answers. A failed read is therefore stored as -999999, not 0, and can be told
    ''' apart from an empty supply.
    ''' </summary>
    Private Sub RegisterSupplies(maquina As clsMaquina)
        If maquina.idArticulo <= 0 Then
            modLog.WriteLog(IP & " Máquina: " & maquina.SN.Trim & " no encontrada en base de canal", False)
        Else
            For Each Oid As clsOid In GetSpecificOIDs(50, maquina)
                Dim S As Long = 0
                If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                    If Not S > 0 Then
                        S = Val(SNMPGetSupplies(maquina.IP, Oid.OID, "RegisterSupplies"))
                    End If
                Else
                    S = Val(SNMPGetSupplies(maquina.IP, Oid.OID, "RegisterSupplies"))
                End If
                ' Every reading is logged and saved, including the failure value; nothing is
                ' filtered here.
                WriteLog(IP & " Lectura:" & S & "; Máquina: " & maquina.SN.Trim & " Oid.OID: " & Oid.OID, False)
                SaveValorOid(maquina, Oid.ID, S)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unlike counters and supplies, the raw reply text is stored without Val, so a failed read is
    ''' saved as an empty string.
    ''' </summary>
    Private Sub RegisterSysData(maquina As clsMaquina)
        If maquina.idArticulo <= 0 Then
            WriteLog(IP & " Máquina: " & maquina.SN.Trim & " no encontrada en base de canal", False)
        Else
            For Each Oid As clsOid In GetSysDataOIDs(maquina)
                Dim S As String = ""
                If ProtocolVersion = SnmpSharpNet.SnmpVersion.Ver3 Then
                    If Not S.Length > 0 Then
                        S = SNMPGet(maquina.IP, Oid.OID, "RegisterSysData")
                    End If
                Else
                    S = SNMPGet(maquina.IP, Oid.OID, "RegisterSysData")
                End If
                WriteLog(IP & " Lectura:" & S & ";RegisterSysData; Máquina: " & maquina.SN.Trim & " OidID: " & Oid.ID, False)
                SaveValorOid(maquina, Oid.ID, S)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tries each community in array order, building a new SimpleSnmp with the configured timeout
    ''' for each attempt. An error in one attempt is logged and the next community is tried. Returns
    ''' "" when the IP does not parse or every community fails, and callers read that as no answer.
    ''' </summary>
    Private Function SNMPGet(ByVal sIP As String, ByVal sOID As String, Optional Objetivo As String = "") As String
        Dim result As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        Dim oids() As String = {sOID}

        If SnmpSharpNet.IpAddress.IsIP(sIP) Then
            For Each sComm As String In Communities
                Try
                    Dim snmp As New SnmpSharpNet.SimpleSnmp(sIP, sComm)
                    snmp.Timeout = SnmpGetTimeout
                    If Not snmp.Valid Then
                        WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 10: Invalid hostname/community", True)
                    Else
                        ' The request is sent as SNMP version 1 regardless of ProtocolVersion;
                        ' ProtocolVersion only chooses branches in the callers.
                        result = snmp.Get(SnmpSharpNet.SnmpVersion.Ver1, oids)
                        If result IsNot Nothing Then
                            ' loop through results, extract key/value pair
                            For Each KeyValue As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In result
                                ' The function returns at the first entry, so once a value arrives
                                ' the remaining communities are never tried.
                                WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";" & KeyValue.Value.ToString, True)
                                Return KeyValue.Value.ToString
                            Next
                        Else
                            WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 11: No result received", True)
                        End If
                    End If
                Catch ex1 As SnmpSharpNet.SnmpException
                    Dim S As String = ex1.Message
                    ' The message is shortened for the log. A message that begins with the Spanish
                    ' prefix keeps only what follows the prefix and the single character after it,
                    ' so "Se produjo una excepción de tipo X" is logged as "X".
                    If S.IndexOf("TimeoutException") > 0 Then
                        S = "Timeout"
                    ElseIf S.StartsWith("Se produjo una excepción de tipo") Then
                        S = S.Substring(Len("Se produjo una excepción de tipo") + 1)
                    Else
                        S = "Excepcion:" & S
                    End If
                    WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";" & S, True)
                Catch ex As Exception
                    ' Any other exception is logged with code 9, and the loop moves on to the next
                    ' community.
                    WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 9:" & ex.Message, True)
                End Try
            Next
        Else
            ' An address that does not parse is logged once, and no community is tried.
            WriteLog("SNMP;" & sIP & ";-;" & Objetivo & ";" & sOID & ";IP inválida", True)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Performs the same lookup as SNMPGet; the only difference is the value returned when nothing
    ''' is read.
    ''' </summary>
    Private Function SNMPGetSupplies(ByVal sIP As String, ByVal sOID As String, Optional Objetivo As String = "") As String
        Dim result As Dictionary(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType)
        Dim oids() As String = {sOID}

        If SnmpSharpNet.IpAddress.IsIP(sIP) Then
            For Each sComm As String In Communities
                Try
                    Dim snmp As New SnmpSharpNet.SimpleSnmp(sIP, sComm)
                    snmp.Timeout = SnmpGetTimeout
                    If Not snmp.Valid Then
                        WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 10: Invalid hostname/community", True)
                    Else
                        result = snmp.Get(SnmpSharpNet.SnmpVersion.Ver1, oids)
                        If result IsNot Nothing Then
                            ' loop through results, extract key/value pair
                            For Each KeyValue As KeyValuePair(Of SnmpSharpNet.Oid, SnmpSharpNet.AsnType) In result
                                WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";" & KeyValue.Value.ToString, True)
                                Return KeyValue.Value.ToString
                            Next
                        Else
                            WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 11: No result received", True)
                        End If
                    End If
                Catch ex1 As SnmpSharpNet.SnmpException
                    Dim S As String = ex1.Message
                    If S.IndexOf("TimeoutException") > 0 Then
                        S = "Timeout"
                    ElseIf S.StartsWith("Se produjo una excepción de tipo") Then
                        S = S.Substring(Len("Se produjo una excepción de tipo") + 1)
                    Else
                        S = "Excepcion:" & S
                    End If
                    WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";" & S, True)
                Catch ex As Exception
                    WriteLog("SNMP;" & sIP & ";" & sComm & ";" & Objetivo & ";" & sOID & ";Error 9:" & ex.Message, True)
                End Try
            Next
        Else
            WriteLog("SNMP;" & sIP & ";-;" & Objetivo & ";" & sOID & ";IP inválida", True)
        End If

        ' Val turns this into -999999 in RegisterSupplies, which marks a read that no community
        ' answered.
        Return "-999999"
    End Function

End Class
