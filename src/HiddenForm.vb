' Calls CTService.onWake each time the machine resumes from suspend, ignoring other power modes.
' The Load handler subscribes to the shared PowerModeChanged event and FormClosing removes it, so
' a closed form is no longer called.
Partial Class HiddenForm
    Public Sub New()
        Me.InitializeComponent()
    End Sub
    Private Sub HiddenForm_Load(ByVal sender As Object, ByVal e As EventArgs)
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf Me.SystemEvents_ModeChanged
    End Sub
    Private Sub HiddenForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf Me.SystemEvents_ModeChanged
    End Sub
    Private Sub SystemEvents_ModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
        If (e.Mode = Microsoft.Win32.PowerModes.Resume) Then
            CTService.onWake()
        End If
    End Sub
End Class
