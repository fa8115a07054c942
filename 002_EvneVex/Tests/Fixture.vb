Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Points EvneVex's settings at a fresh folder and drives the service as mono-service does.</summary>
Public Class Fixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "evnevex-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Service As New Global.EvneVex.EvneVex

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim settings = Global.EvneVex.My.MySettings.Default
        settings.Reload()
        settings("logFullPath") = File("EvneVex.log")
        settings("sysLogFullPath") = File("EvneVexSys.log")
        settings("sysDbFullPath") = File("system.sqlite")
        settings("clientDbFullPath") = File("client.sqlite")
        settings("connStringSystem") = "Data Source=" & File("system.sqlite")
        settings("connStringClient") = "Data Source=" & File("client.sqlite")
    End Sub

    Public Function File(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Sub SetSetting(name As String, value As String)
        Global.EvneVex.My.MySettings.Default(name) = value
    End Sub

    Public Function Log() As String
        Return If(IO.File.Exists(File("EvneVex.log")), IO.File.ReadAllText(File("EvneVex.log")), "")
    End Function

    Public Function SysLog() As String
        Return If(IO.File.Exists(File("EvneVexSys.log")), IO.File.ReadAllText(File("EvneVexSys.log")), "")
    End Function

    ''' <summary>Calls a non-public member of the service, as the service host does.</summary>
    Public Function CallService(name As String, ParamArray args As Object()) As Object
        Return GetType(Global.EvneVex.EvneVex).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Service, args)
    End Function

    ''' <summary>OnStart, with its timer stopped so that no cycle runs by itself.</summary>
    Public Sub Start()
        CallService("OnStart", New Object() {New String() {}})
        Timer().Enabled = False
    End Sub

    Public Function Timer() As Timers.Timer
        Return GetType(Global.EvneVex.EvneVex).GetField("timerBroadcast", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Service)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer().Enabled = False
        Global.EvneVex.My.MySettings.Default.Reload()
        Directory.Delete(Folder, True)
    End Sub
End Class
