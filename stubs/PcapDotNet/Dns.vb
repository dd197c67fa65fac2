' Stand-in for PcapDotNet.Packets.Dns, which NuGet does not serve: the DNS message that CTService
' builds for its answers, and the view of a captured one.
Imports PcapDotNet.Packets.IpV4

Namespace Packets.Dns
    Public Enum DnsType
        A = 1
    End Enum

    Public Enum DnsClass
        Internet = 1
    End Enum

    Public Enum DnsOpCode
        Query = 0
    End Enum

    Public Enum DnsResponseCode
        NoError = 0
    End Enum

    ''' <summary>
    ''' Names are always written in full.
    ''' </summary>
    Public Enum DnsDomainNameCompressionMode
        [Nothing] = 0
    End Enum

    Public Class DnsDomainName
        Private ReadOnly name As String

        Public Sub New(ByVal name As String)
            Me.name = name.TrimEnd("."c)
        End Sub

        ''' <summary>
        ''' Each label behind its length, then a zero.
        ''' </summary>
        Friend Function ToBytes() As Byte()
            Dim data As New List(Of Byte)
            For Each label In name.Split("."c).Where(Function(l) l.Length > 0)
                data.Add(CByte(label.Length))
                data.AddRange(Text.Encoding.ASCII.GetBytes(label))
            Next
            data.Add(0)
            Return data.ToArray()
        End Function

        Public Overrides Function ToString() As String
            Return name
        End Function
    End Class

    Public Class DnsResourceDataIpV4
        Friend ReadOnly Data As IpV4Address

        Public Sub New(ByVal data As IpV4Address)
            Me.Data = data
        End Sub
    End Class

    Public Class DnsQueryResourceRecord
        Public ReadOnly Property DomainName As DnsDomainName
        Private ReadOnly type As DnsType
        Private ReadOnly dnsClass As DnsClass

        Public Sub New(ByVal domainName As DnsDomainName, ByVal type As DnsType, ByVal dnsClass As DnsClass)
            Me.DomainName = domainName
            Me.type = type
            Me.dnsClass = dnsClass
        End Sub

        Friend Overridable Function ToBytes() As Byte()
            Dim data() As Byte = New Byte(3) {}
            Bytes.PutWord(data, 0, type)
            Bytes.PutWord(data, 2, dnsClass)
            Return DomainName.ToBytes().Concat(data).ToArray()
        End Function
    End Class

    Public Class DnsDataResourceRecord
        Inherits DnsQueryResourceRecord
        Private ReadOnly ttl As Integer
        ''' <summary>
        ''' Only IPv4 address data fits in a record here, unlike Pcap.Net, where a data record takes
        ''' any DnsResourceData.
        ''' </summary>
        Private ReadOnly data As DnsResourceDataIpV4

        Public Sub New(ByVal domainName As DnsDomainName, ByVal type As DnsType, ByVal dnsClass As DnsClass, ByVal ttl As Integer, ByVal data As DnsResourceDataIpV4)
            MyBase.New(domainName, type, dnsClass)
            Me.ttl = ttl
            Me.data = data
        End Sub

        Friend Overrides Function ToBytes() As Byte()
            Dim fields() As Byte = New Byte(5) {}
            Bytes.PutDWord(fields, 0, CUInt(ttl))
            Bytes.PutWord(fields, 4, data.Data.Bytes.Length)
            Return MyBase.ToBytes().Concat(fields).Concat(data.Data.Bytes).ToArray()
        End Function
    End Class

    Public Class DnsLayer
        Implements ILayer
        Public Property Id As UShort
        Public Property IsResponse As Boolean
        Public Property OpCode As DnsOpCode
        Public Property IsAuthoritativeAnswer As Boolean
        Public Property IsTruncated As Boolean
        Public Property IsRecursionDesired As Boolean
        Public Property IsRecursionAvailable As Boolean
        Public Property FutureUse As Boolean
        Public Property IsAuthenticData As Boolean
        Public Property IsCheckingDisabled As Boolean
        Public Property ResponseCode As DnsResponseCode
        Public Property Queries As DnsQueryResourceRecord()
        Public Property Answers As DnsDataResourceRecord()
        Public Property DomainNameCompressionMode As DnsDomainNameCompressionMode

        Public Function Write(ByVal payload() As Byte, ByVal previous As ILayer, ByVal nextLayer As ILayer) As Byte() Implements ILayer.Write
            Dim header(11) As Byte
            Dim flags As Integer = If(IsResponse, &H8000, 0) Or OpCode << 11 Or If(IsAuthoritativeAnswer, &H400, 0) Or
                If(IsTruncated, &H200, 0) Or If(IsRecursionDesired, &H100, 0) Or If(IsRecursionAvailable, &H80, 0) Or
                If(FutureUse, &H40, 0) Or If(IsAuthenticData, &H20, 0) Or If(IsCheckingDisabled, &H10, 0) Or ResponseCode
            Bytes.PutWord(header, 0, Id)
            Bytes.PutWord(header, 2, flags)
            ' The authority and additional counts stay zero, as this layer has no Authorities or
            ' Additionals, unlike Pcap.Net's DnsLayer.
            Bytes.PutWord(header, 4, Queries.Length)
            Bytes.PutWord(header, 6, Answers.Length)
            Dim message As IEnumerable(Of Byte) = header
            For Each record In Queries.Concat(Answers)
                message = message.Concat(record.ToBytes())
            Next
            Return message.Concat(payload).ToArray()
        End Function
    End Class

    Public Class DnsDatagram
        Inherits Datagram

        Friend Sub New(ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(buffer, offset, length)
        End Sub

        Public ReadOnly Property Id As UShort
            Get
                Return Word(0)
            End Get
        End Property

        Public ReadOnly Property IsQuery As Boolean
            Get
                Return (Buffer(Offset + 2) And &H80) = 0
            End Get
        End Property

        ''' <summary>
        ''' The question section, read label by label.
        ''' </summary>
        Public ReadOnly Property Queries As List(Of DnsQueryResourceRecord)
            Get
                Dim records As New List(Of DnsQueryResourceRecord)
                Dim at As Integer = 12
                For i = 1 To Word(4)
                    Dim labels As New List(Of String)
                    ' A length byte that is a compression pointer is read here as a plain label
                    ' length, unlike Pcap.Net, which follows the pointer.
                    While Buffer(Offset + at) <> 0
                        labels.Add(Text.Encoding.ASCII.GetString(Buffer, Offset + at + 1, Buffer(Offset + at)))
                        at += Buffer(Offset + at) + 1
                    End While
                    records.Add(New DnsQueryResourceRecord(New DnsDomainName(String.Join(".", labels)), Word(at + 1), Word(at + 3)))
                    at += 5
                Next
                Return records
            End Get
        End Property
    End Class
End Namespace
