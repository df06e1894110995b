Class CCommon
    Inherits CFileTools


    ' public variables to define message: progress, conversion, import

    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    Public Const m_sUNPACK As String = "unpack"
    Public Const m_sDOWNLOAD As String = "download"


    ''' <summary>
    ''' When True, GetCOMServerObject always starts a new server instead of attaching to a running
    ''' one.
    ''' </summary>
    Public m_bAlwaysCreateNewCOMServerInstance = True


    Public Const msoFalse As Integer = 0
    ''' <summary>
    ''' True is -1, the all-bits-set value VB uses for True.
    ''' </summary>
    Public Const msoTrue As Integer = -1
    Public Const msoFeatureInstallNone As Integer = 0
    Public Const msoAutomationSecurityLow As Integer = 1
    Public Const msoAutomationSecurityForceDisable As Integer = 3


    ' public enumerate iRetcode - return code value

    Public Enum iRetcode As Int32
        irc_Ok = 0
        irc_Error = 1
    End Enum


    ' fucntion to get minimum value 

    Function Minimum(ByVal n1 As Int32, ByVal n2 As Int32)
        ' Declared without a return type, so the result comes back as Object.
        Return If(n1 > n2, n2, n1)
    End Function


    ' fucntion to get maximum value 

    Function Maximum(ByVal n1 As Int32, ByVal n2 As Int32)
        Return If(n1 > n2, n1, n2)
    End Function


    ' public function to close application

    Sub CloseHelperApp(Optional ByVal rc As Boolean = False)

        ' On success the page count is written between data markers in the log, and the process
        ' exits with code 0; failure exits with code 1.
        If rc Then
            TextMsgToLog("<!--data-->")
            TextMsgToLog("PageCount=" & m_ProcessedPagesCounter)
            TextMsgToLog("<!--/data-->")
            SpannedMsgToLog("CloseHelperApp( 'success' )")
            SpannedMsgToLog("------------------------------")
            ' ExitProcess ends the process at once, so no code after this call runs.
            ExitProcess(iRetcode.irc_Ok)
        Else
            SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(iRetcode.irc_Error)
        End If
    End Sub

    ' ------------------------------------------------------
    'COM Server Tools
    ' ------------------------------------------------------


    Public Delegate Function COMServerQuit(ByVal x As Object) As Boolean


    Declare Function GetACP Lib "kernel32" () As Integer
    Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)


    Public Enum iCOMServerCreationStatus As Int32
        nGetObject = 0
        nCreateObject = 1
        nError = -1
    End Enum


    Private m_COMServerQuitFuncRef As COMServerQuit
    Private m_SrvObject = Nothing
    Private m_iCOMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nError

    Public m_sHelperAction As String
    Public m_ProcessedPagesCounter As Integer = 0


    Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return m_iCOMServerCreationStatus
    End Function


    ' COM server object 
    
    Function GetCOMServerObject(ByRef sCOMServerName As String, ByVal QFunc As COMServerQuit) As Object
        ' Status is reset first, so it stays nError if CreateObject throws; that exception reaches
        ' the caller.
        m_iCOMServerCreationStatus = iCOMServerCreationStatus.nError

        ' The quit callback is stored so that ReleaseCOMServerObject can close the server later.
        m_COMServerQuitFuncRef = QFunc
        If m_bAlwaysCreateNewCOMServerInstance Then
            m_SrvObject = CreateObject(sCOMServerName)
            m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
            SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")
        Else
            ' First, try to open an existing instance. If no instance is running, create it. Since this sample is
            ' intended to only use and release one instance of the COM library during the life of the program, the
            ' test here for a second instance is merely defensive programming, and is extremely unlikely to ever get
            ' hit in the scope of this program. Functions that get an object of a type like this are good to do to
            ' protect against the possibility of several instances of the type accidentally being opened as objects.
            Try
                ' GetObject with an empty path attaches to a running instance of the class; if
                ' none is running it throws, and a new instance is created instead.
                m_SrvObject = GetObject(vbNullString, sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                SpannedMsgToLog("GetComServerObject(): Existing instance is opened: '" & sCOMServerName & "'.")
            Catch ex As Exception
                m_SrvObject = CreateObject(sCOMServerName)
                ' Only created instances are marked nCreateObject, which is the state
                ' ReleaseCOMServerObject needs before it quits the server.
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
                SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")
            End Try
        End If
        Return m_SrvObject
    End Function


    ' release COM server object

    Sub ReleaseCOMServerObject()
        Try
            ' main is over, let's close the object we left hanging and allow it to quit
            If Not Runtime.InteropServices.Marshal.IsComObject(m_SrvObject) Then
                ' This only logs; the release steps below still run.
                SpannedMsgToLog("ReleaseCOMServerObject() failed: IsComObject(m_SrvObject) = False")
            End If

            ' An attached instance was already running before this object used it, so it is left
            ' open; only servers started here are quit and released.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                ' The quit callback runs before the final release, while the reference is still
                ' valid.
                m_COMServerQuitFuncRef(m_SrvObject)

                ' This function greatly reduces the reference count on the object, thus allowing
                ' it to be disposed. However, this function is not needed in this simple code anyway.
                ' Even with the extra reference count of 2 that exists on the object due to the operation
                ' of garbage collection and being set to nothing, the object will drop down to nothing 
                ' once the call is made in other methods that close the COMLib object.
                Runtime.InteropServices.Marshal.FinalReleaseComObject(m_SrvObject)

                ' Because there are actually possibly 2 extra references that exist on the object while it
                ' also has members being referenced, a Garbage Collection must be forced to fully release
                ' the reference count, since the interpreter doesn't wait until ending to check if garbage
                ' is waste, and there might end up being more references to the object than desired after
                ' it is finished being used.
                GC.Collect()
                ' Waiting for finalizers lets wrappers freed by the collection drop their COM
                ' references before this method returns.
                GC.WaitForPendingFinalizers()
            Else
                SpannedMsgToLog("ReleaseCOMServerObject(): COM server instance is not closed.")
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServerObject(): failed! Exception message: '" & ex.Message & "'.")
        End Try
    End Sub


End Class
