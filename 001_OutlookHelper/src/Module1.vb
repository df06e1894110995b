''' <summary>
''' Main is the entry point: it parses the command line into the processor's fields, then runs
''' ProcessMSGFile or DownloadMSGFiles depending on the lowercased action. On success it writes a
''' data block to the log that lists every path in m_saOutFilesList, then calls CCommon.ExitProcess
''' with irc_Ok, or with irc_Error on failure.
''' </summary>
Module Module1

    Sub Main()
        Dim MSGProcessor As New CMessageProcessor()
        Dim sOutFile As String

        If MSGProcessor.MSGHelperLoadCMD() Then
            If (MSGProcessor.m_sHelperAction = "unpack") Then
                If MSGProcessor.ProcessMSGFile() Then

                    ' The block between the data markers holds a count, then one numbered line per
                    ' file, starting at 1. For example, an unpack that saves a .doc and one
                    ' attachment logs FilesCount=2, then f1 with the .doc path and f2 with the
                    ' attachment path, in the order they were saved.
                    MSGProcessor.TextMsgToLog("<!--data-->")
                    MSGProcessor.TextMsgToLog("FilesCount=" & MSGProcessor.m_saOutFilesList.Count)

                    Dim index As Integer = 1
                    For Each sOutFile In MSGProcessor.m_saOutFilesList
                        MSGProcessor.TextMsgToLog("f" & index & "=""" & sOutFile & """")
                        index = index + 1
                    Next

                    MSGProcessor.TextMsgToLog("<!--/data-->")
                    MSGProcessor.SpannedMsgToLog("CloseHelperApp( 'success' )")
                    MSGProcessor.SpannedMsgToLog("------------------------------")
                    CCommon.ExitProcess(CCommon.iRetcode.irc_Ok)
                Else
                    MSGProcessor.SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
                    MSGProcessor.SpannedMsgToLog("------------------------------")
                    CCommon.ExitProcess(CCommon.iRetcode.irc_Error)
                End If

            ElseIf (MSGProcessor.m_sHelperAction = "download") Then
                If MSGProcessor.DownloadMSGFiles() Then

                    MSGProcessor.TextMsgToLog("<!--data-->")
                    MSGProcessor.TextMsgToLog("FilesCount=" & MSGProcessor.m_saOutFilesList.Count)

                    Dim index As Integer = 1
                    For Each sOutFile In MSGProcessor.m_saOutFilesList
                        MSGProcessor.TextMsgToLog("f" & index & "=""" & sOutFile & """")
                        index = index + 1
                    Next

                    MSGProcessor.TextMsgToLog("<!--/data-->")
                    MSGProcessor.SpannedMsgToLog("CloseHelperApp( 'success' )")
                    MSGProcessor.SpannedMsgToLog("------------------------------")
                    CCommon.ExitProcess(CCommon.iRetcode.irc_Ok)
                Else
                    MSGProcessor.SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
                    MSGProcessor.SpannedMsgToLog("------------------------------")
                    CCommon.ExitProcess(CCommon.iRetcode.irc_Error)
                End If
            End If
        End If

        ' Reached when MSGHelperLoadCMD returns False, or when the action matches neither literal.
        MSGProcessor.CloseHelperApp(False)

    End Sub

End Module
