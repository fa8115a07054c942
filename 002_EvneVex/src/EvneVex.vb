' Runs as a Windows service that, on configured weekdays after a start time, finds SNMP devices on
' the network and reads them on worker threads. It then sends the resulting SQLite data and log by
' mail and FTP. OnStart reads and clamps settings into fields, logs them and starts a timer. Each
' timer tick walks a chain of day, start-time, daily-count and spacing checks, and when all pass
' it calls Actualizar. Actualizar runs the optional FTP download of system data, the database
' check, discovery through UpdateDevices and IPCheck (which share Devices and
' clsIPCheck.activeThreads), cleanup of earlier copies and the send. The tick switches the timer
' off on entry and back on as it leaves, so cycles run one after another.
Imports System.Threading
Imports Lextm.SharpSnmpLib
Imports Lextm.SharpSnmpLib.Messaging
Imports System.Net
Imports System.Net.Mail
Imports System.Timers
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class EvneVex
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Holds the IP address strings to query in the current cycle. UpdateDevices clears it, and the
    ''' discovery handler and the range expansion fill it. Items are added without a key, so an
    ''' address found twice is kept twice and checked twice.
    ''' </summary>
    Public Devices As New Collection
    ''' <summary>
    ''' Drives the whole schedule. Its Elapsed handler disables it on entry and re-enables it with a
    ''' new interval on every exit path, so each interval is the pause before the next check.
    ''' </summary>
    Dim timerBroadcast As New System.Timers.Timer
    ''' <summary>
    ''' Minutes still to wait before the next update; it is computed only to be written to the log.
    ''' </summary>
    Dim minutosFaltantes As Long

    ''' <summary>
    ''' Day of the month (1 to 31) on which the counters were last reset. When it differs from
    ''' today's day, the tick runs its new-day reset.
    ''' </summary>
    Dim diaUltimaActualizacion As Long
    ''' <summary>
    ''' Updates completed since the last reset, compared against _checkTimesByDay.
    ''' </summary>
    Dim actualizacionesHechasHoy As Long
    ''' <summary>
    ''' Counts minute ticks since the last update. It is set to _timeBetweenAttempts whenever the
    ''' counters reset, so the first update of a day runs without waiting.
    ''' </summary>
    Dim minutosDesdeUltimaActualizacion As Long

    ''' <summary>
    ''' Minutes between updates, clamped to 15..600 in OnStart.
    ''' </summary>
    Dim _timeBetweenAttempts As Long
    ''' <summary>
    ''' Start hour (0..23), read together with the start minute (0..59) on the next field; no update
    ''' runs before that time.
    ''' </summary>
    Dim _checkHourFrom As Long
    Dim _checkMinutesFrom As Long
    ''' <summary>
    ''' Maximum number of updates per day, clamped to 1..100.
    ''' </summary>
    Dim _checkTimesByDay As Long
    ''' <summary>
    ''' Trimmed, lower-cased list of enabled days, matched by two-letter substrings in checkDay.
    ''' </summary>
    Dim _checkDays As String

    ''' <summary>
    ''' SMTP timeout in seconds (1..2000); SendMail multiplies it by 1000 because SmtpClient expects
    ''' milliseconds.
    ''' </summary>
    Dim _smtp_timeout As Long
    ''' <summary>
    ''' Broadcast and Get timeouts in milliseconds, each clamped to 10..60000.
    ''' </summary>
    Dim _snmp_broadcast_timeout As Long
    Dim _snmp_get_timeout As Long

    ''' <summary>
    ''' clsIpRange items built by ParseIpRanges, one per third-octet value.
    ''' </summary>
    Dim _ipRanges As Collection
    ''' <summary>
    ''' Community names from the comma-separated setting. Each name gets its own broadcast and is
    ''' passed to every clsIPCheck.
    ''' </summary>
    Dim _snmpCommunities As String()
    Dim _protocolVersion As VersionCode
    ''' <summary>
    ''' Upper bound on concurrent worker threads, enforced by IPCheck and clamped to 2..1024.
    ''' </summary>
    Dim _maxThreads As Integer

    'UserService reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes base disposal run even if disposing the component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Identifica el punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' Dentro de un mismo proceso, se puede ejecutar a la vez más de un servicio de Windows NT.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New EvneVex}
        ' Run hands the service instances to the Service Control Manager and blocks until they
        ' stop; the manager then calls OnStart and OnStop.
        Run(ServicesToRun)

    End Sub

    ' Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    ' NOTA: el Diseñador de componentes necesita el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de componentes. 
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

    ''' <summary>
    ''' Copies and clamps the numeric settings into fields, logs the full configuration, then starts
    ''' the timer. Send flags, paths and credentials are not copied; they are read from My.Settings
    ''' where they are used.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim versionName As String

        ' The timer stays off until the fields and counters below are set.
        timerBroadcast.Enabled = False

        ' Val parses the leading number and gives 0 for text it cannot read. So "2" selects V2,
        ' while an empty or non-numeric setting falls to Case Else and V1.
        Select Case Val(My.Settings.snmpProtocolVersion)
            Case 1
                _protocolVersion = VersionCode.V1
                versionName = "V1"
            Case 2
                _protocolVersion = VersionCode.V2
                versionName = "V2"
            Case 3
                _protocolVersion = VersionCode.V3
                versionName = "V3"
            Case Else
                _protocolVersion = VersionCode.V1
                versionName = "Parámetro de configuración incorrecto. Se establece V1 por defecto."
        End Select

        'Dias a chequear
        _checkDays = My.Settings.checkDays.Trim().ToLower()
        'Hora de inicio de las actualizaciones
        _checkHourFrom = Math.Max(Math.Min(Val(My.Settings.checkHourFrom), 23), 0)
        ' Each clamp takes Val's Double, caps it with Math.Min and floors it with Math.Max before
        ' storing it in the Long field. For example, "75" becomes 59, "-3" becomes 0 and
        ' unreadable text gives 0.
        _checkMinutesFrom = Math.Max(Math.Min(Val(My.Settings.checkMinutesFrom), 59), 0)
        'Cantidad de actualizaciones por día
        _checkTimesByDay = Math.Max(Math.Min(Val(My.Settings.checkTimesByDay), 100), 1)
        'Tiempo entre actualizaciones
        _timeBetweenAttempts = Math.Max(Math.Min(Val(My.Settings.timeBetweenAttempts), 600), 15)

        'Timeout para la conexión SMTP
        _smtp_timeout = Math.Max(Math.Min(Val(My.Settings.smtpTimeoutSecs), 2000), 1)

        'Timeout para el broadcast SNMP
        _snmp_broadcast_timeout = Math.Max(Math.Min(Val(My.Settings.snmpBroadcastTimeout), 60000), 10)
        'Timeout para el Get SNMP
        _snmp_get_timeout = Math.Max(Math.Min(Val(My.Settings.snmpGetTimeout), 60000), 10)

        'Máximo número de worker threads a lanzaar
        _maxThreads = Math.Max(Math.Min(Val(My.Settings.maxThreads), 1024), 2)
        'Coumunidades SNMP a consultar
        _snmpCommunities = My.Settings.snmpCommunity.Trim().Split(",")

        ' The start message goes to the system log through WriteSysLog and to the application log.
        ' Entries here carry the CONFIG category and a "-" field; processing entries later use
        ' PROCESS.
        WriteSysLog("Servicio " & My.Application.Info.ProductName & " iniciado")
        WriteLog("CONFIG;-;Servicio " & My.Application.Info.ProductName & " iniciado")
        WriteLog("CONFIG;-;Versión del servicio: " & My.Application.Info.Version.ToString())
        WriteLog("CONFIG;-;ID Grupo Empresario: " & My.Settings.idGrupoEmpresario)

        WriteLog("CONFIG;-;BD System:" & GetConnectionString("System"))
        WriteLog("CONFIG;-;BD Client:" & GetConnectionString("Client"))

        WriteLog("CONFIG;-;----------")

        WriteLog("CONFIG;-;Versión del protocolo SNMP: " & versionName)

        WriteLog("CONFIG;-;----------")
        'Dias a chequear
        WriteLog("CONFIG;-;Dias de actualizaciones: " & _checkDays & " ")
        WriteLog("CONFIG;-;   Nota: Indicar las primeras dos letras de cada dia en minusculas separadas por comas.")
        WriteLog("CONFIG;-;   Ejemplo: lu,ma,mi,ju,vi,sa,do")
        'Hora de inicio
        WriteLog(String.Concat("CONFIG;-;Hora inicio de actualizaciones: ", Format(_checkHourFrom), ":", Format(_checkMinutesFrom)))
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 0 y 23 para la hora y entre 0 y 59 para los minutos")
        'Tiempo entre actualizaciones
        WriteLog(String.Concat("CONFIG;-;Tiempo entre actualizaciones: ", Format(_timeBetweenAttempts), " minutos"))
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 15 y 600")
        'Cantidad de actualizaciones por día
        WriteLog(String.Concat("CONFIG;-;Cantidad de actualizaciones diarias: ", Format(_checkTimesByDay)))
        WriteLog("CONFIG;-;   Nota: Indicar un valor entre 1 y 100")

        WriteLog("CONFIG;-;----------")
        ' IIf evaluates both branches, but both are constant strings here, so only the "1" test
        ' matters; any other value, including blank, logs NO.
        WriteLog("CONFIG;-;Persistir equipos desconocidos: " & IIf(My.Settings.persistUnknownDevices.Trim = "1", "SI", "NO"))
        WriteLog("CONFIG;-;----------")

        WriteLog("CONFIG;-;Detectar equipos haciendo broadcasting en la comunidad SNMP: " & My.Settings.snmpBroadcastByCommunity.Trim)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO")
        ' The port and broadcast timeout are logged only when community broadcast is on, the only
        ' case in which UpdateDevices uses them.
        If My.Settings.snmpBroadcastByCommunity.Trim = "1" Then
            WriteLog(String.Concat("CONFIG;-;Puerto para broadcast (standard: 161): ", Format(My.Settings.snmpBroadcastPort)))
            WriteLog("CONFIG;-;   Nota: El standard es '161'")

            WriteLog(String.Concat("CONFIG;-;Timeout para broadcast: ", Format(_snmp_broadcast_timeout)))
            WriteLog("CONFIG;-;   Nota: Indicar un valor en ms entre 10 y 60000")
        End If
        WriteLog("CONFIG;-;Comunidades SNMP en las que se realizarán las búsquedas: ")
        ' Communities are logged exactly as split, without trimming each item, so "public,
        ' monitoring" keeps a leading space on the second name.
        For Each strCommunity As String In _snmpCommunities
            WriteLog("CONFIG;-;  " & strCommunity.ToString())
        Next
        WriteLog("CONFIG;-;   Nota: Normalmente es 'public'. Separar con ','. Ejemplo: 'public,monitoring'")

        WriteLog("CONFIG;-;Detectar equipos haciendo consultas por rangos de IPs: " & My.Settings.snmpBroadcastBySubnets.Trim)
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO")

        If My.Settings.snmpBroadcastBySubnets.Trim = "1" Then
            WriteLog("CONFIG;-;Rangos a los que se consultará: " & My.Settings.subnetRanges.Trim)
            WriteLog("CONFIG;-;  Nota: indicar pares de IP (Desde-Hasta) pertenecientes a un mismo segmento separadas por comas.")
            WriteLog("CONFIG;-;  Ejemplo: 192.168.0.30 - 192.168.0.50, 192.168.10.200 - 192.168.10.250")
        End If

        ' Ranges are parsed even when range scanning is off, so parse errors still reach the log.
        ' UpdateDevices ignores _ipRanges unless snmpBroadcastBySubnets is "1".
        _ipRanges = ParseIpRanges(My.Settings.subnetRanges)

        ' Writes one log line per expanded range, that is, per third-octet value, not per
        ' configured pair.
        For Each rango As clsIpRange In _ipRanges
            WriteLog("CONFIG;-;Rango: " & rango.Prefijo & rango.Desde & " - " & rango.Prefijo & rango.Hasta)
        Next

        WriteLog(String.Concat("CONFIG;-;Timeout para SNMP Get: ", Format(_snmp_get_timeout)))
        WriteLog("CONFIG;-;   Nota: Indicar un valor en ms entre 10 y 60000")
        WriteLog("CONFIG;-;------------")
        WriteLog(String.Concat("CONFIG;-;Número máximo de threads: ", Format(_maxThreads)))
        WriteLog("CONFIG;-;   Nota: Indicar un valor entero entre 2 y 1024")

        WriteLog("CONFIG;-;------------")
        WriteLog("CONFIG;-;Envío de mails: " & IIf(My.Settings.sendmailEnable.Trim = "1", "HABILITADO", "DESHABILITADO"))
        If My.Settings.sendmailEnable.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para envío de mail: ")
            WriteLog("CONFIG;-;  SMTP Server: " & My.Settings.smtpServer)
            WriteLog("CONFIG;-;  SMTP Port: " & My.Settings.smtpPort)
            WriteLog("CONFIG;-;  SMTP User: " & My.Settings.smtpUser)
            ' Only a fixed mask is logged for the password, here and for both FTP passwords below.
            WriteLog("CONFIG;-;  SMTP Password: " & "**********")
            WriteLog("CONFIG;-;  SMTP SSL Enabled: " & IIf(My.Settings.smtpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"))
            WriteLog(String.Concat("CONFIG;-;  SMTP Timeout Seconds: ", Format(_smtp_timeout)))
            WriteLog("CONFIG;-;    Nota: Indicar un tiempo entre 1 y 2000 segundos")
            WriteLog("CONFIG;-;  From: " & My.Settings.mailFrom)
            WriteLog("CONFIG;-;  To: " & My.Settings.mailTo)
            WriteLog("CONFIG;-;  Asunto: " & My.Settings.mailSubject)
            WriteLog("CONFIG;-;  Cuerpo: " & My.Settings.mailBody)
        End If

        WriteLog("CONFIG;-;-----------")
        WriteLog("CONFIG;-;Envío de archivos por FTP: " & IIf(My.Settings.sendftpEnable.Trim = "1", "HABILITADO", "DESHABILITADO"))
        If My.Settings.sendftpEnable.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para envío de archivos: ")
            WriteLog("CONFIG;-;  FTP Dir: " & My.Settings.ftpDir)
            WriteLog("CONFIG;-;  FTP User: " & My.Settings.ftpUser)
            WriteLog("CONFIG;-;  FTP Password: " & "**********")
            WriteLog("CONFIG;-;  FTP SSL Enabled: " & IIf(My.Settings.ftpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"))
        End If

        WriteLog("CONFIG;-;-----------")
        WriteLog("CONFIG;-;Actualización automática por FTP de datos de sistema: " & IIf(My.Settings.sysAutomaticUpdates.Trim = "1", "HABILITADO", "DESHABILITADO"))
        If My.Settings.sysAutomaticUpdates.Trim = "1" Then
            WriteLog("CONFIG;-;Parámetros para descarga de archivos: ")
            WriteLog("CONFIG;-;  FTP Remote file: " & My.Settings.sysRemoteFilename)
            WriteLog("CONFIG;-;  FTP User: " & My.Settings.sysUpdateFtpUser)
            WriteLog("CONFIG;-;  FTP Password: " & "**********")
            WriteLog("CONFIG;-;  FTP SSL Enabled: " & IIf(My.Settings.sysUpdateFtpSslEnable.Trim = "1", "HABILITADO", "DESHABILITADO"))
        End If

        WriteLog("CONFIG;-;-----------")
        WriteLog(String.Concat("CONFIG;-;Log detallado: ", Format(My.Settings.logDetallado.Trim)))
        WriteLog("CONFIG;-;   Nota: 1: SI. Cualquier otro valor: NO")

        WriteLog("CONFIG;-;")

        ' Day 0 never equals Day(Now), so the first tick on an enabled day takes the new-day
        ' branch. It then updates at once, because the minute counter already equals the interval.
        diaUltimaActualizacion = 0
        actualizacionesHechasHoy = 0
        minutosDesdeUltimaActualizacion = _timeBetweenAttempts
        minutosFaltantes = 0
        ' The handler is attached once per start. System.Timers.Timer raises Elapsed on a
        ' thread-pool thread, not on the service's main thread.
        AddHandler timerBroadcast.Elapsed, AddressOf timerBroadcast_Tick
        ' The first check comes 10 seconds after start; each tick sets the interval after that.
        timerBroadcast.Interval = 10000
        timerBroadcast.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
        WriteSysLog("Servicio " & My.Application.Info.ProductName & " detenido")
        WriteLog("CONFIG;-;Servicio " & My.Application.Info.ProductName & " detenido")
    End Sub

    ''' <summary>
    ''' Accepts comma-separated "from - to" pairs and expands each into clsIpRange items, one per
    ''' third octet. Pairs without exactly one hyphen are skipped silently. Pairs with unparsable
    ''' addresses or different first two octets are logged and skipped. An empty string splits into
    ''' one item with no hyphen, so the result is an empty collection.
    ''' </summary>
    Public Function ParseIpRanges(ByVal strIpRanges As String) As Collection
        Dim rangos As New Collection
        Dim ipRanges As String() = strIpRanges.Split(",")
        If ipRanges.Count > 0 Then
            For Each strRango As String In ipRanges
                Dim rango() As String = strRango.Split("-")
                If rango.Count = 2 Then
                    rango(0) = rango(0).Trim()
                    rango(1) = rango(1).Trim()
                    Dim ip1 As IPAddress
                    Dim ip2 As IPAddress
                    ' TryParse also accepts IPv6 text and short forms; the dotted split below
                    ' rejects anything that does not have four parts.
                    If Not IPAddress.TryParse(rango(0), ip1) Then
                        WriteLog("CONFIG;-;Error 1: falló la interpretación del rango de IP:" & rango(0))
                    ElseIf Not IPAddress.TryParse(rango(1), ip2) Then
                        WriteLog("CONFIG;-;Error 1: falló la interpretación del rango de IP:" & rango(1))
                    Else
                        Dim ip1_parts As String() = rango(0).Split(".")
                        Dim ip2_parts As String() = rango(1).Split(".")
                        If ip1_parts.Length = 4 AndAlso ip2_parts.Length = 4 AndAlso
                            ip1_parts(0) = ip2_parts(0) AndAlso ip1_parts(1) = ip2_parts(1) Then
                            'Tienen el mimso prefijo
                            Dim ip1_octet3 As Long = Val(ip1_parts(2))
                            Dim ip1_octet4 As Long = Val(ip1_parts(3))
                            Dim ip2_octet3 As Long = Val(ip2_parts(2))
                            Dim ip2_octet4 As Long = Val(ip2_parts(3))

                            ' The fourth-octet bounds apply to every third-octet value, not as one
                            ' continuous span. The example above yields third octet 0 with 30..50
                            ' and third octet 1 with 30..50, so .0.51 through .1.29 are left out.
                            ' A pair whose start octet is above its end, such as .50 - .30, fails
                            ' this test.
                            If ip1_octet3 >= 0 And ip2_octet3 <= 255 And ip1_octet3 <= ip2_octet3 And
                                ip1_octet4 >= 0 And ip2_octet4 <= 255 And ip1_octet4 <= ip2_octet4 Then
                                'Terminaciones OK
                                For i = ip1_octet3 To ip2_octet3
                                    ' Passes the first three octets as text plus the fourth-octet
                                    ' bounds; UpdateDevices later joins Prefijo with each number
                                    ' from Desde to Hasta.
                                    Dim newRange As New clsIpRange(ip1_parts(0) & "." & ip1_parts(1) & "." & Format(i), ip1_octet4, ip2_octet4)
                                    rangos.Add(newRange)
                                Next
                            Else
                                WriteLog("CONFIG;-;Error 1: falló la interpretación de los rangos de IPs:" & rango(0) & "-" & rango(1) & ". Ambos extremos del rango de IPs deben pertenecer al mismo segmento de red. Ejemplo 192.168.xxx.yyy-192.168.zzz.aaa")
                            End If

                        Else
                            WriteLog("CONFIG;-;Error 1: falló la interpretación de los rangos de IPs:" & rango(0) & "-" & rango(1) & ". Ambos extremos del rango de IPs deben pertenecer al mismo segmento de red. Ejemplo 192.168.xxx.yyy-192.168.zzz.aaa")
                        End If


                    End If
                End If
            Next

        End If
        Return rangos
    End Function

    ''' <summary>
    ''' With no argument it checks today. Weekday with FirstDayOfWeek.Sunday numbers Sunday 1
    ''' through Saturday 7, matching the vbSunday..vbSaturday constants. A day is enabled when its
    ''' two-letter Spanish abbreviation appears anywhere in _checkDays, so separators do not matter:
    ''' "lu ma mi" and "lu,ma,mi" both enable Monday to Wednesday. Any other number returns False.
    ''' </summary>
    Private Function checkDay(Optional ByVal dayOfW As Long = -1) As Boolean
        checkDay = False
        If dayOfW < 0 Then
            dayOfW = Weekday(Now, FirstDayOfWeek.Sunday)
        End If
        Select Case dayOfW
            Case vbMonday
                checkDay = (InStr(_checkDays, "lu") > 0)
            Case vbTuesday
                checkDay = (InStr(_checkDays, "ma") > 0)
            Case vbWednesday
                checkDay = (InStr(_checkDays, "mi") > 0)
            Case vbThursday
                checkDay = (InStr(_checkDays, "ju") > 0)
            Case vbFriday
                checkDay = (InStr(_checkDays, "vi") > 0)
            Case vbSaturday
                checkDay = (InStr(_checkDays, "sa") > 0)
            Case vbSunday
                checkDay = (InStr(_checkDays, "do") > 0)
        End Select

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order, and every early exit reschedules the timer. Actualizar
    ''' runs only when the day, start time, daily count and spacing checks all pass.
    ''' </summary>
    Private Sub timerBroadcast_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        timerBroadcast.Enabled = False

        '¿El día actual es habilitado para actualizaciones?
        If Not checkDay() Then
            WriteLog("PROCESS;-;Día no habilitado para realizar actualizaciones", True)
            ' Recording today here still lets the new-day branch fire on the next enabled day,
            ' because that day's Day(Now) differs.
            diaUltimaActualizacion = Day(Now)
            actualizacionesHechasHoy = 0
            minutosDesdeUltimaActualizacion = _timeBetweenAttempts
            timerBroadcast.Interval = 60000
            timerBroadcast.Enabled = True
            Exit Sub
        End If

        '¿Es un nuevo día?
        If diaUltimaActualizacion <> Day(Now) Then
            WriteLog("PROCESS;-;Día habilitado para realizar actualizaciones", True)
            'Resetea los contadores
            diaUltimaActualizacion = Day(Now)
            actualizacionesHechasHoy = 0
            minutosDesdeUltimaActualizacion = _timeBetweenAttempts
            ' The 100 ms interval re-runs the tick almost at once, so the remaining checks apply
            ' with the reset counters.
            timerBroadcast.Interval = 100
            timerBroadcast.Enabled = True
            Exit Sub
        End If

        '¿Ya llegó la hora de iniciar las actualizaciones?
        If Hour(Now) < _checkHourFrom Or (Hour(Now) = _checkHourFrom And Minute(Now) < _checkMinutesFrom) Then
            WriteLog("PROCESS;-;Aun no es la hora de inicio de actualizaciones", True)
            ' Before the start time, the daily count stays at zero and the spacing counter stays
            ' full, so the first tick at or after the start time updates immediately.
            actualizacionesHechasHoy = 0
            minutosDesdeUltimaActualizacion = _timeBetweenAttempts
            timerBroadcast.Interval = 60000
            timerBroadcast.Enabled = True
            Exit Sub
        End If

        '¿Ya hizo todas las actualizaciones del día?
        If actualizacionesHechasHoy >= _checkTimesByDay Then
            WriteLog("PROCESS;-;Ya se realizaron todas las actualizaciones del día", True)
            minutosDesdeUltimaActualizacion = 0
            timerBroadcast.Interval = 60000
            timerBroadcast.Enabled = True
            Exit Sub
        End If


        'Ahora deberemos esperar hasta que pase el tiempo que falta para la próxima actualización
        If minutosDesdeUltimaActualizacion < _timeBetweenAttempts Then
            ' Example: with an interval of 15 and a counter of 12, the tick logs 3 minutes
            ' remaining, raises the counter to 13 and runs again in 60 s.
            minutosFaltantes = _timeBetweenAttempts - minutosDesdeUltimaActualizacion
            WriteLog("PROCESS;-;Faltan " & Format(minutosFaltantes) & " minutos hasta la próxima actualización", True)
            minutosDesdeUltimaActualizacion += 1
            timerBroadcast.Interval = 60000
            timerBroadcast.Enabled = True
            Exit Sub
        End If
        ' Zeroing the counter before the update starts the spacing count for the next one.
        minutosDesdeUltimaActualizacion = 0

        ' The next update waits one 60-second tick per minute counted. With _timeBetweenAttempts =
        ' 15 the counter goes from 0 to 15 over fifteen ticks and the sixteenth tick runs the
        ' update, about 16 minutes after the previous one ended plus its own run time. A cycle that
        ' fails still switches the timer back on, so the next one runs.
        Try
            Call Actualizar()
        Finally
            timerBroadcast.Interval = 60000
            timerBroadcast.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Handles Discoverer.AgentFound and is attached in UpdateDevices. Each responding agent's
    ''' address string is appended to Devices and logged with the running count. Agents reported
    ''' without an address are ignored.
    ''' </summary>
    Public Sub DiscovererAgentFound(ByVal sender As Object, ByVal e As AgentFoundEventArgs)
        If Not e.Agent.Address Is Nothing Then
            Devices.Add(e.Agent.Address.ToString)
            WriteLog("PROCESS;-;Dispositivo detectado " & Devices.Count & ":" & e.Agent.Address.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Runs one full cycle in order: optional system-data download, database check, discovery and
    ''' reading, counter increment, removal of copies left by earlier sends, a new send, and a log
    ''' reset when a send channel is on. The counter rises only after UpdateDevices returns, which
    ''' is after every worker thread has finished. An exception escaping a step skips the rest, and
    ''' the tick's Finally still re-arms the timer.
    ''' </summary>
    Private Sub Actualizar()
        timerBroadcast.Enabled = False
        AutomaticUpdate(My.Settings.sysAutomaticUpdates.Trim = "1")
        'Actualiza el estado de las bases de datos
        WriteLog("PROCESS;-;**************************************")
        WriteLog("PROCESS;-;Verificando estado de bases y tablas")
        CreateDatabase()
        WriteLog("PROCESS;-;Fin verificación estado de bases y tablas")
        WriteLog("PROCESS;-;**************************************")

        WriteLog("PROCESS;-;**************************************")
        WriteLog("PROCESS;-;Iniciando actualización de lecturas")
        'Hace el barrido inicial por SNMP para buscar las IPs  de las impresoras conectadas
        UpdateDevices()
        actualizacionesHechasHoy += 1

        WriteLog("PROCESS;-;Finalizó la actualización N°" & Format(actualizacionesHechasHoy) & " del día")
        ' Deleting before sending removes the previous cycle's copies, while the copies made by
        ' this cycle's Send stay on disk until the next cycle.
        WriteLog("PROCESS;-;**************************************")

        'Y elimina los archivos previamente enviados
        Call EliminarArchivosEnviados()

        'y envía únicamente los archivos nuevos o aun no enviados
        Send(My.Settings.sendmailEnable = "1", My.Settings.sendftpEnable = "1")

        'Si alguno de los sistemas de envío está habilitado..  se reinicia log
        If My.Settings.sendmailEnable = "1" Or My.Settings.sendftpEnable = "1" Then
            ' The reset comes after the send, so the compressed log copy already holds this
            ' cycle's entries.
            ResetLog()
        End If

        ' The timer is re-armed here and again by the tick's Finally; both set the same 60 s
        ' interval.
        timerBroadcast.Interval = 60000
        timerBroadcast.Enabled = True

    End Sub

    ''' <summary>
    ''' Builds Devices from two optional sources: an SNMP broadcast per community, and every address
    ''' in the configured ranges. It then starts one clsIPCheck thread per entry and blocks until
    ''' the shared counter returns to zero. Range addresses are added without any probe; clsIPCheck
    ''' decides whether they answer.
    ''' </summary>
    Public Sub UpdateDevices()

        Dim discoverer As New Discoverer

        ' A new Discoverer and handler are created each cycle, so handlers do not pile up on one
        ' object.
        AddHandler discoverer.AgentFound,
          AddressOf DiscovererAgentFound

        ' Clearing before either source runs drops the previous cycle's list, including its
        ' broadcast results.
        Devices.Clear()

        WriteLog("PROCESS;-;Buscando impresoras conectadas")

        If My.Settings.snmpBroadcastByCommunity = "1" Then
            'Recorre la lista de comunidades SNMP para hacer broadcasting en la tabla
            For Each strCommunity As String In _snmpCommunities
                WriteLog("PROCESS;-;Broadcast en la comunidad:" & strCommunity)
                ' Broadcasts to each community in turn on the configured port with the broadcast
                ' timeout in ms; replies arrive through DiscovererAgentFound.
                discoverer.Discover(_protocolVersion, New IPEndPoint(IPAddress.Broadcast, My.Settings.snmpBroadcastPort), New OctetString(strCommunity), _snmp_broadcast_timeout)
            Next
        End If

        'Realiza consultas sobre los rangos de direcciones IP definidos para buscar equipos con respuesta SNMP
        If My.Settings.snmpBroadcastBySubnets = "1" Then
            Dim i As Long
            For Each rango As clsIpRange In _ipRanges
                For i = rango.Desde To rango.Hasta
                    ' Any string that does not parse as an IP is logged as Error 2 and not added.
                    Dim strIP As String = rango.Prefijo & Format(i, "0")
                    Dim ip As IPAddress
                    If IPAddress.TryParse(strIP, ip) Then
                        WriteLog("PROCESS;-;Consulta directa a: " & ip.ToString())
                        Devices.Add(strIP)
                    Else
                        WriteLog("PROCESS;-;Error 2: falló la consulta a la IP: " & strIP)
                    End If
                Next
            Next
        End If

        WriteLog("PROCESS;-;Procesando respuestas de dispositivos en la red")

        ' The counter is shared with clsIPCheck and raised in IPCheck. Resetting it here keeps a
        ' count left from an earlier cycle from blocking the wait below.
        clsIPCheck.activeThreads = 0

        'Lanza los threads que realizan la búsqueda de la impresora y su lectura de medidores por SNMP
        For Each strIP As String In Devices
            IPCheck(strIP)
        Next

        'Y ahora espera a que los threads finalicen
        While clsIPCheck.activeThreads > 0
            ' Polls once a second with no time limit, so the cycle lasts as long as the slowest
            ' worker.
            WriteLog("PROCESS;-;Esperando de fin proceso;Threads activos:" & clsIPCheck.activeThreads.ToString(), True)
            Threading.Thread.Sleep(1000)
        End While

        ' UpdateVersion runs only after the wait loop sees no active workers.
        UpdateVersion(My.Application.Info.Version.ToString())

        WriteLog("PROCESS;-;Fin del ciclo de lecturas")
    End Sub

    ''' <summary>
    ''' Throttles by polling every 100 ms until fewer than _maxThreads workers are counted. It then
    ''' fills a clsIPCheck with the address, protocol, Get timeout and communities and runs its
    ''' Procesar on a new named thread. Example: with _maxThreads 2 and two workers running, a third
    ''' call waits until the count drops to 1.
    ''' </summary>
    Public Sub IPCheck(ByVal strIP As String)
        While Not (clsIPCheck.activeThreads < _maxThreads)
            Threading.Thread.Sleep(100)
        End While
        With New clsIPCheck
            .IP = strIP
            .ProtocolVersion = _protocolVersion
            .SnmpGetTimeout = _snmp_get_timeout
            .Communities = _snmpCommunities
            Dim t As New Thread(AddressOf .Procesar)
            t.Name = String.Format("Thread{0}", strIP)
            ' Incrementing before Start means the count already includes this thread when the next
            ' throttle check or the wait loop in UpdateDevices reads it.
            Threading.Interlocked.Increment(clsIPCheck.activeThreads)
            t.Start()
        End With

    End Sub

    ''' <summary>
    ''' Removes the timestamped copies that Send leaves next to the log and the client database. The
    ''' pattern is the file name plus ".", the current four-digit year and "-*". For a log at
    ''' C:\data\app.log it matches app.log.&lt;year&gt;-... in C:\data, which covers the .gz log
    ''' copies. Only top-level files stamped with the current year match.
    ''' </summary>
    Public Sub EliminarArchivosEnviados()
        Dim archivo As String = ""
        Dim carpeta As String = ""
        Dim patron As String = ""

        WriteSysLog("Eliminando archivos enviados previamente")
        Try
            'Elimina los archivos de log de la carpeta
            carpeta = My.Computer.FileSystem.GetParentPath(My.Settings.logFullPath)
            ' Taking the substring at the folder length plus one skips the folder and its
            ' separator, leaving the bare file name.
            patron = My.Settings.logFullPath.Substring(carpeta.Trim.Length + 1).Trim & "." & Format(Now, "yyyy") & "-*"
            For Each archivo In My.Computer.FileSystem.GetFiles(carpeta, FileIO.SearchOption.SearchTopLevelOnly, patron)
                My.Computer.FileSystem.DeleteFile(archivo)
                WriteSysLog("  Archivo eliminado:" & archivo)
            Next

            'Elimina los archivos sqlite
            carpeta = My.Computer.FileSystem.GetParentPath(My.Settings.clientDbFullPath)
            patron = My.Settings.clientDbFullPath.Substring(carpeta.Trim.Length + 1).Trim & "." & Format(Now, "yyyy") & "-*"
            For Each archivo In My.Computer.FileSystem.GetFiles(carpeta, FileIO.SearchOption.SearchTopLevelOnly, patron)
                My.Computer.FileSystem.DeleteFile(archivo)
                WriteSysLog("  Archivo eliminado:" & archivo)
            Next
        Catch ex As Exception
            ' One Try covers both loops, so a failed delete stops every remaining deletion,
            ' including the database copies; the message names the last file reached.
            WriteSysLog("  Error 3: no fue posible eliminar el archivo : " & archivo)
        End Try
        WriteSysLog("Fin eliminación archivos enviados previamente")
    End Sub

    ''' <summary>
    ''' When enabled, downloads sysRemoteFilename over FTP into a timestamped copy next to the
    ''' system database, then overwrites the database with that copy. The download and the copy have
    ''' separate Try blocks.
    ''' </summary>
    Public Sub AutomaticUpdate(ByVal bFtp As Boolean)
        Dim copiaArchivo As String

        If bFtp Then
            WriteSysLog("*********************************************")
            WriteSysLog("Actualización automática de archivos desde CD")
            WriteSysLog("  Descarga desde " & My.Settings.sysRemoteFilename)
            WriteLog("PROCESS;-;*********************************************")
            WriteLog("PROCESS;-;Actualización automática de archivos desde CD")
            WriteLog("PROCESS;-;  Descarga desde " & My.Settings.sysRemoteFilename)

            copiaArchivo = My.Settings.sysDbFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss")
            WriteSysLog("  Descarga en archivo temporal " & copiaArchivo)
            WriteLog("PROCESS;-;  Descarga en archivo temporal " & copiaArchivo)

            Try

                Dim credenciales As New NetworkCredential(My.Settings.sysUpdateFtpUser, My.Settings.sysUpdateFtpPass)

                ' WebRequest.Create returns an FtpWebRequest for an ftp URI; the assignment
                ' depends on VB's implicit narrowing conversion.
                Dim solicitud As FtpWebRequest = WebRequest.Create(My.Settings.sysRemoteFilename)
                solicitud.Credentials = credenciales
                ' Binary mode keeps the file bytes unchanged in transfer.
                solicitud.UseBinary = True
                solicitud.EnableSsl = (My.Settings.sysUpdateFtpSslEnable.Trim = "1")
                solicitud.Method = WebRequestMethods.Ftp.DownloadFile

                System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    AddressOf AcceptValidCertificates

                Using ftpRespuesta As FtpWebResponse = solicitud.GetResponse()
                    Using respuestaStream = ftpRespuesta.GetResponseStream()
                        Using archivoStream As New FileStream(copiaArchivo, FileMode.Create)
                            Dim archivoBuffer(2047) As Byte
                            Dim byteCount As Integer = 0
                            ' Reads 2048-byte blocks until Read returns 0; the final pass writes
                            ' zero bytes, which changes nothing.
                            Do
                                byteCount = respuestaStream.Read(archivoBuffer, 0, archivoBuffer.Length)
                                archivoStream.Write(archivoBuffer, 0, byteCount)
                            Loop While byteCount <> 0
                        End Using
                    End Using
                End Using

                WriteSysLog("   La descarga finalizó OK")
                WriteLog("PROCESS;-;   La descarga finalizó OK")

            Catch ex As Exception
                WriteSysLog("   Error 4: falló la descarga para actualización automática: " & ex.Message)
                WriteLog("PROCESS;-;   Error 4: falló la descarga para actualización automática: " & ex.Message)
                ' A download cut partway leaves a truncated temporary file; it is removed so that it
                ' never replaces the system database.
                IO.File.Delete(copiaArchivo)
            End Try

            Try

                WriteSysLog("    Reemplaza datos de sistema con archivo temporal")
                WriteLog("PROCESS;-;    Reemplaza datos de sistema con archivo temporal")
                ' The copy is attempted even after a failed download. With the temporary file
                ' deleted, File.Copy throws and is logged as Error 5, and the database stays as it
                ' was. Overwrite True replaces the existing database.
                IO.File.Copy(copiaArchivo, My.Settings.sysDbFullPath, True)

                WriteSysLog("   La copia finalizó OK")
                WriteLog("PROCESS;-;   La copia finalizó OK")

            Catch ex As Exception
                WriteSysLog("   Error 5: falló la actualización automática: " & ex.Message)
                WriteLog("PROCESS;-;   Error 5: falló la actualización automática: " & ex.Message)
            End Try
            WriteSysLog("Fin de actualización automática")
            WriteSysLog("*********************************************")
            WriteLog("PROCESS;-;Fin de actualización automática")
            WriteLog("PROCESS;-;*********************************************")
        End If
    End Sub

    ''' <summary>
    ''' Sends nothing unless the client database exists; Dir returns an empty string for a missing
    ''' path. The database is copied to a timestamped file and the log is compressed to a
    ''' timestamped .gz, and that same set goes to mail and FTP. If the log is missing, only the
    ''' database copy is sent.
    ''' </summary>
    Public Sub Send(ByVal bMail As Boolean, ByVal bFtp As Boolean)
        Dim sFile As String

        If bMail Or bFtp Then
            WriteSysLog("*********************************************")
            WriteSysLog("Preparando envío de archivos a CD")

            'Arma el array con nombres de los archivos de SQLite y de log que se van a enviar
            If Dir(My.Settings.clientDbFullPath) = "" Then
                WriteSysLog("  No se encontró el archivo SQLite con las lecturas del cliente:" & My.Settings.clientDbFullPath)
            Else
                Dim files As New Collection

                'Copia el archivo sqlite a un archivo temporal
                sFile = My.Settings.clientDbFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss")
                ' File.Copy without overwrite throws if a copy with the same second-level
                ' timestamp exists; that exception leaves Send and skips both deliveries.
                File.Copy(My.Settings.clientDbFullPath, sFile)
                files.Add(sFile)

                'Copia el archivo de log
                If Dir(My.Settings.logFullPath) = "" Then
                    WriteSysLog("  No se encontró el archivo de log:" & My.Settings.logFullPath)
                Else
                    sFile = My.Settings.logFullPath & "." & Format(Now, "yyyy-MM-dd-HH-mm-ss") & ".gz"

                    ' CompressFile returns the source path when it skips compression, and in that
                    ' case the uncompressed live log itself is sent.
                    sFile = CompressFile(My.Settings.logFullPath, sFile)

                    files.Add(sFile)
                End If

                If bMail Then
                    WriteSysLog(" Envío por mail")
                    Call SendMail(files)
                End If
                If bFtp Then
                    WriteSysLog(" Envío por FTP")
                    Call SendFtp(files)
                End If
            End If
            WriteSysLog("Fin envío de archivos a CD")
            WriteSysLog("*********************************************")
        End If
    End Sub

    ''' <summary>
    ''' Puts every file on one message as an octet-stream attachment. Any failure, including a
    ''' timeout, is logged as Error 6 and not retried, and the copies stay on disk until the next
    ''' cycle's deletion.
    ''' </summary>
    Public Sub SendMail(ByVal files As Collection)
        Try
            ' The attachments are disposed with the message, so the copies they read are released.
            Using m As New MailMessage(My.Settings.mailFrom, My.Settings.mailTo, My.Settings.mailSubject, My.Settings.mailBody),
                  attachments As AttachmentCollection = m.Attachments
                m.IsBodyHtml = False
                m.Priority = MailPriority.High

                For Each sFile As String In files
                    m.Attachments.Add(New Attachment(sFile, "application/octet-stream"))
                Next

                Using smtp As New SmtpClient(My.Settings.smtpServer, My.Settings.smtpPort)

                    smtp.UseDefaultCredentials = False
                    smtp.Credentials = New System.Net.NetworkCredential(My.Settings.smtpUser, My.Settings.smtpPass)
                    smtp.EnableSsl = (My.Settings.smtpSslEnable.Trim = "1")
                    ' Example: a setting of 30 seconds gives 30000 ms.
                    smtp.Timeout = _smtp_timeout * 1000

                    smtp.Send(m)
                End Using
            End Using
            WriteSysLog("  Mail enviado")
        Catch ex As Exception
            WriteSysLog("  Error 6: no fue posible enviar el mail a CD: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads each file to the directory URL in ftpDir, one request per file, each in its own Try
    ''' so one failure does not stop the rest.
    ''' </summary>
    Public Sub SendFtp(ByVal files As Collection)
        Dim strFtpServer As String = My.Settings.ftpDir.Trim

        ' Appends a slash when one is missing, so a directory URL ending in "/in" becomes
        ' ".../in/" before the file name is added.
        If Not (strFtpServer.Substring(strFtpServer.Length - 1, 1) = "/") Then
            strFtpServer = strFtpServer & "/"
        End If

        For Each strFile As String In files
            strFile = strFile.Trim()
            'Subir archivo al nuevo servidor
            If Dir(strFile).Trim().Length <= 0 Then
                WriteSysLog("  Error 7: No se encontró el archivo a subir por FTP:" & strFile)
            Else
                Dim fileName As String = ""
                ' Uses only the part after the last backslash. For example, C:\data\app.db.<stamp>
                ' uploads as <ftpDir>/app.db.<stamp>; a path with no backslash, or one only at
                ' position 0, is appended whole.
                If strFile.LastIndexOf("\") > 0 Then
                    fileName = strFtpServer & strFile.Substring(strFile.LastIndexOf("\") + 1, strFile.Length - strFile.LastIndexOf("\") - 1)
                Else
                    fileName = strFtpServer & strFile.Trim()
                End If
                Try
                    Dim creds As New NetworkCredential(My.Settings.ftpUser, My.Settings.ftpPass)
                    Dim request As FtpWebRequest = WebRequest.Create(fileName)
                    request.Credentials = creds
                    request.Method = WebRequestMethods.Ftp.UploadFile

                    request.EnableSsl = (My.Settings.ftpSslEnable.Trim = "1")

                    System.Net.ServicePointManager.ServerCertificateValidationCallback =
                        AddressOf AcceptValidCertificates

                    ' Reads the whole file into memory before the request stream opens.
                    Dim bytes() As Byte = IO.File.ReadAllBytes(strFile)

                    Using rqStream As IO.Stream = request.GetRequestStream
                        rqStream.Write(bytes, 0, bytes.Length)
                    End Using
                    ' The upload completes only when the response is obtained; closing it releases
                    ' the connection.
                    request.GetResponse().Close()
                    WriteSysLog("  Archivo enviado: " & strFile & " -> " & fileName)
                Catch ex As Exception
                    WriteSysLog("  Error 8: no fue posible enviar el archivo por FTP a CD: " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when SslPolicyErrors is None, so a name mismatch, a chain error or a
    ''' missing certificate fails the TLS handshake.
    ''' </summary>
    Public Function AcceptValidCertificates(sender As Object, _
           certification As X509Certificate, _
           chain As X509Chain, _
           sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Set on ServicePointManager, so it applies to every TLS connection made by the process,
        ' not just this request.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Gzips srcFilename into dstFilename and returns dstFilename. For a hidden source, or one
    ''' already ending in .gz, it writes nothing and returns srcFilename. The source is opened
    ''' before that test, so a missing file throws to the caller.
    ''' </summary>
    Private Function CompressFile(ByVal srcFilename As String, ByVal dstFilename As String) As String
        Dim fi As New IO.FileInfo(srcFilename)

        CompressFile = srcFilename

        Using originalFileStream As IO.FileStream = fi.OpenRead()
            If (File.GetAttributes(fi.FullName) And FileAttributes.Hidden) <> FileAttributes.Hidden And fi.Extension <> ".gz" Then
                Dim compressedFileStream As FileStream = File.Create(dstFilename)
                Dim compressionStream As New GZipStream(compressedFileStream, CompressionMode.Compress)
                ' VB array declarations give the upper bound, so this buffer holds 4097 bytes.
                Dim buffer(4096) As Byte
                Dim readcount As Integer = originalFileStream.Read(buffer, 0, buffer.Length)
                Do While (readcount <> 0)
                    compressionStream.Write(buffer, 0, readcount)
                    readcount = originalFileStream.Read(buffer, 0, buffer.Length)
                Loop
                ' Closing the GZipStream writes the gzip trailer and closes the file stream
                ' beneath it.
                compressionStream.Close()
                CompressFile = dstFilename
            End If
        End Using

    End Function

End Class
