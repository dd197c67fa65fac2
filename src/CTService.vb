' Runs as a Windows service that blocks listed sites and programs according to the ct.pol policy
' file beside the executable. Start-up waits for the npf service, reads the policy into shared
' group lists, and derives the active block lists either from a lock timer or from a weekly
' half-hour schedule; a file watcher repeats this whenever the policy changes. One capture thread
' per network interface answers DNS queries for blocked names with a redirect address, serves a
' block page to connections on that address, and resets TLS connections whose ClientHello names a
' blocked server. A one-second timer rewrites a marked section of the hosts file and flushes the
' DNS cache once a minute, and a five-second timer kills processes whose file names are listed.
Imports System.ServiceProcess
Imports System.Timers
Imports System.IO
Imports System.Windows.Forms
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Imports PcapDotNet.Core
Imports PcapDotNet.Packets
Imports PcapDotNet.Packets.Dns
Imports PcapDotNet.Packets.Ethernet
Imports PcapDotNet.Packets.IpV4
Imports PcapDotNet.Packets.Transport
Partial Public Class CTService
    Inherits System.ServiceProcess.ServiceBase
#Region "Global Variables - Declarations"
    ''' <summary>
    ''' Platform call into the Windows DNS client library that empties the local resolver cache.
    ''' flushDNS wraps it so that cached answers obtained before the hosts section changed are
    ''' dropped.
    ''' </summary>
    Private Declare Function DnsFlushResolverCache Lib "dnsapi.dll" Alias "DnsFlushResolverCache" () As UInt32
    ''' <summary>
    ''' Capture interfaces listed by engine. Each capture thread looks up its own entry here by the
    ''' index held in its thread name.
    ''' </summary>
    Shared allDevices As IList(Of LivePacketDevice)

    Shared mostLikelyGateWayMAC As MacAddress
    Shared mostLikelyLocalMAC As MacAddress 'Not used.

    ''' <summary>
    ''' Raw policy lists as split by loadSettings: sites holds one string per group, and the
    ''' GA/GB/GC lists hold that group's entries, with "*" already turned into "(.*)" for the site
    ''' groups.
    ''' </summary>
    Shared sites As New List(Of String)
    Shared sitesGA As New List(Of String)
    Shared sitesGB As New List(Of String)
    Shared sitesGC As New List(Of String)

    ''' <summary>
    ''' Program entries per group, matched against running process names by blockAppsTimer_Elapsed
    ''' once calculateBlockList copies them into finalAppsBlockList.
    ''' </summary>
    Shared apps As New List(Of String)
    Shared appsGA As New List(Of String)
    Shared appsGB As New List(Of String)
    Shared appsGC As New List(Of String)

    ''' <summary>
    ''' Schedule slots per group. Each entry is a weekday digit followed by HHMM, and getState reads
    ''' it.
    ''' </summary>
    Shared schedule As New List(Of String)
    Shared scheduleGA As New List(Of String)
    Shared scheduleGB As New List(Of String)
    Shared scheduleGC As New List(Of String)

    ''' <summary>
    ''' Lock-timer settings: when timerEnabled is 1, every group whose letter appears in timerGroups
    ''' is blocked until the Unix time in lockTime.
    ''' </summary>
    Shared timerEnabled As Integer = 0
    Shared timerGroups As String = ""
    Shared lockTime As Integer = 0

    ''' <summary>
    ''' Exception entries are consulted by inspectDomain only when exceptionsEnabled is 1.
    ''' loadSettings writes their wildcard form into finalExceptionList.
    ''' </summary>
    Shared exceptionsEnabled As Integer = 0
    Shared exceptions As New List(Of String)

    Shared toggle24Enabled As Integer = 0

    ''' <summary>
    ''' Active lists read by the capture threads, the hosts writer and the process killer.
    ''' calculateBlockList replaces these lists whole rather than editing them in place.
    ''' </summary>
    Shared finalSiteBlockList As New List(Of String)
    Shared finalAppsBlockList As New List(Of String)
    Shared finalExceptionList As New List(Of String)

    ''' <summary>
    ''' Result of the last getState call: 1, 2 or 3 for the group whose slot covers the current
    ''' time, or 0 for none.
    ''' </summary>
    Shared state As Integer = 0

    ''' <summary>
    ''' Per-interface slots, indexed by the number in each capture thread's name. A VB bound of 10
    ''' gives eleven slots, 0 through 10, and engine refuses more than ten interfaces.
    ''' </summary>
    Shared packetDevice(10) As PacketDevice
    Shared packetCommunicator(10) As PacketCommunicator
    Shared currentPackets(10) As Packet
    Shared threadList(10) As Thread

    ''' <summary>
    ''' Runs a hidden form's message loop on its own background thread. OnStart starts it before
    ''' anything else.
    ''' </summary>
    Shared messagePump As New Thread(AddressOf RunMessagePump)

    ''' <summary>
    ''' Sequence number from the most recent SYN-ACK sent from port 443 on any interface. It is one
    ''' value shared by all connections and all capture threads.
    ''' </summary>
    Shared lastSeq As UInt32 = 0
    Shared dataCache As String = ""

    Shared mostLikelyDeviceNumber As Integer = 0
    Shared mostLikelyDNS As String = ""
#End Region
#Region "Initialization Procedures"
    ''' <summary>
    ''' Session-change notifications are enabled for this service before the designer components are
    ''' built.
    ''' </summary>
    Public Sub New()
        ' This call is required by the component designer.
        CanHandleSessionChangeEvent = True
        InitializeComponent()
    End Sub
    ' Clean up any resources being used.
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso (Not (components) Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    ''' <summary>
    ''' This overload takes an EventArgs, so it is a separate method from the parameterless
    ''' ServiceBase.OnStop. It only forwards to the base method.
    ''' </summary>
    Protected Sub OnStop(e As EventArgs)
        MyBase.OnStop()

    End Sub
    ' The main entry point for the process. Creates and runs the CTService.
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CTService}

        ' Blocks, handing this thread to the service control manager until every service in the
        ' array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub
    ''' <summary>
    ''' These fields are declared WithEvents so that the Handles clauses on the shared handlers
    ''' below attach to these instances.
    ''' </summary>
    Friend WithEvents blockSiteTimer As Timers.Timer
    Friend WithEvents settingsChanged As FileSystemWatcher
    Friend WithEvents blockAppsTimer As Timers.Timer
    ''' <summary>
    ''' Controls the service named npf, which onStartWork requires to be running before any
    ''' interface is opened.
    ''' </summary>
    Friend WithEvents NPFPreReq As System.ServiceProcess.ServiceController
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.blockSiteTimer = New System.Timers.Timer()
        Me.settingsChanged = New System.IO.FileSystemWatcher()
        Me.blockAppsTimer = New System.Timers.Timer()
        Me.NPFPreReq = New System.ServiceProcess.ServiceController()
        CType(Me.blockSiteTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.settingsChanged, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.blockAppsTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'blockSiteTimer
        '
        Me.blockSiteTimer.Interval = 1000.0R
        '
        'settingsChanged
        '
        Me.settingsChanged.EnableRaisingEvents = True
        Me.settingsChanged.Filter = "ct.pol"
        '
        'blockAppsTimer
        '
        Me.blockAppsTimer.Interval = 5000.0R
        '
        'NPFPreReq
        '
        Me.NPFPreReq.ServiceName = "npf"
        '
        'CTService
        '
        Me.CanStop = False
        Me.ServiceName = "CTService"
        CType(Me.blockSiteTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.settingsChanged, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.blockAppsTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
#End Region
#Region "User Defined Procedures"
    ''' <summary>
    ''' Called by the minute tick after the hosts section is rewritten, and once during start-up.
    ''' </summary>
    Shared Sub flushDNS()
        DnsFlushResolverCache()
    End Sub
    ' Start of the entire application.
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' OnStart only starts threads and returns. The waiting and loading run on slowStartThread,
        ' so the start request finishes promptly. End stops the whole process if anything here
        ' throws.
        Try
            'Start the message pump thread.
            messagePump.IsBackground = True
            messagePump.Start()
            ' The watcher's path is set here to the directory that holds ct.pol, since the
            ' designer sets only its filter.
            settingsChanged.Path = AppDomain.CurrentDomain.BaseDirectory 'Setup Settings Changed File Watcher
            Dim slowStartThread As New Thread(AddressOf onStartWork)
            slowStartThread.IsBackground = True
            slowStartThread.Start()
        Catch E As Exception
            writeError(E)
            End
        End Try
    End Sub
    Private Sub onStartWork()
        Try
            Dim TimeoutCounter As Integer = 0

            ' Polls once a second. The loop ends after 151 checks (when the counter passes 150) or
            ' as soon as npf reports Running.
            While Not (TimeoutCounter > 150 Or NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.Running)
                Thread.Sleep(1000)
                TimeoutCounter += 1
                NPFPreReq.Refresh()
            End While

            If NPFPreReq.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                Try
                    ' When npf is still not running, it is continued if paused, or started
                    ' otherwise, unless a start or continue is already under way. A failure here
                    ' is swallowed, and the second wait decides the outcome.
                    If Not (NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.StartPending Or NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.ContinuePending Or NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.Running) Then
                        If NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                            NPFPreReq.Continue()
                        Else
                            NPFPreReq.Start()
                        End If
                    End If
                Catch NPFPreReqFailedRestart As Exception

                End Try

                TimeoutCounter = 0
                ' The second wait gives npf up to about 31 more seconds.
                While Not (TimeoutCounter > 30 Or NPFPreReq.Status = ServiceProcess.ServiceControllerStatus.Running)
                    Thread.Sleep(1000)
                    TimeoutCounter += 1
                    NPFPreReq.Refresh()
                End While
            End If

            ' Without npf no interface can be opened, so the service writes one log line and End
            ' stops the process.
            If NPFPreReq.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                IO.File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory + "\logs\error.log", _
                                      "CTService: [Start] The NPF Service could not be started." + vbNewLine)
                End
            End If

            ' The order matters: settings must be loaded before calculateBlockList reads the group
            ' lists, and the final lists must exist before engine's threads start answering
            ' packets. The hosts section is not written here; blockSiteTimer writes it at the next
            ' minute boundary.
            flushDNS()
            loadSettings()
            calculateBlockList()

            engine() 'Watch Packets for Blocked Sites/Apps
            blockAppsTimer.Start()
            blockSiteTimer.Start()
        Catch E As Exception
            writeError(E)
            End
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds capture after a two-second pause: fresh per-interface arrays, a reloaded policy and
    ''' recomputed lists, then every old capture thread is aborted and engine starts new ones. Each
    ''' old thread's Finally disposes the communicator it holds locally, because the arrays it
    ''' opened them into have just been replaced.
    ''' </summary>
    Shared Sub onWake()
        Thread.Sleep(2000)
        ReDim packetDevice(10)
        ReDim packetCommunicator(10)
        ReDim currentPackets(10)
        loadSettings()
        calculateBlockList()
        For Each t In threadList
            Try
                ' Slots that never received a thread are Nothing. The call then throws, and the
                ' empty Catch moves on to the next slot.
                t.Abort()
            Catch e As Exception
            End Try
        Next
        ReDim threadList(10)
        engine()
    End Sub
    Shared Function inspectDomain(ByVal domain As String) As Boolean
        Try
            domain = domain.ToLower()
            For Each host In finalSiteBlockList
                ' Empty entries are skipped. One fixed name is never blocked; it is the host that
                ' the block page's frame in BuildServerHTTPOK loads from.
                If Not String.IsNullOrEmpty(host) And Not StrComp(domain, "focuslock.example") = 0 And Regex.IsMatch(domain, namePattern(host)) Then
                    If exceptionsEnabled = 1 Then
                        For Each exception In finalExceptionList
                            If Not String.IsNullOrEmpty(exception) And Regex.IsMatch(domain, namePattern(exception)) Then
                                Return True
                            End If
                        Next
                    End If
                    ' A matching entry with no matching exception blocks at once, and later
                    ' entries are not checked.
                    Return False
                End If
            Next
        Catch e As Exception
            Return True
        End Try

        Return True
    End Function
    ''' <summary>
    ''' The regex for a site or exception entry: it matches the whole name or its end after a dot,
    ''' and only the entry's "*", stored as "(.*)", stands for any text.
    ''' </summary>
    Shared Function namePattern(ByVal entry As String) As String
        ' Regex.Escape turns the stored "(.*)" into "\(\.\*\)", and the Replace turns it back, so
        ' only that group stays live while dots are escaped. Example: "a.b(.*)" becomes
        ' "(^|\.)(www\.)?a\.b(.*)$".
        Return "(^|\.)(www\.)?" + Regex.Escape(entry).Replace("\(\.\*\)", "(.*)") + "$"
    End Function
    ''' <summary>
    ''' Reads ct.pol into the group lists and flags. A missing file, or any read or parse failure,
    ''' leaves every list empty and both flags at 0, so nothing is blocked until the next successful
    ''' load.
    ''' </summary>
    Shared Sub loadSettings()
        Dim data As String = ""
        Dim splitMaster() As String = {"@@@@"}
        Dim splitData() As String = {"@@@"}
        Dim splitGroups() As String = {"@@"}
        Dim splitGroup() As String = {"@"}

        Try
            If (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\ct.pol")) Then
                Try
                    ' A read failure is logged and data stays "". The split below then yields one
                    ' part, temp(1) throws, and the outer Catch clears the settings.
                    Dim reader As TextReader = New StreamReader(AppDomain.CurrentDomain.BaseDirectory + "\ct.pol")
                    data = reader.ReadToEnd
                    reader.Close()
                Catch ex As Exception
                    writeError(ex)
                End Try


                '---------------------------------------------------------------------------------------------------------------------
                Dim temp() As String
                ' Carriage returns are removed, so CRLF line ends leave only their line feeds in
                ' the text. Sections are split on "@@@@" first, because the shorter separators
                ' occur inside it. The sections are: 0 site groups, 1 program groups, 2 schedule
                ' groups, 3 timer flag, 4 timer group letters, 5 lock end in Unix seconds, 6
                ' exception flag, 7 exceptions, 8 toggle24 flag.
                temp = data.Replace(vbCr, "").Replace(vbCrLf, "").Split(splitMaster, StringSplitOptions.None)

                ' Site and program groups are separated by "@@", schedule groups by "@@@", and
                ' entries within any group by "@". Fewer than three groups, or fewer than nine
                ' sections, makes an index throw, and the settings are cleared.
                sites = temp(0).Split(splitGroups, StringSplitOptions.None).ToList()
                sitesGA = sites(0).Split(splitGroup, StringSplitOptions.None).ToList()
                sitesGB = sites(1).Split(splitGroup, StringSplitOptions.None).ToList()
                sitesGC = sites(2).Split(splitGroup, StringSplitOptions.None).ToList()

                apps = temp(1).Split(splitGroups, StringSplitOptions.None).ToList()
                appsGA = apps(0).Split(splitGroup, StringSplitOptions.None).ToList()
                appsGB = apps(1).Split(splitGroup, StringSplitOptions.None).ToList()
                appsGC = apps(2).Split(splitGroup, StringSplitOptions.None).ToList()

                schedule = temp(2).Split(splitData, StringSplitOptions.None).ToList()
                scheduleGA = schedule(0).Split(splitGroup, StringSplitOptions.None).ToList()
                scheduleGB = schedule(1).Split(splitGroup, StringSplitOptions.None).ToList()
                scheduleGC = schedule(2).Split(splitGroup, StringSplitOptions.None).ToList()

                ' A non-numeric flag or lock time throws in Integer.Parse and ends in the same
                ' clearing Catch.
                timerEnabled = Integer.Parse(temp(3))

                timerGroups = temp(4)
                lockTime = Integer.Parse(temp(5))

                exceptionsEnabled = Integer.Parse(temp(6))
                exceptions = temp(7).Split(splitGroup, StringSplitOptions.None).ToList()

                toggle24Enabled = Integer.Parse(temp(8))


                Dim newGroupA As New List(Of String)
                Dim newGroupB As New List(Of String)
                Dim newGroupC As New List(Of String)
                Dim newGroupException As New List(Of String)

                ' Only sites and exceptions get the "*" to "(.*)" rewrite that namePattern
                ' expects. Program entries are matched as plain text.
                For Each entry In sitesGA
                    newGroupA.Add(entry.Replace("*", "(.*)"))
                Next
                sitesGA = newGroupA

                For Each entry In sitesGB
                    newGroupB.Add(entry.Replace("*", "(.*)"))
                Next
                sitesGB = newGroupB

                For Each entry In sitesGC
                    newGroupC.Add(entry.Replace("*", "(.*)"))
                Next
                sitesGC = newGroupC

                ' The exceptions list keeps the raw text, while finalExceptionList, which
                ' inspectDomain reads, receives the rewritten entries.
                For Each entry In exceptions
                    newGroupException.Add(entry.Replace("*", "(.*)"))
                Next
                finalExceptionList = newGroupException


            Else
                ' With no policy file, the lists are cleared in place and the timer and exception
                ' flags are turned off.
                sites.Clear()
                sitesGA.Clear()
                sitesGB.Clear()
                sitesGC.Clear()

                apps.Clear()
                appsGA.Clear()
                appsGB.Clear()
                appsGC.Clear()

                schedule.Clear()
                scheduleGA.Clear()
                scheduleGB.Clear()
                scheduleGC.Clear()

                timerEnabled = 0
                timerGroups = ""
                lockTime = 0


                exceptionsEnabled = 0
                exceptions.Clear()
            End If
        Catch e As Exception
            ' Anything that fails partway leaves the policy empty rather than partly read; the
            ' cause is then logged.
            sites.Clear()
            sitesGA.Clear()
            sitesGB.Clear()
            sitesGC.Clear()

            apps.Clear()
            appsGA.Clear()
            appsGB.Clear()
            appsGC.Clear()

            schedule.Clear()
            scheduleGA.Clear()
            scheduleGB.Clear()
            scheduleGC.Clear()

            timerEnabled = 0
            timerGroups = ""
            lockTime = 0

            exceptionsEnabled = 0
            exceptions.Clear()

            writeError(e)
        End Try

    End Sub
    ''' <summary>
    ''' The timer fires every second, but the work runs only on ticks whose wall-clock second is 0,
    ''' about once a minute. The order matters: the hosts section is built from the list just
    ''' computed, and the cache is flushed only after the file has changed.
    ''' </summary>
    Shared Sub blockSiteTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles blockSiteTimer.Elapsed
        Try
            If Now.Second = 0 Then
                'Step one: Recalculate Block List
                calculateBlockList()
                'Step two: Update Host File
                updateHostFile()
                'Step three: Flush DNS Cache
                flushDNS()
            End If
        Catch ex As Exception
            writeError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Timer-mode example: with timerGroups "AC" and lockTime 100 seconds ahead, the sites and
    ''' programs of groups A and C go into the lists. Once unixNow reaches lockTime, both lists come
    ''' out empty, and there is no fall-back to the schedule while timerEnabled is 1.
    ''' </summary>
    Shared Sub calculateBlockList()
        Dim UTCdate As DateTime = Date.UtcNow
        ' Seconds since the Unix epoch, taken from UTC, which is the scale lockTime is stored on.
        ' The Double is rounded into the Integer.
        Dim unixNow As Integer = (UTCdate - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds
        Try 'This entire function checks what should be blocked.
            ' New lists are filled here and assigned only when full. A reader iterating the previous
            ' list on another thread keeps its own reference instead of seeing the list change under it.
            Dim siteBlockList As New List(Of String)
            Dim appsBlockList As New List(Of String)
            If timerEnabled = 1 Then
                If lockTime > unixNow Then
                    If timerGroups.Contains("A") Then
                        For Each site As String In sitesGA
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGA
                            appsBlockList.Add(app)
                        Next
                    End If

                    If timerGroups.Contains("B") Then
                        For Each site As String In sitesGB
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGB
                            appsBlockList.Add(app)
                        Next
                    End If

                    If timerGroups.Contains("C") Then
                        For Each site As String In sitesGC
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGC
                            appsBlockList.Add(app)
                        Next
                    End If
                End If
            Else
                ' getState returns 0 on no match or error, which matches no Case and blocks
                ' nothing.
                state = getState() 'Only checks the schedule (not timer-overrides) when the timer is off.

                ' Schedule mode adds only one group: the one getState found first, searching A,
                ' then B, then C.
                Select Case state
                    Case 1
                        For Each site As String In sitesGA
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGA
                            appsBlockList.Add(app)
                        Next
                    Case 2
                        For Each site As String In sitesGB
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGB
                            appsBlockList.Add(app)
                        Next
                    Case 3
                        For Each site As String In sitesGC
                            siteBlockList.Add(site)
                        Next
                        For Each app In appsGC
                            appsBlockList.Add(app)
                        Next
                End Select

            End If
            finalSiteBlockList = siteBlockList
            finalAppsBlockList = appsBlockList
        Catch E As Exception
            writeError(E)
        End Try

    End Sub
    ''' <summary>
    ''' Expresses the current time as a number: a weekday digit followed by hour and minute.
    ''' Example: Tuesday 14:35 gives "21435", parsed as 21435. A slot ending in "00" covers thirty
    ''' minutes, so "21400" runs up to 21430. Any other slot runs to the next hour, so "21430" runs
    ''' up to 21500. Leading zeros vanish on both sides of the comparison, so Sunday 09:05 is 905.
    ''' </summary>
    Shared Function getState() As Integer
        Try
            ' DatePart with vbSunday gives 1 for Sunday, so subtracting 1 makes Sunday 0 and
            ' Saturday 6.
            Dim weekdayDigit As String = DatePart(DateInterval.Weekday, Date.Today, vbSunday, vbFirstJan1) - 1
            Dim nowString = weekdayDigit + Now.Hour.ToString("00") + Now.Minute.ToString("00")
            Dim nowNumber As Integer = Integer.Parse(nowString)

            ' Groups are searched A, then B, then C, and the first covering slot wins. An entry
            ' that does not parse throws and is logged.
            For Each block In scheduleGA
                Dim blockNumber As Integer = Integer.Parse(block)
                Dim blockEndNumber As Integer = 0

                If block.EndsWith("00") Then
                    blockEndNumber = blockNumber + 30
                Else
                    blockEndNumber = blockNumber + 70
                End If

                If blockNumber <= nowNumber And nowNumber < blockEndNumber Then
                    Return 1
                End If
            Next

            For Each block In scheduleGB
                Dim blockNumber As Integer = Integer.Parse(block)
                Dim blockEndNumber As Integer = 0

                If block.EndsWith("00") Then
                    blockEndNumber = blockNumber + 30
                Else
                    blockEndNumber = blockNumber + 70
                End If

                If blockNumber <= nowNumber And nowNumber < blockEndNumber Then
                    Return 2
                End If
            Next

            For Each block In scheduleGC
                Dim blockNumber As Integer = Integer.Parse(block)
                Dim blockEndNumber As Integer = 0

                If block.EndsWith("00") Then
                    blockEndNumber = blockNumber + 30
                Else
                    blockEndNumber = blockNumber + 70
                End If

                If blockNumber <= nowNumber And nowNumber < blockEndNumber Then
                    Return 3
                End If
            Next

        Catch E As Exception
            writeError(E)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Starts one background capture thread per interface, each named by its index so that
    ''' openDevice can find its device and array slots. With zero interfaces or more than ten, it
    ''' writes a log line and returns with no capture running.
    ''' </summary>
    Shared Sub engine()
        Try
            Dim deviceNumber As Integer
            allDevices = LivePacketDevice.AllLocalMachine

            deviceNumber = 0

            If allDevices.Count = 0 Or allDevices.Count > 10 Then
                'No interfaces found! Make sure WinPcap is installed and this application is running as administrator.
                File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory + "\logs\error.log", _
                                      "CTService [Engine] Invalid number of interfaces.")
                Exit Sub
            End If

            For Each device As LivePacketDevice In allDevices
                threadList(deviceNumber) = New Thread(AddressOf openDevice)
                threadList(deviceNumber).Name = deviceNumber.ToString()
                threadList(deviceNumber).IsBackground = True
                threadList(deviceNumber).Start()
                deviceNumber = deviceNumber + 1
            Next
        Catch E As Exception
            writeError(E)
        End Try
    End Sub
    Shared Sub openDevice()
        ' This thread's own communicator, closed when the thread ends, even after the arrays are reset.
        Dim communicator As PacketCommunicator = Nothing
        Try
            ' The thread name set by engine is this thread's slot number.
            Dim packetDeviceNumber = Integer.Parse(Thread.CurrentThread.Name)

            Dim selectedDevice As LivePacketDevice = allDevices(packetDeviceNumber)
            ' Frames of up to 65536 bytes are captured whole.
            packetCommunicator(packetDeviceNumber) = selectedDevice.Open(65536, PacketDeviceOpenAttributes.MaximumResponsiveness, 0)
            communicator = packetCommunicator(packetDeviceNumber)


            'Exit if Device is Invalid
            If (packetCommunicator(packetDeviceNumber).DataLink.Kind <> DataLinkKind.Ethernet) Then
                Exit Sub
            End If

            packetCommunicator(packetDeviceNumber).SetKernelMinimumBytesToCopy(128)

            'Set up the filter.
            Dim filter As BerkeleyPacketFilter = packetCommunicator(packetDeviceNumber).CreateFilter("(udp port 53) or (tcp and (dst host 10.20.30.42 or port 443))")
            packetCommunicator(packetDeviceNumber).SetFilter(filter)


            ' Loops until a stop is requested. An Abort from settingsChanged_Changed or onWake
            ' ends the thread through the silent ThreadAbortException catch. A receive result
            ' other than Ok, such as a timeout, simply tries again.
            While Not (Thread.CurrentThread.ThreadState = System.Threading.ThreadState.StopRequested)
                If (packetCommunicator(packetDeviceNumber).ReceivePacket(currentPackets(packetDeviceNumber)) <> PacketCommunicatorReceiveResult.Ok) Then
                    Continue While
                End If
                packetHandler(packetDeviceNumber)
            End While

        Catch ex As ThreadAbortException
        Catch ex As InvalidOperationException
        Catch E As Exception
            writeError(E)
        Finally
            If communicator IsNot Nothing Then communicator.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Answers the packet just captured, on the device it came from: a DNS query for a refused
    ''' name gets a fake answer, TCP to the redirect address gets the block page, and a ClientHello
    ''' naming a refused server gets both sides reset.
    ''' </summary>
    Shared Sub packetHandler(ByVal deviceNumber As Integer)
        Try
            Dim packet As Packet = currentPackets(deviceNumber)
            ' Only IPv4 frames are handled; anything else returns at once.
            If packet.Ethernet.EtherType <> EthernetType.IpV4 Then
                Exit Sub
            End If
            Dim ip As IpV4Datagram = packet.Ethernet.IpV4

            If ip.Protocol = IpV4Protocol.Udp Then
                ' Responses get nothing, the service's own fake answers among them.
                Dim dns As DnsDatagram = ip.Udp.Dns
                ' Only the first question of a query is checked.
                If dns.IsQuery AndAlso dns.Queries.Count > 0 Then
                    Dim domain As String = dns.Queries(0).DomainName.ToString()
                    If Not inspectDomain(domain) Then
                        ' The fake answer goes out through the same interface the query was
                        ' captured on.
                        packetCommunicator(deviceNumber).SendPacket(BuildDnsFakeAnswer(packet, domain))
                    End If
                End If
            ElseIf ip.Protocol = IpV4Protocol.Tcp Then
                Dim tcp As TcpDatagram = ip.Tcp
                If ip.Destination.ToString() = "10.20.30.42" Then
                    ' The hosts section and the fake answers send blocked sites here. The SYN is
                    ' accepted, and the request gets the block page and the close.
                    If tcp.ControlBits.HasFlag(TcpControlBits.Synchronize) Then
                        ' A SYN gets a SYN-ACK so that the client completes the handshake with the
                        ' redirect address.
                        packetCommunicator(deviceNumber).SendPacket(BuildServerSynAck(packet))
                    ElseIf tcp.Payload.Length > 0 Then
                        ' Each data segment gets, in this order, an ACK for its bytes, the page,
                        ' and a FIN. All three are built from the same client segment. Segments
                        ' with no payload and no SYN get no reply.
                        packetCommunicator(deviceNumber).SendPacket(BuildServerAck(packet))
                        packetCommunicator(deviceNumber).SendPacket(BuildServerHTTPOK(packet))
                        packetCommunicator(deviceNumber).SendPacket(BuildServerFin(packet))
                    End If
                ElseIf tcp.SourcePort = 443 And tcp.ControlBits.HasFlag(TcpControlBits.Synchronize Or TcpControlBits.Acknowledgment) Then
                    ' The server's sequence, which BuildServerReset continues from.
                    lastSeq = tcp.SequenceNumber
                ElseIf tcp.DestinationPort = 443 And tcp.Payload.Length > 0 Then
                    ' The ClientHello names its server in clear.
                    If Not inspectDomain(serverName(tcp.Payload.Decode(System.Text.Encoding.GetEncoding(28591)))) Then
                        ' Both directions are reset: one segment is sent as if from the client
                        ' toward the server, and the other as if from the server toward the
                        ' client.
                        packetCommunicator(deviceNumber).SendPacket(BuildClientReset(packet))
                        packetCommunicator(deviceNumber).SendPacket(BuildServerReset(packet))
                    End If
                End If
            End If
        Catch E As Exception
            writeError(E)
        End Try
    End Sub
    ''' <summary>
    ''' The name in a ClientHello's server_name extension, or "" when the segment holds none. The
    ''' extension is found by its lengths: its type 0, its length, the list's length, the name's
    ''' type 0, the name's length and the name, so a ClientHello sent in several segments is read too.
    ''' </summary>
    Shared Function serverName(ByVal segment As String) As String
        ' Reads a big-endian 16-bit value from two characters, which is how TLS stores these
        ' lengths.
        Dim word = Function(at As Integer) AscW(segment(at)) * 256 + AscW(segment(at + 1))
        ' Every offset is tried. Stopping at Length - 9 keeps word(at + 7) inside the string.
        ' Example: a 10-character name follows 00 00, 00 0F, 00 0D, 00, 00 0A, since the extension
        ' length is 10 + 5 = 15 and the list length is 10 + 3 = 13.
        For at As Integer = 0 To segment.Length - 9
            Dim size As Integer = word(at + 7)
            ' The last test stops Substring from running past the segment when the name continues
            ' into a later segment; that offset is then skipped.
            If word(at) = 0 And word(at + 2) = size + 5 And word(at + 4) = size + 3 And segment(at + 6) = ChrW(0) And at + 9 + size <= segment.Length Then
                Return segment.Substring(at + 9, size)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Builds the reply to the captured query. Addresses and ports are swapped, the query's Id is
    ''' echoed so the resolver pairs the reply with its question, and the single A answer points the
    ''' name at the redirect address for 300 seconds.
    ''' </summary>
    Shared Function BuildDnsFakeAnswer(ByVal packet As Packet, ByVal domain As String) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim udpLayer1 As New UdpLayer
        Dim dnsLayer As New DnsLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.IpV4

        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0

        udpLayer1.SourcePort = packet.Ethernet.IpV4.Udp.DestinationPort
        udpLayer1.DestinationPort = packet.Ethernet.IpV4.Udp.SourcePort

        dnsLayer.Id = packet.Ethernet.IpV4.Udp.Dns.Id
        dnsLayer.IsResponse = True
        dnsLayer.OpCode = DnsOpCode.Query
        dnsLayer.IsAuthoritativeAnswer = False
        dnsLayer.IsTruncated = False
        dnsLayer.IsRecursionDesired = True
        dnsLayer.IsRecursionAvailable = True
        dnsLayer.FutureUse = False
        dnsLayer.IsAuthenticData = False
        dnsLayer.IsCheckingDisabled = False
        dnsLayer.ResponseCode = DnsResponseCode.NoError

        ' The question is written back as type A for the name, whatever type the query asked for.
        dnsLayer.Queries = New DnsQueryResourceRecord() {
            New DnsQueryResourceRecord(New DnsDomainName(domain), DnsType.A, DnsClass.Internet)
        }

        dnsLayer.Answers = New DnsDataResourceRecord() {
            New DnsDataResourceRecord(New DnsDomainName(domain),
                                      DnsType.A,
                                      DnsClass.Internet,
                                      300,
                                      New DnsResourceDataIpV4(New IpV4Address("10.20.30.42")))
        }

        ' Names are written out in full, without compression pointers.
        dnsLayer.DomainNameCompressionMode = DnsDomainNameCompressionMode.[Nothing]

        ' Layer order is Ethernet, IPv4, UDP, DNS. Lengths and checksums left unset are filled in
        ' by the builder.
        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              udpLayer1,
                                              dnsLayer
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Acknowledges a client data segment on behalf of the redirect address. Example: a client
    ''' segment with sequence 5000, 120 payload bytes and acknowledgment 1338 gives sequence 1338
    ''' and acknowledgment 5120.
    ''' </summary>
    Shared Function BuildServerAck(ByVal packet As Packet) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.IpV4

        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0

        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.SourcePort

        tcpLayer1.SequenceNumber = packet.Ethernet.IpV4.Tcp.AcknowledgmentNumber
        tcpLayer1.AcknowledgmentNumber = packet.Ethernet.IpV4.Tcp.SequenceNumber + packet.Ethernet.IpV4.Tcp.Payload.Length

        tcpLayer1.ControlBits = TcpControlBits.Acknowledgment
        tcpLayer1.Window = 15544
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None

        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Answers a SYN to the redirect address with a fixed starting sequence of 1337 and
    ''' acknowledges the SYN's one sequence number: client sequence 4999 gives acknowledgment 5000.
    ''' The client then acknowledges 1338, which BuildServerAck and BuildServerHTTPOK use as their
    ''' sequence.
    ''' </summary>
    Shared Function BuildServerSynAck(ByVal packet As Packet) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.IpV4
        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0
        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.SourcePort
        tcpLayer1.SequenceNumber = 1337
        tcpLayer1.AcknowledgmentNumber = packet.Ethernet.IpV4.Tcp.SequenceNumber + 1
        tcpLayer1.ControlBits = TcpControlBits.Acknowledgment Or TcpControlBits.Synchronize
        tcpLayer1.Window = 15544
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None
        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Sends as if from the client toward the server: addresses and ports stay as captured, and the
    ''' sequence is the one after the ClientHello's bytes, where the server expects the client's
    ''' next byte. Example: sequence 7000 with 517 payload bytes gives 7517.
    ''' </summary>
    Shared Function BuildClientReset(ByVal packet As Packet) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer
        Dim payloadLayer1 As New PayloadLayer

        ethernetLayer1.Source = packet.Ethernet.Source
        ethernetLayer1.Destination = packet.Ethernet.Destination
        ' EtherType None lets the builder take the type from the IPv4 layer that follows.
        ethernetLayer1.EtherType = EthernetType.None
        ipV4Layer1.Source = packet.Ethernet.IpV4.Source
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Destination
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0
        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.SourcePort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.SequenceNumber = packet.Ethernet.IpV4.Tcp.NextSequenceNumber
        tcpLayer1.ControlBits = TcpControlBits.Reset
        tcpLayer1.Window = 100
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None
        payloadLayer1.Data =
            New Datagram(System.Text.Encoding.ASCII.GetBytes("Blocked by Focus Guard."))
        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1,
                                              payloadLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' The page that answers any request to the redirect address: fixed headers and an HTML body
    ''' that fills the window with a frame. It is sent with ACK and PSH at the same sequence and
    ''' acknowledgment that BuildServerAck uses for that segment.
    ''' </summary>
    Shared Function BuildServerHTTPOK(ByVal packet As Packet) As Packet
        ' The Content-Length header is fixed text and is not computed from messageBody.
        Dim headers As String = "HTTP/1.1 200 OK" + vbCrLf +
            "Expires: Sat, 1 Feb 2014 00:00:00 GMT" + vbCrLf +
            "Server: Midevio" + vbCrLf +
            "Content-Length: 223" + vbCrLf +
            "Connection: keep-alive" + vbCrLf +
            "Content-Type: text/html" + vbCrLf + vbCrLf

        Dim messageBody As String = "<html><head><title>Blocked by Focus Guard</title></head><body><iframe src=""http://focuslock.example/blocked/basic/"" style=""border: 0; position:fixed; top:0; left:0; right:0; bottom:0; width:100%; height:100%""></body></html>"

        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer
        Dim payloadLayer1 As New PayloadLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.None
        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0
        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.SourcePort
        tcpLayer1.SequenceNumber = packet.Ethernet.IpV4.Tcp.AcknowledgmentNumber
        tcpLayer1.AcknowledgmentNumber = packet.Ethernet.IpV4.Tcp.SequenceNumber + packet.Ethernet.IpV4.Tcp.Payload.Length
        tcpLayer1.ControlBits = TcpControlBits.Acknowledgment Or TcpControlBits.Push
        tcpLayer1.Window = 65535
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None

        payloadLayer1.Data = New Datagram(System.Text.Encoding.ASCII.GetBytes(headers + messageBody))
        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1,
                                              payloadLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Closes the redirect connection after the page, acknowledging the same client bytes. Its
    ''' sequence is the client's acknowledgment plus a fixed 368, not a length computed from
    ''' BuildServerHTTPOK's payload, so editing that payload does not move this offset.
    ''' </summary>
    Shared Function BuildServerFin(ByVal packet As Packet) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.None

        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0

        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.SourcePort
        tcpLayer1.SequenceNumber = packet.Ethernet.IpV4.Tcp.AcknowledgmentNumber + 368
        tcpLayer1.AcknowledgmentNumber = packet.Ethernet.IpV4.Tcp.SequenceNumber + packet.Ethernet.IpV4.Tcp.Payload.Length
        tcpLayer1.ControlBits = TcpControlBits.Fin Or TcpControlBits.Acknowledgment
        tcpLayer1.Window = 100
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None

        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Sends as if from the server toward the client, with the sequence one past lastSeq, the
    ''' SYN-ACK sequence recorded in packetHandler. That value lines up with this connection only
    ''' when its SYN-ACK was the last one seen from port 443.
    ''' </summary>
    Shared Function BuildServerReset(ByVal packet As Packet) As Packet
        Dim ethernetLayer1 As New EthernetLayer
        Dim ipV4Layer1 As New IpV4Layer
        Dim tcpLayer1 As New TcpLayer
        Dim payloadLayer1 As New PayloadLayer

        ethernetLayer1.Source = packet.Ethernet.Destination
        ethernetLayer1.Destination = packet.Ethernet.Source
        ethernetLayer1.EtherType = EthernetType.None

        ipV4Layer1.Source = packet.Ethernet.IpV4.Destination
        ipV4Layer1.CurrentDestination = packet.Ethernet.IpV4.Source
        ipV4Layer1.Fragmentation = IpV4Fragmentation.None
        ipV4Layer1.Identification = packet.Ethernet.IpV4.Identification
        ipV4Layer1.Options = IpV4Options.None
        ipV4Layer1.Ttl = 100
        ipV4Layer1.TypeOfService = 0

        tcpLayer1.SourcePort = packet.Ethernet.IpV4.Tcp.DestinationPort
        tcpLayer1.DestinationPort = packet.Ethernet.IpV4.Tcp.SourcePort

        tcpLayer1.SequenceNumber = lastSeq + 1
        tcpLayer1.ControlBits = TcpControlBits.Reset

        tcpLayer1.Window = 100
        tcpLayer1.UrgentPointer = 0
        tcpLayer1.Options = TcpOptions.None
        payloadLayer1.Data = New Datagram(System.Text.Encoding.ASCII.GetBytes("Blocked by Focus Guard."))
        Dim builder As New PacketBuilder(New ILayer() {
                                              ethernetLayer1,
                                              ipV4Layer1,
                                              tcpLayer1,
                                              payloadLayer1
                                          })
        Return builder.Build(DateTime.Now)
    End Function
    ''' <summary>
    ''' Appends a time-stamped entry with the full exception text to logs\error.log under the
    ''' program directory, creating the directory first if it is missing. If the write itself fails,
    ''' that error goes to the console instead.
    ''' </summary>
    Shared Sub writeError(ByVal e As Exception)
        Try
            If (Directory.Exists(AppDomain.CurrentDomain.BaseDirectory + "\logs")) Then
                Using write As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.BaseDirectory + "\logs\error.log", True)
                    write.WriteLine("CTService [" & Now & "]" & vbCrLf & e.ToString)
                End Using
            Else
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory + "\logs")
                Using write As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.BaseDirectory + "\logs\error.log", True)
                    write.WriteLine("CTService [" & Now & "]" & vbCrLf & e.ToString)
                End Using
            End If
        Catch writeEx As Exception
            Console.WriteLine("CTService [" & Now & "]" & vbCrLf & writeEx.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Runs for every Changed event on ct.pol. After a 500 ms pause it reloads the policy,
    ''' recomputes the lists and rewrites the hosts section at once rather than at the next minute
    ''' tick. It then restarts capture so that the new threads start from the new lists.
    ''' </summary>
    Shared Sub settingsChanged_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles settingsChanged.Changed
        Thread.Sleep(500)
        loadSettings()
        calculateBlockList()
        updateHostFile()

        For Each t In threadList
            Try
                ' Aborting a thread runs its Finally, which disposes its communicator. Empty slots
                ' throw here and are skipped.
                t.Abort()
            Catch abortEx As Exception

            End Try
        Next
        ReDim threadList(10)
        engine()
    End Sub
    ''' <summary>
    ''' Every five seconds, kills each running process whose name matches an active program entry.
    ''' Each kill overwrites a file named process in the program directory with the kill time in
    ''' Unix seconds.
    ''' </summary>
    Shared Sub blockAppsTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles blockAppsTimer.Elapsed
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()
        Dim unixNow As Integer

        For Each p In processes
            ' A process that cannot be read or killed throws. The empty Catch then moves to the
            ' next process, skipping that process's remaining entries.
            Try
                For Each app In finalAppsBlockList
                    ' The listed entry may be a full path or a bare file name, and its whole file name
                    ' must match: "C:\Games\foo.exe" matches process "foo" regardless of case, not "oo".
                    If (("\" + app).EndsWith("\" + p.ProcessName + ".exe", StringComparison.CurrentCultureIgnoreCase)) Then
                        unixNow = (Date.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds
                        p.Kill()
                        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "\process", unixNow)
                    End If
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Application.Run keeps this thread in the hidden form's message loop for as long as the form
    ''' lives.
    ''' </summary>
    Shared Sub RunMessagePump()
        Application.Run(New HiddenForm)
    End Sub
    ''' <summary>
    ''' Keeps one marked section of the system hosts file in step with finalSiteBlockList, leaving
    ''' the rest of the file as read. With entries present, the old section is cut out and a new one
    ''' appended, or the file is created holding only the section. With an empty list, or when the
    ''' first entry is the sentinel compared here, the section is removed.
    ''' </summary>
    Shared Sub updateHostFile()
        Dim hostfile As String = ""
        Try
            If finalSiteBlockList.Count > 0 And StrComp(finalSiteBlockList.FirstOrDefault, "null.null") <> 0 Then
                If File.Exists(Environment.SystemDirectory + "\drivers\etc\hosts") Then
                    hostfile = System.IO.File.ReadAllText(Environment.SystemDirectory + "\drivers\etc\hosts")
                    If hostfile.Contains("## Focus Guard Entries Start ##") Then  'Do sub of existing one.
                        Dim newhostfile As String = ""
                        Dim stringStart As Integer
                        Dim stringEnd As Integer
                        ' The cut starts at the CRLF before the start marker and ends after the
                        ' end marker; 29 is that marker's length. A start marker with no CRLF
                        ' before it gives IndexOf -1, Substring throws, and writeError logs it
                        ' with the file unchanged.
                        stringStart = hostfile.IndexOf(vbCrLf + "## Focus Guard Entries Start ##")
                        stringEnd = hostfile.IndexOf("## Focus Guard Entries End ##") + 29
                        newhostfile = hostfile.Substring(0, stringStart) + hostfile.Substring(stringEnd)
                        Dim appendageHostfile As String = vbCrLf + "## Focus Guard Entries Start ##" + vbCrLf
                        For Each site As String In finalSiteBlockList
                            If Not site.Contains("*") Then
                                appendageHostfile = appendageHostfile + ("10.20.30.42    " + site + vbCrLf)
                                appendageHostfile = appendageHostfile + ("10.20.30.42    www." + site + vbCrLf)
                            End If
                        Next
                        appendageHostfile = appendageHostfile + "## Focus Guard Entries End ##"
                        File.WriteAllText(Environment.SystemDirectory + "\drivers\etc\hosts", newhostfile + appendageHostfile)
                    Else  'Append a new one.
                        Dim appendageHostfile As String = vbCrLf + "## Focus Guard Entries Start ##" + vbCrLf
                        For Each site As String In finalSiteBlockList
                            If Not site.Contains("*") Then
                                appendageHostfile = appendageHostfile + ("10.20.30.42    " + site + vbCrLf)
                                appendageHostfile = appendageHostfile + ("10.20.30.42    www." + site + vbCrLf)
                            End If
                        Next
                        appendageHostfile = appendageHostfile + "## Focus Guard Entries End ##"
                        ' The section begins with a CRLF, so appending puts it on a new line after
                        ' the file's last line.
                        File.AppendAllText(Environment.SystemDirectory + "\drivers\etc\hosts", appendageHostfile)
                    End If
                Else
                    'Create new Host File
                    Dim appendageHostfile As String = vbCrLf + "## Focus Guard Entries Start ##" + vbCrLf
                    For Each site As String In finalSiteBlockList
                        If Not site.Contains("*") Then
                            appendageHostfile = appendageHostfile + ("10.20.30.42    " + site + vbCrLf)
                            appendageHostfile = appendageHostfile + ("10.20.30.42    www." + site + vbCrLf)
                        End If
                    Next
                    appendageHostfile = appendageHostfile + "## Focus Guard Entries End ##"
                    ' A missing hosts file is created holding only the section.
                    File.WriteAllText(Environment.SystemDirectory + "\drivers\etc\hosts", appendageHostfile)
                End If
            Else
                ' Removing the section unblocks every site it listed; the file is left alone when
                ' no section is present.
                If File.Exists(Environment.SystemDirectory + "\drivers\etc\hosts") Then
                    hostfile = System.IO.File.ReadAllText(Environment.SystemDirectory + "\drivers\etc\hosts")
                    If hostfile.Contains("## Focus Guard Entries Start ##") Then  'Unblock the sites.
                        Dim newhostfile As String = ""
                        Dim stringStart As Integer
                        Dim stringEnd As Integer
                        stringStart = hostfile.IndexOf(vbCrLf + "## Focus Guard Entries Start ##")
                        stringEnd = hostfile.IndexOf("## Focus Guard Entries End ##") + 29
                        newhostfile = hostfile.Substring(0, stringStart) + hostfile.Substring(stringEnd)
                        File.WriteAllText(Environment.SystemDirectory + "\drivers\etc\hosts", newhostfile)
                    End If
                End If
            End If
        Catch E As Exception
            writeError(E)
        End Try
    End Sub
#End Region
End Class
