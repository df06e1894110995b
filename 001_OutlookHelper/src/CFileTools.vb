Imports System.IO
Imports System.Text

Class CFileTools
    Inherits CLogging

    'public function to extract file extension

    Function GetFileExt(ByRef sSrcPath As String) As String
        ' The result keeps the dot, so "a.b.txt" gives ".txt"; a file name with no dot gives "", even
        ' where a folder name has one.
        Return System.IO.Path.GetExtension(sSrcPath) ' return string contains substring after last "." in the file name
    End Function


    'public function to extract file name without extension

    Function GetFileName(ByRef sSrcPath As String) As String
        Dim fi As FileInfo = New FileInfo(sSrcPath)
        Dim sFullName As String = fi.Name
        ' Only the text after the last dot is cut, so "report.v2.doc" gives "report.v2"; a name with
        ' no dot is returned whole.
        Return System.IO.Path.GetFileNameWithoutExtension(sFullName) ' return string contains substring before last "." in sFullName
    End Function


    'public function to create unique file name

    Function CreateUniqueFileName(ByRef sSrcPath As String) As String
        Dim i As Int32
        Dim sExt As String = GetFileExt(sSrcPath)
        Dim sName As String = sSrcPath.Substring(0, sSrcPath.Length - sExt.Length)
        Dim s As String = sSrcPath
        i = 1
        ' The original path is returned unchanged if it is free; otherwise "c:\t\a.doc" becomes
        ' "c:\t\a 1.doc", then "a 2.doc", until an unused name is found.
        While IsFileExists(s)
            s = sName + " " + CStr(i) + sExt
            i += 1
        End While

        Return s
    End Function


    ' public function to check exists file

    Function IsFileExists(ByRef sSrcPath As String) As Boolean
        Return System.IO.File.Exists(sSrcPath)
    End Function


    Function CanReadTheFile(ByRef sSrcPath As String) As Boolean
        If Not IsFileExists(sSrcPath) Then
            SpannedMsgToLog("CanReadTheFile() failed! '" & sSrcPath & "' not exist.")
            Return False
        End If

        Try
            ' Opening the file for reading proves access; the stream is disposed on return.
            Using fs As FileStream = File.OpenRead(sSrcPath)
                SpannedMsgToLog("CanReadTheFile() succeed.")
                Return True
            End Using
        Catch ex As Exception
            SpannedMsgToLog("CanReadTheFile() failed! Exception message: '" & ex.Message & "'.")
        End Try
        Return False
    End Function


    Function DetectEncodingFromBom(ByVal BOMBytes() As Byte) As System.Text.Encoding
        Dim CalculatedEncoding As System.Text.Encoding

        ' The array must hold at least four bytes, because And evaluates every index in a
        ' condition and later branches read BOMBytes(3).
        If BOMBytes(0) = &H2B And BOMBytes(1) = &H2F And BOMBytes(2) = &H76 Then                'UTF1 First3Bytes of BOM
            CalculatedEncoding = System.Text.Encoding.UTF7
        ElseIf BOMBytes(0) = &HEF And BOMBytes(1) = &HBB And BOMBytes(2) = &HBF Then            ' UTF-8
            CalculatedEncoding = System.Text.Encoding.UTF8
        ElseIf BOMBytes(0) = &HFE And BOMBytes(1) = &HFF Then                                   ' UTF-16
            CalculatedEncoding = System.Text.Encoding.BigEndianUnicode
        ElseIf BOMBytes(0) = &HFF And BOMBytes(1) = &HFE And BOMBytes(2) = &H0 And BOMBytes(3) = &H0 Then 'UCS-4LE and UTF-32LE
            CalculatedEncoding = System.Text.Encoding.UTF32
        ElseIf BOMBytes(0) = &HFF And BOMBytes(1) = &HFE Then                                   'UCS-2LE and UTF-16LE
            CalculatedEncoding = System.Text.Encoding.Unicode
        ElseIf BOMBytes(0) = &H0 And BOMBytes(1) = &H0 And BOMBytes(2) = &HFE And BOMBytes(3) = &HFF Then ' UTF-32BE
            CalculatedEncoding = System.Text.Encoding.GetEncoding(12001)
        Else
            CalculatedEncoding = System.Text.Encoding.Default ' uses the current system code page
        End If

        Return CalculatedEncoding
    End Function


    Function GetTXTFileEncoding(ByRef sPath As String) As System.Text.Encoding
        ' BOMBytes(4) declares five elements (0 to 4); only the first four are filled.
        Dim BOMBytes(4) As Byte
        ' ASCII is returned for files shorter than four bytes, for short reads, and when the file
        ' cannot be opened or read.
        Dim calculatedEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
        Try
            Using FS As FileStream = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ' Gets the BOM of the file so that know the correct decoding to use, or detect Code page.
                If FS.Length < 4 Then Return calculatedEncoding
                If FS.Read(BOMBytes, 0, 4) <> 4 Then Return calculatedEncoding
                calculatedEncoding = DetectEncodingFromBom(BOMBytes)
                SpannedMsgToLog("GetTXTFileEncoding(): '" & calculatedEncoding.ToString() & "' encoding detected.")
            End Using
        Catch ex As Exception ' Unable to get text file encoding! 
            SpannedMsgToLog("GetTXTFileEncoding(): failed! Exception text: '" & ex.Message & "'")
            ' The default is to just ignore
        End Try
        Return calculatedEncoding
    End Function


    ' public function to create folder if it is not exist

    Function CreateFolder(ByRef sFolderPath As String) As Boolean
        ' An existing folder counts as success without trying to create it.
        If System.IO.Directory.Exists(sFolderPath) Then Return True

        Try
            System.IO.Directory.CreateDirectory(sFolderPath)
            ' Success is confirmed by checking that the folder exists after the create call.
            If System.IO.Directory.Exists(sFolderPath) Then Return True
        Catch ex As Exception
            SpannedMsgToLog("CreateFolder('" & sFolderPath & "') FAILED! Exception message: '" & ex.Message & "'")
        End Try

        Return False
    End Function


    ' fucntion to copy file to sub folder

    Function CopyFile(ByRef sSrcPath As String, ByRef sDstPath As String) As Boolean
        Try
            Dim fi As FileInfo = New FileInfo(sSrcPath)
            ' An existing destination file is overwritten.
            fi.CopyTo(sDstPath, True)
        Catch Ex As Exception
            SpannedMsgToLog("CopyFile('" & sSrcPath & "', '" & sDstPath & "') FAILED! Exception message: '" & Ex.Message & "'")
            Return False
        End Try

        ' Success means the destination exists after the copy.
        Return IsFileExists(sDstPath)
    End Function


    ''' <summary>
    ''' Copies sFile into a subfolder of the user's temp folder under a name that does not clash,
    ''' and returns the copy's path, or "" when the source is missing or the folder or copy fails.
    ''' </summary>
    Function GetProcessableDocumentFile(ByRef sFile As String, ByRef sSubFolder As String) As String
        Dim sSubPath As String, sRc As String
        Dim fi As FileInfo = Nothing

        If Not IsFileExists(sFile) Then Return ""

        sSubPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), sSubFolder)
        If Not CreateFolder(sSubPath) Then Return ""

        fi = New FileInfo(sFile)
        sRc = CreateUniqueFileName(System.IO.Path.Combine(sSubPath, fi.Name))
        If CopyFile(sFile, sRc) Then Return sRc

        Return ""
    End Function


    ' function to remove file

    Function RemoveFile(ByRef sFile As String) As Boolean
        Try
            ' File.Delete does not throw for a file that does not exist, so a missing file is
            ' logged as removed and returns True.
            System.IO.File.Delete(sFile)
            SpannedMsgToLog("RemoveFile(): File '" & sFile & "' is removed.")
        Catch ex As Exception
            SpannedMsgToLog("RemoveFile('" & sFile & "') FAILED! Exception message: '" & ex.Message & "'")
            Return False
        End Try

        Return True
    End Function


End Class
