Imports System.Runtime.InteropServices

''' <summary>
''' Broadcast discovery, only inside network namespaces of the test's own: the service's thread
''' joins namespace A, joined by a veth pair to namespace B where a stand-in printer's snmpd listens.
''' </summary>
Public Class DiscoveryTests

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function setns(fd As Integer, nstype As Integer) As Integer
    End Function

    Private Shared Sub Run(script As String)
        ' The script is wrapped in double quotes, so it must contain none of its own. Errors are
        ' not checked.
        Dim p = Process.Start(New ProcessStartInfo("sh", "-c """ & script & """") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Stderr is read to the end before WaitForExit, so a full pipe cannot block the child.
        p.StandardError.ReadToEnd()
        p.WaitForExit()
    End Sub

    <Fact>
    Public Sub BroadcastFindsThePrinterAcrossTheLan()
        Using f As New Fixture
            Dim a = "evx" & f.Id & "a", b = "evx" & f.Id & "b"
            Dim conf = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(DiscoveryTests).Assembly.Location), "../../../../../stubs/printers/127.0.0.2.conf"))
            ' Both namespace and veth names carry the Id. A's default route goes out its veth, so
            ' broadcasts reach B, where snmpd serves the printer conf and writes its pid file. The
            ' sleep gives snmpd time to start.
            Run($"ip netns add {a}; ip netns add {b}; ip link add {a} type veth peer name {b}; ip link set {a} netns {a}; ip link set {b} netns {b}; " &
                $"ip -n {a} addr add 10.99.0.1/24 dev {a}; ip -n {a} link set {a} up; ip -n {a} route add default dev {a}; " &
                $"ip -n {b} addr add 10.99.0.2/24 dev {b}; ip -n {b} link set {b} up; ip netns exec {b} /usr/sbin/snmpd -C -c {conf} -Lf /dev/null -p {f.File("snmpd.pid")} udp:161; sleep 1")
            Try
                f.SetSetting("snmpBroadcastByCommunity", "1")
                f.SetSetting("snmpBroadcastBySubnets", "0")
                f.SetSetting("snmpBroadcastTimeout", "1000")
                f.Start()
                Global.EvneVex.ModImpresiones.CreateDatabase()
                ' setns changes only the calling thread's namespace, so it runs on a thread of its
                ' own. The test thread stays in the host's namespace and joins before asserting.
                Dim lan As New Threading.Thread(
                    Sub()
                        Using ns = File.OpenRead("/run/netns/" & a)
                            ' setns returns 0 on success.
                            Assert.Equal(0, setns(ns.SafeFileHandle.DangerousGetHandle().ToInt32(), &H40000000))
                            f.CallService("UpdateDevices")
                        End Using
                    End Sub)
                lan.Start()
                lan.Join()
                Assert.Contains("PROCESS;-;Broadcast en la comunidad:public", f.Log())
                Assert.Contains("PROCESS;-;Dispositivo detectado 1:10.99.0.2", f.Log())
                Assert.Contains("DEVICE;10.99.0.2;LXK_0001;Impresora desconocida;No persistir", f.Log())
            Finally
                ' The Finally block kills snmpd and deletes both namespaces even when an assertion
                ' fails.
                Run($"kill $(cat {f.File("snmpd.pid")}); ip netns del {a}; ip netns del {b}")
            End Try
        End Using
    End Sub
End Class
