' Reads printer details from the Windows spooler and from System.Drawing.Printing. GetPrinterInfo
' opens a printer by name and calls GetPrinter twice, first to learn the buffer size and then to
' fill an unmanaged buffer. It copies that buffer into PRINTER_INFO_2, and the port and driver
' names are taken from it. Paper size and orientation come from the printer's default page
' settings instead. Spooler failures surface as Win32Exception.
Imports System.Runtime.InteropServices

Class CPrinterInfo

    ''' <summary>
    ''' Field order and types follow the native level-2 record, because PtrToStructure fills fields
    ''' in sequence. Moving, adding or dropping a field would shift every later value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure PRINTER_INFO_2
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pServerName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pPrinterName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pShareName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pPortName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pDriverName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pComment As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pLocation As String
        '** NOTE: Actually a pointer to a DEVMODE structure, which we don't
        '** need to access in this example.
        Public pDevMode As IntPtr
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pSepFile As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pPrintProcessor As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pDatatype As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> Public pParameters As String
        '** NOTE: Actually a pointer to a SECURITY_DESCRIPTOR structure, but
        '** we don't need to access it.
        Public pSecurityDescriptor As IntPtr
        Public Attributes As Int32
        Public Priority As Int32
        Public DefaultPriority As Int32
        Public StartTime As Int32
        Public UntilTime As Int32
        Public Status As Int32
        Public cJobs As Int32
        Public AveragePPM As Int32
    End Structure


    ''' <summary>
    ''' Returns nonzero on success. When the buffer is too small it returns zero and writes the
    ''' required byte count to pcbNeeded.
    ''' </summary>
    Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" _
                          (ByVal hPrinter As IntPtr, ByVal Level As Int32, _
                           ByVal pPrinter As IntPtr, ByVal cbBuf As Int32, _
                           ByRef pcbNeeded As Int32) As Int32


    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, _
                                                                                  ByRef phPrinter As IntPtr, _
                                                                                  ByVal pDefault As IntPtr) As Boolean

    Private Declare Function ClosePrinter Lib "winspool.drv" Alias "ClosePrinter" (ByVal hPrinter As IntPtr) As Boolean

    Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" _
    (ByVal pszPrinter As String) As Boolean


    Private Function GetPrinterInfo(ByRef sPrinterName As String) As PRINTER_INFO_2
        Dim cByteNeeded As Int32
        Dim nReturnFlag As Int32
        Dim hPrinter As IntPtr
        Dim pAddr As IntPtr
        Dim Info As PRINTER_INFO_2 = New PRINTER_INFO_2()

        ' The Boolean result lands in an Int32, where True becomes -1 and False becomes 0, so the
        ' zero test catches a failed open.
        nReturnFlag = OpenPrinter(sPrinterName, hPrinter, Nothing)
        If (nReturnFlag = 0) Then
            Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If

        ' With no buffer and size 0, this call only reports the needed size in cByteNeeded, so its
        ' return flag is not checked.
        nReturnFlag = GetPrinter(hPrinter, 2, Nothing, 0, cByteNeeded)
        pAddr = Marshal.AllocHGlobal(cByteNeeded)
        nReturnFlag = GetPrinter(hPrinter, 2, pAddr, cByteNeeded, cByteNeeded)
        If nReturnFlag = 0 Then
            ' The error is read before the buffer and the handle are given back.
            Dim nError As Int32 = Marshal.GetLastWin32Error()
            Marshal.FreeHGlobal(pAddr)
            ClosePrinter(hPrinter)
            Throw New System.ComponentModel.Win32Exception(nError)
        End If

        ' The strings are copied into managed strings here, which is why the buffer can be freed
        ' straight afterwards.
        Info = CType(Marshal.PtrToStructure(pAddr, GetType(PRINTER_INFO_2)), PRINTER_INFO_2)
        Marshal.FreeHGlobal(pAddr)

        ' Close the printer handle after obtaining the information.
        ClosePrinter(hPrinter)

        Return Info
    End Function


    ''' <summary>
    ''' Each call opens, reads and closes the printer again. An unknown name throws rather than
    ''' returning an empty string.
    ''' </summary>
    Function GetPrinterPortName(ByRef sPrinterName As String) As String
        Dim Info As PRINTER_INFO_2 = GetPrinterInfo(sPrinterName)

        Return Info.pPortName
    End Function


    Function GetPrinterDriverName(ByRef sPrinterName As String) As String
        Dim Info As PRINTER_INFO_2 = GetPrinterInfo(sPrinterName)

        Return Info.pDriverName
    End Function


    ''' <summary>
    ''' A fresh PrinterSettings pointed at the named printer yields that printer's default page
    ''' settings, not the system default's.
    ''' </summary>
    Function GetPageSettings(ByRef sPrinterName As String) As Printing.PageSettings
        Dim printerSettings As New Printing.PrinterSettings
        printerSettings.PrinterName = sPrinterName

        Return printerSettings.DefaultPageSettings
    End Function


    Function GetSelectedPaperWidth(ByRef sPrinterName As String) As Double
        Dim pageSettings As Printing.PageSettings = GetPageSettings(sPrinterName)
        ' PaperSize measures hundredths of an inch, so Letter's 850 becomes 8.5 inches.
        Return pageSettings.PaperSize.Width / 100
    End Function


    Function GetSelectedPaperHeight(ByRef sPrinterName As String) As Double
        Dim pageSettings As Printing.PageSettings = GetPageSettings(sPrinterName)
        Return pageSettings.PaperSize.Height / 100
    End Function


    ''' <summary>
    ''' There are 72 points per inch and 20 twips per point, so 8.5 inches gives 8.5 * 72 * 20 =
    ''' 12240 twips.
    ''' </summary>
    Function InchesToTwips(ByVal inches As Double) As Integer
        Return CInt(inches * 72 * 20)
    End Function


    Enum PageOrientation As Integer
        Portright
        Landscape
    End Enum


    Function GetPaperOrientation(ByRef sPrinterName As String) As PageOrientation
        Dim pageSettings As Printing.PageSettings = GetPageSettings(sPrinterName)

        ' Only the Landscape flag decides the result, and every other case counts as Portright.
        If (pageSettings.Landscape) Then
            Return PageOrientation.Landscape
        End If

        Return PageOrientation.Portright
    End Function


    Function GetDefaultPrinterName() As String
        ' A new PrintDocument starts with the system default printer, so its PrinterName is the
        ' current default.
        Dim MyDoc As New System.Drawing.Printing.PrintDocument
        Return MyDoc.PrinterSettings.PrinterName
    End Function


    Function SetDefaultPrinter(ByRef sPrinter As String) As Boolean
        ' An empty name fails at once, and a name that is already the default succeeds without
        ' calling the spooler.
        If sPrinter.Length = 0 Then Return False
        If GetDefaultPrinterName() = sPrinter Then Return True

        Return winspool_SetDefaultPrinter(sPrinter)
    End Function


End Class
