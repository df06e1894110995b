' Reads printer details and switches the system default printer, using winspool calls and the
' System.Drawing.Printing classes. Port and driver names come from GetPrinterInfo. It opens a
' handle, asks GetPrinter for the buffer size, fills an unmanaged buffer and copies it into
' PRINTER_INFO_2 before freeing the buffer and closing the handle. Paper size and orientation come
' from a fresh PrinterSettings aimed at the named printer. No state is kept between calls, so
' every getter queries the printer again.
Option Explicit On 

Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Friend Class CPrinterInfo

    ' Declare the API call
    Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" (ByVal hPrinter As IntPtr, ByVal Level As Int32, ByVal pPrinter As IntPtr, ByVal cbBuf As Int32, ByRef pcbNeeded As Int32) As Int32
    ''' <summary>
    ''' Returns False when the printer could not be made the default. SetDefaultPrinter hands this
    ''' result straight to its caller.
    ''' </summary>
    Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByRef pszPrinter As String) As Boolean

    ''' <summary>
    ''' Passing IntPtr.Zero for pDefault opens the printer with default access. The handle must be
    ''' released with ClosePrinter.
    ''' </summary>
    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As IntPtr) As Boolean

    ' Create the struct for the API call
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure PRINTER_INFO_2
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pServerName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pPrinterName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pShareName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pPortName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pDriverName As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pComment As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pLocation As String
        Dim pDevMode As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pSepFile As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pPrintProcessor As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pDatatype As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim pParameters As String
        Dim pSecurityDescriptor As IntPtr
        Dim Attributes As Int32
        Dim Priority As Int32
        Dim DefaultPriority As Int32
        Dim StartTime As Int32
        Dim UntilTime As Int32
        Dim Status As Int32
        Dim cJobs As Int32
        Dim AveragePPM As Int32
    End Structure

    ''' <summary>
    ''' The values 0 and 1 are what GetPaperOrientation returns, mapped from PageSettings.Landscape.
    ''' </summary>
    Public Enum PageOrientation
        Portright = 0
        Landscape = 1
    End Enum

    ''' <summary>
    ''' Uses the two-call pattern. A sizing call with no buffer is followed by a real call into a
    ''' buffer of the reported size. On failure a Win32Exception is thrown after the buffer and
    ''' handle are given back.
    ''' </summary>
    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2
        Dim PrinterInfo2 As New PRINTER_INFO_2
        Dim BytesNeeded As Int32
        Dim PrinterHandle As IntPtr
        Dim ReturnValue As Int32
        Dim BufferPointer As IntPtr

        BytesNeeded = 0
        PrinterHandle = IntPtr.Zero
        ReturnValue = OpenPrinter(sPrinterName, PrinterHandle, IntPtr.Zero)
        If ReturnValue = 0 Then
            Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If

        ' With a zero-length buffer this call fails by design and only writes the required size
        ' into BytesNeeded, so its return value is not checked.
        ReturnValue = GetPrinter(PrinterHandle, 2, IntPtr.Zero, 0, BytesNeeded)
        BufferPointer = Marshal.AllocHGlobal(BytesNeeded)
        ReturnValue = GetPrinter(PrinterHandle, 2, BufferPointer, BytesNeeded, BytesNeeded)
        If ReturnValue = 0 Then
            ' The error is read before the buffer and the handle are given back.
            Dim Win32Error As Int32 = Marshal.GetLastWin32Error()
            Marshal.FreeHGlobal(BufferPointer)
            ClosePrinter(PrinterHandle)
            Throw New System.ComponentModel.Win32Exception(Win32Error)
        Else
            ' PtrToStructure copies the string fields into managed strings, so the values outlive
            ' the FreeHGlobal on the next line.
            PrinterInfo2 = CType(Marshal.PtrToStructure(BufferPointer, GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
            Marshal.FreeHGlobal(BufferPointer)
        End If
        ClosePrinter(PrinterHandle)
        Return (PrinterInfo2)
    End Function

    ''' <summary>
    ''' Each call reopens the printer; callers needing port and driver together cause two full
    ''' queries.
    ''' </summary>
    Public Function GetPrinterPortName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pPortName
    End Function

    Public Function GetPrinterDriverName(ByRef sPrinterName As String) As String
        Return GetPrinterInfo(sPrinterName).pDriverName
    End Function

    Public Function GetPageSettings(ByRef sPrinterName As String) As PageSettings
        Dim PS As New PrinterSettings
        PS.PrinterName = sPrinterName
        Return PS.DefaultPageSettings
    End Function

    Public Function GetSelectedPaperWidth(ByRef sPrinterName As String) As Double
        Dim PS As PageSettings = GetPageSettings(sPrinterName)
        ' PaperSize.Width is in hundredths of an inch, so Letter's 850 becomes 8.5 inches.
        Return PS.PaperSize.Width / 100
    End Function

    Public Function GetSelectedPaperHeight(ByRef sPrinterName As String) As Double
        Dim PS As PageSettings = GetPageSettings(sPrinterName)
        Return PS.PaperSize.Height / 100
    End Function

    Public Function InchesToTwips(ByVal inches As Double) As Integer
        ' One inch is 72 points of 20 twips each, 1440 twips. For example 8.5 inches gives 12240,
        ' and CInt rounds any fraction.
        Return (CInt(inches * 72 * 20))
    End Function

    Public Function GetPaperOrientation(ByRef sPrinterName As String) As PageOrientation
        Dim PS As PageSettings = GetPageSettings(sPrinterName)
        If PS.Landscape Then
            Return PageOrientation.Landscape
        Else
            Return PageOrientation.Portright
        End If
    End Function

    Public Function GetDefaultPrinterName() As String
        ' A new PrintDocument starts on the system default printer, so its name is the current
        ' default.
        Dim PD As New PrintDocument
        Return PD.PrinterSettings.PrinterName
    End Function

    ''' <summary>
    ''' Returns False for an empty name. It skips the API call and returns True when the printer is
    ''' already the default.
    ''' </summary>
    Public Function SetDefaultPrinter(ByRef sPrinter As String) As Boolean
        If sPrinter.Length = 0 Then
            Return False
        End If

        If Me.GetDefaultPrinterName = sPrinter Then
            Return (True)
        End If

        Return winspool_SetDefaultPrinter(sPrinter)
    End Function

End Class
