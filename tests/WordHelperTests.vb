Imports System.IO
Imports Xunit

''' <summary>
''' Runs WordHelper under Mono on a ten-page document split by form feeds, and compares what it
''' writes with text that Pages builds in the same shape. Conversions are read back from the output
''' file, and prints from a file named after the printer in the folder given by
''' WORD_STUB_PRINTER_DIR.
''' </summary>
Public Class WordHelperTests
    Private Const Part As String = "003_WordHelper"
    Private Const Program As String = "WordHelper"
    Private Const FF As Char = ControlChars.FormFeed

    ' A ten-page document: "Page 1" to "Page 10", split by form feeds.
    Private Shared Function WriteDocument(ByVal sFolder As String) As String
        Dim sPath As String = Path.Combine(sFolder, "doc.txt")
        File.WriteAllText(sPath, String.Join(FF, Enumerable.Range(1, 10).Select(Function(n) "Page " & n)))
        Return sPath
    End Function

    Private Shared Function Pages(ByVal ParamArray nPages() As Integer) As String
        Return String.Join(FF, nPages.Select(Function(n) "Page " & n))
    End Function

    <Theory>
    <InlineData("")>
    <InlineData("convert doc.txt pdf 1 out.pdf 0")>
    <InlineData("fax doc.txt pdf 1 out.pdf 0 no")>
    Public Sub TooFewArgumentsOrUnknownActionFails(ByVal sArgs As String)
        Assert.Equal(1, Run(Part, Program, sArgs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    <Fact>
    Public Sub ConvertWritesOneFilePerRange()
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")

        ' The list 2-3,9- gives two ranges, 2 to 3 and 9 to the last page (10). Each range goes to
        ' its own file, the second with " 1" before the extension, and the log counts the four
        ' pages.
        Assert.Equal(0, Run(Part, Program, {"convert", WriteDocument(sDir), "pdf", "2-3,9-", Path.Combine(sDir, "out.pdf"), "0", sLog}))

        Assert.Equal("PDF" & vbLf & Pages(2, 3), File.ReadAllText(Path.Combine(sDir, "out.pdf")))
        Assert.Equal("PDF" & vbLf & Pages(9, 10), File.ReadAllText(Path.Combine(sDir, "out 1.pdf")))
        Assert.Equal({"PageCount=4"}, DataBlock(sLog))
    End Sub

    ''' <summary>
    ''' An open start such as -2 begins at page 1, a lone - means all ten pages, and the spaces
    ''' around 5 are accepted.
    ''' </summary>
    <Theory>
    <InlineData("pdf/a", "-2", "PDF/A", New Integer() {1, 2})>
    <InlineData("xps", "-", "XPS", New Integer() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10})>
    <InlineData("pdf", " 5 ", "PDF", New Integer() {5})>
    Public Sub ConvertFormatsAndOpenRanges(ByVal sFormat As String, ByVal sRange As String, ByVal sFormatLine As String, ByVal nPages() As Integer)
        Dim sDir As String = NewFolder(), sOut As String = Path.Combine(sDir, "out")

        ' Here the sixth argument is 1 rather than 0 and the output path has no extension, so a
        ' single file named out is read back.
        Assert.Equal(0, Run(Part, Program, {"convert", WriteDocument(sDir), sFormat, sRange, sOut, "1", "no"}))
        Assert.Equal(sFormatLine & vbLf & Pages(nPages), File.ReadAllText(sOut))
    End Sub

    ''' <summary>
    ''' Each case leaves no output file and a FAIL log: doc is not an accepted format, an empty
    ''' range names no page, and 11- starts past the tenth page.
    ''' </summary>
    <Theory>
    <InlineData("doc", "1-2")>
    <InlineData("pdf", "")>
    <InlineData("pdf", "11-")>
    Public Sub ConvertWithUnknownFormatOrNoPagesFails(ByVal sFormat As String, ByVal sRange As String)
        Dim sDir As String = NewFolder(), sOut As String = Path.Combine(sDir, "out.pdf"), sLog As String = Path.Combine(sDir, "log.txt")

        Assert.Equal(1, Run(Part, Program, {"convert", WriteDocument(sDir), sFormat, sRange, sOut, "0", sLog}))
        Assert.False(File.Exists(sOut))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", File.ReadAllText(sLog))
    End Sub

    ' Needs the CUPS queue "Office" with A4 paper (README).
    <Fact>
    Public Sub PrintSendsCollatedCopiesOfRangesToPrinter()
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")

        ' Two copies, collated by the 1, of pages 1-3 and 7-10, so Office.txt holds the seven
        ' pages once and then again, and the log counts 7 × 2 = 14.
        Assert.Equal(0, Run(Part, Program, {"print", WriteDocument(sDir), "Office", "2", "1", "1-3,7-", sLog}, "WORD_STUB_PRINTER_DIR", sDir))

        Assert.Equal(Pages(1, 2, 3, 7, 8, 9, 10, 1, 2, 3, 7, 8, 9, 10), File.ReadAllText(Path.Combine(sDir, "Office.txt")))
        Assert.Equal({"PageCount=14"}, DataBlock(sLog))
        Assert.Contains("twipsPaperWidth = 11909, twipsPaperHeight = 16834", File.ReadAllText(sLog))
    End Sub

    <Fact>
    Public Sub PrintRangeFromFirstPageUncollated()
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")

        ' With 0 the copies are not collated, so each page of -3 repeats twice in a row:
        ' 1,1,2,2,3,3, six pages in all.
        Assert.Equal(0, Run(Part, Program, {"print", WriteDocument(sDir), "Office", "2", "0", "-3", sLog}, "WORD_STUB_PRINTER_DIR", sDir))

        Assert.Equal(Pages(1, 1, 2, 2, 3, 3), File.ReadAllText(Path.Combine(sDir, "Office.txt")))
        Assert.Equal({"PageCount=6"}, DataBlock(sLog))
    End Sub

    <Fact>
    Public Sub PrintOnUnknownPrinterFails()
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")

        Assert.Equal(1, Run(Part, Program, {"print", WriteDocument(sDir), "NoSuchPrinter", "1", "1", "1-2", sLog}, "WORD_STUB_PRINTER_DIR", sDir))
        Assert.False(File.Exists(Path.Combine(sDir, "NoSuchPrinter.txt")))
    End Sub
End Class
