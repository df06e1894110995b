''' <summary>
''' Appends text messages to a log file, one line per call, each indented by two spaces.
''' SpannedMsgToLog wraps the text in span tags first. SetLogFilePath must be called before any
''' message can reach the file, and the path "no" or "*" turns logging off.
''' </summary>
Class CLogging

    Private m_sLogFilePath As String


    Sub _Log(ByVal logMessage As String, ByVal w As System.IO.TextWriter)
        ' Write a logging line
        w.WriteLine("  {0}", logMessage)
    End Sub


    Sub SetLogFilePath(ByVal str As String)
        m_sLogFilePath = str
    End Sub


    Sub MsgToConsole(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub


    Sub TextMsgToLog(ByVal msg As String)
        If m_sLogFilePath = "no" Or m_sLogFilePath = "*" Then
            Return
        End If
        Try
            ' The file is opened in append mode and closed again on every call, so nothing stays
            ' open between messages. Any failure to write is swallowed and the message is lost.
            Using w As IO.StreamWriter = New IO.StreamWriter(m_sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log(msg, w)
            End Using
        Catch ex As Exception
        End Try
    End Sub


    Sub SpannedMsgToLog(ByVal msg As String)
        TextMsgToLog("<span>" & msg & "</span>")
    End Sub

End Class
