''' <summary>
''' One reading cycle, started by the service's timer, against the stand-in printers and CD's
''' servers of stubs/servers.sh.
''' </summary>
Public Class Cycle
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds one Cycle for the whole CycleTests class, so this Fixture and the single cycle
    ''' it runs are shared by every test there.
    ''' </summary>
    Public ReadOnly F As New Fixture
    Public ReadOnly OldCopy As String

    Public Sub New()
        ' The four addresses are read in one cycle. The tests below expect .2 and .3 to be saved,
        ' .4 to be an unknown printer and .5 not to be a printer.
        F.SetSetting("subnetRanges", "127.0.0.2-127.0.0.5")
        F.SetSetting("logDetallado", "1")
        ' This copy carries this year's first second as its timestamp.
        ' FilesAreSentToCdAndTheLogReset expects the cycle to delete it.
        OldCopy = F.File("client" & F.Id & ".sqlite." & Now.Year & "-01-01-00-00-00")
        File.WriteAllText(OldCopy, "")
        ' The client database is created before Start so a reading can be seeded.
        ' DatabasesAreCreatedAndSeeded expects the row with serial 'OLD' to be gone after the
        ' cycle.
        Global.EvneVex.ModImpresiones.CreateDatabase()
        F.Query("Client", "INSERT INTO counters VALUES (1, 1, 1, 'OLD', '2000-01-01 10:00:00', 40, 5, 'x', 'x', '')")
        F.Start()
        F.Tick() ' a new day
        F.Tick() ' the cycle
    End Sub

    ''' <summary>The activity log of the cycle, as gzipped for CD.</summary>
    Public Function SentLog() As String
        ' Exactly one gzipped log copy must exist, or Single throws. It is decompressed as a
        ' stream and read whole.
        Using gz As New IO.Compression.GZipStream(File.OpenRead(Directory.GetFiles(F.Folder, "EvneVex.log.*.gz").Single()), IO.Compression.CompressionMode.Decompress), reader As New StreamReader(gz)
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        F.Dispose()
    End Sub
End Class

Public Class CycleTests
    Implements IClassFixture(Of Cycle)

    Private ReadOnly C As Cycle

    ''' <summary>
    ''' The shared Cycle is injected here, so these tests only read its results and must not change
    ''' its state.
    ''' </summary>
    Public Sub New(cycle As Cycle)
        C = cycle
    End Sub

    <Fact>
    Public Sub SystemDataIsDownloadedFromCd()
        Assert.Contains("La descarga finalizó OK", C.F.SysLog())
        Assert.Equal({"1|LXK_0001", "2|HP_0002"}, C.F.Query("System", "SELECT id, serialnumber FROM machines"))
    End Sub

    <Fact>
    Public Sub DatabasesAreCreatedAndSeeded()
        ' These counts come from the tables the service seeds, not from CD's data.
        Assert.Equal({"69"}, C.F.Query("System", "SELECT count(*) FROM oids"))
        Assert.Equal({"10", "20", "30", "40"}, C.F.Query("System", "SELECT id FROM counterclasses"))
        Assert.Empty(C.F.Query("Client", "SELECT id FROM counters WHERE serialnumber = 'OLD'"))
    End Sub

    <Fact>
    Public Sub PrintersAreReadAndTheirCountersSaved()
        ' Ordering by serial descending puts LXK_0001 first. It has counters in classes 10 and 20,
        ' while HP_0002 has one in class 40.
        Assert.Equal({"LXK_0001|10|42000|127.0.0.2|Lexmark_CX725", "LXK_0001|20|9000|127.0.0.2|Lexmark_CX725", "HP_0002|40|4200|127.0.0.3|HP_LaserJet_400"},
                     C.F.Query("Client", "SELECT serialnumber, counterclass_id, readvalue, ip, model FROM counters ORDER BY serialnumber DESC, counterclass_id"))
        ' Device lines are looked up in the sent copy because the local log is emptied after
        ' sending, as the last test checks.
        Assert.Contains("DEVICE;127.0.0.4;UNK_0003;Impresora desconocida;No persistir", C.SentLog())
        Assert.Contains("DEVICE;127.0.0.5;-;No es una impresora", C.SentLog())
    End Sub

    <Fact>
    Public Sub VersionIsKept()
        ' The control table holds a single row with the service assembly's version.
        Assert.Equal({"1|" & Global.EvneVex.My.Application.Info.Version.ToString()}, C.F.Query("Client", "SELECT id, version FROM control"))
    End Sub

    <Fact>
    Public Sub FilesAreSentToCdAndTheLogReset()
        Dim sent = Directory.GetFiles(Path.Combine(Fixture.CdFolder, "ftp", "cd"), "client" & C.F.Id & ".sqlite.*")
        Assert.Single(sent)
        Assert.False(File.Exists(C.OldCopy))
        Assert.Contains("Mail enviado", C.F.SysLog())
        ' The mail is found by the uploaded file's name and must also attach the log copy.
        Dim mail = Directory.GetFiles(Path.Combine(Fixture.CdFolder, "mail", "new")).Select(Function(m) File.ReadAllText(m)).Single(Function(m) m.Contains(Path.GetFileName(sent(0))))
        Assert.Contains("EvneVex.log.", mail)
        Assert.Equal("", C.F.Log())
    End Sub
End Class

Public Class ReadingRulesTests

    <Fact>
    Public Sub CycleWaitsForItsDeviceThreadsBeforeSending()
        Using f As New Fixture
            ' Only the unknown printer is read, and persistUnknownDevices makes its counter get
            ' saved.
            f.SetSetting("subnetRanges", "127.0.0.4-127.0.0.4")
            f.SetSetting("persistUnknownDevices", "1")
            f.Start()
            f.CallService("Actualizar")
            Dim sent = Directory.GetFiles(Path.Combine(Fixture.CdFolder, "ftp", "cd"), "client" & f.Id & ".sqlite.*").Single()
            Assert.Equal({"UNK_0003|40|777"}, f.Query("Client", "SELECT serialnumber, counterclass_id, readvalue FROM counters"))
            ' The uploaded copy must already contain the reading, which shows the send happened
            ' after the device thread wrote it.
            Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & Path.Combine(Fixture.CdFolder, "ftp", "cd", Path.GetFileName(sent)))
                cn.Open()
                Assert.Equal(777L, New Data.SQLite.SQLiteCommand("SELECT readvalue FROM counters", cn).ExecuteScalar())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MachineWhoseClientIsMissingAtCdIsAnotherGroupsAndItsCountersSaved()
        Using f As New Fixture
            ' A per-test copy of CD's system database, named with the Id, so the shared
            ' system.sqlite is untouched. It is deleted once the cycle is done.
            Dim cdData = Path.Combine(Fixture.CdFolder, "ftp", "sys", "system" & f.Id & ".sqlite")
            File.Copy(Path.Combine(Fixture.CdFolder, "ftp", "sys", "system.sqlite"), cdData)
            Using cn As New Data.SQLite.SQLiteConnection("Data Source=" & cdData)
                cn.Open()
                Call New Data.SQLite.SQLiteCommand("INSERT INTO machines VALUES (3, 'UNK_0003', 0, 99, 0, 0, '127.0.0.4', '255.0.0.0', '127.0.0.1', 1, '2026-01-01', 'cd')", cn).ExecuteNonQuery()
            End Using
            f.SetSetting("sysRemoteFilename", "ftp://127.0.0.1:2121/sys/system" & f.Id & ".sqlite")
            f.SetSetting("subnetRanges", "127.0.0.4-127.0.0.4")
            ' Sending is off, so only the reading and its log line are checked.
            f.SetSetting("sendmailEnable", "0")
            f.SetSetting("sendftpEnable", "0")
            f.Start()
            f.Tick() ' a new day
            ' The tick runs on a task so that a cycle that hangs fails the test after 30 seconds
            ' instead of blocking it.
            Assert.True(Threading.Tasks.Task.Run(AddressOf f.Tick).Wait(30000), "the cycle waits for a device thread that failed")
            File.Delete(cdData)
            Assert.Equal({"UNK_0003|40|777"}, f.Query("Client", "SELECT serialnumber, counterclass_id, readvalue FROM counters"))
            Assert.Contains("DEVICE;127.0.0.4;UNK_0003;Impresora asignada a otro grupo empresario", f.Log())
        End Using
    End Sub

    <Fact>
    Public Sub CountersGoToClass40OrTheSingleClassAndSameDayUpdates()
        Using f As New Fixture
            Global.EvneVex.ModImpresiones.CreateDatabase()
            ' RegisterCounters is non-public, so it is reached by reflection.
            Dim register = GetType(Global.EvneVex.clsIPCheck).GetMethod("RegisterCounters", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim check As New Global.EvneVex.clsIPCheck With {.Communities = {"public"}}
            Dim machine As New Global.EvneVex.clsMaquina(7, "SN7") With {.idArticulo = 3, .TPC = 100, .IP = "127.0.0.9"}
            register.Invoke(check, {machine})
            f.Query("System", "INSERT INTO machine_counterclasses VALUES (1, 7, 20)")
            machine.TPC = 150
            register.Invoke(check, {machine})
            machine.TPC = 160
            register.Invoke(check, {machine})
            ' Traced: the first call has no machine_counterclasses row and saves 100 in class 40.
            ' After class 20 is assigned, 150 starts a class 20 row. On the same day, 160 updates
            ' that row instead of adding one.
            Assert.Equal({"SN7|40|100", "SN7|20|160"}, f.Query("Client", "SELECT serialnumber, counterclass_id, readvalue FROM counters ORDER BY id"))
        End Using
    End Sub
End Class
