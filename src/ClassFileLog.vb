Namespace Global.Customerinfo.operateHelper
    ' The program's log: each message goes as a dated line into Log.txt in the program's folder.
    Public Class ClassFileLog
        Private Shared ReadOnly LogLock As New Object

        Public Shared Sub WriteLog(ByVal message As String)
            Try
                SyncLock LogLock
                    IO.File.AppendAllText(IO.Path.Combine(Application.StartupPath, "Log.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & vbCrLf)
                End SyncLock
            Catch
            End Try
        End Sub
    End Class
End Namespace
