' Drives the started CTService through its shared members: each test writes a policy, reloads it,
' and checks which names inspectDomain lets through (True) or refuses (False), what goes into the
' hosts file, which programs are ended, and which timers and threads run. The Collection attribute
' puts every test in the "service" collection, so xUnit runs them one at a time against the
' StartedService given to the constructor. Members that are not public are reached by reflection,
' and a capture thread's identity before and after an action shows whether the threads were
' restarted.
Imports System.ServiceProcess

<Collection("service")>
Public Class JobTests
    ''' <summary>
    ''' Absolute path of the hosts file that updateHostFile rewrites here; the tests seed and read
    ''' it directly.
    ''' </summary>
    Private Const Hosts As String = "/drivers/etc/hosts"
    Private ReadOnly started As StartedService

    Public Sub New(ByVal started As StartedService)
        Me.started = started
    End Sub

    ''' <summary>
    ''' Weekday digit + HHMM of the half-hour slot that holds t.
    ''' </summary>
    Private Shared Function Slot(ByVal t As DateTime) As String
        ' A Wednesday at 14:47 gives 3 & "14" & "30" = "31430"; a Sunday at 09:05 gives "00900",
        ' as DayOfWeek counts Sunday as 0.
        Return CInt(t.DayOfWeek) & t.ToString("HH") & If(t.Minute < 30, "00", "30")
    End Function

    Private Shared Sub Reload()
        Service.loadSettings()
        Service.calculateBlockList()
    End Sub

    Private Shared Function CaptureThread() As Thread
        ' Tests keep this first threadList entry and compare it by reference to tell whether the
        ' capture threads were replaced.
        Return CType(SharedField("threadList"), Thread())(0)
    End Function

    <Fact> Public Sub StartLoadsThePolicyAndRunsTheFormTimersWatcherAndCaptureThreads()
        Assert.True(started.BlockedAtStart)
        Assert.False(started.ErrorLogAtStart)
        Assert.True(CType(SharedField("messagePump"), Thread).IsAlive)
        ' An instance property of the started Service, so it is read from that object rather than
        ' from the type.
        Dim watcher As FileSystemWatcher = GetType(Service).GetProperty("settingsChanged", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(started.Service)
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, watcher.Path)
        Assert.True(watcher.EnableRaisingEvents)
        For Each timer In {"blockAppsTimer", "blockSiteTimer"}
            Assert.True(CType(GetType(Service).GetProperty(timer, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(started.Service), Timers.Timer).Enabled)
        Next
        ' Some threadList entries may be Nothing, so the check only asks that one is alive.
        Assert.Contains(CType(SharedField("threadList"), Thread()), Function(t) t IsNot Nothing AndAlso t.IsAlive)
    End Sub

    <Fact> Public Sub AMissingOrMalformedPolicyBlocksNothingAndAMalformedOneIsLogged()
        WritePolicy(Policy(timer:="1", groups:="A"))
        Reload()
        ' A valid policy with timer "1" and group A refuses blocked.test.
        Assert.False(Service.inspectDomain("blocked.test"))

        ' After this malformed text is loaded, blocked.test passes again and error.log names an
        ' ArgumentOutOfRangeException.
        WritePolicy("blocked.test@@@@1")
        Reload()
        Assert.True(Service.inspectDomain("blocked.test"))
        Assert.Contains("ArgumentOutOfRangeException", File.ReadAllText(Base + "logs/error.log"))

        WritePolicy(Policy(timer:="1", groups:="A"))
        ' A valid policy is deleted, not the malformed one, so the pass below comes from the
        ' missing file.
        File.Delete(Base + "ct.pol")
        Reload()
        Assert.True(Service.inspectDomain("blocked.test"))
    End Sub

    <Fact> Public Sub TheFirstGroupWhoseSlotHoldsNowIsBlockedAndASlotEndsAfterItsHalfHour()
        Dim current As String = Slot(Now)
        Dim far As String = Slot(Now.AddDays(3))
        ' The first slot is three days off, so its weekday digit differs; the second and third
        ' hold now. This gives state 2 and refuses only b.test.
        WritePolicy(Policy(schedule:=far & "@@@" & current & "@@@" & current))
        Reload()
        Assert.Equal(2, Service.getState())
        Assert.False(Service.inspectDomain("b.test"))
        Assert.True(Service.inspectDomain("c.test"))
        Assert.True(Service.inspectDomain("blocked.test"))

        ' At 14:47 the first slot is Slot(14:17) = "31400", ended at 14:30, and the others are
        ' days off, so the state is 0.
        WritePolicy(Policy(schedule:=Slot(Now.AddMinutes(-30)) & "@@@" & far & "@@@" & far))
        Reload()
        Assert.Equal(0, Service.getState())
        Assert.True(Service.inspectDomain("blocked.test"))
    End Sub

    <Fact> Public Sub ATimedLockBlocksItsGroupsWhateverTheScheduleUntilItEnds()
        Dim current As String = Slot(Now)
        Dim unixNow As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        ' lockTime ten minutes ahead in Unix seconds; groups "AC" refuse blocked.test and c.test
        ' but not b.test, though every slot holds now.
        WritePolicy(Policy(schedule:=current & "@@@" & current & "@@@" & current, timer:="1", groups:="AC", lockTime:=unixNow + 600))
        Reload()
        Assert.False(Service.inspectDomain("blocked.test"))
        Assert.True(Service.inspectDomain("b.test"))
        Assert.False(Service.inspectDomain("c.test"))

        ' A lockTime one second past ends the lock, and both names pass even with every slot
        ' current.
        WritePolicy(Policy(schedule:=current & "@@@" & current & "@@@" & current, timer:="1", groups:="AC", lockTime:=unixNow - 1))
        Reload()
        Assert.True(Service.inspectDomain("blocked.test"))
        Assert.True(Service.inspectDomain("b.test"))
    End Sub

    <Fact> Public Sub ABlockedNameIsRefusedWithWildcardsAndWwwUnlessAnExceptionMatchesWhileOn()
        WritePolicy(Policy(timer:="1", groups:="A"))
        Reload()
        ' Case and a leading www are ignored, img.wild.test falls to a wildcard entry, and with
        ' exceptions off allowed.blocked.test is refused.
        Assert.False(Service.inspectDomain("WWW.Blocked.Test"))
        Assert.False(Service.inspectDomain("img.wild.test"))
        Assert.False(Service.inspectDomain("allowed.blocked.test"))
        Assert.True(Service.inspectDomain("other.test"))
        ' A name that holds a blocked one, or differs from it only where it has a dot, is let through.
        Assert.True(Service.inspectDomain("notblocked.test"))
        Assert.True(Service.inspectDomain("blockedxtest"))

        ' exceptionsOn "1" lets allowed.blocked.test through while blocked.test stays refused.
        WritePolicy(Policy(timer:="1", groups:="A", exceptionsOn:="1"))
        Reload()
        Assert.True(Service.inspectDomain("allowed.blocked.test"))
        Assert.False(Service.inspectDomain("blocked.test"))
    End Sub

    <Fact> Public Sub TheHostsSectionIsWrittenForPlainSitesReplacedAndRemoved()
        WritePolicy(Policy(timer:="1", groups:="A"))
        File.WriteAllText(Hosts, "127.0.0.1 localhost")
        Reload()
        ' A second run must replace the section, not add one, or the count of five lines fails.
        Service.updateHostFile()
        Service.updateHostFile()
        ' The seeded line, the start marker, two entries, the end marker, and the text after the
        ' CRLF that ends it.
        Dim lines() As String = File.ReadAllText(Hosts).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(5, lines.Length)
        Assert.EndsWith("Entries Start ##", lines(1))
        Assert.Equal({"10.20.30.42    blocked.test", "10.20.30.42    www.blocked.test"}, lines.Skip(2).Take(2))
        Assert.EndsWith("Entries End ##", lines(4))

        ' With lockTime 1, a second long past, updateHostFile removes the section and leaves only
        ' the seeded line.
        WritePolicy(Policy(timer:="1", groups:="A", lockTime:=1))
        Reload()
        Service.updateHostFile()
        Assert.Equal("127.0.0.1 localhost", File.ReadAllText(Hosts))
    End Sub

    <Fact> Public Sub ABlockedProgramIsEndedAndTheTimeOfTheKillRecorded()
        ' A copy of sleep under its own name, so the program ended is one this test starts.
        File.Copy("/bin/sleep", "/tmp/ctblocked", True)
        WritePolicy(Policy(timer:="1", groups:="A"))
        Reload()
        Dim program As Process = Process.Start(New ProcessStartInfo("/tmp/ctblocked", "60") With {.UseShellExecute = False})
        ' Gives the process time to be running before the timer handler is called directly.
        Thread.Sleep(500)
        Service.blockAppsTimer_Elapsed(Nothing, Nothing)
        Assert.True(program.WaitForExit(2000))
        Dim unixNow As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        ' The process file holds Unix seconds of the kill, taken from ten seconds before now to
        ' one after.
        Assert.InRange(Long.Parse(File.ReadAllText(Base + "process")), unixNow - 10, unixNow + 1)
    End Sub

    <Fact> Public Sub AChangedPolicyIsReloadedIntoTheHostsFileAndTheCaptureThreadsRestarted()
        WritePolicy(Policy(timer:="1", groups:="A", lockTime:=1))
        Dim before As Thread = CaptureThread()
        ' No Reload follows: the asserts rest on the running service reacting to the rewritten
        ' policy by itself.
        WritePolicy(Policy(timer:="1", groups:="A"))
        Assert.False(Service.inspectDomain("blocked.test"))
        Assert.Contains("10.20.30.42    blocked.test", File.ReadAllText(Hosts))
        Assert.NotSame(before, CaptureThread())
    End Sub

    <Fact> Public Sub ResumeReloadsThePolicyAndRestartsTheCaptureThreads()
        WritePolicy(Policy(timer:="1", groups:="A"))
        ' With the list emptied first, a refused blocked.test can only come from the resume
        ' reloading it.
        GetType(Service).GetField("finalSiteBlockList", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New List(Of String))
        Dim before As Thread = CaptureThread()
        Dim form As Object = Activator.CreateInstance(GetType(Service).Assembly.GetType("CTService.HiddenForm"))
        ' The handler is invoked by reflection with a Resume event in place of a real power-mode
        ' change.
        form.GetType().GetMethod("SystemEvents_ModeChanged", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, New Microsoft.Win32.PowerModeChangedEventArgs(Microsoft.Win32.PowerModes.Resume)})
        Assert.False(Service.inspectDomain("blocked.test"))
        Assert.NotSame(before, CaptureThread())
    End Sub

    <Fact> Public Sub InstallUtilInstallsCTServiceToStartAutomaticallyAsLocalSystem()
        Dim run As Process = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe CTService.exe") With {.WorkingDirectory = Base, .UseShellExecute = False})
        Assert.True(run.WaitForExit(60000))
        Assert.Equal(0, run.ExitCode)
        ' Single throws unless there is exactly one installer of each kind.
        Dim installers As ComponentModel.Component() = New CTService.MyProjectInstaller().Installers.Cast(Of ComponentModel.Component)().ToArray()
        Dim serviceInstaller As ServiceInstaller = installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal("CTService", serviceInstaller.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, serviceInstaller.StartType)
        Assert.Equal(ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcessInstaller)().Single().Account)
    End Sub
End Class
