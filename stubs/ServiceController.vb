' Stand-in for System.ServiceProcess.ServiceController, which Mono does not implement off Windows.
' It answers for the npf driver service, which libpcap does not need: Running.
Namespace Global.System.ServiceProcess
    Public Class ServiceController
        Inherits ComponentModel.Component

        Public Property ServiceName As String

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Sub Start()
        End Sub

        Public Sub [Continue]()
        End Sub
    End Class
End Namespace
