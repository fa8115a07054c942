' Stand-in for the Windows service control manager (System.ServiceProcess.ServiceController) and
' its WMI view (System.Management, "Win32_Service"), which Mono does not implement on Linux.
' A service is installed when a file named after it, holding the path of its .exe, stands in the
' services folder ($MONO_SERVICES, else /etc/mono-services). It runs under Debian's mono-service,
' whose lock file <folder>/<name>.lock holds its pid.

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
        Inherits Global.System.ComponentModel.Component
        Private ReadOnly _name As String

        Public Sub New(name As String)
            _name = name
        End Sub

        Friend Shared ReadOnly Property Folder As String
            Get
                Dim configured = Global.System.Environment.GetEnvironmentVariable("MONO_SERVICES")
                Return If(String.IsNullOrEmpty(configured), "/etc/mono-services", configured)
            End Get
        End Property

        Private ReadOnly Property LockFile As String
            Get
                Return Path.Combine(Folder, _name & ".lock")
            End Get
        End Property

        ''' <summary>The pid in the lock file, or 0 when the service does not run.</summary>
        Private Function RunningPid() As Integer
            Dim pid As Integer
            If File.Exists(LockFile) AndAlso Integer.TryParse(File.ReadAllText(LockFile).Trim(), pid) AndAlso Directory.Exists("/proc/" & pid) Then
                Return pid
            End If
            Return 0
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(RunningPid() > 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        Public Sub Start()
            Dim registration = Path.Combine(Folder, _name)
            If Not File.Exists(registration) Then Throw New InvalidOperationException("Service " & _name & " is not installed")
            Dim exe = File.ReadAllText(registration).Trim()
            Dim info As New Global.System.Diagnostics.ProcessStartInfo("mono-service", "-l:""" & LockFile & """ """ & exe & """")
            info.UseShellExecute = False
            info.WorkingDirectory = Path.GetDirectoryName(exe)
            Global.System.Diagnostics.Process.Start(info).WaitForExit()
        End Sub

        ''' <summary>SIGTERM: mono-service then calls OnStop and removes the lock file.</summary>
        Public Sub [Stop]()
            Dim pid = RunningPid()
            If pid = 0 Then Throw New InvalidOperationException("Service " & _name & " is not running")
            Global.System.Diagnostics.Process.Start("kill", "-TERM " & pid).WaitForExit()
        End Sub

        Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
            Dim deadline = DateTime.Now + timeout
            While Status <> desiredStatus
                If DateTime.Now > deadline Then Throw New Global.System.TimeoutException("Service " & _name & " did not reach " & desiredStatus.ToString())
                Global.System.Threading.Thread.Sleep(250)
            End While
        End Sub
    End Class
End Namespace

Namespace System.Management
    Public Class ManagementObject
        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                If propertyName = "Name" Then Return _name
                Throw New ArgumentException("Unknown property " & propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementClass
        Public Sub New(path As String)
            If path <> "Win32_Service" Then Throw New NotSupportedException(path)
        End Sub

        ''' <summary>One object for each service registered in the services folder.</summary>
        Public Function GetInstances() As List(Of ManagementObject)
            Dim services As New List(Of ManagementObject)
            Dim folder = Global.System.ServiceProcess.ServiceController.Folder
            If Directory.Exists(folder) Then
                For Each registration In Directory.GetFiles(folder)
                    If Path.GetExtension(registration) <> ".lock" Then services.Add(New ManagementObject(Path.GetFileName(registration)))
                Next
            End If
            Return services
        End Function
    End Class
End Namespace
