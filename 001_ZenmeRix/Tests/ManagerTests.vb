Imports System.Windows.Forms

Public Class ManagerTests

    <Fact>
    Public Sub WindowWatchesStartsAndStopsTheService()
        Using m As New Manager
            Assert.Equal("EvneVex", m.Form.txtManagedServiceName.Text)
            ' WaitFor pumps messages for up to 20 seconds until the status box reads "Detenido".
            Assert.True(m.WaitFor(Function() m.Form.txtSvcStatus.Text = "Detenido"))
            Assert.True(m.Form.btnStartSvc.Enabled And m.Form.IniciarToolStripMenuItem.Enabled)
            Assert.False(m.Form.btnStopSvc.Enabled Or m.Form.DetenerToolStripMenuItem.Enabled)
            Assert.Equal(Drawing.Color.Red, m.Form.EstadoToolStripMenuItem.ForeColor)

            ' The service log name carries the Id because Manager rewrote the installed config to
            ' match the form's settings.
            m.Form.btnStartSvc.PerformClick()
            Assert.True(m.WaitFor(Function() m.Form.txtSvcStatus.Text = "En ejecución"))
            Assert.True(m.WaitFor(Function() m.Read("EvneVex" & m.Id & ".log").Contains("CONFIG;-;Servicio EvneVex iniciado")))
            Assert.True(m.Form.btnStopSvc.Enabled And m.Form.DetenerToolStripMenuItem.Enabled)
            Assert.False(m.Form.btnStartSvc.Enabled)
            Assert.Equal("Estado:En ejecución", m.Form.EstadoToolStripMenuItem.Text)

            ' Stopping goes through the menu item while starting used the button, so both controls
            ' are exercised.
            m.Form.DetenerToolStripMenuItem.PerformClick()
            Assert.True(m.WaitFor(Function() m.Form.txtSvcStatus.Text = "Detenido"))
            Assert.Contains("CONFIG;-;Servicio EvneVex detenido", m.Read("EvneVex" & m.Id & ".log"))
            ' Operator actions are written to the shared EvneVexSys.log, whose name has no Id.
            Assert.Contains("Inicio servicio por operador", m.Read("EvneVexSys.log"))
            Assert.Contains("Detener servicio por operador", m.Read("EvneVexSys.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ServiceNotInstalledIsShown()
        Using m As New Manager(installed:=False)
            Assert.Equal("No instalado", m.Form.txtSvcStatus.Text)
            Assert.False(m.Form.btnStartSvc.Enabled Or m.Form.btnStopSvc.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub VerOpensTheSystemLogInNotepad()
        Using m As New Manager(installed:=False)
            m.Form.VerToolStripMenuItem.PerformClick()
            ' This scans /proc for a process whose command line holds both "xmessage" and this
            ' Manager's system log path. FirstOrDefault yields 0 when there is none, which is why
            ' the wait compares with 0.
            Dim shown As Func(Of Integer) = Function() Directory.GetDirectories("/proc").Where(Function(d) IO.File.Exists(d & "/cmdline") AndAlso IO.File.ReadAllText(d & "/cmdline").Contains("xmessage") AndAlso IO.File.ReadAllText(d & "/cmdline").Contains(m.File("EvneVexSys.log"))).Select(Function(d) CInt(Path.GetFileName(d))).FirstOrDefault()
            Assert.True(m.WaitFor(Function() shown() > 0))
            ' The viewer is killed so it does not outlive the test.
            Process.GetProcessById(shown()).Kill()
        End Using
    End Sub

    <Fact>
    Public Sub EnviarACDSendsBothFilesByMailAndFtp()
        Using m As New Manager(installed:=False)
            ' Distinct contents let each uploaded copy be matched to its source.
            File.WriteAllText(m.File("client" & m.Id & ".sqlite"), "lecturas")
            File.WriteAllText(m.File("EvneVex" & m.Id & ".log"), "registro")
            m.Answering(Sub() m.Form.EnviarACDToolStripMenuItem.PerformClick())
            Assert.Equal({"Fin envío de archivos a CD"}, m.Messages)
            Dim ftp = Path.Combine(Manager.CdFolder, "ftp", "cd")
            ' Uploaded names carry a suffix after the original name, hence the wildcard. Single
            ' fails if this Id produced no copy or more than one.
            Assert.Equal("lecturas", File.ReadAllText(Directory.GetFiles(ftp, "client" & m.Id & ".sqlite.*").Single()))
            Assert.Equal("registro", File.ReadAllText(Directory.GetFiles(ftp, "EvneVex" & m.Id & ".log.*").Single()))
            ' The mail folder is shared by all tests, so the message is picked by this Manager's
            ' Id.
            Dim mail = Directory.GetFiles(Path.Combine(Manager.CdFolder, "mail", "new")).Select(Function(f) File.ReadAllText(f)).Single(Function(f) f.Contains("client" & m.Id))
            Assert.Contains("filename=EvneVex" & m.Id & ".log.", mail)
            Assert.Contains("Envío a CD por operador", m.Read("EvneVexSys.log"))
            ' Opening each timestamped copy with FileShare.None throws if anything still holds it
            ' open. This checks that sending released the copies.
            For Each copy In Directory.GetFiles(m.Folder, "*.20*")
                File.Open(copy, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EnviarACDWithoutClientDatabaseSaysSo()
        Using m As New Manager(installed:=False)
            m.Answering(Sub() m.Form.EnviarACDToolStripMenuItem.PerformClick())
            ' The expected text starts with two spaces and is followed directly by the
            ' Windows-style path.
            Assert.Equal({"  No se encontró el archivo SQLite con las lecturas del cliente:" & m.WinPath("client" & m.Id & ".sqlite")}, m.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ActualizarReplacesSystemDataAndRestartsTheService()
        Using m As New Manager
            Assert.True(m.WaitFor(Function() m.Form.btnStartSvc.Enabled))
            m.Form.btnStartSvc.PerformClick()
            Assert.True(m.WaitFor(Function() m.Form.btnStopSvc.Enabled))
            m.Answering(Sub() m.Form.ActualizarToolStripMenuItem.PerformClick())
            Assert.Equal({"Actualización OK"}, m.Messages)
            Assert.Equal(File.ReadAllBytes(Path.Combine(Manager.CdFolder, "ftp", "sys", "system.sqlite")), File.ReadAllBytes(m.File("system.sqlite")))
            Assert.True(m.WaitFor(Function() m.Form.txtSvcStatus.Text = "En ejecución"))
            Dim log As Func(Of String) = Function() m.Read("EvneVex" & m.Id & ".log")
            ' A stop line that appears before the last start line shows that the update restarted
            ' the service.
            Assert.True(m.WaitFor(Function() log().Contains("Servicio EvneVex detenido") And log().IndexOf("Servicio EvneVex detenido") < log().LastIndexOf("Servicio EvneVex iniciado")))
        End Using
    End Sub

    <Fact>
    Public Sub ActualizarWithCdDownSaysError()
        Using m As New Manager(installed:=False)
            ' This changes the in-memory setting only; Manager.Dispose reloads the settings
            ' afterwards.
            Global.ZenmeRix.My.MySettings.Default("sysRemoteFilename") = "ftp://127.0.0.1:9/sys/system.sqlite"
            m.Answering(Sub() m.Form.ActualizarToolStripMenuItem.PerformClick())
            Assert.StartsWith("Error: ", m.Messages.Single())
            ' A failed update leaves no system.sqlite behind.
            Assert.False(File.Exists(m.File("system.sqlite")))
        End Using
    End Sub

    <Fact>
    Public Sub CloseHidesDoubleClickShowsSalirEnds()
        Using m As New Manager(installed:=False)
            m.Form.Close()
            Assert.False(m.Form.Visible)
            Assert.False(m.Form.IsDisposed)
            ' The double-click handler is private, so it is invoked by reflection with Nothing as
            ' sender and a left-button, two-click event.
            m.Form.GetType().GetMethod("NotifyIcon1_MouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(m.Form, {Nothing, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
            Assert.True(m.Form.Visible)
            m.Form.SalirToolStripMenuItem.PerformClick()
            Assert.True(m.Form.IsDisposed)
            Assert.False(m.Form.NotifyIcon1.Visible)
            Assert.Contains("Sale del manager", m.Read("EvneVexSys.log"))
        End Using
    End Sub

    <Fact>
    Public Sub EliminarArchivosEnviadosDeletesThisYearsCopies()
        Using m As New Manager(installed:=False)
            ' Names end in a year-based timestamp. Only the two with the current year are expected
            ' to be deleted, while last year's copy stays.
            Dim thisYear = {"EvneVex" & m.Id & ".log." & Now.Year & "-01-02-03-04-05", "client" & m.Id & ".sqlite." & Now.Year & "-01-02-03-04-05"}
            Dim lastYear = "client" & m.Id & ".sqlite." & (Now.Year - 1) & "-01-02-03-04-05"
            For Each f In thisYear.Append(lastYear)
                File.WriteAllText(m.File(f), "")
            Next
            m.Form.EliminarArchivosEnviados()
            Assert.All(thisYear, Sub(f) Assert.False(File.Exists(m.File(f))))
            Assert.True(File.Exists(m.File(lastYear)))
            Assert.All(thisYear, Sub(f) Assert.Contains("Eliminar archivo " & m.File(f), m.Read("EvneVexSys.log")))
        End Using
    End Sub
End Class
