Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' frmMain as the program opens it, with its settings in a fresh folder and EvneVex (a copy of
''' the built service, its files in the same folder) installed in a services folder of its own.
''' </summary>
Public Class Manager
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Manager).Assembly.Location), "../../../../.."))
    Public Shared ReadOnly CdFolder As String = If(Environment.GetEnvironmentVariable("CD_DIR"), "/tmp/cd")
    Public ReadOnly Id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zenmerix-" & Id)
    Public ReadOnly Messages As New List(Of String)
    Public Form As frmMain

    Public Sub New(Optional installed As Boolean = True)
        Directory.CreateDirectory(Path.Combine(Folder, "services"))
        ' Every Manager gets its own services folder. It stays empty unless installed is True, so
        ' the form under test sees no EvneVex entry in the not-installed case.
        Environment.SetEnvironmentVariable("MONO_SERVICES", Path.Combine(Folder, "services"))
        Dim settings = Global.ZenmeRix.My.MySettings.Default
        ' Reload drops any in-memory setting changes left by an earlier test before the paths are
        ' repointed. Dispose reloads again on the way out.
        settings.Reload()
        ' For example, with Folder "/tmp/zenmerix-1a2b3c4d" the system database setting becomes
        ' "\tmp\zenmerix-1a2b3c4d\system.sqlite".
        settings("sysDbFullPath") = WinPath("system.sqlite")
        settings("clientDbFullPath") = WinPath("client" & Id & ".sqlite")
        settings("logFullPath") = WinPath("EvneVex" & Id & ".log")
        settings("sysLogFullPath") = WinPath("EvneVexSys.log")
        If installed Then
            Dim svc = Path.Combine(Folder, "svc")
            Directory.CreateDirectory(svc)
            ' Every file of the service's net48 Debug build output is copied, so the service
            ' project must be built before these tests run. Root climbs five folders from the test
            ' assembly to reach it.
            For Each f In Directory.GetFiles(Path.Combine(Root, "002_EvneVex", "src", "bin", "Debug", "net48"))
                IO.File.Copy(f, Path.Combine(svc, Path.GetFileName(f)))
            Next
            Dim config = Path.Combine(svc, "EvneVex.exe.config")
            ' The service's config is pointed at this Manager's folder in both slash styles. Its
            ' client database and log names get the Id, so they match the settings the form reads.
            ' Its day list is emptied.
            IO.File.WriteAllText(config, IO.File.ReadAllText(config).Replace("\var\lib\evnevex", WinPath("")).Replace("/var/lib/evnevex/", Folder & "/").
                              Replace("client.sqlite", "client" & Id & ".sqlite").Replace("EvneVex.log", "EvneVex" & Id & ".log").Replace("lu,ma,mi,ju,vi,sa,do", ""))
            ' The services entry is a file named EvneVex whose only content is the path of the
            ' copied executable.
            IO.File.WriteAllText(Path.Combine(Folder, "services", "EvneVex"), Path.Combine(svc, "EvneVex.exe"))
        End If
        Form = New frmMain
        Form.Show()
    End Sub

    Public Function File(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Public Function WinPath(name As String) As String
        ' TrimEnd lets WinPath("") give the folder itself with no trailing backslash, which is
        ' what the config rewrite above inserts.
        Return File(name).TrimEnd("/"c).Replace("/", "\")
    End Function

    Public Function Read(name As String) As String
        ' A missing file reads as "", so WaitFor predicates can poll before the service has
        ' created its log.
        Return If(IO.File.Exists(File(name)), IO.File.ReadAllText(File(name)), "")
    End Function

    ''' <summary>Runs the form's messages until done() or 20 seconds.</summary>
    Public Function WaitFor(done As Func(Of Boolean)) As Boolean
        Dim deadline = Now.AddSeconds(20)
        While Not done() And Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        ' The condition is checked once more after the loop, so a condition that becomes true
        ' right at the deadline still counts.
        Return done()
    End Function

    ''' <summary>Runs action, closing each message box it shows and keeping its text in Messages.</summary>
    Public Sub Answering(action As Action)
        ' A Windows Forms timer ticks on the UI thread. It therefore fires inside the modal loop
        ' of a message box that action opens, which is how boxes get closed while action is still
        ' running.
        Dim closer As New Timer With {.Interval = 200}
        AddHandler closer.Tick,
            Sub()
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Form).ToList()
                    ' This reads the non-public msgbox_text field of the box's form type; if that
                    ' field is absent, GetField returns Nothing and GetValue throws.
                    Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box))
                    box.Close()
                Next
            End Sub
        closer.Start()
        action()
        ' The timer is disposed as soon as action returns, so message boxes shown later are
        ' neither closed nor recorded.
        closer.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sc As New ServiceProcess.ServiceController("EvneVex")
        ' The service is stopped only when this Manager installed it and it is running, with up to
        ' 20 seconds of waiting, before the folder holding its files is deleted.
        If IO.File.Exists(File("services/EvneVex")) AndAlso sc.Status = ServiceProcess.ServiceControllerStatus.Running Then
            sc.Stop()
            WaitFor(Function() sc.Status = ServiceProcess.ServiceControllerStatus.Stopped)
        End If
        Form.Dispose()
        Global.ZenmeRix.My.MySettings.Default.Reload()
        Directory.Delete(Folder, True)
    End Sub
End Class
