Imports System.IO
Imports Xunit

''' <summary>
''' Checks that WBHelper exits with code 1 for too few arguments, an unknown action, a missing page
''' or zero copies, and that a failed print logs the FAIL close call.
''' </summary>
Public Class WBHelperTests
    Private Const Part As String = "002_WBHelper"
    Private Const Program As String = "WBHelper"

    <Theory>
    <InlineData("")>
    <InlineData("print page.html Office 1")>
    <InlineData("fax page.html Office 1 no")>
    Public Sub TooFewArgumentsOrUnknownActionFails(ByVal sArgs As String)
        ' An empty string yields no arguments at all, since the split drops empty entries.
        Assert.Equal(1, Run(Part, Program, sArgs.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)))
    End Sub

    <Theory>
    <InlineData("none.html", "1")>
    <InlineData("page.html", "0")>
    Public Sub PrintOfMissingFileOrNoCopiesFails(ByVal sFile As String, ByVal sCopies As String)
        Dim sDir As String = NewFolder(), sLog As String = Path.Combine(sDir, "log.txt")
        File.WriteAllText(Path.Combine(sDir, "page.html"), "<html><body>Page</body></html>")

        Assert.Equal(1, Run(Part, Program, {"print", Path.Combine(sDir, sFile), "Office", sCopies, sLog}))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", File.ReadAllText(sLog))
    End Sub
End Class
