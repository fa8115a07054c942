Imports System.Threading

Public Class ServiceTests

    <Fact>
    Public Sub StartWritesConfigBlockAndStopIsLogged()
        Using f As New Fixture
            ' The first range spans two third octets and is split in two. The second spans second
            ' octets and is rejected, and "bad" is rejected too.
            f.SetSetting("subnetRanges", "10.1.2.3-10.1.3.9, 10.1.2.3-10.2.2.9, bad-10.1.1.1")
            ' An hour of 99 is reported as 23.
            f.SetSetting("checkHourFrom", "99")
            f.Start()
            Dim log = f.Log()
            Assert.Matches("CONFIG;-;Servicio \S+ iniciado", log)
            Assert.Contains("CONFIG;-;Hora inicio de actualizaciones: 23:0", log)
            Assert.Contains("CONFIG;-;Rango: 10.1.2.3 - 10.1.2.9", log)
            Assert.Contains("CONFIG;-;Rango: 10.1.3.3 - 10.1.3.9", log)
            Assert.Contains("Error 1: falló la interpretación de los rangos de IPs:10.1.2.3-10.2.2.9", log)
            Assert.Contains("Error 1: falló la interpretación del rango de IP:bad", log)
            Assert.Matches(";Servicio \S+ iniciado", f.SysLog())
            f.CallService("OnStop")
            Assert.Matches(";Servicio \S+ detenido", f.SysLog())
        End Using
    End Sub

    <Fact>
    Public Sub LogLinesFromManyThreadsStayWhole()
        Using f As New Fixture
            Dim threads = Enumerable.Range(0, 8).Select(Function(t) New Thread(
                Sub()
                    ' 8 threads of 200 lines each give the 1600 lines checked below.
                    For i = 1 To 200
                        Global.EvneVex.modLog.WriteLog("THREAD;" & t & ";" & i)
                    Next
                End Sub)).ToList()
            threads.ForEach(Sub(t) t.Start())
            threads.ForEach(Sub(t) t.Join())
            Dim lines = File.ReadAllLines(f.File("EvneVex.log"))
            Assert.Equal(1600, lines.Length)
            Assert.All(lines, Sub(l) Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d;THREAD;\d;\d+$", l))
            ' Substring(20) drops the 19-character timestamp and its semicolon. Requiring 1600
            ' distinct rests shows that no line was lost or merged.
            Assert.Equal(1600, lines.Select(Function(l) l.Substring(20)).Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub DetailLinesOnlyWithLogDetallado()
        Using f As New Fixture
            ' This line is written before logDetallado is set, so it must not appear, which shows
            ' the setting is read on each call.
            Global.EvneVex.modLog.WriteLog("uno", True)
            f.SetSetting("logDetallado", "1")
            Global.EvneVex.modLog.WriteLog("dos", True)
            Assert.DoesNotContain("uno", f.Log())
            Assert.Contains(";dos", f.Log())
        End Using
    End Sub
End Class
