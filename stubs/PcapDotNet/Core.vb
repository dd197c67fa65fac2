' Stand-in for PcapDotNet.Core, a WinPcap binding that NuGet does not serve: the devices and
' communicators that CTService calls, handed on to SharpPcap over libpcap.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports PcapDotNet.Packets
Imports SharpPcap
Imports SharpPcap.LibPcap

Namespace Core
    Public MustInherit Class PacketDevice
    End Class

    Public NotInheritable Class LivePacketDevice
        Inherits PacketDevice

        Private ReadOnly device As LibPcapLiveDevice

        Private Sub New(ByVal device As LibPcapLiveDevice)
            Me.device = device
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return device.Name
            End Get
        End Property

        ''' <summary>
        ''' A new list on each call, so that adapters added since the last call are in it.
        ''' </summary>
        Public Shared ReadOnly Property AllLocalMachine As ReadOnlyCollection(Of LivePacketDevice)
            Get
                Return LibPcapLiveDeviceList.[New]().Select(Function(d) New LivePacketDevice(d)).ToList().AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' A device that can't be opened throws InvalidOperationException.
        ''' </summary>
        Public Function Open(ByVal snapshotLength As Integer, ByVal attributes As PacketDeviceOpenAttributes, ByVal readTimeout As Integer) As PacketCommunicator
            ' MaximumResponsiveness hands each packet on at once: libpcap's immediate mode.
            Dim configuration As New DeviceConfiguration With {.Snaplen = snapshotLength, .ReadTimeout = readTimeout,
                .Immediate = attributes.HasFlag(PacketDeviceOpenAttributes.MaximumResponsiveness)}
            Try
                device.Open(configuration)
            Catch e As PcapException
                Throw New InvalidOperationException(e.Message, e)
            End Try
            Return New PacketCommunicator(device, readTimeout)
        End Function
    End Class

    <Flags()> Public Enum PacketDeviceOpenAttributes
        MaximumResponsiveness = 16
    End Enum

    Public Enum PacketCommunicatorReceiveResult
        Ok
        Timeout
    End Enum

    Public Structure PcapDataLink
        Public Kind As DataLinkKind
    End Structure

    Public Class BerkeleyPacketFilter
        Friend ReadOnly Expression As String

        Friend Sub New(ByVal expression As String)
            Me.Expression = expression
        End Sub
    End Class

    Public Class PacketCommunicator
        Implements IDisposable

        ''' <summary>
        ''' libpcap on Linux goes on waiting past the read timeout, so ReceivePacket waits for it
        ''' itself, through SharpPcap's own poll of the device. With no timeout it waits there too:
        ''' a thread aborted inside libpcap's read would keep the handle from being closed.
        ''' </summary>
        Private Shared ReadOnly pollFileDescriptor As Reflection.MethodInfo =
            GetType(PcapDevice).GetMethod("PollFileDescriptor", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Private ReadOnly device As LibPcapLiveDevice
        Private ReadOnly readTimeout As Integer

        Friend Sub New(ByVal device As LibPcapLiveDevice, ByVal readTimeout As Integer)
            Me.device = device
            Me.readTimeout = readTimeout
        End Sub

        ''' <summary>
        ''' The kind's number is the link type's DLT number.
        ''' </summary>
        Public ReadOnly Property DataLink As PcapDataLink
            Get
                Return New PcapDataLink With {.Kind = CType(CInt(device.LinkType), DataLinkKind)}
            End Get
        End Property

        ''' <summary>
        ''' WinPcap's kernel buffer threshold has no libpcap counterpart here, so this does nothing.
        ''' </summary>
        Public Sub SetKernelMinimumBytesToCopy(ByVal size As Integer)
        End Sub

        Public Function CreateFilter(ByVal filterValue As String) As BerkeleyPacketFilter
            Return New BerkeleyPacketFilter(filterValue)
        End Function

        ''' <summary>
        ''' libpcap compiles the expression here, and a bad one throws.
        ''' </summary>
        Public Sub SetFilter(ByVal filter As BerkeleyPacketFilter)
            device.Filter = filter.Expression
        End Sub

        Public Function ReceivePacket(ByRef packet As Packet) As PacketCommunicatorReceiveResult
            Dim header As IntPtr
            Dim data As IntPtr
            If Not pollFileDescriptor.Invoke(device, {If(readTimeout > 0, readTimeout, -1)}) Then
                Return PacketCommunicatorReceiveResult.Timeout
            End If
            Select Case device.GetNextPacketPointers(header, data)
                Case 1
                    Dim bytes(CInt(PcapHeader.FromPointer(header, TimestampResolution.Microsecond).CaptureLength) - 1) As Byte
                    Marshal.Copy(data, bytes, 0, bytes.Length)
                    packet = New Packet(bytes)
                    Return PacketCommunicatorReceiveResult.Ok
                Case 0
                    Return PacketCommunicatorReceiveResult.Timeout
                Case Else
                    Throw New InvalidOperationException(device.LastError)
            End Select
        End Function

        Public Sub SendPacket(ByVal packet As Packet)
            device.SendPacket(packet.Data, packet.Data.Length)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            device.Close()
        End Sub
    End Class
End Namespace
