' Reads the helper's command line into public fields that Form1 later reads and updates. The
' action, document path, printer name, copy count and log setting come from fixed argument
' positions. Only the print action is accepted, and it needs a positive copy count.
Option Explicit On 
Option Strict On

Imports System.Drawing.Printing

Friend Class CWebPageProcessor : Inherits CCommon

    Public m_sPrinterName As String
    Public m_nCopiesToPrint As Integer = 0
    ''' <summary>
    ''' Form1 increments this once per timer tick and stops printing when it reaches
    ''' m_nCopiesToPrint.
    ''' </summary>
    Public m_nPrintedCopies As Integer = 0
    Public m_sDocumentFile As String

    Public Function WPHelperLoadCMD() As Boolean
        Dim bResult As Boolean = False
        Dim acmdline As String() = System.Environment.GetCommandLineArgs

        ' Logging starts with the setting "no" and is switched to the value of argument 5 once
        ' that is parsed.
        SetLogFilePath("no")
        If acmdline.Length < 2 Then
            MsgToConsole("WPHelperLoadCMD(): Not enough quantity of arguments error!")
            Return (False)
        End If

        ' Index 0 is the program path, so index 1 holds the action. It is lowercased before being
        ' compared with m_sPRINT.
        m_sHelperAction = acmdline.GetValue(1).ToString.ToLower

        Dim iRequiredArgQuantity As Integer
        Select Case m_sHelperAction
            Case m_sPRINT
                ' Six entries: program path, action, document, printer, copy count and log
                ' setting.
                iRequiredArgQuantity = 6
                If acmdline.Length < iRequiredArgQuantity Then
                    MsgToConsole("WPHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " + CStr(acmdline.Length) + " of " + CStr(iRequiredArgQuantity) + ".")
                    Return (False)
                End If
                m_sDocumentFile = CType(acmdline.GetValue(2), String)
                m_sPrinterName = CType(acmdline.GetValue(3), String)
                ' Convert.ToInt32 throws on non-numeric text. A zero or negative count makes
                ' bResult False below.
                m_nCopiesToPrint = Convert.ToInt32(acmdline.GetValue(4))
                SetLogFilePath(acmdline.GetValue(5).ToString.ToLower)
                bResult = (m_nCopiesToPrint > 0)

            Case Else
                MsgToConsole("WPHelperLoadCMD() failed - unsupported helper action.")
        End Select
        If bResult Then
            SpannedMsgToLog("WPHelperLoadCMD() succeed.")
        Else
            SpannedMsgToLog("WPHelperLoadCMD() failed!")
        End If
        Return (bResult)
    End Function
End Class
