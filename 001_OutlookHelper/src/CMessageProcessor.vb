Imports System.Collections.Generic

Partial Class CMessageProcessor
    Inherits CCommon
    ''' <summary>
    ''' "Outlook.Application" COM server name string to use with "GetObject" and "CreateObject" functions
    ''' </summary>
    Private Const sOutlookServerName As String = "Outlook.Application"

    Public m_sMSGFile As String
    Public m_sOutFolder As String
    Public m_bSplitAttachment As Boolean = False
    Public m_bUnreadOnly As Boolean = False

    ''' <summary>
    ''' Filled in save order; Main writes it to the log as f1, f2 and so on after FilesCount.
    ''' </summary>
    Public m_saOutFilesList As New List(Of String)

    ''' <summary>
    '''     Handler called on COM server shutdown. Quits the given application instance and always returns 'True'.
    ''' </summary>
    Public Function OutlookQuit(ByVal x As Object) As Boolean

        ' Late bound, so this throws if x has no Quit.
        x.Quit()

        SpannedMsgToLog("OutlookQuit() function succeed.")
        Return True
    End Function
End Class
