''' <summary>
''' The service as mono-service starts it: OnStart on a new CTService, with a good ct.pol in the
''' base directory. Every test runs beside it, in one collection, so none runs in parallel.
''' </summary>
Public Class StartedService
    Public Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) + "/"
    Public ReadOnly Service As New Service
    Public ReadOnly BlockedAtStart As Boolean
    Public ReadOnly ErrorLogAtStart As Boolean

    Public Sub New()
        If Directory.Exists(Base + "logs") Then Directory.Delete(Base + "logs", True)
        File.WriteAllText(Base + "ct.pol", Policy(timer:="1", groups:="A"))
        GetType(ServiceProcess.ServiceBase).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, {New String() {}})
        Thread.Sleep(3000)
        BlockedAtStart = Not CTService.CTService.inspectDomain("blocked.test")
        ErrorLogAtStart = File.Exists(Base + "logs/error.log")
    End Sub

    ''' <summary>
    ''' Sites, apps and exceptions are fixed; group A blocks blocked.test, *.wild.test and the
    ''' program ctblocked, B b.test and C c.test.
    ''' </summary>
    Public Shared Function Policy(Optional schedule As String = "01000@@@11000@@@21000", Optional timer As String = "0", Optional groups As String = "",
                                  Optional lockTime As Long = 1999999999, Optional exceptionsOn As String = "0") As String
        Return String.Join("@@@@", "blocked.test@*.wild.test@@b.test@@c.test", "ctblocked.exe@@b.exe@@c.exe", schedule, timer, groups, lockTime,
                           exceptionsOn, "allowed.blocked.test", "0")
    End Function

    ''' <summary>
    ''' Writes ct.pol and waits for the watcher to reload it and restart the capture threads.
    ''' </summary>
    Public Shared Sub WritePolicy(ByVal text As String)
        File.WriteAllText(Base + "ct.pol", text)
        Thread.Sleep(2500)
    End Sub

    Public Shared Function SharedField(ByVal name As String) As Object
        Return GetType(Service).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of StartedService)
End Class
