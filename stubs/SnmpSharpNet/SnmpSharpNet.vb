' STAND-IN for the SnmpSharpNet library, which no package registry here serves.
' Written from the program's own calls, with only the members it uses: SimpleSnmp.Get sends a
' real SNMP GetRequest (BER-encoded, over UDP to port 161) and returns the agent's answer.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace SnmpSharpNet

    Public Enum SnmpVersion
        Ver1 = 0
        Ver2 = 1
        Ver3 = 3
    End Enum

    Public Class SnmpException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class IpAddress
        ''' <summary>
        ''' True for a dotted IPv4 address (four numbers from 0 to 255), spaces around it allowed.
        ''' </summary>
        Public Shared Function IsIP(ByVal text As String) As Boolean
            Dim parts() As String = (text & "").Trim.Split("."c)
            If parts.Length <> 4 Then Return False
            For Each p As String In parts
                Dim n As Integer
                If p.Length = 0 OrElse p.Length > 3 OrElse Not Integer.TryParse(p, Globalization.NumberStyles.None, Nothing, n) OrElse n > 255 Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class Oid
        Private ReadOnly _value As String
        ''' <summary>
        ''' Keeps the trimmed text with no parsing or check of the arcs, and does not override
        ''' Equals or GetHashCode. So, unlike the library's Oid, two instances for the same OID are
        ''' different keys in the dictionary that Get returns.
        ''' </summary>
        Public Sub New(ByVal value As String)
            _value = value.Trim
        End Sub
        Public Overrides Function ToString() As String
            Return _value
        End Function
    End Class

    ''' <summary>
    ''' A value of a variable binding, as text.
    ''' </summary>
    Public Class AsnType
        Private ReadOnly _text As String
        ''' <summary>
        ''' Holds only the value's text. In the library, AsnType is a base class with one subclass
        ''' per SNMP type, so here only ToString behaves as it does there.
        ''' </summary>
        Public Sub New(ByVal text As String)
            _text = text
        End Sub
        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    Public Class SimpleSnmp
        ''' <summary>Milliseconds to wait for the answer</summary>
        Public Timeout As Integer = 2000
        Private ReadOnly _address As Net.IPAddress
        Private ReadOnly _community As String
        Private Shared _requestId As Integer = Environment.TickCount And &HFFFF

        Public Sub New(ByVal host As String, ByVal community As String)
            _community = community
            Net.IPAddress.TryParse((host & "").Trim, _address)
        End Sub

        Public ReadOnly Property Valid As Boolean
            Get
                Return _address IsNot Nothing AndAlso Not String.IsNullOrEmpty(_community)
            End Get
        End Property

        ''' <summary>
        ''' Sends one GetRequest for the OIDs. Returns Nothing when the agent answers with an error
        ''' status; throws SnmpException when no answer arrives in time.
        ''' </summary>
        Public Function [Get](ByVal version As SnmpVersion, ByVal oids() As String) As Dictionary(Of Oid, AsnType)
            ' When no answer comes within Timeout, this throws SnmpException. The library's
            ' SimpleSnmp, with SuppressExceptions left at its default, returns Nothing instead.
            Dim id As Integer = Threading.Interlocked.Increment(_requestId)
            Dim binds As New List(Of Byte)
            For Each o As String In oids
                binds.AddRange(Encode(&H30, Concat(Encode(&H6, EncodeOid(o)), {&H5, 0})))
            Next
            Dim pdu = Encode(&HA0, Concat(Int(id), Int(0), Int(0), Encode(&H30, binds.ToArray)))
            Dim message = Encode(&H30, Concat(Int(If(version = SnmpVersion.Ver1, 0, 1)), Encode(&H4, Encoding.ASCII.GetBytes(_community)), pdu))

            Dim sinRespuesta As New SnmpException("No answer from " & _address.ToString & ": " & GetType(TimeoutException).FullName)
            Using udp As New UdpClient(_address.AddressFamily)
                udp.Client.ReceiveTimeout = Timeout
                udp.Send(message, message.Length, New IPEndPoint(_address, 161))
                Dim deadline = DateTime.UtcNow.AddMilliseconds(Timeout)
                Do
                    Dim answer() As Byte
                    Try
                        Dim from As New IPEndPoint(Net.IPAddress.Any, 0)
                        answer = udp.Receive(from)
                    Catch ex As SocketException
                        Throw sinRespuesta
                    End Try
                    Dim result = ParseResponse(answer, id)
                    If result IsNot Nothing Then Return If(result.Count = 0, Nothing, result)
                Loop While DateTime.UtcNow < deadline
                Throw sinRespuesta
            End Using
        End Function

        ' Returns Nothing for a datagram that is not the answer to this request, an empty
        ' dictionary for an answer with an error status, else the variable bindings.
        Private Shared Function ParseResponse(ByVal data() As Byte, ByVal id As Integer) As Dictionary(Of Oid, AsnType)
            Try
                Dim pos As Integer = 0
                Dim message = ReadTlv(data, pos)
                pos = message.Start
                ReadTlv(data, pos) ' version
                ReadTlv(data, pos) ' community
                Dim pdu = ReadTlv(data, pos)
                If pdu.Tag <> &HA2 Then Return Nothing
                pos = pdu.Start
                If ReadInteger(data, ReadTlv(data, pos)) <> id Then Return Nothing
                Dim errorStatus = ReadInteger(data, ReadTlv(data, pos))
                ReadTlv(data, pos) ' error index
                Dim result As New Dictionary(Of Oid, AsnType)
                If errorStatus <> 0 Then Return result
                Dim list = ReadTlv(data, pos)
                pos = list.Start
                While pos < list.Start + list.Length
                    Dim bind = ReadTlv(data, pos)
                    Dim p As Integer = bind.Start
                    Dim name = ReadTlv(data, p)
                    Dim value = ReadTlv(data, p)
                    result.Add(New Oid(DecodeOid(data, name)), New AsnType(ValueText(data, value)))
                End While
                Return result
            Catch ex As IndexOutOfRangeException
                Return Nothing
            End Try
        End Function

        Private Shared Function ValueText(ByVal data() As Byte, ByVal v As Tlv) As String
            Select Case v.Tag
                Case &H2, &H41, &H42, &H43, &H46 ' Integer, Counter32, Gauge32, TimeTicks, Counter64
                    If v.Tag = &H2 Then Return ReadInteger(data, v).ToString
                    Dim n As ULong = 0
                    For i As Integer = v.Start To v.Start + v.Length - 1
                        n = (n << 8) Or data(i)
                    Next
                    Return n.ToString
                Case &H4 ' Octet string
                    Return Encoding.UTF8.GetString(data, v.Start, v.Length)
                Case &H6
                    Return DecodeOid(data, v)
                Case &H40 ' IpAddress
                    Return String.Join(".", Array.ConvertAll(Of Byte, String)(Slice(data, v), Function(b) b.ToString))
                Case &H5
                    Return "Null"
                Case &H80
                    Return "noSuchObject"
                Case &H81
                    Return "noSuchInstance"
                Case Else
                    Return BitConverter.ToString(Slice(data, v)).Replace("-", " ")
            End Select
        End Function

        Private Structure Tlv
            Public Tag As Integer
            Public Start As Integer
            Public Length As Integer
        End Structure

        Private Shared Function ReadTlv(ByVal data() As Byte, ByRef pos As Integer) As Tlv
            Dim t As New Tlv
            t.Tag = data(pos)
            Dim len As Integer = data(pos + 1)
            pos += 2
            If len > &H7F Then
                Dim count = len And &H7F
                len = 0
                For i As Integer = 1 To count
                    len = (len << 8) Or data(pos)
                    pos += 1
                Next
            End If
            t.Start = pos
            t.Length = len
            If pos + len > data.Length Then Throw New IndexOutOfRangeException
            pos += len
            Return t
        End Function

        Private Shared Function ReadInteger(ByVal data() As Byte, ByVal v As Tlv) As Long
            Dim n As Long = If(v.Length > 0 AndAlso data(v.Start) >= &H80, -1, 0)
            For i As Integer = v.Start To v.Start + v.Length - 1
                n = (n << 8) Or data(i)
            Next
            Return n
        End Function

        Private Shared Function Slice(ByVal data() As Byte, ByVal v As Tlv) As Byte()
            Dim b(v.Length - 1) As Byte
            Array.Copy(data, v.Start, b, 0, v.Length)
            Return b
        End Function

        Private Shared Function DecodeOid(ByVal data() As Byte, ByVal v As Tlv) As String
            If v.Length = 0 Then Return ""
            Dim parts As New List(Of String) From {(data(v.Start) \ 40).ToString, (data(v.Start) Mod 40).ToString}
            Dim n As Long = 0
            For i As Integer = v.Start + 1 To v.Start + v.Length - 1
                n = (n << 7) Or (data(i) And &H7F)
                If data(i) < &H80 Then
                    parts.Add(n.ToString)
                    n = 0
                End If
            Next
            Return String.Join(".", parts)
        End Function

        Private Shared Function EncodeOid(ByVal text As String) As Byte()
            Dim arcs() As String = text.Trim.Trim("."c).Split("."c)
            Dim bytes As New List(Of Byte) From {CByte(40 * CInt(arcs(0)) + CInt(arcs(1)))}
            For i As Integer = 2 To arcs.Length - 1
                Dim n As Long = CLng(arcs(i))
                Dim chunk As New List(Of Byte) From {CByte(n And &H7F)}
                n >>= 7
                While n > 0
                    chunk.Insert(0, CByte((n And &H7F) Or &H80))
                    n >>= 7
                End While
                bytes.AddRange(chunk)
            Next
            Return bytes.ToArray
        End Function

        Private Shared Function Int(ByVal value As Integer) As Byte()
            Dim b As New List(Of Byte)(BitConverter.GetBytes(value))
            b.Reverse()
            While b.Count > 1 AndAlso ((b(0) = 0 AndAlso b(1) < &H80) OrElse (b(0) = &HFF AndAlso b(1) >= &H80))
                b.RemoveAt(0)
            End While
            Return Encode(&H2, b.ToArray)
        End Function

        Private Shared Function Encode(ByVal tag As Byte, ByVal content() As Byte) As Byte()
            Dim b As New List(Of Byte) From {tag}
            If content.Length < &H80 Then
                b.Add(CByte(content.Length))
            Else
                b.AddRange({&H82, CByte(content.Length >> 8), CByte(content.Length And &HFF)})
            End If
            b.AddRange(content)
            Return b.ToArray
        End Function

        Private Shared Function Concat(ByVal ParamArray parts()() As Byte) As Byte()
            Dim b As New List(Of Byte)
            For Each p In parts
                b.AddRange(p)
            Next
            Return b.ToArray
        End Function
    End Class

End Namespace
