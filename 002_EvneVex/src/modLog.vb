''' <summary>
''' Activity log (logFullPath) and system log (sysLogFullPath), shared by EvneVex and ZenmeRix.
''' Device threads write at the same time: one lock keeps every line whole and in the file.
''' </summary>
Module modLog
    Private ReadOnly _lock As New Object

    ''' <summary>A detail line is written only when logDetallado is "1".</summary>
    Public Sub WriteLog(ByVal text As String, Optional ByVal detail As Boolean = False)
        If detail And Not My.Settings.logDetallado.Trim = "1" Then Exit Sub
        Append(My.Settings.logFullPath, text)
    End Sub

    Public Sub WriteSysLog(ByVal text As String)
        Append(My.Settings.sysLogFullPath, text)
    End Sub

    ''' <summary>Starts the activity log afresh once it was sent to CD.</summary>
    Public Sub ResetLog()
        SyncLock _lock
            Try
                IO.File.WriteAllText(My.Settings.logFullPath, "")
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Sub Append(ByVal path As String, ByVal text As String)
        SyncLock _lock
            Try
                IO.File.AppendAllText(path, Format(Now, "yyyy-MM-dd HH:mm:ss") & ";" & text & Environment.NewLine)
            Catch ex As Exception
                ' A log that cannot be written must not stop the service.
            End Try
        End SyncLock
    End Sub
End Module
