' Prints a web page or local HTML file through a hidden WebBrowser and then exits. Form1_Load
' first parses the command line and then navigates to the document. When loading completes, the
' requested printer is made the default and the first copy printed. A one-second timer then counts
' a copy per tick, reprints until the count is met, restores the previous default printer and
' closes the helper.
Option Explicit On 
Option Strict On 

Public Class Form1

    Private m_WebBrowserForPrinting As New System.Windows.Forms.WebBrowser
    Private m_Helper As New CWebPageProcessor
    Private m_pi As New CPrinterInfo
    Private m_sOldDefaultPrinterName As String = ""
    ''' <summary>
    ''' Kept in a field so the timer stays referenced while it keeps ticking.
    ''' </summary>
    Private m_PrintingDoneTimer As System.Threading.Timer

    Public Function OpenWebFile() As Boolean
        Try
            Dim uri As System.Uri
            m_Helper.SpannedMsgToLog(" OpenWebFile(): attempt to open '" + m_Helper.m_sDocumentFile + "'")
            ' The Uri constructor throws on a relative or malformed path, and the Catch below
            ' turns that into False.
            uri = New System.Uri(m_Helper.m_sDocumentFile)
            ' Only file URIs are checked for readability; web addresses go straight to Navigate.
            If uri.IsFile And (Not m_Helper.CanReadTheFile(uri.LocalPath)) Then
                m_Helper.SpannedMsgToLog("ProcessWebFile(): Unable to read from file '" + uri.LocalPath + "'.")
                Return (False)
            End If
            ' Attached before Navigate so the completion event cannot be missed.
            AddHandler m_WebBrowserForPrinting.DocumentCompleted, AddressOf Me.OnURLIsLoaded
            m_WebBrowserForPrinting.Navigate(uri)
            Return (True)
        Catch ex As Exception
            m_Helper.SpannedMsgToLog(" OpenWebFile() failed. Exception message: '" + ex.Message + "'")
        End Try
        Return (False)
    End Function

    Public Function ProcessWebFile() As Boolean
        Dim bResult As Boolean = False
        ' Any action other than print leaves bResult False.
        Select Case m_Helper.m_sHelperAction
            Case m_Helper.m_sPRINT
                bResult = OpenWebFile()
        End Select
        If bResult Then
            m_Helper.SpannedMsgToLog(" ProcessWebFile() succeed")
        Else
            m_Helper.SpannedMsgToLog(" ProcessWebFile() failed!")
        End If
        Return (bResult)
    End Function

    ' WebBrowser.Print prints on the default printer, so the requested printer is made the
    ' default for the first copy; the timer then calls OnPrintingDone once a copy.
    Private Sub OnURLIsLoaded(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs)
        m_Helper.SpannedMsgToLog(" OnURLIsLoaded() entry point.")
        ' Saved here so OnPrintingDone can put it back after the last copy.
        m_sOldDefaultPrinterName = m_pi.GetDefaultPrinterName()
        m_pi.SetDefaultPrinter(m_Helper.m_sPrinterName)
        m_WebBrowserForPrinting.Print()
        ' With 3 copies: print on load, tick 1 counts 1 and prints, tick 2 counts 2 and prints,
        ' tick 3 counts 3 and closes, so three prints in total.
        m_PrintingDoneTimer = New System.Threading.Timer(AddressOf OnPrintingDone, Nothing, 1000, 1000)
    End Sub

    ' Introduces in order not to loos the call back reference
    Private Sub OnPrintingDone(ByVal obj As Object)
        ' Runs on a thread-pool thread, not the form's UI thread.
        m_Helper.SpannedMsgToLog(" OnPrintingDone() entry point.")
        m_Helper.m_nPrintedCopies += 1
        m_Helper.m_ProcessedPagesCounter += 1
        If m_Helper.m_nPrintedCopies < m_Helper.m_nCopiesToPrint Then
            Me.m_WebBrowserForPrinting.Print()
            Return
        End If
        ' Restores the saved default even when it was already the requested printer.
        m_pi.SetDefaultPrinter(m_sOldDefaultPrinterName)
        m_Helper.CloseHelperApp(True)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not m_Helper.WPHelperLoadCMD() Then
            m_Helper.CloseHelperApp(False)
        End If
        If Not ProcessWebFile() Then
            m_Helper.CloseHelperApp(False)
        End If
    End Sub

End Class
