Imports EvneVex.ModImpresiones

Public Class RulesTests

    <Fact>
    Public Sub ScheduleSaysWhyNoCycleRuns()
        Using f As New Fixture
            f.SetSetting("logDetallado", "1")
            ' An empty day list enables no day, so the tick runs no cycle.
            f.SetSetting("checkDays", "")
            f.Start()
            f.Tick()
            Assert.Contains("PROCESS;-;Día no habilitado para realizar actualizaciones", f.Log())
            ' With no enabled day, the timer waits 60000 ms between ticks.
            Assert.Equal(60000.0, f.Timer().Interval)

            ' The following cases are set up by writing the service's private fields directly
            ' between ticks.
            f.SetField("_checkDays", "lu,ma,mi,ju,vi,sa,do")
            f.SetField("diaUltimaActualizacion", 0L)
            f.Tick()
            Assert.Contains("PROCESS;-;Día habilitado para realizar actualizaciones", f.Log())
            ' On an enabled day, the interval drops to 100 ms.
            Assert.Equal(100.0, f.Timer().Interval)

            ' An hour of 24 is never reached on any day.
            f.SetField("_checkHourFrom", 24L)
            f.Tick()
            Assert.Contains("PROCESS;-;Aun no es la hora de inicio de actualizaciones", f.Log())

            f.SetField("_checkHourFrom", 0L)
            ' The count done today is set equal to the configured count per day.
            f.SetField("actualizacionesHechasHoy", f.Field("_checkTimesByDay"))
            f.Tick()
            Assert.Contains("PROCESS;-;Ya se realizaron todas las actualizaciones del día", f.Log())

            f.SetField("actualizacionesHechasHoy", 0L)
            ' This leaves exactly 10 minutes to the next attempt, and no cycle may start.
            f.SetField("minutosDesdeUltimaActualizacion", f.Field("_timeBetweenAttempts") - 10)
            f.Tick()
            Assert.Contains("PROCESS;-;Faltan 10 minutos hasta la próxima actualización", f.Log())
            Assert.DoesNotContain("Iniciando actualización de lecturas", f.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CheckDayMatchesTheTwoLetterDays()
        Using f As New Fixture
            f.SetField("_checkDays", "lu,do")
            ' With "lu,do", exactly days 1 and 2 of the seven are enabled.
            Dim enabled = Enumerable.Range(1, 7).Where(Function(d) f.CallService("checkDay", CLng(d))).ToArray()
            Assert.Equal({1, 2}, enabled)
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadIsLoggedAndLeavesTheSystemData()
        Using f As New Fixture
            f.SetSetting("sysRemoteFilename", "ftp://127.0.0.1:9/sys/system.sqlite")
            File.WriteAllText(f.File("system.sqlite"), "old")
            f.Start()
            f.CallService("AutomaticUpdate", True)
            ' An unreachable loopback server fails the download, and the existing system data is
            ' kept.
            Assert.Contains("Error 4: falló la descarga para actualización automática", f.SysLog())
            Assert.Contains("Error 5: falló la actualización automática", f.SysLog())
            Assert.Equal("old", File.ReadAllText(f.File("system.sqlite")))

            ' Second case: the connection succeeds but the download is cut short, and the data
            ' must still be kept.
            f.SetSetting("sysRemoteFilename", "ftp://127.0.0.1:" & CutDownloadServer() & "/sys/system.sqlite")
            f.CallService("AutomaticUpdate", True)
            Assert.Contains("426", f.SysLog())
            Assert.Equal("old", File.ReadAllText(f.File("system.sqlite")))
        End Using
    End Sub

    ''' <summary>An FTP server on loopback for one session, whose download stops after 1000 bytes with a 426 reply.</summary>
    Private Shared Function CutDownloadServer() As Integer
        ' Port 0 lets the system choose a free port, which is returned to the caller.
        Dim control As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        control.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Dim data As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
                data.Start()
                Dim port = DirectCast(data.LocalEndpoint, Net.IPEndPoint).Port
                Using client = control.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    writer.WriteLine("220 CD")
                    Dim command = reader.ReadLine()
                    ' Commands are answered until the client closes the control connection, after
                    ' which both listeners stop.
                    While command IsNot Nothing
                        Select Case command.Split(" "c)(0)
                            Case "USER" : writer.WriteLine("331 clave")
                            Case "PASS" : writer.WriteLine("230 ok")
                            Case "PWD" : writer.WriteLine("257 ""/""")
                            ' The data port is sent as two bytes, for example 40000 becomes 156,64
                            ' because 156 * 256 + 64 = 40000.
                            Case "PASV" : writer.WriteLine("227 Passive (127,0,0,1," & port \ 256 & "," & port Mod 256 & ")")
                            Case "RETR"
                                writer.WriteLine("150 enviando")
                                Using transfer = data.AcceptTcpClient()
                                    ' 1000 zero bytes are sent and the data connection closes
                                    ' before the 426 reply.
                                    transfer.GetStream().Write(New Byte(999) {}, 0, 1000)
                                End Using
                                writer.WriteLine("426 transferencia cortada")
                            ' Any other command is accepted with 200.
                            Case Else : writer.WriteLine("200 ok")
                        End Select
                        command = reader.ReadLine()
                    End While
                End Using
                data.Stop()
                control.Stop()
            End Sub)
        Return DirectCast(control.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    <Fact>
    Public Sub CycleThatFailsStillSchedulesTheNext()
        Using f As New Fixture
            ' The client database path lies in a folder that does not exist, so the cycle throws.
            f.SetSetting("clientDbFullPath", f.WinPath("missing\client.sqlite"))
            f.Start()
            f.Tick() ' a new day
            ' Because the call goes through reflection, the cycle's exception arrives wrapped in
            ' TargetInvocationException.
            Assert.Throws(Of Reflection.TargetInvocationException)(Sub() f.CallService("timerBroadcast_Tick", Nothing, EventArgs.Empty))
            ' Even after the failure, the timer is running again at 60000 ms.
            Assert.True(f.Timer().Enabled)
            Assert.Equal(60000.0, f.Timer().Interval)
        End Using
    End Sub

    <Fact>
    Public Sub SendWithoutClientDatabaseSaysSo()
        Using f As New Fixture
            f.Start()
            f.CallService("Send", True, True)
            Assert.Contains("No se encontró el archivo SQLite con las lecturas del cliente", f.SysLog())
            Assert.DoesNotContain("Envío por mail", f.SysLog())
        End Using
    End Sub

    <Fact>
    Public Sub CopiesSentBeforeAreDeletedNextTime()
        Using f As New Fixture
            ' An unreachable FTP address, so the timestamped copies made for sending stay in the
            ' folder.
            f.SetSetting("ftpDir", "ftp://127.0.0.1:9/cd/")
            f.Start()
            File.WriteAllText(f.File("client" & f.Id & ".sqlite"), "")
            f.CallService("Send", False, True)
            ' "*.20*" matches the timestamp suffix of the copies; two are expected.
            Assert.Equal(2, Directory.GetFiles(f.Folder, "*.20*").Length)
            f.CallService("EliminarArchivosEnviados")
            Assert.Empty(Directory.GetFiles(f.Folder, "*.20*"))
        End Using
    End Sub

    <Fact>
    Public Sub SerialsAndModelsAreNormalized()
        ' Spaces become underscores and a trailing dot is dropped.
        Assert.Equal("ABC_123", Normalize("ABC 123."))
        ' Control characters and the "-54-0" tail are removed.
        Assert.Equal("SN123", Normalize(Chr(1) & "SN123-54-0" & Chr(0)))
        Assert.Equal("ABC", Normalize("%41%42%43"))
        ' A single character and "- -" both normalize to "".
        Assert.Equal("", Normalize("X"))
        Assert.Equal("", Normalize("- -"))
        ' Percent pairs for control characters are dropped and %41 becomes A, while text without
        ' percent codes is returned unchanged.
        Assert.Equal("A", HexaToString("%01%15%41"))
        Assert.Equal("plain", HexaToString("plain"))
    End Sub
End Class
