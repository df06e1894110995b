' Stand-in for Word (no COM here): CreateObject("Word.Application") finds this class by its full
' name. Only the members that CWordProcessor calls. A document is a text file whose pages are
' split by form-feed characters. A print job is written as text to a new file named after the
' printer, in the folder that the environment variable WORD_STUB_PRINTER_DIR names (the temp
' folder where unset).
Imports System.IO

Public Class Application
    Public Property Visible As Boolean = True
    Public Property DisplayAlerts As Integer
    Public Property FeatureInstall As Integer
    Public Property DisplayRecentFiles As Boolean
    Public Property DisplayDocumentInformationPanel As Boolean
    Public Property AutomationSecurity As Integer
    Public Property ActivePrinter As String = ""
    Public ReadOnly Property Version As String = "16.0"
    Public ReadOnly Property Options As New Options
    Public ReadOnly Property ActiveWindow As New Window
    Public ReadOnly Property Documents As Documents

    Public Sub New()
        Documents = New Documents(Me)
    End Sub

    ''' <summary>
    ''' Quit does nothing in this stub, while Word's Quit closes the application.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class Options
    Public Property UpdateFieldsAtPrint As Boolean
    Public Property UpdateLinksAtPrint As Boolean
    Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean
    Public Property BackgroundSave As Boolean
    Public Property SavePropertiesPrompt As Boolean
    Public Property DoNotPromptForConvert As Boolean
    Public Property PromptUpdateStyle As Boolean
    Public Property ConfirmConversions As Boolean
End Class

Public Class Window
    Public Property Visible As Boolean = True
End Class

Public Class Documents
    Private ReadOnly m_App As Application

    Public Sub New(ByVal App As Application)
        m_App = App
    End Sub

    Public Function OpenNoRepairDialog(ByVal FileName As String, Optional ConfirmConversions As Object = Nothing,
            Optional [ReadOnly] As Object = Nothing, Optional AddToRecentFiles As Object = Nothing,
            Optional PasswordDocument As Object = Nothing, Optional PasswordTemplate As Object = Nothing,
            Optional Revert As Object = Nothing, Optional WritePasswordDocument As Object = Nothing,
            Optional WritePasswordTemplate As Object = Nothing, Optional Format As Object = Nothing,
            Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing,
            Optional OpenAndRepair As Object = Nothing, Optional DocumentDirection As Object = Nothing,
            Optional NoEncodingDialog As Object = Nothing, Optional XMLTransform As Object = Nothing) As Document
        ' Every argument but the file name is ignored here, whereas Word applies them, such as
        ' read-only or password opening.
        Return Open(FileName)
    End Function

    Public Function Open(ByVal FileName As String, Optional ConfirmConversions As Object = Nothing,
            Optional [ReadOnly] As Object = Nothing) As Document
        Return New Document(m_App, File.ReadAllText(FileName))
    End Function
End Class

Public Class Document
    Private ReadOnly m_sPages() As String

    Public ReadOnly Property Application As Application
    Public Property Saved As Boolean = True
    Public Property ShowGrammaticalErrors As Boolean
    Public Property ShowSpellingErrors As Boolean

    Public Sub New(ByVal App As Application, ByVal sText As String)
        Application = App
        m_sPages = sText.Split(ControlChars.FormFeed)
    End Sub

    Public Sub Activate()
    End Sub

    Public Sub SaveAs(ByVal FileName As String)
        File.WriteAllText(FileName, String.Join(ControlChars.FormFeed, m_sPages))
    End Sub

    ''' <summary>
    ''' Close does nothing in this stub, while Word closes the document and saves it first when
    ''' SaveChanges asks.
    ''' </summary>
    Public Sub Close(Optional SaveChanges As Object = Nothing)
    End Sub

    ' 2 is wdStatisticPages, the only statistic asked for.
    Public Function ComputeStatistics(ByVal Statistic As Integer) As Integer
        ' The Statistic argument is ignored and the page count is always returned, whereas Word
        ' returns the statistic asked for.
        Return m_sPages.Length
    End Function

    ' Pages 1-based, From to To, those past the document left out.
    Private Function PagesOf(ByVal nFrom As Integer, ByVal nTo As Integer) As List(Of String)
        Dim Pages As New List(Of String)
        For n As Integer = Math.Max(1, nFrom) To Math.Min(nTo, m_sPages.Length)
            Pages.Add(m_sPages(n - 1))
        Next
        Return Pages
    End Function

    ' Range 0 prints the whole document, 4 the pages of the Pages text, such as "1-3,7-10".
    Public Sub PrintOut(Optional Background As Object = Nothing, Optional Append As Object = Nothing,
            Optional Range As Object = 0, Optional OutputFileName As Object = Nothing,
            Optional From As Object = Nothing, Optional [To] As Object = Nothing,
            Optional Item As Object = Nothing, Optional Copies As Object = 1, Optional Pages As Object = "",
            Optional PageType As Object = Nothing, Optional PrintToFile As Object = Nothing,
            Optional Collate As Object = True, Optional FileName As Object = Nothing,
            Optional ActivePrinterMacGX As Object = Nothing, Optional ManualDuplexPrint As Object = Nothing,
            Optional PrintZoomColumn As Object = Nothing, Optional PrintZoomRow As Object = Nothing,
            Optional PrintZoomPaperWidth As Object = Nothing, Optional PrintZoomPaperHeight As Object = Nothing)
        Dim sPages As New List(Of String)
        ' Print ranges other than 0 and 4 throw here, while Word also prints others, such as the
        ' current page or From to To.
        If CInt(Range) = 0 Then
            sPages.AddRange(m_sPages)
        ElseIf CInt(Range) = 4 Then
            For Each sItem As String In CStr(Pages).Split(","c)
                Dim sBounds() As String = sItem.Split("-"c)
                sPages.AddRange(PagesOf(CInt(sBounds(0)), CInt(sBounds(sBounds.Length - 1))))
            Next
        Else
            Throw New ArgumentException("Unsupported print range " & CStr(Range) & ".")
        End If

        Dim Job As New List(Of String)
        If CBool(Collate) Then
            For c As Integer = 1 To CInt(Copies)
                Job.AddRange(sPages)
            Next
        Else
            For Each sPage As String In sPages
                For c As Integer = 1 To CInt(Copies)
                    Job.Add(sPage)
                Next
            Next
        End If

        Dim sFolder As String = If(Environment.GetEnvironmentVariable("WORD_STUB_PRINTER_DIR"), Path.GetTempPath())
        Dim sJobFile As String = Path.Combine(sFolder, Application.ActivePrinter & ".txt")
        Dim i As Integer = 1
        While File.Exists(sJobFile)
            sJobFile = Path.Combine(sFolder, Application.ActivePrinter & " " & i & ".txt")
            i += 1
        End While
        File.WriteAllText(sJobFile, String.Join(ControlChars.FormFeed, Job))
    End Sub

    ' ExportFormat 17 is PDF (PDF/A where UseISO19005_1 is True), 18 is XPS.
    Public Sub ExportAsFixedFormat(ByVal OutputFileName As String, ByVal ExportFormat As Integer,
            Optional OpenAfterExport As Object = Nothing, Optional OptimizeFor As Object = Nothing,
            Optional Range As Object = Nothing, Optional From As Object = 1, Optional [To] As Object = 1,
            Optional Item As Object = Nothing, Optional IncludeDocProps As Object = Nothing,
            Optional KeepIRM As Object = Nothing, Optional CreateBookmarks As Object = Nothing,
            Optional DocStructureTags As Object = Nothing, Optional BitmapMissingFonts As Object = Nothing,
            Optional UseISO19005_1 As Object = False)
        ' Range is ignored here and From and To default to 1, so only page 1 is written unless
        ' both are given, whereas Word exports the whole document by default.
        Dim sFormat As String
        If ExportFormat = 17 Then
            sFormat = If(CBool(UseISO19005_1), "PDF/A", "PDF")
        ElseIf ExportFormat = 18 Then
            sFormat = "XPS"
        Else
            Throw New ArgumentException("The value is out of range: ExportFormat " & ExportFormat & ".")
        End If
        File.WriteAllText(OutputFileName, sFormat & vbLf & String.Join(ControlChars.FormFeed, PagesOf(CInt(From), CInt([To]))))
    End Sub
End Class
