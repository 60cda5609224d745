' Appends timestamped lines to the main log or the system log, with both paths taken from
' application settings, and can empty the main log. Every write goes through SaveLog, and any I/O
' error is silently ignored.
Imports System.IO

Module modLog

    Public Sub WriteLog(strData As String, Optional bEsUnDetalle As Boolean = False)
        ' Entries flagged as detail are written only when the logDetallado setting is "1"; all
        ' other entries are always written.
        If Not bEsUnDetalle Or My.Settings.logDetallado = "1" Then SaveLog(Format(Now, "yyyy-MM-dd HH:mm:ss") + ";" + strData, My.Settings.logFullPath)
    End Sub

    Public Sub WriteSysLog(strData As String)
        SaveLog(Format(Now, "yyyy-MM-dd HH:mm:ss") + ": " + strData, My.Settings.sysLogFullPath)
    End Sub

    Public Sub ResetLog()
        TruncateFile(My.Settings.logFullPath)
    End Sub

    Sub SaveLog(strData As String, FullPath As String)

        ' Locking on a type object gives every thread one shared lock.
        SyncLock GetType(clsIPCheckSnmpSharpNet) 'Bloquea da una possible actualización al mismo tiempo desde diferentes hilos

            Try
                Using fs As New FileStream(FullPath, FileMode.OpenOrCreate, FileAccess.Write)
                    Dim sw As New StreamWriter(fs)
                    ' OpenOrCreate starts at position 0, so without this seek new lines would
                    ' overwrite the start of the file.
                    sw.BaseStream.Seek(0, SeekOrigin.End)
                    sw.WriteLine(strData)
                    sw.Flush()
                    sw.Close()
                    sw = Nothing
                End Using
            Catch ex As Exception
                'Maneja y lanza la excepcion si lo desea
            End Try

        End SyncLock

    End Sub

    Sub TruncateFile(FullPath As String)
        Try
            ' FileMode.Truncate empties an existing file; a missing file throws, and the catch
            ' leaves it uncreated.
            Dim fs As New FileStream(FullPath, FileMode.Truncate, FileAccess.Write)
            Dim sw As New StreamWriter(fs)
            sw.BaseStream.Seek(0, SeekOrigin.End)
            sw.Flush()
            sw.Close()
            sw = Nothing
        Catch ex As Exception
            'Maneja y lanza la excepcion si lo desea
        End Try
    End Sub

End Module
