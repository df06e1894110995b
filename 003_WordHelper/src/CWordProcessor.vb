''' <summary>
''' Drives Microsoft Word through late-bound COM to print or export one document as the command line
''' asks. WordHelperLoadCMD must run first: it stores the action and its arguments in the public
''' fields. ProcessWordFile then reads those fields, opens a temporary working copy of the document,
''' and dispatches to PrintWordFile or ConvertWordFile by the stored action. ConvertWordFile calls
''' ExportWordFile once per page range. Both paths clamp each range from m_PagesRange to the
''' document's page count and add to m_ProcessedPagesCounter. The early exits and the normal end
''' remove the working copy, and those reached after Word is obtained also release it.
''' </summary>
Friend Class CWordProcessor
    Inherits CCommon
    ''' <summary>
    ''' Numeric values of Word enumeration members, needed because Word is reached only through
    ''' untyped Object variables, so the library's named constants are not available at compile
    ''' time.
    ''' </summary>
    Private Const wdPrintRangeOfPages As Integer = 4
    Private Const wdStatisticPages As Integer = 2
    Private Const wdAlertsNone As Integer = 0
    Private Const wdDoNotSaveChanges As Integer = 0
    Private Const wdPrintAllDocument As Integer = 0
    Private Const wdExportFormatPDF As Integer = 17
    Private Const wdExportFormatXPS As Integer = 18
    Private Const wdExportOptimizeForPrint As Integer = 0
    Private Const wdExportFromTo As Integer = 3
    Private Const wdExportDocumentWithMarkup As Integer = 7
    Private Const wdExportCreateWordBookmarks As Integer = 2
    Private Const wdExportDocumentContent As Integer = 0

    ''' <summary>
    ''' Print settings filled by WordHelperLoadCMD for the print action; m_nCopiesToPrint stays 0
    ''' unless loaded, and PrintWordFile refuses any value below 1.
    ''' </summary>
    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    Public m_bCollatePrintedCopies As Boolean
    ''' <summary>
    ''' Convert settings; m_sOutputFMT is lower-cased on load so ExportWordFile can compare it
    ''' directly with "pdf", "pdf/a" and "xps".
    ''' </summary>
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    Public m_bOverwriteExistingFile As Boolean = False

    Public m_sDocFile As String
    ''' <summary>
    ''' Receives the page-range argument for either action; the print and convert paths read each
    ''' item's nFirst and nLast, raising the first page to at least 1 and replacing a negative or
    ''' too-large last page with the document's page count.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection

    ''' <summary>
    ''' Element 0 of GetCommandLineArgs is the program path, so either action needs seven further
    ''' arguments (indexes 1 to 7), which is why nRequired is 8. The result is True only for a
    ''' recognised action with enough arguments; an unknown action leaves it False.
    ''' </summary>
    Public Function WordHelperLoadCMD() As Boolean
        WordHelperLoadCMD = False
        Dim CmdLine() As String
        Dim nRequired As Integer

        CmdLine = Environment.GetCommandLineArgs()

        ' Try set default log path if not sended
        SetLogFilePath("no")

        If CmdLine.Length < 2 Then
            ' To process not enough arguments error we must access at least CmdLine.GetValue(0) and CmdLine.GetValue(1)
            MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error!")
            Exit Function ' Not enough quantity of arguments detected
        Else
            ' Load main arguments
            m_sHelperAction = CmdLine.GetValue(1).ToString.ToLower

            ' Print layout: index 2 document, 3 printer name, 4 copies, 5 collate flag, 6 page
            ' ranges, 7 log path.
            If m_sHelperAction = m_sPRINT Then
                nRequired = 8
                If CmdLine.Length < nRequired Then
                    MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & CmdLine.Length & " of " & nRequired & ".")
                    Exit Function ' Not enough quantity of arguments detected
                End If

                m_sDocFile = CType(CmdLine.GetValue(2), String)
                m_sPrinterName = CType(CmdLine.GetValue(3), String)
                m_nCopiesToPrint = Convert.ToInt32(CmdLine.GetValue(4))
                ' The flag is read as an integer first, so "0" gives False and any other number
                ' True; a non-numeric value makes Convert.ToInt32 throw, and nothing in this
                ' method catches it.
                m_bCollatePrintedCopies = Convert.ToBoolean(Convert.ToInt32(CmdLine.GetValue(5)))
                m_PagesRange.Add(CType(CmdLine.GetValue(6), String))
                SetLogFilePath(CmdLine.GetValue(7).ToString.ToLower)
                WordHelperLoadCMD = True

            ElseIf m_sHelperAction = m_sCONVERT Then
                nRequired = 8
                If CmdLine.Length < nRequired Then
                    MsgToConsole("WordHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & CmdLine.Length & " of " & nRequired & ".")
                    Exit Function ' Not enough quantity of arguments detected
                End If

                m_sDocFile = CType(CmdLine.GetValue(2), String)
                m_sOutputFMT = CmdLine.GetValue(3).ToLower
                m_PagesRange.Add(CType(CmdLine.GetValue(4), String))
                m_sOutputFilePath = CType(CmdLine.GetValue(5), String)
                m_bOverwriteExistingFile = Convert.ToBoolean(Convert.ToInt32(CmdLine.GetValue(6)))
                SetLogFilePath(CmdLine.GetValue(7).ToString.ToLower)
                WordHelperLoadCMD = True
            End If
        End If
        SpannedMsgToLog("WordHelperLoadCMD() succeed.")
    End Function ' WordHelperLoadCMD  

    ''' <summary>
    ''' Calls Quit on the object it is given; ProcessWordFile hands this method to
    ''' GetCOMServerObject through AddressOf.
    ''' </summary>
    Public Function WordQuit(ByVal x As Object) As Boolean
        x.Quit()

        SpannedMsgToLog("WordQuit() function succeed.")
        Return True
    End Function ' WordQuit 

    ''' <summary>
    ''' Turns an activation exception into a False result, so the retry loop in ProcessWordFile can
    ''' call it repeatedly without its own handler.
    ''' </summary>
    Public Function ActivateDOC(ByRef WordDoc As Object) As Boolean
        Try
            SpannedMsgToLog("ActivateDOC(): try activate the document.")
            WordDoc.Activate()
        Catch x As Exception
            SpannedMsgToLog("ActivateDOC(): document activation failed! Exception message: '" & x.Message & "'.")
            Return False
        End Try

        SpannedMsgToLog("ActivateDOC() succed.")
        Return True
    End Function ' ActivateDOC 

    ''' <summary>
    ''' Returns the result of PrintWordFile or ConvertWordFile, or False when the file is missing or
    ''' unreadable, Word cannot be obtained, the document cannot be opened, activation keeps
    ''' failing, or the action is unknown. The source file is never opened; all work is done on the
    ''' working copy.
    ''' </summary>
    Public Function ProcessWordFile() As Boolean
        ProcessWordFile = False
        SpannedMsgToLog("ProcessWordFile(): Attempt to process document file '" & m_sDocFile & "'.")
        If Not IsFileExists(m_sDocFile) Then
            SpannedMsgToLog("ProcessWordFile(): Unable to find file '" & m_sDocFile & "'.")
            Exit Function
        End If

        Dim sWorkingDocCopy As String
        ' Word opens and re-saves only this copy, and every exit below removes it with RemoveFile.
        sWorkingDocCopy = GetProcessableDocumentFile(m_sDocFile, "WordHelper")

        If Not CanReadTheFile(sWorkingDocCopy) Then
            SpannedMsgToLog("ProcessWordFile(): Unable to read from file '" & sWorkingDocCopy & "'.")
            RemoveFile(sWorkingDocCopy)
            Exit Function
        End If

        ' Declared without a type, so both are Object and each Word member used below is resolved
        ' at run time.
        Dim WordApp, WordDoc

        Try
            WordApp = GetCOMServerObject("Word.Application", AddressOf WordQuit)
        Catch x As Exception
            SpannedMsgToLog("ProcessWordFile(): 'Word.Application' instance creation failed! Exception message: '" & x.Message & "'.")
            RemoveFile(sWorkingDocCopy)
            Exit Function
        End Try

        ' Set up Word application property
        Try
            ' Application settings are changed only when GetCOMServerCreationStatus reports
            ' nCreateObject; in any other case the instance's settings are left as they are.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                WordApp.Visible = False
                WordApp.DisplayAlerts = wdAlertsNone

                ' A missing Word feature is not installed on demand.
                WordApp.FeatureInstall = msoFeatureInstallNone

                ' Remove document from recent files list
                WordApp.DisplayRecentFiles = False

                ' Disable various Microsoft Office 2010 panels
                WordApp.DisplayDocumentInformationPanel = False

                ' Disable MS Word macses
                WordApp.AutomationSecurity = msoAutomationSecurityForceDisable

                ' Disable update fields and links feature at document print
                With WordApp.Options
                    .UpdateFieldsAtPrint = False
                    .UpdateLinksAtPrint = False

                    ' Disable messages
                    .WarnBeforeSavingPrintingSendingMarkup = False
                    .BackgroundSave = True
                    .SavePropertiesPrompt = False
                    .DoNotPromptForConvert = True
                    .PromptUpdateStyle = False
                    .ConfirmConversions = False
                End With

            End If
        Catch x As Exception
            ' A failure while applying settings is only logged; processing goes on with whatever
            ' settings were applied before the exception.
            SpannedMsgToLog("ProcessWordFile(): FAIL in changing application visibility. Exception message: '" & x.Message & "'.")
        End Try

        Try
            SpannedMsgToLog("ProcessWordFile(): Attempt to open file '" & sWorkingDocCopy & "'.")
            ' Positional Word arguments: ConfirmConversions False, ReadOnly True, AddToRecentFiles
            ' False, Visible False, OpenAndRepair True, NoEncodingDialog True.
            WordDoc = WordApp.Documents.OpenNoRepairDialog(sWorkingDocCopy, False, True, False, , , , , , , , False, True, , True, )
        Catch x As Exception
            Try
                SpannedMsgToLog("ProcessWordFile(): OpenNoRepairDialog() failed! Exception message: '" & x.Message & "'. Try use Open() method.")
                ' Fallback opens the file read-only with the plain Open method; if that also
                ' fails, Word is released and the copy deleted before returning False.
                WordDoc = WordApp.Documents.Open(sWorkingDocCopy, , 1)
            Catch ex As Exception
                SpannedMsgToLog("ProcessWordFile(): '" & sWorkingDocCopy & "' file loading failed! Exception message: '" & ex.Message & "'.")
                ReleaseCOMServerObject()
                RemoveFile(sWorkingDocCopy)
                Exit Function
            End Try
        End Try

        ' Work with opened word document
        Try
            ' With no document, this whole block is skipped, and the close step below throws on
            ' Nothing and only logs the exception.
            If WordDoc IsNot Nothing Then
                Dim nVersion As Object
                Dim sFileName As String
                SpannedMsgToLog("ProcessWordFile(): Document is loaded: '" & sWorkingDocCopy & "'.")

                ' Repeats until activation succeeds, pausing 2 seconds between attempts and
                ' reading the application's Version each time. After 10 failed attempts the job
                ' fails, and the document is closed and Word released below.
                Dim nAttempts As Integer = 0
                While Not ActivateDOC(WordDoc)
                    nAttempts += 1
                    If nAttempts = 10 Then Exit Try
                    nVersion = WordApp.Version
                    Threading.Thread.Sleep(2000)
                End While

                ' Save atempt sending file to output directory
                sFileName = CreateUniqueFileName(sWorkingDocCopy)
                ' Round trip through Word: save under a unique name, reopen that file and save it
                ' back over the working-copy path, then delete the unique file. The document
                ' finally reopened below is therefore one that Word itself has written, and the
                ' working-copy path still names it for the final RemoveFile.
                WordDoc.SaveAs(sFileName)
                WordDoc.Close(wdDoNotSaveChanges)

                RemoveFile(sWorkingDocCopy) ' Remove working doc file copy to do not spawn not deleted working file diplicates in %temp% on mailfunction

                WordDoc = WordApp.Documents.Open(sFileName, , 1)
                WordDoc.SaveAs(sWorkingDocCopy)
                WordDoc.Close(wdDoNotSaveChanges)
                RemoveFile(sFileName)

                WordDoc = WordApp.Documents.Open(sWorkingDocCopy, , 1)

                ' The window and the proofing marks are hidden on the reopened document, since
                ' this reopened instance is the one printed or exported.
                WordApp.ActiveWindow.Visible = False
                WordDoc.ShowGrammaticalErrors = False
                WordDoc.ShowSpellingErrors = False
                ' Marks the document unchanged, so the property changes just made do not count as
                ' edits when it is closed.
                WordDoc.Saved = True
                If m_sHelperAction = m_sPRINT Then
                    ProcessWordFile = PrintWordFile(WordDoc)
                ElseIf m_sHelperAction = m_sCONVERT Then
                    ProcessWordFile = ConvertWordFile(WordDoc)
                Else
                    SpannedMsgToLog("ProcessWordFile() error: Invalid action name: '" & m_sHelperAction & "'!")
                End If
            End If
        Catch x As Exception
            SpannedMsgToLog("ProcessWordFile(): failed attempt in accessing to Word document! Exception message: '" & x.Message & "'.")
        End Try

        ' Close Microsoft Word Document
        Try
            SpannedMsgToLog("ProcessWordFile(): try close Word document.")
            ' Reached after success, after a caught failure and after Exit Try from the activation
            ' loop, so the document is closed without saving in each of these cases.
            WordDoc.Saved = True
            WordDoc.Close(wdDoNotSaveChanges)
            ' Drops the runtime callable wrapper's reference count to zero so the document object
            ' is freed at once and not at garbage collection.
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(WordDoc)
        Catch x As Exception
            SpannedMsgToLog("ProcessWordFile(): Word document closing failed! Exception message: '" & x.Message & "'.")
        End Try

        ' Word is released only after the document is closed, and the working copy is deleted
        ' last, once Word no longer holds it open.
        ReleaseCOMServerObject()

        ' Remove working doc file copy and exit function
        RemoveFile(sWorkingDocCopy)
        Exit Function
    End Function ' ProcessWordFile  

    ''' <summary>
    ''' Selects the printer, reads its paper size, builds one Word page string from all ranges, and
    ''' prints it in a single PrintOut call; any failing step logs and returns False.
    ''' </summary>
    Private Function PrintWordFile(ByRef WordDoc As Object) As Boolean
        PrintWordFile = False
        Dim twipsPaperWidth As Integer = 0
        Dim twipsPaperHeight As Integer = 0

        If m_nCopiesToPrint < 1 Then
            SpannedMsgToLog(" PrintWordFile() failed: m_nCopiesToPrint = " & m_nCopiesToPrint)
            Exit Function
        End If

        Try
            ' Setting ActivePrinter changes Word's printer for the application; an unknown printer
            ' name throws here and ends the print job.
            WordDoc.Application.ActivePrinter = m_sPrinterName
            SpannedMsgToLog(" PrintWordFile(): New ActivePrinter value is: '" + WordDoc.Application.ActivePrinter + "'.")
        Catch x As Exception
            SpannedMsgToLog(" PrintWordFile(): ActivePrinter value changing failed! Exception message = '" & x.Message & "'.")
            Exit Function
        End Try

        Try
            Dim PrinterInfo As New CPrinterInfo
            ' The selected paper width and height are converted by InchesToTwips and later passed
            ' to PrintOut as its zoom paper size.
            twipsPaperWidth = PrinterInfo.InchesToTwips(PrinterInfo.GetSelectedPaperWidth(m_sPrinterName))
            twipsPaperHeight = PrinterInfo.InchesToTwips(PrinterInfo.GetSelectedPaperHeight(m_sPrinterName))
            SpannedMsgToLog(" PrintWordFile(): twipsPaperWidth = " & twipsPaperWidth & ", twipsPaperHeight = " & twipsPaperHeight)
        Catch x As Exception
            SpannedMsgToLog(" PrintWordFile(): Twips page size request failed! Exception message = '" & x.Message & "'.")
            Exit Function
        End Try

        Try
            Dim strPages As String = ""
            Dim nRangesQTY As Integer
            Dim nRangeStart As Integer
            Dim nRangeEnd As Integer

            nRangesQTY = m_PagesRange.GetItemsQuantity
            If nRangesQTY > 0 Then

                ' Get number of available pages
                Dim nPagesAvailable As Integer = WordDoc.ComputeStatistics(wdStatisticPages)
                Dim nRange As Integer = wdPrintRangeOfPages

                For nSequence As Integer = 0 To nRangesQTY - 1
                    ' Range processing
                    nRangeStart = Maximum(1, m_PagesRange.GetItem(nSequence).nFirst)
                    nRangeEnd = m_PagesRange.GetItem(nSequence).nLast

                    ' A range starting past the last page stops the loop; ranges already gathered
                    ' are still printed, and later ones are dropped.
                    If nRangeStart > nPagesAvailable Then
                        SpannedMsgToLog(" PrintWordFile(): Pages range '" & nRangeStart & "-" & nRangeEnd & "' is out of the document!")
                        Exit For
                    End If

                    If nRangeEnd < 0 Or nRangeEnd > nPagesAvailable Then
                        nRangeEnd = nPagesAvailable
                    End If

                    ' Example for a 10-page document with ranges 0-3, 5-5 and 8 to -1: starts
                    ' become 1, 5 and 8, the last end becomes 10, and strPages is "1-3,5,8-10".
                    If strPages.Length <> 0 Then strPages += ","
                    If nRangeStart = nRangeEnd Then
                        strPages += CStr(nRangeStart)
                    Else
                        strPages += CStr(nRangeStart) & "-" & CStr(nRangeEnd)
                    End If

                    ' Once any range covers page 1 through the last page, the range type stays
                    ' wdPrintAllDocument for the call, though strPages is still passed.
                    If nRangeStart = 1 And nRangeEnd = nPagesAvailable Then nRange = wdPrintAllDocument
                    ' The counter adds pages times copies; in the example with 2 copies that is (3
                    ' + 1 + 3) * 2 = 14.
                    m_ProcessedPagesCounter += (nRangeEnd - nRangeStart + 1) * m_nCopiesToPrint
                Next nSequence

                SpannedMsgToLog(" PrintWordFile(): try call PrintOut( False, , " & nRange & ", , , , , " & m_nCopiesToPrint & ", '" & strPages & "', , , " & m_bCollatePrintedCopies & ", , , 1, 1, " & twipsPaperWidth & ", " & twipsPaperHeight & " )")
                ' Background is False, so Word prints synchronously before returning. Copies, the
                ' page string and collation come from the loaded fields, and both zoom rows and
                ' columns are 1.
                WordDoc.PrintOut(False, , nRange, , , , , m_nCopiesToPrint, strPages, , , m_bCollatePrintedCopies, , , 1, 1, twipsPaperWidth, twipsPaperHeight)

                PrintWordFile = True
                SpannedMsgToLog(" PrintWordFile(): PrintOut succeed")
            Else
                SpannedMsgToLog(" PrintWordFile(): Document printing failed! No page ranges to print!")
            End If

        Catch x As Exception
            PrintWordFile = False
            SpannedMsgToLog(" PrintWordFile(): Document printing failed! Exception message = '" & x.Message & "'.")
        End Try

    End Function ' PrintWordFile

    ''' <summary>
    ''' Exports each page range to its own ExportWordFile call and returns True if at least one
    ''' export succeeded; a failed export is only logged and the loop continues.
    ''' </summary>
    Private Function ConvertWordFile(ByRef WordDoc As Object) As Boolean
        Dim i As Integer, nFirstPage As Integer, nLastPage As Integer, nRanges As Integer

        ConvertWordFile = False

        Try
            ' ###########################
            ' Setting up a range of pages
            ' ###########################

            nRanges = m_PagesRange.GetItemsQuantity
            If nRanges > 0 Then

                ' Get number of pages
                Dim nPagesAvailable As Integer = WordDoc.ComputeStatistics(wdStatisticPages)
                For i = 0 To (nRanges - 1)
                    ' range processing
                    nFirstPage = Maximum(1, m_PagesRange.GetItem(i).nFirst)
                    nLastPage = m_PagesRange.GetItem(i).nLast

                    ' Exit Try leaves the loop, so earlier exports and their result stand and
                    ' later ranges are not exported.
                    If nFirstPage > nPagesAvailable Then
                        SpannedMsgToLog(" ConvertWordFile(): Slides range '" & nFirstPage & "-" & nLastPage & "' is out of the document!")
                        Exit Try
                    End If
                    If nLastPage < 0 Or nLastPage > nPagesAvailable Then nLastPage = nPagesAvailable

                    SpannedMsgToLog(" ConvertWordFile(): try call ExportWordFile()")
                    If ExportWordFile(WordDoc, nFirstPage, nLastPage) = True Then
                        ConvertWordFile = True
                        ' Only pages actually exported are counted, without any copies factor; a
                        ' 3-to-7 range adds 5.
                        m_ProcessedPagesCounter = m_ProcessedPagesCounter + (nLastPage - nFirstPage + 1)
                        SpannedMsgToLog(" ConvertWordFile(): ExportWordFile() succeed")
                    Else
                        SpannedMsgToLog(" ConvertWordFile(): ExportWordFile() failed!")
                    End If
                Next i

            Else
                SpannedMsgToLog(" ConvertWordFile(): Document converting failed! No page ranges to convert!")
            End If

        Catch x As Exception
            ConvertWordFile = False
            SpannedMsgToLog(" ConvertWordFile(): Document converting failed! Exception message = '" & x.Message & "'.")
        End Try

    End Function ' ConvertWordFile  

    ''' <summary>
    ''' Maps m_sOutputFMT to a Word export format and writes pages nStart to nEnd of the document to
    ''' the output path, returning True only when ExportAsFixedFormat returns without throwing.
    ''' </summary>
    Private Function ExportWordFile(ByRef WordDoc As Object, ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean
        Dim nOutputDocFMT As Integer
        Dim bUseISO19005_1 As Boolean = False
        Dim bExportResult As Boolean = False

        ExportWordFile = False

        Dim sExportedFilePath As String = m_sOutputFilePath

        If m_sOutputFMT = "pdf" Then
            nOutputDocFMT = wdExportFormatPDF
        ElseIf m_sOutputFMT = "pdf/a" Then
            nOutputDocFMT = wdExportFormatPDF
            bUseISO19005_1 = True
        ElseIf m_sOutputFMT = "xps" Then
            nOutputDocFMT = wdExportFormatXPS
        End If

        ' Without the overwrite flag, CreateUniqueFileName chooses the path, so an existing file
        ' at m_sOutputFilePath is kept and not replaced.
        If m_bOverwriteExistingFile = False Then
            sExportedFilePath = CreateUniqueFileName(sExportedFilePath)
        End If

        Try
            SpannedMsgToLog(" ExportWordFile(): try call ExportAsFixedFormat('" & sExportedFilePath & "', " & nOutputDocFMT & ", False ," & wdExportOptimizeForPrint & ", " & wdExportFromTo & ", " & nStart & ", " & nEnd & ", " & wdExportDocumentWithMarkup & ", True, True, " & wdExportCreateWordBookmarks & ", True, True, " & bUseISO19005_1 & ")")
            ' Positional Word arguments: OpenAfterExport False, optimize for print, export the
            ' From-To page range, export content only, include document properties, keep IRM,
            ' create bookmarks from Word bookmarks, add structure tags, bitmap missing fonts, then
            ' the ISO 19005-1 flag.
            WordDoc.ExportAsFixedFormat(sExportedFilePath, nOutputDocFMT, False, wdExportOptimizeForPrint, wdExportFromTo, nStart, nEnd, wdExportDocumentContent, True, True, wdExportCreateWordBookmarks, True, True, bUseISO19005_1)
            bExportResult = True
        Catch x As Exception
            SpannedMsgToLog("  ExportWordFile(): Document export attempt failed!' Exception message = '" & x.Message & "'.")
            Exit Function
        End Try

        If bExportResult Then
            SpannedMsgToLog("  ExportWordFile(): Document is exported to '" & sExportedFilePath & "'.")
        Else
            SpannedMsgToLog("  ExportWordFile(): Document export attempt failed!'")
        End If

        Return bExportResult

    End Function ' ExportWordFile 

End Class
