' Stand-in for the Windows Service Control Manager (System.ServiceProcess), whose Mono version throws
' NotImplementedException. It lists the services kept in the registry stand-in:
' HKLM\SYSTEM\CurrentControlSet\Services\<name>, values DisplayName and Status ("Running", "Stopped", ...).
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    Public Class ServiceController
        Const SERVICES_KEY As String = "SYSTEM\CurrentControlSet\Services"

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property Status As ServiceControllerStatus

        Public Shared Function GetServices() As ServiceController()
            Dim found As New List(Of ServiceController)
            Using services = Registry.LocalMachine.OpenSubKey(SERVICES_KEY)
                For Each name In services.GetSubKeyNames()
                    Using service = services.OpenSubKey(name)
                        If service.GetValue("DisplayName") IsNot Nothing Then found.Add(New ServiceController(service))
                    End Using
                Next
            End Using
            Return found.ToArray()
        End Function

        Private Sub New(service As RegistryKey)
            DisplayName = CStr(service.GetValue("DisplayName"))
            ' A service without a Status value reads as Stopped here; Windows reports the
            ' service's actual state.
            Status = CType([Enum].Parse(GetType(ServiceControllerStatus), CStr(service.GetValue("Status", "Stopped"))), ServiceControllerStatus)
        End Sub
    End Class

End Namespace
