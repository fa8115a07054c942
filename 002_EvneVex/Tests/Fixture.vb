Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Points EvneVex's settings at a fresh folder and drives the service as mono-service does.</summary>
Public Class Fixture
    Implements IDisposable

    Public Shared ReadOnly CdFolder As String = If(Environment.GetEnvironmentVariable("CD_DIR"), "/tmp/cd")
    Public ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "evnevex-" & Id)
    Public ReadOnly Service As New Global.EvneVex.EvneVex

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim settings = Global.EvneVex.My.MySettings.Default
        settings.Reload()
        ' Windows-style paths as in app.config; MONO_IOMAP=all maps them.
        settings("logFullPath") = WinPath("EvneVex.log")
        settings("sysLogFullPath") = WinPath("EvneVexSys.log")
        settings("sysDbFullPath") = WinPath("system.sqlite")
        settings("clientDbFullPath") = WinPath("client" & Id & ".sqlite")
        settings("connStringSystem") = "Data Source=" & File("system.sqlite")
        settings("connStringClient") = "Data Source=" & File("client" & Id & ".sqlite")
        settings("snmpGetTimeout") = "300"
    End Sub

    Public Function File(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Function WinPath(name As String) As String
        Return File(name).Replace("/", "\")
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

    ''' <summary>Runs a query on the "Client" or "System" database and returns its rows as text.</summary>
    Public Function Query(dbName As String, sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using cn As New Data.SQLite.SQLiteConnection(Global.EvneVex.ModImpresiones.GetConnectionString(dbName))
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString())))
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Calls a member of the service, as the service host and its timer do.</summary>
    Public Function CallService(name As String, ParamArray args As Object()) As Object
        Return GetType(Global.EvneVex.EvneVex).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Service, args)
    End Function

    ''' <summary>OnStart, with its timer stopped so that only the test's own ticks run.</summary>
    Public Sub Start()
        CallService("OnStart", New Object() {New String() {}})
        Timer().Enabled = False
    End Sub

    ''' <summary>One tick of the service's timer; the timer is stopped again after it.</summary>
    Public Sub Tick()
        CallService("timerBroadcast_Tick", Nothing, EventArgs.Empty)
        Timer().Enabled = False
    End Sub

    Public Function Timer() As Timers.Timer
        Return Field("timerBroadcast")
    End Function

    Public Function Field(name As String) As Object
        Return GetType(Global.EvneVex.EvneVex).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Service)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(Global.EvneVex.EvneVex).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Service, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer().Enabled = False
        Global.EvneVex.My.MySettings.Default.Reload()
        Directory.Delete(Folder, True)
    End Sub
End Class
