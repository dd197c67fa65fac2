''' <summary>
''' Frames sent on the loopback device, where the started service captures too. Their MAC
''' addresses are not lo's, so the kernel leaves them to the capture handles.
''' </summary>
<Collection("service")>
Public Class PacketTests
    ''' <summary>
    ''' Locally administered addresses (first octet 02), shared by every frame that Frame builds.
    ''' </summary>
    Private Shared ReadOnly Client As New MacAddress("02:00:00:00:00:01")
    Private Shared ReadOnly Server As New MacAddress("02:00:00:00:00:02")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test first rewrites ct.pol with timer 1
    ''' and group A and waits for the reload. The StartedService argument only ties the class to the
    ''' shared started service.
    ''' </summary>
    Public Sub New(ByVal started As StartedService)
        WritePolicy(Policy(timer:="1", groups:="A"))
    End Sub

    Private Shared Function Frame(ByVal source As String, ByVal destination As String, ByVal ParamArray layers() As ILayer) As Packet
        ' The link direction stays Client to Server even for the server-side SYN-ACK in the TLS
        ' test; only the IP addresses change.
        Dim link As New EthernetLayer With {.Source = Client, .Destination = Server}
        ' TTL 64 keeps the test's own frames out of the ip[8] = 100 filter in Exchange, which
        ' keeps only the service's TTL 100 replies.
        Dim ip As New IpV4Layer With {.Source = New IpV4Address(source), .CurrentDestination = New IpV4Address(destination), .Ttl = 64}
        Return New PacketBuilder(New ILayer() {link, ip}.Concat(layers).ToArray()).Build(DateTime.Now)
    End Function

    Private Shared Function Query(ByVal name As String, ByVal port As UShort) As Packet
        ' The source port doubles as the DNS Id, so one number identifies a query in both the UDP
        ' and the DNS header of its answer.
        Return Frame("127.0.0.1", "127.0.0.53", New UdpLayer With {.SourcePort = port, .DestinationPort = 53},
                     New DnsLayer With {.Id = port, .IsRecursionDesired = True, .Answers = {},
                                        .Queries = {New DnsQueryResourceRecord(New DnsDomainName(name), DnsType.A, DnsClass.Internet)}})
    End Function

    Private Shared Function Segment(ByVal source As String, ByVal destination As String, ByVal tcp As TcpLayer, Optional ByVal payload As String = "") As Packet
        ' With the default empty payload the frame still carries a zero-length payload layer, as
        ' the SYN in the TCP test does.
        Return Frame(source, destination, tcp, New PayloadLayer With {.Data = New Datagram(Text.Encoding.ASCII.GetBytes(payload))})
    End Function

    ''' <summary>
    ''' Sends the frames on lo, and returns what the service's builders (TTL 100) send back.
    ''' </summary>
    Private Shared Function Exchange(ByVal ParamArray frames() As Packet) As List(Of Packet)
        ' Single throws unless exactly one local device is named lo.
        Dim lo As LivePacketDevice = LivePacketDevice.AllLocalMachine.Single(Function(d) d.Name = "lo")
        ' The 100 ms read timeout lets ReceivePacket return when no traffic arrives, so the loop
        ' below can check its deadline.
        Dim communicator As PacketCommunicator = lo.Open(65536, PacketDeviceOpenAttributes.MaximumResponsiveness, 100)
        ' Byte 8 of the IPv4 header is the TTL. The filter is set before anything is sent, so
        ' replies to the first frames are not missed.
        communicator.SetFilter(communicator.CreateFilter("ip[8] = 100"))
        For Each sent In frames
            communicator.SendPacket(sent)
        Next
        Dim replies As New List(Of Packet)
        Dim reply As Packet = Nothing
        ' Listens for the full two seconds whatever arrives, so the result holds every reply and
        ' is empty, not an error, when the service answers nothing.
        Dim until As DateTime = Now.AddSeconds(2)
        While Now < until
            If communicator.ReceivePacket(reply) = PacketCommunicatorReceiveResult.Ok Then replies.Add(reply)
        End While
        Return replies
    End Function

    ''' <summary>
    ''' A TLS 1.3 ClientHello with one cipher suite and two extensions, the server name second.
    ''' </summary>
    Private Shared Function Hello(ByVal name As String) As String
        Dim body As String = ChrW(3) & ChrW(3) & New String("r"c, 32) & ChrW(0) & ChrW(0) & ChrW(2) & ChrW(19) & ChrW(1) & ChrW(1) & ChrW(0) & ChrW(0) & ChrW(name.Length + 13) &
            ChrW(0) & ChrW(23) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(name.Length + 5) & ChrW(0) & ChrW(name.Length + 3) & ChrW(0) & ChrW(0) & ChrW(name.Length) & name
        ' For a 16-character name the body is 72 characters and the whole record 81, the length
        ' the TLS test adds to sequence 2001.
        Return ChrW(22) & ChrW(3) & ChrW(1) & ChrW(0) & ChrW(body.Length + 4) & ChrW(1) & ChrW(0) & ChrW(0) & ChrW(body.Length) & body
    End Function

    ''' <summary>
    ''' Three frames go out in one exchange; Assert.Single then proves that the truncated and the
    ''' allowed query got no reply at all.
    ''' </summary>
    <Fact> Public Sub AQueryForARefusedNameGetsTheRedirectAddressAndAnAllowedOneNothing()
        ' A query cut short before its question is logged, and the capture goes on.
        Dim truncated As Packet = Frame("127.0.0.1", "127.0.0.53", New UdpLayer With {.SourcePort = 40005, .DestinationPort = 53}, New PayloadLayer With {.Data = New Datagram({0, 1, 0})})
        Dim answer As Packet = Assert.Single(Exchange(truncated, Query("www.blocked.test", 40000), Query("other.test", 40001)))
        ' The ports and the Id all equal 40000, matching the refused query rather than the allowed
        ' one (40001).
        Assert.Equal(53, answer.Ethernet.IpV4.Udp.SourcePort)
        Assert.Equal(40000, answer.Ethernet.IpV4.Udp.DestinationPort)
        Assert.Equal(40000, answer.Ethernet.IpV4.Udp.Dns.Id)
        Assert.False(answer.Ethernet.IpV4.Udp.Dns.IsQuery)
        ' The answer's TTL 300, its length 4 and the address 10.20.30.42 close the frame.
        Assert.EndsWith(New String({ChrW(0), ChrW(0), ChrW(1), ChrW(44), ChrW(0), ChrW(4), ChrW(10), ChrW(20), ChrW(30), ChrW(42)}),
                        answer.Ethernet.Decode(Text.Encoding.GetEncoding(28591)))
    End Sub

    <Fact> Public Sub TcpToTheRedirectAddressGetsASynAckAndTheRequestTheBlockPage()
        ' The SYN's sequence 1000 makes the expected acknowledgment in the SYN-ACK 1001.
        Dim syn As Packet = Segment("127.0.0.1", "10.20.30.42", New TcpLayer With {.SourcePort = 40002, .DestinationPort = 80, .SequenceNumber = 1000, .ControlBits = TcpControlBits.Synchronize})
        Dim request As Packet = Segment("127.0.0.1", "10.20.30.42", New TcpLayer With {.SourcePort = 40002, .DestinationPort = 80, .SequenceNumber = 1001, .AcknowledgmentNumber = 1338,
                                        .ControlBits = TcpControlBits.Acknowledgment Or TcpControlBits.Push}, "GET / HTTP/1.1" & vbCrLf & "Host: blocked.test" & vbCrLf & vbCrLf)
        Dim replies As List(Of TcpDatagram) = Exchange(syn, request).Select(Function(p) p.Ethernet.IpV4.Tcp).ToList()
        ' SYN-ACK, then ACK, ACK-PSH with the page, and FIN-ACK.
        Assert.Equal({18, 16, 24, 17}, replies.Select(Function(t) CInt(t.ControlBits)))
        Assert.Equal(1001UI, replies(0).AcknowledgmentNumber)
        Assert.StartsWith("HTTP/1.1 200 OK", replies(2).Payload.Decode(Text.Encoding.ASCII))
        Assert.All(replies, Sub(t) Assert.Equal(40002, t.DestinationPort))
    End Sub

    <Fact> Public Sub AClientHelloNamingARefusedServerResetsBothSidesAndAnAllowedOneNothing()
        ' Sent first, so the server's sequence 5000 precedes the ClientHello; the reset back to
        ' the client is expected to carry 5001.
        Dim synAck As Packet = Segment("127.0.0.3", "127.0.0.1", New TcpLayer With {.SourcePort = 443, .DestinationPort = 40003, .SequenceNumber = 5000, .AcknowledgmentNumber = 2001,
                                       .ControlBits = TcpControlBits.Synchronize Or TcpControlBits.Acknowledgment})
        Dim blocked As Packet = Segment("127.0.0.1", "127.0.0.3", New TcpLayer With {.SourcePort = 40003, .DestinationPort = 443, .SequenceNumber = 2001,
                                        .ControlBits = TcpControlBits.Acknowledgment Or TcpControlBits.Push}, Hello("www.blocked.test"))
        ' Same server and sequence on another port, naming an allowed server; it must add no
        ' packet, hence exactly two resets.
        Dim allowed As Packet = Segment("127.0.0.1", "127.0.0.3", New TcpLayer With {.SourcePort = 40004, .DestinationPort = 443, .SequenceNumber = 2001,
                                        .ControlBits = TcpControlBits.Acknowledgment Or TcpControlBits.Push}, Hello("notblocked.test"))
        Dim resets As List(Of TcpDatagram) = Exchange(synAck, blocked, allowed).Select(Function(p) p.Ethernet.IpV4.Tcp).ToList()
        Assert.Equal(2, resets.Count)
        Assert.All(resets, Sub(t) Assert.Equal(TcpControlBits.Reset, t.ControlBits))
        ' The first reset goes to the server, and the second comes as if from the server, back to
        ' the client.
        Assert.Equal({443US, 443US}, {resets(0).DestinationPort, resets(1).SourcePort})
        Assert.Equal({CUInt(2001 + Hello("www.blocked.test").Length), 5001UI}, resets.Select(Function(t) t.SequenceNumber))
    End Sub
End Class
