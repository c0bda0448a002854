' Stand-in for Windows' service control (System.ServiceProcess), whose ServiceController throws on
' Linux under Mono. As on Windows, a service is found by its registration in
' HKLM\SYSTEM\CurrentControlSet\Services\<name>: its ImagePath is the program started as the
' service, and the id of the process started is kept there as ProcessId.
Imports Microsoft.Win32

Namespace Global.System.ServiceProcess

    ''' <summary>
    ''' Only Stopped and Running exist, with their .NET values; pending and paused states never
    ''' occur here.
    ''' </summary>
    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Private ReadOnly serviceName As String
        Private known As Nullable(Of ServiceControllerStatus)

        Public Sub New(ByVal name As String)
            serviceName = name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If Not known.HasValue Then
                    known = If(Running() Is Nothing, ServiceControllerStatus.Stopped, ServiceControllerStatus.Running)
                End If
                Return known.Value
            End Get
        End Property

        Public Sub Refresh()
            known = Nothing
        End Sub

        Public Sub Start()
            Dim service As Diagnostics.Process = Diagnostics.Process.Start(Registration().GetValue("ImagePath"))
            Registration().SetValue("ProcessId", service.Id)
        End Sub

        ''' <summary>
        ''' Stopping kills the process whose id is registered and does nothing more when none runs,
        ''' where .NET throws InvalidOperationException for a service that is not running.
        ''' </summary>
        Public Sub [Stop]()
            Dim service As Diagnostics.Process = Running()
            If service IsNot Nothing Then
                service.Kill()
                service.WaitForExit()
            End If
            Registration().DeleteValue("ProcessId", False)
        End Sub

        Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
            Dim deadline As DateTime = DateTime.Now + timeout
            Refresh()
            While Status <> desiredStatus
                If DateTime.Now >= deadline Then
                    Throw New TimeoutException("Service " & serviceName & " did not reach the status " & desiredStatus.ToString() & " in time.")
                End If
                Threading.Thread.Sleep(250)
                Refresh()
            End While
        End Sub

        Private Function Registration() As RegistryKey
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & serviceName, True)
            If key Is Nothing Then
                Throw New InvalidOperationException("Service " & serviceName & " was not found on computer '.'.")
            End If
            Return key
        End Function

        Private Function Running() As Diagnostics.Process
            Dim id As Object = Registration().GetValue("ProcessId")
            If id Is Nothing Then Return Nothing
            Try
                Dim service As Diagnostics.Process = Diagnostics.Process.GetProcessById(CInt(id))
                If Not service.HasExited Then Return service
            Catch ex As ArgumentException
            End Try
            Return Nothing
        End Function
    End Class

End Namespace
