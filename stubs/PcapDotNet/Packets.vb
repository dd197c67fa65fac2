' Stand-in for PcapDotNet.Packets, which NuGet does not serve: the layers that CTService builds
' frames from, and the views that read a frame's bytes.
Imports System.Net
Imports PcapDotNet.Packets.Dns
Imports PcapDotNet.Packets.Ethernet
Imports PcapDotNet.Packets.IpV4
Imports PcapDotNet.Packets.Transport

Namespace Packets
    ''' <summary>
    ''' Link types by their DLT numbers; only Ethernet is named.
    ''' </summary>
    Public Enum DataLinkKind
        Ethernet = 1
    End Enum

    Public Class Packet
        Friend ReadOnly Data() As Byte

        Friend Sub New(ByVal data() As Byte)
            Me.Data = data
        End Sub

        Public ReadOnly Property Ethernet As EthernetDatagram
            Get
                Return New EthernetDatagram(Data, 0, Data.Length)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A span of a frame's bytes; the views below read their fields from it.
    ''' </summary>
    Public Class Datagram
        Friend ReadOnly Buffer() As Byte
        Friend ReadOnly Offset As Integer
        Public ReadOnly Property Length As Integer

        Public Sub New(ByVal data() As Byte)
            Me.New(data, 0, data.Length)
        End Sub

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            Me.Buffer = buffer
            Me.Offset = offset
            Me.Length = Math.Max(0, Math.Min(length, buffer.Length - offset))
        End Sub

        Public Function Decode(ByVal encoding As Text.Encoding) As String
            Return encoding.GetString(Buffer, Offset, Length)
        End Function

        Friend Function ToArray() As Byte()
            Return Slice(0, Length)
        End Function

        Friend Function Slice(ByVal at As Integer, ByVal count As Integer) As Byte()
            Return Buffer.Skip(Offset + at).Take(count).ToArray()
        End Function

        Friend Function Word(ByVal at As Integer) As UShort
            Return CUShort(Buffer(Offset + at)) << 8 Or Buffer(Offset + at + 1)
        End Function

        Friend Function DWord(ByVal at As Integer) As UInteger
            Return CUInt(Word(at)) << 16 Or Word(at + 2)
        End Function
    End Class

    Public Interface ILayer
        ''' <summary>
        ''' This layer's bytes followed by payload, the bytes of the layers after it.
        ''' </summary>
        Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte()
    End Interface

    Public Class PayloadLayer
        Implements ILayer
        Public Property Data As Datagram

        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Return Data.ToArray().Concat(payload).ToArray()
        End Function
    End Class

    Public Class PacketBuilder
        Private ReadOnly layers() As ILayer

        Public Sub New(ByVal ParamArray layers() As ILayer)
            Me.layers = layers
        End Sub

        ''' <summary>
        ''' Writes the layers from the last to the first, so that each knows its payload's length.
        ''' The frame keeps no timestamp.
        ''' </summary>
        Public Function Build(ByVal timestamp As DateTime) As Packet
            Dim data() As Byte = {}
            For i = layers.Length - 1 To 0 Step -1
                data = layers(i).Write(data, If(i > 0, layers(i - 1), Nothing), If(i < layers.Length - 1, layers(i + 1), Nothing))
            Next
            Return New Packet(data)
        End Function
    End Class

    Friend Module Bytes
        Friend Sub PutWord(ByVal data() As Byte, ByVal at As Integer, ByVal value As Integer)
            data(at) = CByte(value >> 8 And &HFF)
            data(at + 1) = CByte(value And &HFF)
        End Sub

        Friend Sub PutDWord(ByVal data() As Byte, ByVal at As Integer, ByVal value As UInteger)
            PutWord(data, at, CInt(value >> 16))
            PutWord(data, at + 2, CInt(value And &HFFFFUI))
        End Sub

        ''' <summary>
        ''' The Internet checksum (RFC 1071) of data, added to a sum already begun.
        ''' </summary>
        Friend Function Checksum(ByVal data() As Byte, Optional ByVal sum As Long = 0) As Integer
            For i = 0 To data.Length - 1 Step 2
                sum += CLng(data(i)) << 8 Or If(i + 1 < data.Length, data(i + 1), 0)
            Next
            While sum >> 16 <> 0
                sum = (sum And &HFFFF) + (sum >> 16)
            End While
            Return CInt(Not sum And &HFFFF)
        End Function

        ''' <summary>
        ''' The TCP and UDP checksum: the IPv4 pseudo header, then the segment.
        ''' </summary>
        Friend Function TransportChecksum(ByVal segment() As Byte, ByVal previous As ILayer, ByVal protocol As Byte) As Integer
            Dim ip As IpV4Layer = previous
            Dim pseudo As Byte() = ip.Source.Bytes.Concat(ip.CurrentDestination.Bytes).Concat({0, protocol, CByte(segment.Length >> 8 And &HFF), CByte(segment.Length And &HFF)}).ToArray()
            Return Checksum(segment, Not Checksum(pseudo) And &HFFFF)
        End Function
    End Module
End Namespace

Namespace Packets.Ethernet
    Public Class MacAddress
        Friend ReadOnly Bytes() As Byte

        Public Sub New(ByVal address As String)
            Bytes = address.Split(":"c, "-"c).Select(Function(part) Convert.ToByte(part, 16)).ToArray()
        End Sub

        Friend Sub New(ByVal data As Datagram, ByVal at As Integer)
            Bytes = data.Slice(at, 6)
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(":", Bytes.Select(Function(b) b.ToString("X2")))
        End Function
    End Class

    Public Enum EthernetType
        None = 0
        IpV4 = &H800
    End Enum

    Public Class EthernetLayer
        Implements ILayer
        Public Property Source As MacAddress
        Public Property Destination As MacAddress
        ''' <summary>
        ''' None takes the type from the next layer.
        ''' </summary>
        Public Property EtherType As EthernetType

        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Dim header(13) As Byte
            Destination.Bytes.CopyTo(header, 0)
            Source.Bytes.CopyTo(header, 6)
            ' Only an IpV4Layer lends its type here, and None is written as 0 otherwise, unlike
            ' Pcap.Net, where any layer that can follow Ethernet lends its own type.
            PutWord(header, 12, If(EtherType = EthernetType.None AndAlso TypeOf nextLayer Is IpV4Layer, EthernetType.IpV4, EtherType))
            Return header.Concat(payload).ToArray()
        End Function
    End Class

    Public Class EthernetDatagram
        Inherits Datagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Public ReadOnly Property Destination As MacAddress
            Get
                Return New MacAddress(Me, 0)
            End Get
        End Property

        Public ReadOnly Property Source As MacAddress
            Get
                Return New MacAddress(Me, 6)
            End Get
        End Property

        Public ReadOnly Property EtherType As EthernetType
            Get
                Return Word(12)
            End Get
        End Property

        Public ReadOnly Property IpV4 As IpV4Datagram
            Get
                Return New IpV4Datagram(Buffer, Offset + 14, Length - 14)
            End Get
        End Property
    End Class
End Namespace

Namespace Packets.IpV4
    Public Class IpV4Address
        Friend ReadOnly Bytes() As Byte

        Public Sub New(ByVal address As String)
            Bytes = IPAddress.Parse(address).GetAddressBytes()
        End Sub

        Friend Sub New(ByVal data As Datagram, ByVal at As Integer)
            Bytes = data.Slice(at, 4)
        End Sub

        Public Overrides Function ToString() As String
            Return New IPAddress(Bytes).ToString()
        End Function
    End Class

    Public Enum IpV4Protocol
        Tcp = 6
        Udp = 17
    End Enum

    ''' <summary>
    ''' Only None: no flags and offset 0.
    ''' </summary>
    Public NotInheritable Class IpV4Fragmentation
        Public Shared ReadOnly None As New IpV4Fragmentation
    End Class

    ''' <summary>
    ''' Only None: a 20-byte header.
    ''' </summary>
    Public NotInheritable Class IpV4Options
        Public Shared ReadOnly None As New IpV4Options
    End Class

    Public Class IpV4Layer
        Implements ILayer
        Public Property Source As IpV4Address
        Public Property CurrentDestination As IpV4Address
        Public Property Fragmentation As IpV4Fragmentation
        Public Property Identification As UShort
        Public Property Options As IpV4Options
        Public Property Ttl As Byte
        Public Property TypeOfService As Byte

        ''' <summary>
        ''' The protocol comes from the next layer.
        ''' </summary>
        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Dim header(19) As Byte
            header(0) = &H45
            header(1) = TypeOfService
            PutWord(header, 2, header.Length + payload.Length)
            PutWord(header, 4, Identification)
            header(8) = Ttl
            header(9) = If(TypeOf nextLayer Is TcpLayer, IpV4Protocol.Tcp, If(TypeOf nextLayer Is UdpLayer, IpV4Protocol.Udp, 0))
            Source.Bytes.CopyTo(header, 12)
            CurrentDestination.Bytes.CopyTo(header, 16)
            PutWord(header, 10, Checksum(header))
            Return header.Concat(payload).ToArray()
        End Function
    End Class

    Public Class IpV4Datagram
        Inherits Datagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Private ReadOnly Property HeaderLength As Integer
            Get
                Return (Buffer(Offset) And &HF) * 4
            End Get
        End Property

        ''' <summary>
        ''' Up to the total length, which leaves out the Ethernet padding.
        ''' </summary>
        Private ReadOnly Property PayloadLength As Integer
            Get
                Return Math.Min(Length, Word(2)) - HeaderLength
            End Get
        End Property

        Public ReadOnly Property Identification As UShort
            Get
                Return Word(4)
            End Get
        End Property

        Public ReadOnly Property Protocol As IpV4Protocol
            Get
                Return Buffer(Offset + 9)
            End Get
        End Property

        Public ReadOnly Property Source As IpV4Address
            Get
                Return New IpV4Address(Me, 12)
            End Get
        End Property

        Public ReadOnly Property Destination As IpV4Address
            Get
                Return New IpV4Address(Me, 16)
            End Get
        End Property

        Public ReadOnly Property Tcp As TcpDatagram
            Get
                Return New TcpDatagram(Buffer, Offset + HeaderLength, PayloadLength)
            End Get
        End Property

        Public ReadOnly Property Udp As UdpDatagram
            Get
                Return New UdpDatagram(Buffer, Offset + HeaderLength, PayloadLength)
            End Get
        End Property
    End Class
End Namespace

Namespace Packets.Transport
    <Flags()> Public Enum TcpControlBits
        None = 0
        Fin = 1
        Synchronize = 2
        Reset = 4
        Push = 8
        Acknowledgment = 16
    End Enum

    ''' <summary>
    ''' Only None: a 20-byte header.
    ''' </summary>
    Public NotInheritable Class TcpOptions
        Public Shared ReadOnly None As New TcpOptions
    End Class

    Public Class UdpLayer
        Implements ILayer
        Public Property SourcePort As UShort
        Public Property DestinationPort As UShort

        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Dim segment As Byte() = New Byte(7) {}.Concat(payload).ToArray()
            PutWord(segment, 0, SourcePort)
            PutWord(segment, 2, DestinationPort)
            PutWord(segment, 4, segment.Length)
            Dim sum As Integer = TransportChecksum(segment, previous, IpV4Protocol.Udp)
            PutWord(segment, 6, If(sum = 0, &HFFFF, sum))
            Return segment
        End Function
    End Class

    Public Class TcpLayer
        Implements ILayer
        Public Property SourcePort As UShort
        Public Property DestinationPort As UShort
        Public Property SequenceNumber As UInteger
        Public Property AcknowledgmentNumber As UInteger
        Public Property ControlBits As TcpControlBits
        Public Property Window As UShort
        Public Property UrgentPointer As UShort
        Public Property Options As TcpOptions

        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Dim segment As Byte() = New Byte(19) {}.Concat(payload).ToArray()
            PutWord(segment, 0, SourcePort)
            PutWord(segment, 2, DestinationPort)
            PutDWord(segment, 4, SequenceNumber)
            PutDWord(segment, 8, AcknowledgmentNumber)
            segment(12) = &H50
            segment(13) = ControlBits
            PutWord(segment, 14, Window)
            PutWord(segment, 18, UrgentPointer)
            PutWord(segment, 16, TransportChecksum(segment, previous, IpV4Protocol.Tcp))
            Return segment
        End Function
    End Class

    ''' <summary>
    ''' The ports, which TCP and UDP keep in the same place.
    ''' </summary>
    Public MustInherit Class TransportDatagram
        Inherits Datagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Public ReadOnly Property SourcePort As UShort
            Get
                Return Word(0)
            End Get
        End Property

        Public ReadOnly Property DestinationPort As UShort
            Get
                Return Word(2)
            End Get
        End Property
    End Class

    Public Class TcpDatagram
        Inherits TransportDatagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Public ReadOnly Property SequenceNumber As UInteger
            Get
                Return DWord(4)
            End Get
        End Property

        Public ReadOnly Property AcknowledgmentNumber As UInteger
            Get
                Return DWord(8)
            End Get
        End Property

        Public ReadOnly Property ControlBits As TcpControlBits
            Get
                Return Buffer(Offset + 13)
            End Get
        End Property

        ''' <summary>
        ''' The sequence number after this segment's payload.
        ''' </summary>
        Public ReadOnly Property NextSequenceNumber As UInteger
            Get
                Return CUInt((SequenceNumber + CLng(Payload.Length)) And &HFFFFFFFFL)
            End Get
        End Property

        Public ReadOnly Property Payload As Datagram
            Get
                Dim headerLength As Integer = (Buffer(Offset + 12) >> 4) * 4
                Return New Datagram(Buffer, Offset + headerLength, Length - headerLength)
            End Get
        End Property
    End Class

    Public Class UdpDatagram
        Inherits TransportDatagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Public ReadOnly Property Dns As DnsDatagram
            Get
                Return New DnsDatagram(Buffer, Offset + 8, Length - 8)
            End Get
        End Property
    End Class
End Namespace
