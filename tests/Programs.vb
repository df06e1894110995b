Imports System.IO

''' <summary>
''' Runs a built helper under Mono, as its callers do, and reads what it leaves.
''' </summary>
Module Programs
    ' The tests' own build is tests/bin/(Configuration)/net48; each helper's is (part)/src/bin/(Configuration)/net48.
    Private ReadOnly TestBin As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c))

    Function Run(ByVal sPart As String, ByVal sProgram As String, ByVal sArgs() As String,
                 Optional ByVal sEnvName As String = Nothing, Optional ByVal sEnvValue As String = Nothing) As Integer
        Dim sExe As String = Path.Combine(TestBin.Parent.Parent.Parent.Parent.FullName, sPart, "src", "bin",
                                          TestBin.Parent.Name, "net48", sProgram & ".exe")
        Dim sLine As String = String.Join(" ", sArgs.Select(Function(s) """" & s & """"))
        ' WBHelper is a Windows Forms program: it uses the display of the whole run (README).
        Dim Info As New ProcessStartInfo("mono", """" & sExe & """ " & sLine)
        Info.UseShellExecute = False
        If sEnvName IsNot Nothing Then Info.EnvironmentVariables(sEnvName) = sEnvValue
        Using P As Process = Process.Start(Info)
            If Not P.WaitForExit(60000) Then P.Kill()
            Return P.ExitCode
        End Using
    End Function

    ' A new folder for one test; its path is lower-case, as the helpers lower-case the log path.
    Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath().ToLower(), "helpertests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ' The lines of the log between its data markers.
    Function DataBlock(ByVal sLog As String) As String()
        Dim sLines() As String = File.ReadAllLines(sLog).Select(Function(s) s.Trim()).ToArray()
        Dim nStart As Integer = Array.IndexOf(sLines, "<!--data-->")
        Return sLines.Skip(nStart + 1).TakeWhile(Function(s) s <> "<!--/data-->").ToArray()
    End Function
End Module
