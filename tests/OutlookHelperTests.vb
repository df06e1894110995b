Imports System.IO
Imports Xunit

''' <summary>
''' Runs the OutlookHelper program against the Outlook stub and checks its exit code, the
''' output-file block read back from its log, and the files it leaves, each test in its own new
''' folder.
''' </summary>
Public Class OutlookHelperTests
    Private Const Part As String = "001_OutlookHelper"
    Private Const Program As String = "OutlookHelper"

    ''' <summary>
    ''' Writes a multipart MIME message with a text body, a base64-encoded a.txt and an unencoded
    ''' b.bin; a Nothing status leaves out the Status header, which the stub reads as unread, while
    ''' a status containing R marks the message read.
    ''' </summary>
    Private Shared Function WriteMessage(ByVal sFolder As String, ByVal sName As String, ByVal sSubject As String, ByVal sStatus As String) As String
        Dim sPath As String = Path.Combine(sFolder, sName)
        File.WriteAllText(sPath, "From: Ann <ann@example.com>" & vbCrLf & "To: Bob <bob@example.com>" & vbCrLf &
            "Subject: " & sSubject & vbCrLf & If(sStatus Is Nothing, "", "Status: " & sStatus & vbCrLf) &
            "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b""" & vbCrLf & vbCrLf &
            "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Body of " & sSubject & vbCrLf &
            "--b" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Disposition: attachment; filename=""a.txt""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "YWxwaGE=" & vbCrLf &
            "--b" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & "Content-Disposition: attachment; filename=""b.bin""" & vbCrLf & vbCrLf & "beta" & vbCrLf &
            "--b--" & vbCrLf)
        Return sPath
    End Function

    ''' <summary>
    ''' Each case must exit with 1: no action at all, unpack with five of its six elements, download
    ''' with four of its five, and an action that is neither, which leaves the load result False;
    ''' RemoveEmptyEntries turns the empty case into no arguments.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("unpack a.msg out")>
    <InlineData("download out 0")>
    <InlineData("print a b c d e")>
    Public Sub TooFewArgumentsOrUnknownActionFails(ByVal sArgs As String)
        Assert.Equal(1, Run(Part, Program, sArgs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    ''' <summary>
    ''' With the split flag 1 the block lists three files in save order, the document first and then
    ''' the attachments as they occur in the message; the document name drops the .msg extension,
    ''' and the out folder does not exist beforehand.
    ''' </summary>
    <Fact>
    Public Sub UnpackSplitSavesDocAndAttachments()
        Dim sDir As String = NewFolder(), sOut As String = Path.Combine(sDir, "out"), sLog As String = Path.Combine(sDir, "log.txt")
        Dim sMessage As String = WriteMessage(sDir, "mail.msg", "Hello", Nothing)

        Assert.Equal(0, Run(Part, Program, {"unpack", sMessage, sOut, "1", sLog}))

        Assert.Equal({"FilesCount=3", "f1=""" & Path.Combine(sOut, "mail.doc") & """",
                      "f2=""" & Path.Combine(sOut, "a.txt") & """", "f3=""" & Path.Combine(sOut, "b.bin") & """"}, DataBlock(sLog))
        Assert.Equal("From: ""Ann"" <ann@example.com>" & vbCrLf & "To: ""Bob"" <bob@example.com>" & vbCrLf & "Subject: Hello" & vbCrLf & vbCrLf & "Body of Hello",
                     File.ReadAllText(Path.Combine(sOut, "mail.doc")).TrimEnd())
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(sOut, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(sOut, "b.bin")).TrimEnd())
    End Sub

    ''' <summary>
    ''' Without splitting only the document is written; the log is deleted between runs so the block
    ''' read back is the second run's, whose document takes the next unique name, mail 1.doc.
    ''' </summary>
    <Fact>
    Public Sub UnpackWithoutSplitTwiceGivesUniqueDocsAlone()
        Dim sDir As String = NewFolder(), sOut As String = Path.Combine(sDir, "out"), sLog As String = Path.Combine(sDir, "log.txt")
        Dim sMessage As String = WriteMessage(sDir, "mail.msg", "Hello", Nothing)

        Assert.Equal(0, Run(Part, Program, {"unpack", sMessage, sOut, "0", sLog}))
        File.Delete(sLog)
        Assert.Equal(0, Run(Part, Program, {"unpack", sMessage, sOut, "0", sLog}))

        Assert.Equal({"FilesCount=1", "f1=""" & Path.Combine(sOut, "mail 1.doc") & """"}, DataBlock(sLog))
        Assert.Equal({"mail 1.doc", "mail.doc"}, Directory.GetFiles(sOut).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub UnpackMessageFileWithoutExtension()
        Dim sDir As String = NewFolder(), sOut As String = Path.Combine(sDir, "out"), sLog As String = Path.Combine(sDir, "log.txt")
        Dim sMessage As String = WriteMessage(sDir, "mail", "Hello", Nothing)

        Assert.Equal(0, Run(Part, Program, {"unpack", sMessage, sOut, "0", sLog}))
        Assert.Equal({"FilesCount=1", "f1=""" & Path.Combine(sOut, "mail.doc") & """"}, DataBlock(sLog))
    End Sub

    ''' <summary>
    ''' A message path that does not exist must give exit code 1, and the log must show
    ''' CloseHelperApp reporting failure.
    ''' </summary>
    <Fact>
    Public Sub UnpackMissingMessageFails()
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")

        Assert.Equal(1, Run(Part, Program, {"unpack", Path.Combine(sDir, "none.msg"), sDir, "1", sLog}))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", File.ReadAllText(sLog))
    End Sub

    ''' <summary>
    ''' One inbox message has a Status containing R, so it is read, and the other does not; with
    ''' flag 0 both are saved under their subjects, with flag 1 only the unread one.
    ''' </summary>
    <Fact>
    Public Sub DownloadSavesAllOrUnreadMessages()
        Dim sDir As String = NewFolder(), sInbox As String = Path.Combine(sDir, "inbox"), sLog As String = Path.Combine(sDir, "log.txt")
        Directory.CreateDirectory(sInbox)
        WriteMessage(sInbox, "1.eml", "Old news", "RO")
        WriteMessage(sInbox, "2.eml", "New news", "O")

        Dim sAll As String = Path.Combine(sDir, "all")
        Directory.CreateDirectory(sAll)
        Assert.Equal(0, Run(Part, Program, {"download", sAll, "0", sLog}, "OUTLOOK_STUB_INBOX", sInbox))
        Assert.Equal("FilesCount=2", DataBlock(sLog)(0))
        ' Names are sorted before comparing, since the save order follows how the stub lists the
        ' inbox folder.
        Assert.Equal({"New news.msg", "Old news.msg"}, Directory.GetFiles(sAll).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s))
        Assert.Contains("Subject: Old news", File.ReadAllText(Path.Combine(sAll, "Old news.msg")))

        File.Delete(sLog)
        Dim sUnread As String = Path.Combine(sDir, "unread")
        Directory.CreateDirectory(sUnread)
        Assert.Equal(0, Run(Part, Program, {"download", sUnread, "1", sLog}, "OUTLOOK_STUB_INBOX", sInbox))
        Assert.Equal({"FilesCount=1", "f1=""" & Path.Combine(sUnread, "New news.msg") & """"}, DataBlock(sLog))
    End Sub

    ' Unread only from a read inbox; a whole inbox into a folder that does not exist.
    <Theory>
    <InlineData("", "1")>
    <InlineData("none", "0")>
    Public Sub DownloadWithNothingSavedFailsAndQuitsOutlook(ByVal sOutFolder As String, ByVal sUnreadOnly As String)
        Dim sDir As String = NewFolder(), sInbox As String = Path.Combine(sDir, "inbox"), sLog As String = Path.Combine(sDir, "log.txt")
        Directory.CreateDirectory(sInbox)
        WriteMessage(sInbox, "1.eml", "Old news", "RO")

        ' With an empty name the output is the test folder itself and its only message is read, so
        ' nothing qualifies; with none the folder is missing and writing there fails inside the
        ' loop; both must give exit code 1.
        Assert.Equal(1, Run(Part, Program, {"download", Path.Combine(sDir, sOutFolder), sUnreadOnly, sLog}, "OUTLOOK_STUB_INBOX", sInbox))
        ' The OutlookQuit line shows the application is still quit after a failed or empty
        ' download.
        Assert.Contains("OutlookQuit() function succeed.", File.ReadAllText(sLog))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", File.ReadAllText(sLog))
    End Sub
End Class
