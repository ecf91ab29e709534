' Acquires a product license on a dedicated background thread and holds it while the service runs.
' The constructor starts that thread. VerifyExistingUser blocks until the thread has tried to
' acquire and verify the license, then returns the outcome. The thread then waits for the
' terminate event. Meanwhile a timer re-acquires the license every 30 seconds and clears the
' shared b_rsvp flag after three failures in a row. ShutdownSequence sets the terminate event,
' gives the thread up to a second to release the license and dispose the control, then aborts the
' thread.
Imports System.Threading
Imports LicenseControlLib
Imports AxLicenseControlLib
Imports DRABERELService_v12.MErrorCodes
Imports System.Timers


Public Class LicenseWrapper

    Public Const SIMWRAPPER_ERR_NOERROR As Integer = 0
    Public Const SIMWRAPPER_ERR_NODRIVER As Integer = 1
    Public Const SIMWRAPPER_ERR_NOSIM As Integer = 2
    Public Const SIMWRAPPER_ERR_BADSIM As Integer = 3
    Public Const SIMWRAPPER_ERR_EXPIRED As Integer = 4
    Public Const SIMWRAPPER_ERR_BADSERACC As Integer = 5
    Public Const SIMWRAPPER_ERR_DESFAILURE As Integer = 6
    Public Const SIMWRAPPER_ERR_CRCFAILURE As Integer = 7
    Public Const SIMWRAPPER_ERR_SIMWRITE As Integer = 8
    Public Const SIMWRAPPER_ERR_SIMREAD As Integer = 9
    Public Const SIMWRAPPER_ERR_CLOCKALTER As Integer = 10
    Public Const SIMWRAPPER_ERR_REGISTRYALTER As Integer = 11
    Public Const SIMWRAPPER_ERR_SIMALTER As Integer = 12
    Public Const SIMWRAPPER_ERR_BADREGISTRY As Integer = 13
    Public Const SIMWRAPPER_ERR_REGISTRYWRITE As Integer = 14
    Public Const SIMWRAPPER_ERR_BADPRODUCT As Integer = 15
    Public Const SIMWRAPPER_ERR_BADDATETIME As Integer = 16
    Public Const SIMWRAPPER_ERR_WRONGVERSION As Integer = 17
    Public Const SIMWRAPPER_ERR_WRONGPRODUCT As Integer = 18
    Public Const SIMWRAPPER_ERR_ALREADYRUNNING As Integer = 19
    Public Const SIMWRAPPER_ERR_FLMSERVERNOTFOUND As Integer = 20
    Public Const SIMWRAPPER_ERR_FLMNOLICENSES As Integer = 21

    Public Const SIMWRAPPER_ERR_INVALIDHANDLE As Integer = 500
    Public Const SIMWRAPPER_ERR_NODIALOG As Integer = 501

    Public Const SIMWRAPPER_PRODUCT_FLMSERVER As Integer = 10

    Public Const SIMWRAPPER_FAMILY_FLMSERVERMAIN As Integer = 2

    ''' <summary>
    ''' Version pair sent with the initial acquire and verify calls; the timer and the release step
    ''' pass FLM_MAJOR_VERSION with a literal 0 as the minor version.
    ''' </summary>
    Public Const FLM_MAJOR_VERSION As Integer = 12
    Public Const FLM_MINOR_VERSION As Integer = 0

    ''' <summary>
    ''' Set once the access thread has a result, whether success or failure; VerifyExistingUser
    ''' waits on it.
    ''' </summary>
    Private m_hVerifyLicenseChecked As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by ShutdownSequence so the access thread leaves its wait and releases the license.
    ''' </summary>
    Private m_hVerifyLicenseTerminate As New ManualResetEvent(False)
    ''' <summary>
    ''' Set by the access thread as its last step, after the license is released and the control
    ''' disposed.
    ''' </summary>
    Private m_hVerifyTerminateComplete As New ManualResetEvent(False)

    Private m_FlmAccessThread As Thread = Nothing

    ''' <summary>
    ''' Written by the access thread before it sets the checked event, so a caller that has waited
    ''' on that event sees the final value.
    ''' </summary>
    Private m_bVerifyOK As Boolean
    Private flmser As String = ""
    Private flmacc As String = ""
    Private ControlHolder As AxLicenseForm

    Private shutdowncomplete As Boolean = False

    ''' <summary>
    ''' Its Elapsed handler uses ControlHolder, which the access thread creates, so the timer is
    ''' enabled only after that thread has a result.
    ''' </summary>
    Private WithEvents RSVPTimer As New Timers.Timer
    ''' <summary>
    ''' Count of consecutive failed re-acquires; any success sets it back to 0.
    ''' </summary>
    Private rsvpfails As Integer = 0

    Public Sub New()
        RSVPTimer.Enabled = False
        ' 30,000 ms, so a re-acquire attempt runs every 30 seconds while the license is held.
        RSVPTimer.Interval = 30000
        ' Reset synchronization objects

        m_hVerifyLicenseChecked.Reset()
        m_hVerifyLicenseTerminate.Reset()

        ' Start thread to access FLM

        m_FlmAccessThread = New Thread(New ThreadStart(AddressOf FlmAccess))
        ' The license control is created and used on this thread; the apartment state has to be
        ' set before Start.
        m_FlmAccessThread.SetApartmentState(ApartmentState.STA)
        ' A background thread does not keep the process alive on its own.
        m_FlmAccessThread.IsBackground = True
        ' Cleared before Start, so this line cannot overwrite the thread's own write of True.
        m_bVerifyOK = False
        m_FlmAccessThread.Start()

    End Sub

    ''' <summary>
    ''' Order matters: the terminate event lets the thread release the license, and the wait gives
    ''' it time to do so before the abort.
    ''' </summary>
    Public Sub ShutdownSequence()

        RecordAction("Shutting Down")
        ' raise termination event
        m_hVerifyLicenseTerminate.Set()
        RecordAction("Terminate Event Set")
        g_ErrorLog.WriteDebugMessage("Shutting Down...")
        ' wait for threads to notify completion
        m_hVerifyTerminateComplete.WaitOne(1000)
        RecordAction("Passed Completion Check.")
        'End access thread
        EndThread()
        m_FlmAccessThread = Nothing
        shutdowncomplete = True
        WriteToErrorLog("Shutdown Complete.", EventLogEntryType.Information)
        RecordAction("Shutdown Complete.")
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Blocks with no timeout until the access thread sets the checked event, then reports whether
    ''' both acquire and verify succeeded. Later calls return at once with the same answer, because
    ''' the event stays set.
    ''' </summary>
    Public Function VerifyExistingUser(ByVal iSIMSerial As Integer, ByVal iSIMError As Integer) As Boolean
        Dim bVerified As Boolean = False

        ' wait for verify signal
        m_hVerifyLicenseChecked.WaitOne()

        ' get verification result
        If m_bVerifyOK Then
            bVerified = True

        End If

        VerifyExistingUser = bVerified

    End Function

    ''' <summary>
    ''' Thread body: check the signature, acquire then verify, publish the result, then hold the
    ''' license until terminate is signalled.
    ''' </summary>
    Private Sub FlmAccess()
        Dim iMajorVersion As Integer = FLM_MAJOR_VERSION
        Dim iMinorVersion As Integer = FLM_MINOR_VERSION
        ControlHolder = New AxLicenseForm
        Dim IError_PSL As PSLICENSE_ERRORCODE
        Dim tstr As String = "Error 11985 - This application is corrupted. Contact support@vendor.example for assistance."
        Dim tempVerificationLib As New InternalVerificationTool
        ' On failure the thread exits before acquiring. It sets the checked event with the result
        ' still False, so the waiting start reports the refusal.
        If tempVerificationLib.CheckGarvaviaInternalSignatureOCX("{D884BBEF-1A43-486C-B23B-FE7E9E2CB86B}") = False Then
            RecordAction(tstr)
            WriteToErrorLog(tstr, EventLogEntryType.Error)
            m_hVerifyLicenseChecked.Set()
            Exit Sub
        End If

        'register FLM for license hold

        ' try to register license

        IError_PSL = ControlHolder.FlmAPI.Op(LICENSESIMOPERATION.AcquireLicense, GARVAVIA_PRODUCT.FLM_Server, iMajorVersion, iMinorVersion)

        ' Verify runs only if acquire succeeded; otherwise the acquire error code carries through
        ' to the failure branch below.
        If IError_PSL = PSLICENSE_ERRORCODE.PSLICENSE_ERROR_SUCCESS Then
            ' license registration succeeded
            ' try to retrieve data
            IError_PSL = ControlHolder.FlmAPI.Op(LICENSESIMOPERATION.VerifyLicense, GARVAVIA_PRODUCT.FLM_Server, iMajorVersion, iMinorVersion)
        End If


        ' process results of operation
        If IError_PSL = PSLICENSE_ERRORCODE.PSLICENSE_ERROR_SUCCESS Then
            ' success
            flmser = ControlHolder.FlmAPI.GetSerialNumber()
            m_bVerifyOK = True
            RecordAction("Valid FLM License. Holding License until Server Termination.")

        Else
            ' failure
            Dim ErrorString As String = ControlHolder.FlmAPI.GetErrorString(IError_PSL, LICENSESIMOPERATION.VerifyLicense, GARVAVIA_PRODUCT.FLM_Server)
            RecordAction(ErrorString)
            WriteToErrorLog(ErrorString, EventLogEntryType.Error)
        End If
        ' allow main thread to proceed with result
        m_hVerifyLicenseChecked.Set()

        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread waiting till I get a terminate message")
        ' wait for terminate signal
        RSVPTimer.Enabled = True
        m_hVerifyLicenseTerminate.WaitOne()
        RSVPTimer.Enabled = False
        ' release license
        ControlHolder.FlmAPI.Op(LICENSESIMOPERATION.ReleaseLicense, GARVAVIA_PRODUCT.FLM_Server, FLM_MAJOR_VERSION, 0)
        WriteToErrorLog("Released FLM Server License.", EventLogEntryType.Information)
        RecordAction("Released FLM Server License.")
        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread got a a terminate message")
        ' Disposed only after release, because the release call goes through this control.
        ControlHolder.Dispose()
        g_ErrorLog.WriteDebugMessage("CSIMWrapper thread terminating")
        ' signal main thread that I've terminated and have not done anything
        m_hVerifyTerminateComplete.Set()

    End Sub

    ''' <summary>
    ''' Runs on a timer thread. Each tick re-acquires the license and updates the shared b_rsvp flag
    ''' from the count of consecutive failures.
    ''' </summary>
    Private Sub RSVPTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles RSVPTimer.Elapsed
        ' Disabled while the handler runs, so a slow license call cannot overlap the next tick;
        ' the last line turns it back on.
        RSVPTimer.Enabled = False
        'do some RSVP stuff
        g_ErrorLog.WriteDebugMessage("Checking SIM.")
        Dim IError_PSL As PSLICENSE_ERRORCODE
        Dim tstr As String

        ' try to acquire license
        IError_PSL = ControlHolder.FlmAPI.Op(LICENSESIMOPERATION.AcquireLicense, GARVAVIA_PRODUCT.FLM_Server, FLM_MAJOR_VERSION, 0)

        ' process results of operation
        If IError_PSL = PSLICENSE_ERRORCODE.PSLICENSE_ERROR_SUCCESS Then
            ' success
            rsvpfails = 0
        Else
            ' failure
            rsvpfails += 1
            Dim ErrorString As String = ControlHolder.FlmAPI.GetErrorString(IError_PSL, LICENSESIMOPERATION.AcquireLicense, GARVAVIA_PRODUCT.FLM_Server)
            WriteToErrorLog(ErrorString, EventLogEntryType.Error)
            RecordAction(ErrorString)

        End If
        ' Example: after failures 1 and 2 the flag stays True; the third gives 3 < 3, which is
        ' False. One later success resets the count and sets the flag True again.
        b_rsvp = rsvpfails < 3
        If b_rsvp Then
            g_ErrorLog.WriteDebugMessage("Can RSVP.")
        Else
            tstr = ControlHolder.FlmAPI.GetErrorString(IError_PSL, LICENSESIMOPERATION.AcquireLicense, GARVAVIA_PRODUCT.FLM_Server)
            WriteToErrorLog("Floating Licenses revoked until FLM Registration is restored.", EventLogEntryType.Error)
            RecordAction("Floating Licenses revoked until FLM Registration is restored. ")
        End If
        RSVPTimer.Enabled = True
    End Sub

    Public Sub EndThread()
        ' Ends the access thread even if it is still waiting on the terminate event, which happens
        ' when the one-second wait in ShutdownSequence runs out.
        m_FlmAccessThread.Abort()
    End Sub

    ''' <summary>
    ''' Serial number read only after a successful verify; it stays empty before that or on failure.
    ''' </summary>
    Public ReadOnly Property Serial() As String
        Get
            Serial = flmser
        End Get
    End Property

    Private Sub WriteToErrorLog(ByVal strError As String, ByVal elType As EventLogEntryType)
        g_ErrorLog.Write(strError, elType)
    End Sub

End Class
