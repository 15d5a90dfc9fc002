' Stand-in for System.ServiceProcess.ServiceController, whose Windows service control manager
' Mono lacks on Linux. An installed service is a file named after the service, holding its
' status, in the folder that the environment variable SCM_STUB_DIR names, so that every process
' sees the same state. A service with no file is not installed. Start and Stop leave the service
' StartPending or StopPending, and it has become Running or Stopped by the next look after that.
Imports System.IO

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController

        Private CurrentStatus As ServiceControllerStatus

        Public Property ServiceName As String

        ''' <summary>The status read by the last Refresh, read first if it has not been.</summary>
        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If CurrentStatus = 0 Then Refresh()
                Return CurrentStatus
            End Get
        End Property

        Public Sub Refresh()
            Dim sPath As String = StateFile()
            CurrentStatus = [Enum].Parse(GetType(ServiceControllerStatus), File.ReadAllText(sPath).Trim())
            If CurrentStatus = ServiceControllerStatus.StartPending Then
                File.WriteAllText(sPath, ServiceControllerStatus.Running.ToString())
            ElseIf CurrentStatus = ServiceControllerStatus.StopPending Then
                File.WriteAllText(sPath, ServiceControllerStatus.Stopped.ToString())
            End If
        End Sub

        Public Sub Start()
            File.WriteAllText(StateFile(), ServiceControllerStatus.StartPending.ToString())
        End Sub

        Public Sub [Stop]()
            File.WriteAllText(StateFile(), ServiceControllerStatus.StopPending.ToString())
        End Sub

        Private Function StateFile() As String
            Dim sPath As String = Path.Combine(If(Environment.GetEnvironmentVariable("SCM_STUB_DIR"), ""), ServiceName)
            If Not File.Exists(sPath) Then
                Throw New InvalidOperationException("Service " & ServiceName & " was not found on computer '.'.")
            End If
            Return sPath
        End Function
    End Class
End Namespace
