''' <summary>
''' Writes errors to the log file in the program's folder.
''' </summary>
Public Class clsErrorLog
    Private ReadOnly sLogFile As String = IO.Path.Combine(Application.StartupPath, "ErrorLog.txt")

    ''' <summary>
    ''' Appends the time, the remark and the exception to the log file. A failure to write is
    ''' ignored, so logging never raises a second error.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception, ByVal psRemark As String)
        Try
            IO.File.AppendAllText(sLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & psRemark & vbCrLf & ex.ToString() & vbCrLf & vbCrLf)
        Catch
        End Try
    End Sub
End Class
