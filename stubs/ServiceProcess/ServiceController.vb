' Stand-in for the Windows service manager (System.ServiceProcess.ServiceController), whose
' GetServices throws NotImplementedException under Mono. Only the members that velvevan calls.
' The services are the lines "name=status" of services.txt in the folder that the environment
' variable SystemDrive names (status: a ServiceControllerStatus name); Start and Continue write
' the new status back. No file means no services.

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

    Private ReadOnly vServiceName As String
    Private vStatus As ServiceControllerStatus

    Private Sub New(ByVal pServiceName As String, ByVal pStatus As ServiceControllerStatus)
        vServiceName = pServiceName
        vStatus = pStatus
    End Sub

    Private Shared Function getListPath() As String
        Return IO.Path.Combine(Environment.GetEnvironmentVariable("SystemDrive"), "services.txt")
    End Function

    Public Shared Function GetServices() As ServiceController()
        Dim vItems As New List(Of ServiceController)
        If IO.File.Exists(getListPath()) Then
            For Each vLine As String In IO.File.ReadAllLines(getListPath())
                Dim vAt As Integer = vLine.IndexOf("="c)
                If vAt > 0 Then
                    vItems.Add(New ServiceController(vLine.Substring(0, vAt).Trim(),
                        CType([Enum].Parse(GetType(ServiceControllerStatus), vLine.Substring(vAt + 1).Trim(), True), ServiceControllerStatus)))
                End If
            Next
        End If
        Return vItems.ToArray()
    End Function

    Public ReadOnly Property ServiceName As String
        Get
            Return vServiceName
        End Get
    End Property

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Return vStatus
        End Get
    End Property

    ''' <summary>
    ''' As on Windows, only a stopped service can be started.
    ''' </summary>
    Public Sub Start()
        If vStatus <> ServiceControllerStatus.Stopped Then
            Throw New InvalidOperationException("Cannot start service " & vServiceName & ": an instance of the service is already running.")
        End If
        setStatus(ServiceControllerStatus.Running)
    End Sub

    Public Sub [Continue]()
        If vStatus <> ServiceControllerStatus.Paused AndAlso vStatus <> ServiceControllerStatus.PausePending Then
            Throw New InvalidOperationException("Cannot resume service " & vServiceName & ": it is not paused.")
        End If
        setStatus(ServiceControllerStatus.Running)
    End Sub

    Private Sub setStatus(ByVal pStatus As ServiceControllerStatus)
        Dim vLines As New List(Of String)
        For Each vLine As String In IO.File.ReadAllLines(getListPath())
            Dim vAt As Integer = vLine.IndexOf("="c)
            If vAt > 0 AndAlso vLine.Substring(0, vAt).Trim() = vServiceName Then
                vLine = vServiceName & "=" & pStatus.ToString()
            End If
            vLines.Add(vLine)
        Next
        IO.File.WriteAllLines(getListPath(), vLines)
        vStatus = pStatus
    End Sub

End Class
