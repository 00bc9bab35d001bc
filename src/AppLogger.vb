Namespace AppLogger
    Public Class Logger
        Private logFile As String

        Public Sub New(appName As String, folder As String)
            ' CreateDirectory does nothing when the folder already exists, so several loggers can
            ' share one folder.
            System.IO.Directory.CreateDirectory(folder)
            logFile = System.IO.Path.Combine(folder, appName & ".log")
        End Sub

        Public Sub Log(message As String)
            ' Each call appends one line: a 19-character timestamp, one space, then the message.
            System.IO.File.AppendAllText(logFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
        End Sub
    End Class
End Namespace
