Imports ZenmeRix.modLog
Imports System.ServiceProcess
Imports System.Management
Imports System.Net
Imports System.Net.Mail
Imports System.IO


Public Class frmMain
    ''' <summary>
    ''' Name of the Windows service this form controls. Every ServiceController here is built from
    ''' it, the WMI lookup in IsServicePresent matches on it, and Load shows it in the form.
    ''' </summary>
    Const managedServiceName As String = "EvneVex"
    ''' <summary>
    ''' 0x11 is the Windows message sent to top-level windows when the session is about to end
    ''' (logoff or shutdown); WndProc compares incoming messages against it.
    ''' </summary>
    Private Shared WM_QUERYENDSESSION As Integer = &H11
    Private Shared systemShutdown As Boolean = False

    ''' <summary>
    ''' Decides whether closing the form really closes it. While it is False, FormClosing cancels
    ''' the close and hides the form. WndProc sets it on session end and the Salir menu sets it
    ''' before calling Close.
    ''' </summary>
    Private bEnableClose As Boolean

    Private Sub btnStartSvc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartSvc.Click
        WriteSysLog("Inicio servicio por operador")
        IniciarServicio()
    End Sub

    ''' <summary>
    ''' Starts the service only when it is fully Stopped. Pending, paused or running states are left
    ''' alone. Any exception, for example from a missing service or lack of rights, goes to a
    ''' message box and is not logged.
    ''' </summary>
    Private Sub IniciarServicio()
        Try
            Dim sc As ServiceController
            sc = New ServiceController(managedServiceName)
            If (sc.Status = ServiceControllerStatus.Stopped) Then
                sc.Start()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the database file with a copy downloaded by FTP. The button state is read before
    ''' stopping because the Tick handler keeps btnStopSvc enabled only while the service reports
    ''' Running. That makes it a snapshot of whether the service has to be stopped now and started
    ''' again afterwards.
    ''' </summary>
    Public Sub AutomaticUpdate()
        Dim bDetieneReinicia As Boolean = btnStopSvc.Enabled

        If (bDetieneReinicia) Then
            DetenerServicio()
        End If
        ' Temporary download target: the database path plus a dot and the current time formatted
        ' as yyyy-MM-dd-HH-mm-ss, in the same folder as the database.
        Dim copia As String = My.Settings.sysDbFullPath & "." & Format(Now(), "yyyy-MM-dd-HH-mm-ss")

        Try
            If (bDetieneReinicia) Then
                Using sc As New ServiceController(managedServiceName)
                    ' Stop returns at once, so this waits up to 30 seconds for the service to
                    ' release the database. If it is still not Stopped, WaitForStatus throws, the
                    ' Catch runs, and the database file is left untouched.
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
                End Using
            End If
            Dim myCred As New System.Net.NetworkCredential(My.Settings.sysUpdateFtpUser, My.Settings.sysUpdateFtpPass)

            Dim request As FtpWebRequest = FtpWebRequest.Create(My.Settings.sysRemoteFilename)

            request.Credentials = myCred
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.DownloadFile

            Using response As FtpWebResponse = request.GetResponse

                Using ftpStream As Stream = response.GetResponseStream
                    Using writeStream As New FileStream(copia, FileMode.Create)
                        ' In VB the array bound is the upper index, so this holds 2049 bytes, and
                        ' Read is asked for up to buffer.Length each pass.
                        Dim buffer(2048) As Byte
                        Dim byteCount = 0
                        ' Read returns 0 only at end of stream. The final pass writes zero bytes,
                        ' and the condition is tested after that write, which ends the loop.
                        Do
                            byteCount = ftpStream.Read(buffer, 0, buffer.Length)
                            writeStream.Write(buffer, 0, byteCount)
                        Loop While byteCount <> 0
                    End Using
                End Using
            End Using

            ' The live file is overwritten only after the whole download is written and all three
            ' streams are closed by their Using blocks. A failed or partial download never reaches
            ' sysDbFullPath. If Copy throws, the timestamped file stays on disk.
            File.Copy(copia, My.Settings.sysDbFullPath, True)
            File.Delete(copia)
            WriteSysLog("Actualización desde " & My.Settings.sysRemoteFilename & " a " & My.Settings.sysDbFullPath & " OK")
            MsgBox("Actualización OK")
        Catch ex As Exception
            WriteSysLog("Error intentando actualizar desde " & _
                           My.Settings.sysRemoteFilename & _
                           " a " & My.Settings.sysDbFullPath)

            MsgBox("Error: " & ex.Message)
        End Try
        ' This sits outside the Try, so a service that was running is started again after both a
        ' successful and a failed update.
        If (bDetieneReinicia) Then
            IniciarServicio()
        End If

    End Sub

    ''' <summary>
    ''' Deletes the timestamped copies that Send leaves beside the log file and the client database.
    ''' Only copies whose suffix begins with the current year match, so copies from earlier years
    ''' are kept.
    ''' </summary>
    Public Sub EliminarArchivosEnviados()
        Dim wildcard = ""
        Dim folder = ""
        Dim filename As String = ""

        Try
            folder = My.Computer.FileSystem.GetParentPath(My.Settings.logFullPath)
            ' Cuts the folder and its separator off the full path to get the bare file name. For
            ' example, a log path C:\logs\app.log gives folder C:\logs, name app.log, and the
            ' pattern app.log.<current year>-*.
            wildcard = My.Settings.logFullPath.Substring(folder.Trim.Length + 1).Trim + "." + Format(Now(), "yyyy") + "-*"

            For Each filename In My.Computer.FileSystem.GetFiles(folder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, wildcard)
                WriteSysLog("Eliminar archivo " & filename)
                My.Computer.FileSystem.DeleteFile(filename)
            Next

            folder = My.Computer.FileSystem.GetParentPath(My.Settings.clientDbFullPath)
            wildcard = My.Settings.clientDbFullPath.Substring(folder.Trim.Length + 1).Trim + "." + Format(Now(), "yyyy") + "-*"

            For Each filename In My.Computer.FileSystem.GetFiles(folder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, wildcard)
                WriteSysLog("Eliminar archivo " & filename)
                My.Computer.FileSystem.DeleteFile(filename)
            Next

        Catch ex As Exception
            ' The first failed delete ends the whole method, so later files, including the client
            ' database copies, are not tried. filename holds the file being processed when the
            ' error occurred.
            WriteSysLog("  Error intentando eliminar archivo : " & filename)
            MsgBox("  Error intentando eliminar archivo : " & filename)
        End Try

    End Sub

    Private Sub btnStopSvc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopSvc.Click
        WriteSysLog("Detener servicio por operador")
        DetenerServicio()
    End Sub

    ''' <summary>
    ''' Asks the service to stop only when it is Running, and returns without waiting for it to
    ''' finish stopping. AutomaticUpdate does its own waiting.
    ''' </summary>
    Private Sub DetenerServicio()
        Try
            Dim sc As ServiceController
            sc = New ServiceController(managedServiceName)
            If (sc.Status = ServiceControllerStatus.Running) Then
                sc.Stop()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' The timer is switched off while the status is read, so ticks cannot overlap. It is
        ' switched on again at the end.
        Timer1.Enabled = False
        ' All controls are disabled first, and only the one that fits the current state is enabled
        ' again. Pending and paused states therefore leave both start and stop disabled.
        btnStopSvc.Enabled = False
        btnStartSvc.Enabled = False

        IniciarToolStripMenuItem.Enabled = False
        DetenerToolStripMenuItem.Enabled = False

        Dim sc As ServiceController
        ' A new controller reads the current status each tick. The status line color changes only
        ' for Stopped and Running; every other state keeps the previous color.
        sc = New ServiceController(managedServiceName)

        Select Case sc.Status

            Case ServiceControllerStatus.Stopped
                txtSvcStatus.Text = "Detenido"
                btnStartSvc.Enabled = True
                IniciarToolStripMenuItem.Enabled = True
                EstadoToolStripMenuItem.ForeColor = Color.Red

            Case ServiceControllerStatus.ContinuePending
                txtSvcStatus.Text = "Continuación pendiente"
            Case ServiceControllerStatus.Paused
                txtSvcStatus.Text = "En pausa"
            Case ServiceControllerStatus.PausePending
                txtSvcStatus.Text = "Pausa pendiente"
            Case ServiceControllerStatus.Running
                txtSvcStatus.Text = "En ejecución"
                btnStopSvc.Enabled = True
                DetenerToolStripMenuItem.Enabled = True
                EstadoToolStripMenuItem.ForeColor = Color.DarkSeaGreen

            Case ServiceControllerStatus.StartPending
                txtSvcStatus.Text = "Inicio pendiente"

            Case ServiceControllerStatus.StopPending
                txtSvcStatus.Text = "Detención pendiente"
            Case Else
                txtSvcStatus.Text = "DESCONOCIDO"
        End Select
        sc.Dispose()
        ' Copies the status text into the tray menu entry, for example "Estado:En ejecución".
        EstadoToolStripMenuItem.Text = "Estado:" & txtSvcStatus.Text
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' When the session is ending, the flag lets the following FormClosing go through. Without it,
    ''' the hide-to-tray cancel would block the logoff or shutdown.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_QUERYENDSESSION Then

            ' System is either shutting down, 
            '    or user is logging off
            ' Exiting the application at this point   
            '   cleanly resolves any session end flakiness
            bEnableClose = True
        End If
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Without the flag, closing the window only hides it and cancels the close. The application
    ''' keeps running in the tray until the NotifyIcon double-click shows it again.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If Not bEnableClose Then

            Me.WindowState = FormWindowState.Minimized

            Me.Visible = False
            e.Cancel = True


        End If
    End Sub

    ''' <summary>
    ''' Resets the close flag and starts the service check. Status polling only begins if that check
    ''' finds the service.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        WriteSysLog("Inicio del Manager")

        bEnableClose = False
        txtManagedServiceName.Text = managedServiceName
        IsServicePresent()

    End Sub

    ''' <summary>
    ''' Lists every Win32_Service instance through WMI and compares its Name with the managed name.
    ''' On a match, it starts the one-second Tick polling and returns, leaving "Verificando..."
    ''' shown until the first tick. With no match, all controls stay disabled and the timer is never
    ''' started.
    ''' </summary>
    Private Sub IsServicePresent()

        Try
            btnStartSvc.Enabled = False
            btnStopSvc.Enabled = False

            IniciarToolStripMenuItem.Enabled = False
            DetenerToolStripMenuItem.Enabled = False

            txtSvcStatus.Text = "Verificando..."
            EstadoToolStripMenuItem.Text = "Estado:" & txtSvcStatus.Text

            Dim manClass As New ManagementClass("Win32_Service")
            For Each manObj As ManagementObject In manClass.GetInstances
                If manObj("Name") = managedServiceName Then
                    txtSvcStatus.ForeColor = Color.DarkSeaGreen
                    Timer1.Interval = 1000
                    Timer1.Enabled = True
                    Exit Sub
                End If
            Next

            txtSvcStatus.Text = "No instalado"

            EstadoToolStripMenuItem.Text = "Estado:" & txtSvcStatus.Text


        Catch ex As Exception
            MsgBox("Error" & vbNewLine & ex.Message, MsgBoxStyle.Information, "Error Service Verification")

        End Try
    End Sub


    Private Sub IniciarToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IniciarToolStripMenuItem.Click
        WriteSysLog("Inicio servicio por operador")
        IniciarServicio()
    End Sub

    Private Sub DetenerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetenerToolStripMenuItem.Click
        WriteSysLog("Detener servicio por operador")
        DetenerServicio()
    End Sub

    ''' <summary>
    ''' Sets the flag first so FormClosing lets the close proceed. It hides the tray icon so the
    ''' icon does not linger after the process ends.
    ''' </summary>
    Private Sub SalirToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem.Click
        WriteSysLog("Sale del manager")
        bEnableClose = True
        NotifyIcon1.Visible = False
        Me.Close()
    End Sub

    Private Sub NotifyIcon1_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick

    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub VerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VerToolStripMenuItem.Click
        ' Opens the file named by sysLogFullPath in Notepad. The path is wrapped in quotes so
        ' paths with spaces still work.
        Shell("notepad """ & My.Settings.sysLogFullPath & """", AppWinStyle.NormalFocus)
    End Sub

    Private Sub EnviarACDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnviarACDToolStripMenuItem.Click
        WriteSysLog("Envío a CD por operador")
        Send(True, True)
    End Sub

    ''' <summary>
    ''' Takes timestamped copies of the client database, which is required, and of the log, which is
    ''' optional. It then mails them, uploads them, or both. The copies stay on disk until
    ''' EliminarArchivosEnviados removes them. With both flags False nothing happens.
    ''' </summary>
    Public Sub Send(ByVal bMail As Boolean, ByVal bFtp As Boolean)

        If bMail Or bFtp Then
            ' Dir returns an empty string when the file does not exist, so this aborts the whole
            ' send if the client database is missing.
            If Dir(My.Settings.clientDbFullPath, vbNormal) = "" Then
                MsgBox("  No se encontró el archivo SQLite con las lecturas del cliente:" & _
                       My.Settings.clientDbFullPath)

            Else

                Dim files As New Collection
                Dim filename As String = ""
                filename = My.Settings.clientDbFullPath & "." & Format(Now(), "yyyy-MM-dd-HH-mm-ss")
                System.IO.File.Copy(My.Settings.clientDbFullPath, filename)
                files.Add(filename)


                If Dir(My.Settings.logFullPath, vbNormal) = "" Then
                    MsgBox("  No se encontró el archivo de log:" & _
                           My.Settings.logFullPath)
                Else
                    ' Built from the same clock format as the database copy, so the two copies
                    ' made in the same second share the same suffix.
                    filename = My.Settings.logFullPath & "." & Format(Now(), "yyyy-MM-dd-HH-mm-ss")
                    System.IO.File.Copy(My.Settings.logFullPath, filename)
                    files.Add(filename)
                End If
                'Fin de verificaciones

                If bMail Then
                    SendMail(files)
                End If
                If bFtp Then
                    SendFtp(files)
                End If

                MsgBox("Fin envío de archivos a CD")

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends one message with every file in the collection attached as application/octet-stream.
    ''' Any failure while building or sending ends up in a single message box.
    ''' </summary>
    Public Sub SendMail(ByVal files As Collection)
        Try
            ' The attachments are disposed with the message, so the copies they read are released.
            Using msg As New System.Net.Mail.MailMessage(My.Settings.mailFrom, My.Settings.mailTo, My.Settings.mailSubject, My.Settings.mailBody), _
                  attachments As AttachmentCollection = msg.Attachments
                msg.IsBodyHtml = False
                msg.Priority = MailPriority.High
                Dim f As String
                For Each f In files
                    msg.Attachments.Add(New System.Net.Mail.Attachment(f, "application/octet-stream"))
                Next
                Using client As SmtpClient = New SmtpClient(My.Settings.smtpServer, CInt(My.Settings.smtpPort))
                    client.UseDefaultCredentials = False
                    client.Credentials = New System.Net.NetworkCredential(My.Settings.smtpUser, _
                                      My.Settings.smtpPass)
                    ' SSL is enabled only when the setting, after trimming, is exactly "1". Values
                    ' such as "true" turn it off.
                    client.EnableSsl = (My.Settings.smtpSslEnable.Trim() = "1")
                    ' The timeout is in milliseconds, so this allows 60 seconds for the send.
                    client.Timeout = 60000
                    client.Send(msg)
                End Using
            End Using

        Catch ex As Exception
            MsgBox("Error intentando enviar mail a CD: " & ex.Message)
        End Try
    End Sub


    Public Sub SendFtp(ByVal files As Collection)
        Dim sFolder As String = My.Settings.ftpDir.Trim()
        If Not sFolder.Substring(sFolder.Length - 1, 1) = "/" Then
            sFolder = sFolder & "/"
        End If
        For Each f As String In files
            f = f.Trim()
            ' Each file is checked and uploaded on its own, inside its own Try. A missing or
            ' failed file is reported and the loop moves on to the rest.
            If Dir(f, vbNormal).Trim.Length <= 0 Then
                MsgBox("  No se encontró el archivo a subir por FTP:" & f)
            Else
                Dim sFtpFile As String = ""
                ' Keeps only the part after the last backslash. For example, C:\data\x.db.<stamp>
                ' is uploaded as x.db.<stamp> under sFolder.
                If f.LastIndexOf("\") > 0 Then
                    sFtpFile = sFolder & f.Substring(f.LastIndexOf("\") + 1, f.Length - f.LastIndexOf("\") - 1)
                Else
                    sFtpFile = sFolder & f.Trim
                End If
                Try
                    Dim request = DirectCast(WebRequest.Create(sFtpFile), FtpWebRequest)

                    request.Credentials = New System.Net.NetworkCredential(My.Settings.ftpUser, My.Settings.ftpPass)
                    request.Method = WebRequestMethods.Ftp.UploadFile
                    request.EnableSsl = (My.Settings.ftpSslEnable.Trim() = "1")
                    ' This callback is set on ServicePointManager, so it applies to certificate
                    ' checks process-wide, not only to this request. It is set again on every loop
                    ' pass.
                    ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf AcceptValidCertificates)

                    ' The whole file is read into memory and written to the request stream in one
                    ' call.
                    Dim itemContents = System.IO.File.ReadAllBytes(f)

                    Using itemStream = request.GetRequestStream()

                        itemStream.Write(itemContents, 0, itemContents.Length)
                    End Using
                    ' For an upload, GetResponse completes the transfer and returns the server's
                    ' reply. Closing it releases the connection.
                    request.GetResponse().Close()


                Catch ex As Exception
                    MsgBox("  Error intentando enviar archivo por FTP a CD: " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when SslPolicyErrors is None. Any name mismatch, chain
    ''' problem or missing certificate rejects it.
    ''' </summary>
    Function AcceptValidCertificates(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' The menu entry runs the same update that AutomaticUpdate performs, including stopping and
    ''' restarting the service when it is running.
    ''' </summary>
    Private Sub ActualizarToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActualizarToolStripMenuItem.Click
        WriteSysLog("Intentar actualizacion por operador")
        AutomaticUpdate()
    End Sub
End Class
