Imports System.IO
Imports System.Runtime.InteropServices.Marshal

Partial Class CMessageProcessor
    Inherits CCommon
    ''' <summary>
    ''' Values of the Outlook enumerations of these names, passed as plain integers to the
    ''' late-bound calls.
    ''' </summary>
    Private Const olDoc As Integer = 4
    Private Const olDiscard As Integer = 1
    Private Const olMSG As Integer = 3
    Private Const olFolderInbox As Integer = 6

    ''' <summary>
    '''    Load command line.
    ''' </summary>
    ''' <returns>
    '''    Returns 'True' if command line was succesfully loaded and 'False' - if failed
    ''' </returns>
    ''' <remarks>
    '''    This function can process dirrerent command line keys. Common form command line:
    ''' 
    '''    &lt;action_type> &lt;path_to_msg_file> [<path_to_folder_to_extract_message_to_>] [<split_resulting_file>]
    '''    
    '''    &lt;action_type>: 'unpack' - unpacks binary message file (.msg) to separate message descriptor file (.doc) and attachments (if present)
    '''    &lt;path_to_msg_file>: full or relative path to file to unpack (like 'c:\Message.msg')
    '''    &lt;path_to_folder_to_extract_message_to_>: full or relative path to destination folder where  document file will be saved at if 
    '''    extraction will be successful
    '''    &lt;split_resulting_file>: 4th argument. '0' for not splitting the attachment from the main message
    '''       document, '1' for separation of attachment from document on extraction, both document file and attachment file will be saved to destination folder 
    ''' </remarks>
    Public Function MSGHelperLoadCMD() As Boolean
        Dim MSGHelperResult As Boolean = False
        Dim slArgs() As String = Environment.GetCommandLineArgs()

        SetLogFilePath("no")
        ' Index 0 is the executable path, so an action needs at least two elements.
        If (slArgs.Length < 2) Then
            MsgToConsole("MSGHelperLoadCMD(): Not enough quantity of arguments error!")
            Return False
        End If

        '1 argument
        m_sHelperAction = slArgs.GetValue(1).ToString().ToLower()

        ' unpacking msg file
        If (m_sHelperAction = m_sUNPACK) Then
            ' 5 data arguments
            If (slArgs.Length < 6) Then
                MsgToConsole("MSGHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & slArgs.Length & " of 6.")
                Return False
            End If

            ' 2 argument
            m_sMSGFile = slArgs.GetValue(2)

            '3 argument
            m_sOutFolder = slArgs.GetValue(3)

            '4 argument
            m_bSplitAttachment = Convert.ToBoolean(Convert.ToInt32(slArgs.GetValue(4)))

            '5 argument - logfile path
            SetLogFilePath(slArgs.GetValue(5).ToString().ToLower())

            ' Reached only with exe, action, message file, folder, split flag and log path. Any
            ' nonzero integer split flag means True, and a non-numeric one throws.
            MSGHelperResult = True
        End If

        ' download MSG files from mailbox
        If (m_sHelperAction = m_sDOWNLOAD) Then
            ' 4 data arguments
            If (slArgs.Length < 5) Then
                MsgToConsole("MSGHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & slArgs.Length & " of 5.")
                Return False
            End If

            '2 argument
            m_sOutFolder = slArgs.GetValue(2)

            '3 argument
            m_bUnreadOnly = Convert.ToBoolean(Convert.ToInt32(slArgs.GetValue(3)))

            '4 argument - logfile path
            SetLogFilePath(slArgs.GetValue(4).ToString().ToLower())

            ' Download layout is exe, action, folder, unread flag and log path; the flag is parsed
            ' like the split flag.
            MSGHelperResult = True
        End If

        SpannedMsgToLog("MSGHelperLoadCMD() succeed.")
        ' An action that is neither unpack nor download leaves the result False.
        Return MSGHelperResult
    End Function

    ''' <summary>
    ''' Unpacks m_sMSGFile into the output folder. It works on the path returned by
    ''' GetProcessableDocumentFile and removes that path on every return after obtaining it,
    ''' failures included.
    ''' </summary>
    Public Function ProcessMSGFile() As Boolean
        Dim oMessage As Object
        Dim oOutlook As Object
        Dim sWorkingMSGCopy As String
        Dim bOperationResult As Boolean = False

        SpannedMsgToLog("ProcessMSGFile(): Attempt to process document file '" & m_sMSGFile & "'.")

        If Not IsFileExists(m_sMSGFile) Then
            SpannedMsgToLog("ProcessMSGFile(): Unable to find file '" & m_sMSGFile & "'.")
            Return False
        End If

        ' get document file we will process
        sWorkingMSGCopy = GetProcessableDocumentFile(m_sMSGFile, "OutlookHelper")

        ' Test legacy file access problems. 
        If Not CanReadTheFile(sWorkingMSGCopy) Then
            SpannedMsgToLog("ProcessMSGFile(): Unable to read from file '" & sWorkingMSGCopy & "'.")
            RemoveFile(sWorkingMSGCopy)
            Return False
        End If

        ' open application instance
        Try
            m_bAlwaysCreateNewCOMServerInstance = False
            oOutlook = GetCOMServerObject(sOutlookServerName, AddressOf OutlookQuit)
        Catch ex As Exception
            SpannedMsgToLog("ProcessMSGFile(): 'Outlook.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            RemoveFile(sWorkingMSGCopy)
            Return False
        End Try

        ' actual attempt to access document
        Try
            SpannedMsgToLog("ProcessMSGFile(): Attempt to open file '" & sWorkingMSGCopy & "'.")

            ' Takes the major version before the first '.' or ','. For example, "14.0.0.7015"
            ' gives 14, so OpenSharedItem is used from 12 on and CreateItemFromTemplate before
            ' that. A version string with neither separator makes Substring throw, which is logged
            ' as a load failure.
            If Convert.ToInt32(oOutlook.Version.Substring(0, oOutlook.Version.IndexOfAny(New Char() {"."c, ","c}))) >= 12 Then
                oMessage = oOutlook.Session.OpenSharedItem(sWorkingMSGCopy)
            Else
                oMessage = oOutlook.CreateItemFromTemplate(sWorkingMSGCopy)
            End If

        Catch ex As Exception
            SpannedMsgToLog("ProcessMSGFile(): '" & sWorkingMSGCopy & "' file loading failed! Exception message: '" & ex.Message & "'.")
            ReleaseCOMServerObject()
            RemoveFile(sWorkingMSGCopy)
            Return False
        End Try

        ' Is valid Outlook message
        Try
            ' Only a loaded message is unpacked; otherwise the result stays False.
            If oMessage IsNot Nothing Then
                SpannedMsgToLog("ProcessMSGFile(): Document is loaded: '" & sWorkingMSGCopy & "'.")

                bOperationResult = UnpackMessageFile(oMessage)
            End If

        Catch Ex As Exception
            SpannedMsgToLog("ProcessMSGFile(): failed attempt in accessing to Outlook message file! Exception message: '" & Ex.Message & "'.")
        End Try

        ' Runs whatever unpacking returned, so the message is closed without saving and released
        ' before the application instance.
        Try
            SpannedMsgToLog("ProcessMSGFile(): try close Word document.")
            oMessage.Close(olDiscard)
            FinalReleaseComObject(oMessage)
        Catch ex As Exception
            SpannedMsgToLog("ProcessMSGFile(): Outlook message closing failed! Exception message: '" & ex.Message & "'.")
        End Try

        ' close application instance
        ReleaseCOMServerObject()
        RemoveFile(sWorkingMSGCopy)

        Return bOperationResult
    End Function

    ''' <summary>
    ''' Saves the message as the message file name plus ".doc" in the output folder, then, when
    ''' splitting, each attachment beside it. Each file is added to m_saOutFilesList as soon as it
    ''' is saved, so after a failure the list still holds the files saved before it.
    ''' </summary>
    Private Function UnpackMessageFile(ByRef MailItem As Object) As Boolean
        If Not CreateFolder(m_sOutFolder) Then
            SpannedMsgToLog("UnpackMessageFile() failed! Unable to create output folder '" & m_sOutFolder & "'!")
        End If
        Dim sDocFile As String
        Try
            sDocFile = CreateUniqueFileName(Path.Combine(m_sOutFolder, GetFileName(m_sMSGFile) + ".doc"))
            MailItem.SaveAs(sDocFile, olDoc)
            m_saOutFilesList.Add(sDocFile)
            If (m_bSplitAttachment) Then
                Dim Attachment As Object
                Dim sAttachmentFile As String
                Dim sAttachmentName As String
                For Each Attachment In MailItem.Attachments
                    ' A missing file name becomes empty, and each invalid file-name character
                    ' becomes '_', e.g. "a:b?.txt" gives "a_b_.txt".
                    sAttachmentName = If(CStr(Attachment.FileName), "")
                    For Each ch As Char In Path.GetInvalidFileNameChars()
                        sAttachmentName = sAttachmentName.Replace(ch, "_"c)
                    Next
                    sAttachmentFile = CreateUniqueFileName(Path.Combine(m_sOutFolder, sAttachmentName))
                    SpannedMsgToLog("UnpackMessageFile(): Attempt to save attached document as: '" & sAttachmentFile & "'.")
                    Attachment.SaveAsFile(sAttachmentFile)
                    m_saOutFilesList.Add(sAttachmentFile)
                Next
            End If
            Return True
        Catch ex As Exception
            SpannedMsgToLog("UnpackMessageFile(): Outlook message extraction failed! Exception message: '" & ex.Message & "'.")

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Saves inbox messages as .msg files named after their subjects. Returns True only if at least
    ''' one file was saved, so an empty inbox, or no unread message when m_bUnreadOnly is set,
    ''' counts as failure.
    ''' </summary>
    Public Function DownloadMSGFiles() As Boolean
        Dim DownloadMSGFilesResult As Boolean = False

        SpannedMsgToLog("DownloadMSGFiles(): entry point.")

        ' open application instance
        Dim oOutlook As Object
        Try
            m_bAlwaysCreateNewCOMServerInstance = False
            oOutlook = GetCOMServerObject(sOutlookServerName, AddressOf OutlookQuit)
        Catch ex As Exception
            SpannedMsgToLog("DownloadMSGFiles(): 'Outlook.Application' instance creation failed! Exception message: '" & ex.Message & "'.")
            Return False
        End Try

        ' A failure while reading the inbox or saving a message ends the download as failed, and
        ' the application instance is still released.
        Try
            Dim oInbox As Object
            oInbox = oOutlook.Session.GetDefaultFolder(olFolderInbox)

            Dim sMSGFile As String
            Dim sSubject As String
            For Each msg As Object In oInbox.Items
                sSubject = If(CStr(msg.Subject), "")
                For Each ch As Char In Path.GetInvalidFileNameChars()
                    sSubject = sSubject.Replace(ch, "_"c)
                Next
                sMSGFile = CreateUniqueFileName(Path.Combine(m_sOutFolder, sSubject + ".msg"))
                If (m_bUnreadOnly) Then
                    If msg.UnRead() Then
                        SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & sMSGFile & "'")
                        msg.SaveAs(sMSGFile, olMSG)
                        SpannedMsgToLog("DownloadMSGFiles(): File '" & sMSGFile & "' is created.")
                        m_saOutFilesList.Add(sMSGFile)
                        DownloadMSGFilesResult = True
                    End If
                Else
                    SpannedMsgToLog("DownloadMSGFiles(): Attempt to create file '" & sMSGFile & "'")
                    msg.SaveAs(sMSGFile, olMSG)
                    SpannedMsgToLog("DownloadMSGFiles(): File '" & sMSGFile & "' is created.")
                    m_saOutFilesList.Add(sMSGFile)
                    DownloadMSGFilesResult = True
                End If
                ' Every item is closed without saving and, if a COM object, released, whether or not it
                ' was exported.
                msg.Close(olDiscard)
                If IsComObject(msg) Then FinalReleaseComObject(msg)
            Next
        Catch ex As Exception
            SpannedMsgToLog("DownloadMSGFiles(): inbox download failed! Exception message: '" & ex.Message & "'.")
            DownloadMSGFilesResult = False
        End Try

        ReleaseCOMServerObject()

        Return DownloadMSGFilesResult
    End Function

End Class
