' Probes one IP address over SNMP and, when it answers like a printer, identifies it by serial
' number, refreshes its model, brand, duplex, color and TPC data, and stores its counters through
' ModImpresiones. A caller fills IP, ProtocolVersion, SnmpGetTimeout and Communities, then runs
' Procesar on a thread started by IPCheck, while the shared activeThreads tracks how many are
' running. Every read goes through SNMPGet, which tries each community in turn. The GetPrinter
' helpers walk the OID list that ModImpresiones returns for one category and keep the first
' non-empty answer. SNMP errors are logged and yield an empty string, which callers turn into
' defaults such as 0, "" or the IP itself.
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports System.Net

Public Class clsIPCheck

    ''' <summary>
    ''' Any non-empty answer to this OID is what makes isAPrinter treat the host as a printer.
    ''' </summary>
    Const SNMP_TPC_OID As String = "1.3.6.1.2.1.43.10.2.1.4.1.1"

    ''' <summary>
    ''' Shared by every instance; Procesar lowers it with Interlocked so concurrent threads don't
    ''' lose updates.
    ''' </summary>
    Public Shared activeThreads As Integer = 0

    Public IP As String
    Public ProtocolVersion As VersionCode
    Public SnmpGetTimeout As Long
    ''' <summary>
    ''' Must be set before any query, since SNMPGet loops over it; each entry costs one request per
    ''' read.
    ''' </summary>
    Public Communities As String()

    ''' <summary>IPCheck counts the thread in activeThreads before starting it; Procesar counts it out.</summary>
    Public Sub Procesar()
        WriteLog("THREAD;" & IP & ";Inicio de proceso;Threads activos:" & activeThreads.ToString, True)

        Dim NewMachine As clsMaquina
        Dim NewSN As String

        If Me.isAPrinter(IP) Then

            ' The serial is read first because the stored machine record is looked up by it.
            NewSN = Me.GetPrinterSN(IP)
            NewMachine = ModImpresiones.GetDevice(NewSN)

            ' ID 0 marks a serial with no stored record; such a device is dropped unless the
            ' persistUnknownDevices setting is exactly "1" after trimming.
            If NewMachine.ID = 0 And Not My.Settings.persistUnknownDevices.Trim = "1" Then
                WriteLog("DEVICE;" & IP & ";" & NewMachine.SN.Trim & ";Impresora desconocida;No persistir")
            Else

                Dim flagUpdate As Boolean = False

                flagUpdate = flagUpdate Or NewMachine.IP <> IP
                flagUpdate = flagUpdate Or NewMachine.idGrupoEmpresario <> ModImpresiones.GetIdGrupoEmpresario
                ' The address just scanned replaces whatever IP the stored record had.
                NewMachine.IP = IP

                NewMachine.Duplex = Me.GetPrinterHasDuplex(IP)
                NewMachine.Model = GetPrinterModel(IP)
                NewMachine.Marca = GetPrinterMarca(IP)
                NewMachine.TPC = Me.GetPrinterTPC(IP)
                NewMachine.Colores = Me.GetPrinterColores(IP)

                ' These checks only log; the counters below are still saved for unregistered
                ' devices and for devices of another group.
                If Not ModImpresiones.DeviceExists(NewSN) Then
                    WriteLog("DEVICE;" & IP & ";" & NewMachine.SN.Trim & ";Impresora no registrada")
                Else
                    If NewMachine.idGrupoEmpresario <> ModImpresiones.GetIdGrupoEmpresario Then
                        WriteLog("DEVICE;" & IP & ";" & NewMachine.SN.Trim & ";Impresora asignada a otro grupo empresario")
                    End If
                End If

                Me.RegisterCounters(NewMachine)
            End If
        Else
            WriteLog("DEVICE;" & IP & ";" & "-" & ";No es una impresora")
        End If

        ' Decremented on the normal path at the end of the method, after the counters are saved.
        Threading.Interlocked.Decrement(activeThreads)
        WriteLog("THREAD;" & IP & ";Fin de proceso;Threads activos:" & activeThreads.ToString, True)
    End Sub

    Public Function isAPrinter(IP As String) As Boolean
        If IP.Trim.Length > 0 Then
            ' With an empty or blank IP no SNMP request is sent and the result is False.
            Return SNMPGet(IP, SNMP_TPC_OID, "Es una impresora?").Trim.Length > 0
        End If

        Return False
    End Function

    Public Function GetPrinterHasDuplex(IP As String) As Boolean
        GetPrinterHasDuplex = False
        Dim oidDup As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toDuplex)

        For Each O As clsOid In oidDup
            Dim AllTrays As String = Trim(SNMPGet(IP, O.OID, "CheckHasDuplex") & "")

            If AllTrays.Length > 0 Then
                ' Val reads the leading number, so "3" and "4" both count as duplex, and a single
                ' match on any OID is enough.
                If Val(AllTrays) = 3 Or Val(AllTrays) = 4 Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function
    Private Function GetPrinterSN(IP As String) As String
        GetPrinterSN = ""

        Dim oidSN As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toNroDeSerie)

        For Each O As clsOid In oidSN
            Dim NewSN As String = Trim(SNMPGet(IP, O.OID, "GetPrinterSN") & "")

            If NewSN.Length > 0 Then
                Return ModImpresiones.Normalize(NewSN)
            End If
        Next

        ' With no serial from any OID, the trimmed IP is used as the serial, so the device is then
        ' looked up by its address.
        Return IP.Trim
    End Function

    Private Function GetPrinterColores(IP As String) As Long
        Dim oidCol As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toColores)

        For Each O As clsOid In oidCol
            Dim NewColores As String = Trim(SNMPGet(IP, O.OID, "GetPrinterColors") & "")

            If NewColores.Length > 0 Then
                ' Val keeps the leading digits, so "4 colors" gives 4 and text with no leading
                ' digits gives 0.
                Return Val(NewColores)
            End If
        Next

        Return 0
    End Function
    Private Function GetPrinterTPC(IP As String) As Long
        Dim oidTPC As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toTPC)

        For Each O As clsOid In oidTPC
            Dim NewTPC As String = Trim(SNMPGet(IP, O.OID, "GetPrinterTPC") & "")

            If NewTPC.Length > 0 Then
                Return Val(NewTPC)
            End If
        Next

        Return 0
    End Function

    Private Function GetPrinterModel(IP As String) As String
        Dim oidModel As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toModelo)

        For Each O As clsOid In oidModel
            Dim NewModel As String = Trim(SNMPGet(IP, O.OID, "GetPrinterModel") & "")

            ' The literal text "null" in any letter case counts as no answer, and the next OID is
            ' tried.
            If NewModel.Length > 0 And Not NewModel.Trim().ToLower = "null" Then
                Return ModImpresiones.Normalize(NewModel)
            End If
        Next

        Return ""
    End Function

    Private Function GetPrinterMarca(IP As String) As String
        Dim oidMarca As Collection = ModImpresiones.GetOIDs(clsOid.tipoOid.toMarca)

        For Each O As clsOid In oidMarca

            Dim NewMarca As String = Trim(SNMPGet(IP, O.OID, "GetPrinterManufacturer") & "")

            If NewMarca.Length > 0 Then
                Return ModImpresiones.Normalize(NewMarca)
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Picks the counter class from the stored article. With no article, or with an article that
    ''' has no classes, TPC is saved under class 40. With exactly one class, TPC is saved under that
    ''' class. With several, each class is read from its own OIDs.
    ''' </summary>
    Private Sub RegisterCounters(maquina As clsMaquina)

        Dim id_ClasesContadores As Collection
        Dim idClaseContador As Long, totalContador As Long
        Dim lngCtrSngOid As Long
        Dim CurrOid As clsOid

        If maquina.idArticulo <= 0 Then
            ModImpresiones.SaveCounter(maquina, 40, maquina.TPC)
        Else
            id_ClasesContadores = ModImpresiones.GetClasesContadores(maquina)

            If id_ClasesContadores.Count <= 0 Then
                ModImpresiones.SaveCounter(maquina, 40, maquina.TPC)
            Else
                If id_ClasesContadores.Count = 1 Then
                    ' Collection indexes start at 1, so this is the only class in the list.
                    ModImpresiones.SaveCounter(maquina, id_ClasesContadores(1), maquina.TPC)
                Else
                    For Each idClaseContador In id_ClasesContadores
                        totalContador = 0
                        For Each CurrOid In ModImpresiones.GetSpecificOIDs(idClaseContador, maquina)
                            ' Val turns an empty or non-numeric answer into 0, which the check
                            ' below skips.
                            lngCtrSngOid = Val(SNMPGet(maquina.IP, CurrOid.OID, "RegisterCounters"))
                            If lngCtrSngOid > 0 Then
                                ' Each reading is weighted by its OID Factor; for example answers
                                ' 1500 and 200 with factors 1 and 2 give 1500 + 400 = 1900.
                                totalContador = totalContador + (lngCtrSngOid * CurrOid.Factor)
                            End If
                        Next

                        ModImpresiones.SaveCounter(maquina, idClaseContador, totalContador)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the value from the last community that answered, not the first: every community is
    ''' queried, and each successful reply overwrites the result.
    ''' </summary>
    Private Function SNMPGet(sIP As String, sOID As String, Optional Objetivo As String = "") As String

        SNMPGet = ""

        Dim address As IPAddress = IPAddress.None

        ' A string that isn't an IP address is logged and yields "" without sending anything.
        If IPAddress.TryParse(sIP, address) Then
            ' Port 161 is the standard SNMP agent port.
            Dim ipEndPoint As New System.Net.IPEndPoint(address, 161)

            Dim privateList As New List(Of Variable)

            privateList.Add(New Variable(New ObjectIdentifier(sOID)))
            For Each Community As String In Communities

                Try
                    For Each v As Variable In Lextm.SharpSnmpLib.Messaging.Messenger.Get(ProtocolVersion, ipEndPoint, New OctetString(Community), privateList, SnmpGetTimeout)
                        ' NoSuchObject and NoSuchInstance replies mean the agent lacks this OID,
                        ' so they leave the result unchanged instead of storing their text.
                        If v.Data.TypeCode <> SnmpType.NoSuchObject And v.Data.TypeCode <> SnmpType.NoSuchInstance Then

                            SNMPGet = v.Data.ToString

                            WriteLog("SNMP;" & sIP & ";" & Community & ";" & Objetivo & ";" & sOID & ";" & SNMPGet, True)
                        End If
                    Next
                Catch ex As Lextm.SharpSnmpLib.SnmpException
                    Dim emessage As String = ex.Message
                    If emessage.IndexOf("TimeoutException") > 0 Then
                        emessage = "Timeout"
                    Else
                        If emessage.StartsWith("Se produjo una excepción de tipo") Then
                            ' Drops the Spanish exception prefix and the space after it, keeping
                            ' only the exception type in the log.
                            emessage = emessage.Substring(Len("Se produjo una excepción de tipo") + 1)
                        Else
                            emessage = "Excepcion:" & emessage
                        End If
                    End If

                    WriteLog("SNMP;" & sIP & ";" & Community & ";" & Objetivo & ";" & sOID & ";" & emessage, True)

                Catch ex As Exception
                    WriteLog("SNMP;" & sIP & ";" & Community & ";" & Objetivo & ";" & sOID & ";" & "Error 9:" & ex.Message, True)
                End Try
            Next
        Else
            WriteLog("SNMP;" & sIP & ";" & "-" & ";" & Objetivo & ";" & sOID & ";" & "IP inválida", True)
        End If

    End Function

End Class
