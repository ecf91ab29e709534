' Runs the server side of a floating license manager: it loads seat pools from the license file,
' accepts client requests over named pipes or a TCP socket, grants, renews and releases seats, and
' records check-outs and check-ins in a SQLite database. The constructor reads the transmission
' mode and starts a background queue whose single handler performs every database write under
' dbLock. StartListening reloads the license file, checks the caller's serial and access code and
' starts the server thread. Pipe instance threads then pass each packet through ReadWritePacket to
' DBQuery, which calls CheckPing, AddActiveLicense or ReleaseLicense, while Timer1 sweeps out
' seats whose heartbeat has lapsed. Option Compare Text makes every string comparison with = or <>
' case-insensitive, including serial, access, user and PC names and the registry flags tested
' against "TRUE".
Option Compare Text

Imports System.Data.SQLite
Imports System.IO
Imports DRABERELService_v12.PSPack

Friend Class CPFLMServerClient

    Private LogTarget As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\Paths", "FLMLogPath", "")
    ''' <summary>
    ''' Database path passed unchanged to every SQLiteMethods call in the queue handler; it is read
    ''' once, when the instance is built.
    ''' </summary>
    Private DBTarget As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\Paths", "FLMDataPath", "")

    ''' <summary>
    ''' Values of m_nState. The constructor sets IDLE, a successful StartListening sets ACTIVE and
    ''' StopListening sets CANCELLING; StartListening refuses to run unless the state is IDLE.
    ''' </summary>
    Private Const STATE_IDLE As Integer = &H0
    Private Const STATE_CANCELLING As Integer = &H1
    Private Const STATE_ACTIVE As Integer = &H2
    ''' <summary>
    ''' Measured in minutes by RefreshLicenses, which drops a seat once DateDiff reports more than
    ''' this many minute boundaries since its last heartbeat.
    ''' </summary>
    Private Const MAX_HEARTBEAT_TIMEOUT As Integer = 2

    ''' <summary>
    ''' Checked-out seats, one CActiveLicense per client process. Each seat points back to its pool
    ''' through ParentHandle. Loops over the list also lock on the list object itself, because the
    ''' synchronized wrapper only protects single calls.
    ''' </summary>
    Private m_udtActiveLicenseArray As ArrayList = ArrayList.Synchronized(New ArrayList)
    ''' <summary>
    ''' Seat pools parsed from the license file, one CLicense per licensed product. GrantLicense and
    ''' ReleaseLicense on a pool decide whether another seat can be taken.
    ''' </summary>
    Private m_udtLicenseArray As ArrayList = ArrayList.Synchronized(New ArrayList)

    ''' <summary>
    ''' Filled by ParseLicenseFile through ReadLicenseFile. StartListening compares the serial
    ''' number and access code against the values its caller supplies.
    ''' </summary>
    Private m_lCustomerNumber As Long
    Private m_strSerialNumber As String
    Private m_strAccessCode As String

    ''' <summary>
    ''' Read under a reader lock and written under a writer lock of m_rwLock.
    ''' </summary>
    Private m_nState As Integer
    ''' <summary>
    ''' Fires every 60 seconds once the constructor enables it. Each tick runs the lapsed-heartbeat
    ''' sweep.
    ''' </summary>
    Private WithEvents Timer1 As New System.Timers.Timer
    Private m_rwLock As New Threading.ReaderWriterLock

    ''' <summary>
    ''' A new value for each instance; it is used only to tag debug log lines.
    ''' </summary>
    Private m_strGUID As String

    ''' <summary>
    ''' A single consumer, so database writes happen in the order they were queued, apart from the
    ''' threads that produce them.
    ''' </summary>
    Private m_ProcessQueue As Garvavia.Threading.ProcessQueue(Of CheckInfo)

    ''' <summary>
    ''' Serialises construction, server start and stop, and error reporting.
    ''' </summary>
    Dim mainLock As New Object
    ''' <summary>
    ''' Held for the whole of each DBQuery call and for each timer sweep, so requests and sweeps
    ''' never interleave. Monitor locks are re-entrant, so the nested SyncLock listenLock calls made
    ''' during a request do not block.
    ''' </summary>
    Dim listenLock As New Object
    ''' <summary>
    ''' Held by the queue handler around each database call.
    ''' </summary>
    Dim dbLock As New Object
    Dim pipeLock As New Object

    ''' <summary>
    ''' Each entry serves both as a registry value name under the Config key and as a case label in
    ''' GetLocalizedSIDString. Adding an entry needs both a registry value and a matching case.
    ''' </summary>
    Dim ConfigOptions As New List(Of String) From {
        "Authenticated Users",
        "Domain Guests",
        "Domain Users",
        "Everyone",
        "This Organization",
        "Other Organization"
    }

    ''' <summary>
    ''' Account names produced by GetLocalizedSIDString for the groups enabled in domain mode. Each
    ''' name gets a read/write allow rule on every pipe.
    ''' </summary>
    Dim ActiveStrings As New List(Of String)
    Dim UseDRABERELAcc As Boolean = False
    ''' <summary>
    ''' Holds the site account's name after an NTAccount to SID to NTAccount round trip, or "" when
    ''' the account could not be resolved.
    ''' </summary>
    Dim FLMSID As String = ""
    ''' <summary>
    ''' These defaults are kept unless ReadConfig selects TCP/IP; ReadPort then overwrites the IP
    ''' and port.
    ''' </summary>
    Dim m_TransmissionMode As TransmissionMode = TransmissionMode.DOMAIN
    Dim m_IP As String = "0.0.0.0"
    Dim m_Port As String = "1024"
    ''' <summary>
    ''' Created only in TCP/IP mode by LaunchSocketServer. StopServerPipe releases it and sets it
    ''' back to Nothing.
    ''' </summary>
    Dim ServerSocket As PS_Socket
    Dim Tag As Integer = 0
    ''' <summary>
    ''' Counts timer ticks up to five, at which point a garbage collection is forced.
    ''' </summary>
    Dim TrashDay As Integer = 0

    ''' <summary>
    ''' Every pipe instance is created under this fixed name, so clients must open exactly this
    ''' name.
    ''' </summary>
    Private Const PIPENAME As String = "{E4524220-CB73-4520-9F0D-71F0890D63D2}"
    ''' <summary>
    ''' Holds the pipe dispatcher running PipeServerLoop, or the thread running the socket loop,
    ''' depending on the mode.
    ''' </summary>
    Private m_server_thread As Threading.Thread
    ''' <summary>
    ''' Both events are created fresh by each StartServer_AnyMode call. They are manual-reset, so
    ''' once the kill event is set it stays set for every thread that polls it.
    ''' </summary>
    Private m_server_kill As Threading.EventWaitHandle
    Private m_server_ended As Threading.EventWaitHandle
    ''' <summary>
    ''' Incremented by InitializePipeServer and decremented by FinalizePipes. SP_CritSec is dropped
    ''' when this count reaches zero.
    ''' </summary>
    Private n_servers As Integer = 0
    Private SP_CritSec As Object
    ''' <summary>
    ''' A 512 KiB stack, used only for the pipe dispatcher thread.
    ''' </summary>
    Private Const THREADSTACKSIZE As Integer = 524288

    ''' <summary>
    ''' Fills each reply buffer with random bytes before the reply is packed into it. Only the
    ''' packed length is written to the pipe.
    ''' </summary>
    Private Dice As System.Security.Cryptography.RNGCryptoServiceProvider
    ''' <summary>
    ''' Used as the number of instance threads, as the pipe's maximum instance count and, in
    ''' PipeServerLoop, as the bound of the polling loop. Pipes and the hard-coded 0 To 3 loop
    ''' assume it is 4.
    ''' </summary>
    Private numThreads As Integer = 4
    Private npipes As Integer = 0
    ''' <summary>
    ''' One slot per instance thread index. The slot is replaced for each connection, and
    ''' StopServerPipe closes whatever stream each slot holds.
    ''' </summary>
    Private Pipes(0 To 3) As IO.Pipes.NamedPipeServerStream

    ''' <summary>
    ''' The order matters. ReadConfig must run before InitializePipeServer and before any start,
    ''' because StartServer_AnyMode and ServerInstanceThread branch on m_TransmissionMode. The timer
    ''' is enabled before the queue exists, but both seat lists are still empty then, and the first
    ''' tick comes 60 seconds later.
    ''' </summary>
    Public Sub New()

        SyncLock mainLock

            Timer1.Enabled = False
            Timer1.Interval = 60000

            m_strGUID = System.Guid.NewGuid().ToString

            ' If the writer lock cannot be taken within five seconds, ReaderWriterLock throws
            ' ApplicationException and the constructor fails.
            m_rwLock.AcquireWriterLock(5000)
            m_nState = STATE_IDLE
            m_rwLock.ReleaseWriterLock()
            Dim Snow = DateAndTime.Now
            WriteDebuggingInformation(Format(Snow, "Short Date") & " " & Format(Snow, "Long Time") & " New Instance with GUID: " & m_strGUID & vbCrLf)

            Timer1.Enabled = True

            OpeningLog()

            ReadConfig()

            InitializePipeServer()

            m_ProcessQueue = New Garvavia.Threading.ProcessQueue(Of CheckInfo)()
            ' Runs on the queue's worker thread for each item. The flags are tested in a fixed
            ' order, so the first one set wins. A check-in item must carry an active seat, because
            ' the user and PC are read from Active. A check-out item must carry a CLicenseRequest,
            ' because they are read from Request.
            AddHandler m_ProcessQueue.ProcessItem, Sub(sender As Object, info As Garvavia.Threading.ThreadingEventArgs(Of CheckInfo))

                                                       SyncLock dbLock

                                                           ' The Shutdown, WipeCheckouts and NonCheck branches
                                                           ' each leave through Return, which exits the
                                                           ' SyncLock and releases dbLock.
                                                           If info.Item.Shutdown Then
                                                               SQLiteMethods.Shutdown(DBTarget)
                                                               Return
                                                           End If

                                                           If info.Item.WipeCheckouts Then
                                                               SQLiteMethods.WipeCheckouts(DBTarget)
                                                               Return
                                                           End If

                                                           If info.Item.NonCheck Then
                                                               SQLiteMethods.AddOtherEvent(info.Item.EventCode, DBTarget)
                                                               Return
                                                           End If

                                                           If info.Item.CheckIn Then
                                                               SQLiteMethods.RevisedAddNewCheckIn(info.Item.License.ProductName, info.Item.Active.UserName, info.Item.Active.PCName, DBTarget)
                                                           Else
                                                               SQLiteMethods.RevisedAddNewCheckOut(info.Item.License.ProductName, info.Item.Request.UserName, info.Item.Request.PCName, DBTarget)
                                                           End If

                                                       End SyncLock

                                                   End Sub

            ' Started only after the handler is attached, so no queued item is dequeued without a
            ' handler.
            m_ProcessQueue.Start() ' Start Main Queue

        End SyncLock

    End Sub

    ''' <summary>
    ''' On every failure path an item is queued, False is returned and strError explains the cause.
    ''' On success the state becomes ACTIVE and the server thread is running. The serial and access
    ''' arguments must match the license file, case-insensitively.
    ''' </summary>
    Public Function StartListening(TargSer As String, TargAcc As String, ByRef lErrorCode As Long, ByRef strError As String) As Boolean

        RecordAction("Attempting to Start Listening")
        Dim Snow = DateAndTime.Now

        Dim NonCheck As CheckInfo = New CheckInfo(888)
        m_ProcessQueue.QueueItemToProcess(NonCheck)

        m_rwLock.AcquireReaderLock(5000)

        ' The reader lock is released before the long work below. The state is written again only
        ' once the server has started.
        If m_nState <> STATE_IDLE Then

            lErrorCode = PErrorType.PERROR_ALREADY_LISTENING
            strError = "The server is already listening or is trying to cancel."
            m_rwLock.ReleaseReaderLock()

            Dim Check As CheckInfo = New CheckInfo(1)
            m_ProcessQueue.QueueItemToProcess(Check)
            Return False

        Else

            m_rwLock.ReleaseReaderLock()

            Try

                ' ReadLicenseFile empties both seat lists first, so a restart forgets every seat
                ' held in memory. No check-in records are queued for those seats.
                If Not ReadLicenseFile(lErrorCode, strError) Then

                    SyncLock mainLock

                        Dim Check As CheckInfo = New CheckInfo(1)
                        m_ProcessQueue.QueueItemToProcess(Check)
                    End SyncLock

                    Return False

                End If

                Dim isValid As Boolean = True

                ' Under Option Compare Text, a serial of "ab12" matches "AB12".
                If m_strSerialNumber <> TargSer Then
                    isValid = False
                End If

                If m_strAccessCode <> TargAcc Then
                    isValid = False
                End If

                If Not isValid Then

                    strError = "Wrong FLM License for this file."

                    SyncLock mainLock

                        Dim Check As CheckInfo = New CheckInfo(1)
                        m_ProcessQueue.QueueItemToProcess(Check)
                    End SyncLock

                    Return False
                End If

                RecordAction("License File is valid.")

                SyncLock mainLock

                    ' StartServer_AnyMode stops any earlier server before starting. On failure,
                    ' StopServerPipe tears down whatever was half started, for example a socket
                    ' that opened before the thread failed.
                    If Not StartServer_AnyMode() Then
                        lErrorCode = 7
                        strError = "Unable to open the server socket on " & m_IP & ":" & m_Port & "."
                        Dim Check = New CheckInfo(1)
                        m_ProcessQueue.QueueItemToProcess(Check)
                        StopServerPipe()
                        Return False
                    End If

                    ' ACTIVE is set only after the server thread is running. A request that
                    ' arrives in between is still served, because DBQuery never reads m_nState.
                    m_rwLock.AcquireWriterLock(5000)
                    m_nState = STATE_ACTIVE
                    m_rwLock.ReleaseWriterLock()

                    Dim Live As CheckInfo = New CheckInfo(0)
                    m_ProcessQueue.QueueItemToProcess(Live)

                End SyncLock

                Return True

            Catch ex As Exception

                ' Catches failures from parsing, comparison or server start. The error code is 7,
                ' strError carries the full exception text, and the server is stopped again.
                SyncLock mainLock

                    lErrorCode = 7
                    strError = ex.ToString
                    RecordAction("Initial Listener Error.")

                    Dim Check As CheckInfo = New CheckInfo(1)
                    m_ProcessQueue.QueueItemToProcess(Check)

                    'Shutdown Sockets and Threads
                    StopServerPipe()

                End SyncLock

                Return False

            End Try

        End If

    End Function

    ''' <summary>
    ''' The item is queued before the queue is stopped at the end, so it can still be handled. The
    ''' teardown is repeated inside the Catch with a ten-second lock timeout, so a failed first
    ''' attempt still ends in CANCELLING with the server stopped.
    ''' </summary>
    Public Sub StopListening()

        SyncLock mainLock

            Dim Check As CheckInfo = New CheckInfo(999)
            m_ProcessQueue.QueueItemToProcess(Check)

            RecordAction("Attempting to Stop Listening")

        End SyncLock

        Try

            ' The writer lock keeps StartListening's state check from interleaving with the
            ' teardown.
            m_rwLock.AcquireWriterLock(5000)
            m_nState = STATE_CANCELLING

            If m_TransmissionMode = TransmissionMode.TCPIP Then
                FinalizeTCP()
            Else
                FinalizePipes()
            End If

            ' ReleaseLock gives up the writer lock whatever its recursion count.
            m_rwLock.ReleaseLock() ' Closing everything

        Catch ex As Exception

            m_rwLock.AcquireWriterLock(10000)
            m_nState = STATE_CANCELLING

            If m_TransmissionMode = TransmissionMode.TCPIP Then
                FinalizeTCP()
            Else
                FinalizePipes()
            End If

            m_rwLock.ReleaseLock() ' Closing everything

        End Try

        RecordAction("Stopped listening")

        SyncLock mainLock

            ' Stopped last, so the check-in records queued during teardown are at least enqueued
            ' before the queue halts.
            m_ProcessQueue.Stop()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Handles one decoded request and returns a code together with a message for the client. The
    ''' result starts as INTERNALERROR and is overwritten by each branch. PING and ALLOC share one
    ''' path: only the first pool whose serial and access match is considered, because every branch
    ''' inside that loop ends with Exit For.
    ''' </summary>
    Friend Function DBQuery(Operation As FLMOP, prod As GARVAVIA_PRODUCT, compname As String, username As String,
              proc As Long, serial As String, access As String, ByRef dT As Long, ByRef Message As String) As PSLICENSE_ERRORCODE

        Message = ""
        Dim result As PSLICENSE_ERRORCODE = PSLICENSE_ERRORCODE.INTERNALERROR
        SyncLock listenLock
            Try

                Select Case Operation
                    ' TEST only reports whether b_rsvp is set. It checks no codes and touches no
                    ' seats.
                    Case FLMOP.TEST

                        If Not b_rsvp Then
                            result = PSLICENSE_ERRORCODE.FLMNOTENABLED
                            Message = "Failure: FLM Service is not currently licensed."
                        Else
                            Message = "Successful Test"
                            result = PSLICENSE_ERRORCODE.SUCCESS
                        End If

                    ' An existing seat for the same process, codes, PC and user is renewed first.
                    ' Only if CheckPing fails is a new seat taken. For example, a client sending
                    ' PING for process 42 keeps its seat. If the seat has lapsed, the same PING
                    ' quietly allocates a new one.
                    Case FLMOP.PING, FLMOP.ALLOC

                        Message = "Failed: No license matching these codes."
                        result = PSLICENSE_ERRORCODE.BADSERACC

                        ' The lock order here is listenLock, then pools, then, inside CheckPing,
                        ' active seats and pools again. This works only because every path that
                        ' takes these locks in the other order also holds listenLock, apart from
                        ' InvalidateLicense.
                        SyncLock m_udtLicenseArray

                            For Each comp As CLicense In m_udtLicenseArray 'check for matching license
                                If comp.SerialNumber = serial And
                                comp.AccessCode = access Then
                                    'Now Authenticate Request; Ping or Alloc
                                    If CheckPing(prod, compname, username, proc, serial, access, dT) Then
                                        Message = "Success: Request matches currently active license."
                                        result = PSLICENSE_ERRORCODE.SUCCESS
                                        Exit For
                                    End If

                                    '------------------------------------------------------------------------
                                    RecordAction("Got License Request Message.")
                                    g_ErrorLog.Write("Got License Request Message.", EventLogEntryType.Information)
                                    '------------------------------------------------------------------------
                                    'Attempting Allocation

                                    If Not b_rsvp Then
                                        ' The heartbeat has already been refreshed by CheckPing at
                                        ' this point, but the client still receives FLMNOTENABLED.
                                        result = PSLICENSE_ERRORCODE.FLMNOTENABLED
                                        Message = "Failure: FLM Service is not currently licensed."
                                        Exit For
                                    End If

                                    ' proc is a Long narrowed to the Integer procID. A value
                                    ' outside the Integer range throws OverflowException, which
                                    ' the outer Catch turns into INTERNALERROR.
                                    If AddActiveLicense(proc, comp, compname, username, dT) Then
                                        'New Request Allocated

                                        Message = "Success: Allocated license."
                                        result = PSLICENSE_ERRORCODE.SUCCESS

                                    Else

                                        ' GrantLicense refused, so the pool's seats are all in
                                        ' use. No seat is added and nothing is queued.
                                        result = PSLICENSE_ERRORCODE.FLMNOLICENSES
                                        Message = "Failure: All Licenses matching this request are in use."

                                    End If

                                    Exit For

                                End If

                            Next comp

                        End SyncLock

                    ' No pool is consulted; the release only succeeds if an active seat matches
                    ' all five fields. Otherwise the result stays BADSERACC and nothing changes.
                    Case FLMOP.RELEASE

                        Message = "Failed: no matching license to release."
                        result = PSLICENSE_ERRORCODE.BADSERACC

                        'Don't need to authenticate, just free if it's in my queue. If the codes you send aren't active, then the release request will do nothing.

                        '------------------------------------------------------------------------
                        RecordAction("Got License Release Message.")
                        g_ErrorLog.Write("Got License Release Message.", EventLogEntryType.Information)

                        SyncLock m_udtActiveLicenseArray
                            For Each comp As CActiveLicense In m_udtActiveLicenseArray 'the active licenses array
                                If comp.ProcID = proc And 'it matters which proc is asking
                                    comp.SerialNumber = serial And 'naturally it should match all the other
                                    comp.AccessCode = access And ' properties
                                    comp.PCName = compname And
                                    comp.UserName = username Then

                                    ' ReleaseLicense removes the seat from the list being walked.
                                    ' This is tolerated only because Exit For follows at once;
                                    ' advancing the enumerator after the removal would throw
                                    ' InvalidOperationException.
                                    ReleaseLicense(comp)
                                    result = PSLICENSE_ERRORCODE.SUCCESS
                                    Message = "Success: License Released."
                                    Exit For
                                End If

                            Next comp
                        End SyncLock

                    ' A sublicense request succeeds when a pool with the given serial and access
                    ' code exists. It takes no seat, and the product, process, PC and user are
                    ' ignored.
                    Case FLMOP.SUBLICENSE

                        Message = "Failed: No license matching these codes."
                        result = PSLICENSE_ERRORCODE.BADSERACC

                        '------------------------------------------------------------------------
                        RecordAction("Got Sublicense Message.")
                        g_ErrorLog.Write("Got Sublicense Message.", EventLogEntryType.Information)
                        'Sublicensing event, don't need to authenticate
                        If Not b_rsvp Then
                            result = PSLICENSE_ERRORCODE.FLMNOTENABLED
                            Message = "Failure: FLM Service is not currently licensed."
                        Else
                            SyncLock m_udtLicenseArray
                                For Each comp As CLicense In m_udtLicenseArray
                                    If comp.SerialNumber = serial And
                                    comp.AccessCode = access Then

                                        Message = "Success: Parent license is valid."
                                        '---------------------------------------------------------
                                        RecordAction("Sublicense Verfied.")
                                        g_ErrorLog.Write("Sublicense Verified.", EventLogEntryType.Information)
                                        result = PSLICENSE_ERRORCODE.SUCCESS
                                        Exit For

                                    End If
                                Next comp
                            End SyncLock
                        End If

                    ' FLMOP.NONE, and any value not handled above, ends here with INVALIDPARAM.
                    Case Else
                        g_ErrorLog.WriteDebugMessage("Got unknown message.")
                        result = PSLICENSE_ERRORCODE.INVALIDPARAM
                        Message = "Invalid Message Type."

                End Select
            Catch ex As Exception
                ' The client receives only "Internal Error."; the exception details are not passed
                ' into the log call.
                SyncLock mainLock
                    Message = "Internal Error."
                    result = PSLICENSE_ERRORCODE.INTERNALERROR
                    g_ErrorLog.WriteDebugMessage("ProcessReceivedData exception ")
                    WriteToErrorLog("Data Processing Error", EventLogEntryType.Error)
                End SyncLock
            End Try

        End SyncLock
        Return result

    End Function

    ''' <summary>
    ''' Returns True when the caller still holds a seat and b_rsvp is set, and in that case also
    ''' refreshes the seat's heartbeat. dT is compared with the seat's stored TimeStamp. For
    ''' example, with a stored value of 5000, dT 5080 is within 100, so the error count resets and
    ''' 5080 is stored. dT 5300 differs by 300, so DTErrors rises to 1 and 5000 is kept.
    ''' </summary>
    Private Function CheckPing(prod As GARVAVIA_PRODUCT, compname As String, username As String,
              proc As Long, serial As String, access As String, ByRef dT As Long) As Boolean

        g_ErrorLog.WriteDebugMessage("Got Heartbeat Message.")
        RecordAction("Got Heartbeat Message")

        Dim result As Boolean = False

        ' Sweeps out lapsed seats first, so a seat silent for more than the timeout cannot be
        ' renewed. The caller then falls through to a fresh allocation.
        RefreshLicenses()

        SyncLock m_udtActiveLicenseArray

            'Ping routine--this will also happen with an ALLOCATE command
            'Ping should return yes or no on the issue of whether or not a license set is still active.

            For Each comp As CActiveLicense In m_udtActiveLicenseArray
                ' Seats with more than three consecutive timestamp errors no longer match, so
                ' every later ping from that process fails.
                If comp.ProcID = proc And
                                comp.SerialNumber = serial And
                                comp.AccessCode = access And
                                comp.PCName = compname And
                                comp.DTErrors <= 3 And
                                comp.UserName = username Then 'we have a match, license is active. Don't need to inquire about product.

                    If Math.Abs(dT - comp.TimeStamp) > 100 Then
                        comp.DTErrors += 1
                    Else
                        comp.DTErrors = 0
                        comp.TimeStamp = dT
                    End If

                    ' On the fourth mismatch in a row this returns False without refreshing the
                    ' heartbeat. DBQuery then attempts a fresh allocation, and the old seat, which
                    ' later pings no longer match, is reclaimed once its heartbeat times out.
                    If comp.DTErrors > 3 Then
                        'drop off
                        Return False
                    Else

                        ' When b_rsvp is not set, the heartbeat is still refreshed below but the
                        ' method returns False.
                        If b_rsvp Then
                            result = True
                        End If

                        UpdateActiveLicense(comp)

                    End If

                    Exit For 'Breaks out on the first match.

                End If
            Next

        End SyncLock

        Return result

    End Function

    Public ReadOnly Property CustomerNumber() As Long
        Get
            Return m_lCustomerNumber
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return m_strSerialNumber
        End Get
    End Property

    Public ReadOnly Property AccessCode() As String
        Get
            Return m_strAccessCode
        End Get
    End Property

    Public ReadOnly Property GUID() As String
        Get
            Return m_strGUID
        End Get
    End Property

    ''' <summary>
    ''' Clears both lists before parsing, so a failed parse leaves no pools. Until a reload
    ''' succeeds, every PING and ALLOC then returns BADSERACC. Any failure sets lErrorCode to 7 and
    ''' fills strError.
    ''' </summary>
    Private Function ReadLicenseFile(ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        RecordAction("Attempting to read license file")
        Dim Snow = Now
        SyncLock m_udtActiveLicenseArray
            m_udtActiveLicenseArray.Clear()
        End SyncLock

        SyncLock m_udtLicenseArray
            m_udtLicenseArray.Clear()
        End SyncLock

        Try
            Dim xpxml As New CPXML
            Dim bRet As Boolean = False

            ''------------------------------------------------------------------------
            'Make sure license file exists

            If Not xpxml.LicenseFileExists Then
                SyncLock mainLock
                    lErrorCode = 7
                    strError = "License file " & xpxml.LicenseFilePath & " does not exist."
                    RecordAction("Unable to open license file.")
                End SyncLock
                Return False
            End If

            ''------------------------------------------------------------------------
            'WriteDebuggingInformation
            WriteDebuggingInformation(Format(DateTime.Now, "Short Date") & " " & Format(DateTime.Now, "Long Time") & " Attempting license file parsing for GUID: " & m_strGUID & vbCrLf)

            ''------------------------------------------------------------------------
            'Parse the license file

            SyncLock m_udtLicenseArray
                ' ParseLicenseFile fills the pool list in place and returns the customer number,
                ' serial and access code through its ByRef arguments. The pool lock is held
                ' throughout, so a request cannot read a half-filled list.
                bRet = xpxml.ParseLicenseFile(m_udtLicenseArray, m_lCustomerNumber, m_strSerialNumber, m_strAccessCode, lErrorCode, strError)
                If Not bRet Then
                    RecordAction("Unable to parse license file.")
                    g_ErrorLog.WriteInformation("Unable to parse license file.")
                    g_ErrorLog.WriteDebugMessage("Unable to parse license file: " & strError)
                Else
                    For Each udtLicense As CLicense In m_udtLicenseArray
                        RecordAction("Licensed product: " & udtLicense.ProductName.ToString & " Number of seats: " & udtLicense.LicensedSeats.ToString())
                        g_ErrorLog.WriteInformation("Licensed product " & udtLicense.ProductName.ToString & " Number of seats " & udtLicense.LicensedSeats.ToString)
                    Next
                End If
            End SyncLock

            If Not bRet Then
                SyncLock mainLock
                    Return False
                End SyncLock
            End If

            Return True
        Catch ex As Exception
            SyncLock mainLock
                lErrorCode = 7
                strError = ex.ToString
                RecordAction("License file parsing error.")
                WriteToErrorLog("License file parsing error.", EventLogEntryType.Error)
                g_ErrorLog.WriteDebugMessage("License file parsing error: " & strError)
            End SyncLock
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops the active seat whose Handle matches, returns its seat to the parent pool and queues a
    ''' check-in record. If no seat matches, nothing happens. If the parent pool is gone, the seat
    ''' is removed without a release or a record.
    ''' </summary>
    Public Sub InvalidateLicense(ByVal strHandle As String)
        Dim udtLicense As CLicense
        Dim udtActiveLicense As CActiveLicense

        SyncLock mainLock
            Dim Snow = Now
        End SyncLock

        SyncLock m_udtActiveLicenseArray
            For Each udtActiveLicense In m_udtActiveLicenseArray
                If strHandle = udtActiveLicense.Handle Then
                    Dim strParentHandle As String = udtActiveLicense.ParentHandle

                    ' The item is removed from the list being walked. Every path below returns
                    ' before the enumerator advances again, which keeps the For Each from
                    ' throwing.
                    m_udtActiveLicenseArray.Remove(udtActiveLicense)

                    ' Takes the active-seat lock and then the pool lock, the same order as
                    ' RefreshLicenses, but without holding listenLock.
                    SyncLock m_udtLicenseArray
                        For Each udtLicense In m_udtLicenseArray
                            If udtLicense.Handle = strParentHandle Then
                                udtLicense.ReleaseLicense()

                                Dim Check As CheckInfo = New CheckInfo(udtLicense, udtActiveLicense)
                                m_ProcessQueue.QueueItemToProcess(Check)

                                Return
                            End If
                        Next udtLicense
                    End SyncLock

                    Return
                End If
            Next udtActiveLicense
        End SyncLock
    End Sub

    ''' <summary>
    ''' The timer is off while the sweep runs, so a slow sweep cannot overlap the next tick. Every
    ''' fifth tick, about five minutes at the 60-second interval, also forces a garbage collection.
    ''' The sweep runs under listenLock, as it does within a request, so it cannot take the seat and
    ''' pool locks in the opposite order to a request that holds them.
    ''' </summary>
    Private Sub Timer1_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        Timer1.Enabled = False

        SyncLock listenLock
            RefreshLicenses()
        End SyncLock

        Timer1.Enabled = True
        TrashDay += 1
        If TrashDay >= 5 Then
            TrashDay = 0
            GC.Collect()
        End If

    End Sub

    ''' <summary>
    ''' Called from the timer under listenLock, and from CheckPing inside DBQuery, which also holds
    ''' listenLock. Each lapsed seat is removed, its pool seat is released and a check-in record is
    ''' queued.
    ''' </summary>
    Private Sub RefreshLicenses()

        ' A statement that throws is skipped and the sweep continues, so one faulty entry does not
        ' stop the rest from being checked.
        On Error Resume Next

        Dim udtActiveLicense As CActiveLicense

        Dim clock As DateTime = DateAndTime.Now

        SyncLock m_udtActiveLicenseArray
            ' A copy is walked, so removing a lapsed seat does not end the sweep.
            For Each udtActiveLicense In m_udtActiveLicenseArray.ToArray()
                Dim Lhrt As DateTime = udtActiveLicense.LastHeartbeat

                ' DateDiff counts minute boundaries crossed, not elapsed seconds. A heartbeat at
                ' 10:00:59 read at 10:03:00 gives 3 and is dropped after about two minutes. A
                ' heartbeat at 10:00:00 read at 10:02:59 gives 2 and is kept.
                If DateAndTime.DateDiff(DateInterval.Minute, Lhrt, clock) > MAX_HEARTBEAT_TIMEOUT Then
                    Dim strParentHandle As String = udtActiveLicense.ParentHandle

                    m_udtActiveLicenseArray.Remove(udtActiveLicense)

                    SyncLock m_udtLicenseArray
                        For Each udtLicense As CLicense In m_udtLicenseArray
                            If udtLicense.Handle = strParentHandle Then

                                udtLicense.ReleaseLicense()

                                ' The check-in record carries the lapsed seat's user and PC, so
                                ' the database shows who held the seat.
                                Dim Check As CheckInfo = New CheckInfo(udtLicense, udtActiveLicense)
                                m_ProcessQueue.QueueItemToProcess(Check)

                                Exit For
                            End If
                        Next udtLicense

                    End SyncLock

                End If
            Next udtActiveLicense
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes a seat from the given pool only when its GrantLicense returns True. The check-out
    ''' record is queued before the seat is added to the list. The new seat starts with a heartbeat
    ''' of now and the client's dT as its TimeStamp. Its ParentHandle, the pool's Handle, is what
    ''' release and the sweep later use to find the pool.
    ''' </summary>
    Private Function AddActiveLicense(procID As Integer, udtLicense As CLicense, pcname As String, username As String, dT As Long) As Boolean

        Dim Snow = DateAndTime.Now

        SyncLock listenLock
            WriteDebuggingInformation(Format(Snow, "Short Date") & " " & Format(Snow, "Long Time") & " Entered Add Active License for GUID: " & m_strGUID & vbCrLf)
        End SyncLock

        If udtLicense.GrantLicense Then

            RecordAction("CHECK-OUT: License for " & udtLicense.ProductName & " was checked out by " & username & " via PC " & pcname)

            Dim Request As New CLicenseRequest
            Request.ProcID = procID
            Request.PCName = pcname
            Request.UserName = username
            Request.SerialNumber = udtLicense.SerialNumber
            Request.AccessCode = udtLicense.AccessCode

            Dim Check As CheckInfo = New CheckInfo(udtLicense, Request)
            m_ProcessQueue.QueueItemToProcess(Check)

            ' The argument order must match CActiveLicense's constructor: process, product,
            ' serial, access, PC, user, heartbeat, parent handle, then timestamp.
            Dim udtActiveLicense As New CActiveLicense(procID,
                                                        udtLicense.ProductName,
                                                        udtLicense.SerialNumber,
                                                        udtLicense.AccessCode,
                                                        pcname,
                                                        username,
                                                        DateAndTime.Now,
                                                        udtLicense.Handle,
                                                        dT
                                                        )

            SyncLock m_udtActiveLicenseArray
                m_udtActiveLicenseArray.Add(udtActiveLicense)
            End SyncLock

            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Resets the two-minute window that RefreshLicenses measures.
    ''' </summary>
    Private Sub UpdateActiveLicense(udtActiveLicense As CActiveLicense)
        SyncLock listenLock
            udtActiveLicense.LastHeartbeat = DateAndTime.Now

        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds the pool through the seat's ParentHandle, returns the seat to it, removes the seat
    ''' from the active list and queues a check-in record. If no pool matches, it returns False and
    ''' leaves the seat in the list. The only caller already holds the active-list lock.
    ''' </summary>
    Private Function ReleaseLicense(udtActiveLicense As CActiveLicense) As Boolean

        Dim udtLicense As CLicense

        Dim Snow As DateTime = DateAndTime.Now

        SyncLock listenLock
            WriteDebuggingInformation(Format(Snow, "Short Date") & " " & Format(Snow, "Long Time") & " Entered Release License for GUID: " & m_strGUID & vbCrLf)
        End SyncLock

        SyncLock m_udtLicenseArray
            For Each udtLicense In m_udtLicenseArray
                If udtLicense.Handle = udtActiveLicense.ParentHandle Then

                    SyncLock listenLock
                        udtLicense.ReleaseLicense()

                        RecordAction("CHECK-IN: License for " & udtLicense.ProductName & " was checked in by " & udtActiveLicense.UserName & " via PC " & udtActiveLicense.PCName)

                        g_ErrorLog.WriteInformation("License for " & udtLicense.ProductName & " released by " & udtActiveLicense.PCName)

                        ' The remove runs on the caller's list while the caller is enumerating it.
                        ' DBQuery's Exit For right after the call is what keeps the loop valid.
                        m_udtActiveLicenseArray.Remove(udtActiveLicense)

                        Dim Check As CheckInfo = New CheckInfo(udtLicense, udtActiveLicense)
                        m_ProcessQueue.QueueItemToProcess(Check)

                    End SyncLock

                    Return True

                End If
            Next udtLicense
        End SyncLock

        Return False

    End Function

    ''' <summary>
    ''' Parses the license file into a throwaway list only to log each product's seat count at
    ''' start-up. It leaves the instance's serial, access and pool fields untouched.
    ''' </summary>
    Private Sub OpeningLog()
        Dim ALA As New ArrayList
        Dim XP As CPXML
        XP = New CPXML
        Dim lCustomerNumber As Long = 0
        Dim strSerialNumber As String = ""
        Dim strAccessCode As String = ""
        Dim lErrorCode As Long = 0
        Dim strError As String = ""
        Dim Message As String = ""

        ' On success, each product line is preceded by a line break, so the logged message begins
        ' with an empty line.
        If XP.ParseLicenseFile(ALA, lCustomerNumber, strSerialNumber, strAccessCode, lErrorCode, strError) Then
            For Each lic As CLicense In ALA
                Message = Message & vbCrLf & "License for " & lic.ProductName & " has " & lic.LicensedSeats & " Seats."
            Next
        Else
            Message = "ERROR: Unable to read license file"
        End If

        RecordAction(Message)

    End Sub

    Private Sub WriteDebuggingInformation(strDebugging As String)
        g_ErrorLog.WriteDebugMessage(strDebugging)
    End Sub

    Private Sub WriteToErrorLog(strError As String, elType As EventLogEntryType)
        g_ErrorLog.Write(strError, elType)
    End Sub

#Region "Pipe Methods"

    ''' <summary>
    ''' Clears the thread and event fields so the null checks in StopServerPipe pass before any
    ''' start. It also counts this server and creates the random source used for replies.
    ''' </summary>
    Private Sub InitializePipeServer()
        m_server_thread = Nothing
        m_server_kill = Nothing
        m_server_ended = Nothing

        n_servers += 1
        If SP_CritSec = Nothing Then
            SP_CritSec = New Object
        End If

        Dice = New Security.Cryptography.RNGCryptoServiceProvider
    End Sub

    ''' <summary>
    ''' Also called from StopListening; it stops the pipe server and undoes InitializePipeServer's
    ''' count.
    ''' </summary>
    Private Sub FinalizePipes()
        StopServerPipe()
        n_servers -= 1
        If n_servers = 0 And Not SP_CritSec Is Nothing Then
            SP_CritSec = Nothing
        End If
    End Sub

    Private Sub FinalizeTCP()
        StopServerPipe()
    End Sub

    ''' <summary>
    ''' Runs at every start as well as at every stop, so each step is null-guarded and works even
    ''' when nothing is running. The order is: socket, then the server thread through the kill
    ''' event, then the pipe streams, then the events. Returns True when the sequence completes; the
    ''' outer Catch logs and returns False.
    ''' </summary>
    Public Function StopServerPipe() As Boolean

        RecordAction("Stopping Server")
        Try

            If ServerSocket IsNot Nothing Then
                ServerSocket.Finalize()
                ServerSocket = Nothing
            End If

        Catch ex As Exception


        End Try

        Try
            If (m_server_thread IsNot Nothing) Then
                If (m_server_thread.IsAlive) Then
                    ' Setting the manual-reset event ends each instance loop at its next check,
                    ' and lets the socket loop see the request to stop.
                    m_server_kill.Set()
                    IO.File.Delete(PIPENAME)
                    ' Waits at most one second. A thread still alive after this and a further 100
                    ' ms is aborted.
                    m_server_ended.WaitOne(1000)
                    Try
                        If (m_server_thread.IsAlive) Then
                            Threading.Thread.Sleep(100)
                            m_server_thread.Abort()
                            RecordAction("Killed Server Thread")
                        End If
                    Catch ex As Exception
                        RecordAction("Failure killing server thread")
                    End Try
                    Threading.Thread.Sleep(100)

                    m_server_thread = Nothing
                End If
            End If

            ' Closing a stream that is blocked in WaitForConnection makes that call throw, which
            ' lets the instance thread reach its kill check and end.
            If (Pipes IsNot Nothing) Then
                For Each p As System.IO.Pipes.NamedPipeServerStream In Pipes
                    Try
                        If p IsNot Nothing Then
                            p.Close()
                            p.Dispose()
                        End If
                    Catch ex As Exception

                    End Try
                Next
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If

            ' The events are closed only after the threads have been stopped, since the threads
            ' hold references to them.
            If m_server_ended IsNot Nothing Then
                m_server_ended.Close()
                m_server_ended = Nothing
            End If

            If m_server_kill IsNot Nothing Then
                m_server_kill.Close()
                m_server_kill = Nothing
            End If

            Return True

        Catch ex As Exception
            RecordAction("Error stopping server")
        End Try

    End Function

    ''' <summary>
    ''' Always stops the previous server and creates new kill and ended events, so a restart never
    ''' reuses a set event. Returns LaunchSocketServer's result in TCP/IP mode and True once the
    ''' pipe dispatcher thread has started.
    ''' </summary>
    Public Function StartServer_AnyMode() As Boolean

        StopServerPipe()
        m_server_kill = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)
        m_server_ended = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)
        m_server_kill.Reset()
        m_server_ended.Reset()

        If m_TransmissionMode = TransmissionMode.TCPIP Then
            Return LaunchSocketServer()
        Else
            m_server_thread = New System.Threading.Thread(AddressOf PipeServerLoop, THREADSTACKSIZE)
            m_server_thread.Priority = Threading.ThreadPriority.Normal
            m_server_thread.IsBackground = True
            m_server_thread.Start()
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns True only when OpenServerSocket returns 0, and only then starts the loop thread. On
    ''' failure, ServerSocket is left for the caller's StopServerPipe to release.
    ''' </summary>
    Private Function LaunchSocketServer() As Boolean
        ServerSocket = New PS_Socket(m_IP, m_Port, Me)
        If ServerSocket IsNot Nothing Then
            If ServerSocket.OpenServerSocket() = 0 Then
                RecordAction("Socket Server Opened")
                ' The loop receives this start's kill and ended events. StopServerPipe sets the
                ' first and waits on the second.
                m_server_thread = New System.Threading.Thread(Sub() ServerSocket.SocketServerLoop(m_server_kill, m_server_ended))
                m_server_thread.Priority = Threading.ThreadPriority.Normal
                m_server_thread.IsBackground = True
                m_server_thread.Start()

            Else
                RecordAction("Socket Error")
                Return False
            End If
        Else
            RecordAction("Socket Server Failed to Start")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Starts four instance threads, then waits until all of them end. When the For loop finishes,
    ''' i is 4, and the wait loop counts it down to zero.
    ''' </summary>
    Private Sub PipeServerLoop()
        Try

            Dim i As Integer = 0
            ' Holds five slots, but only slots 0 to 3 are filled and polled.
            Dim Table(0 To numThreads) As Threading.Thread
            For i = 0 To 3
                npipes += 1
                Dim C As Integer = i
                ' Each lambda captures its own copy C, not the loop variable. Capturing i directly
                ' would let threads see a later value of i, so two threads could share one Pipes
                ' slot.
                Table(C) = New System.Threading.Thread(Sub() ServerInstanceThread(C))
                Table(C).IsBackground = True
                Table(C).Start()
            Next

            Threading.Thread.Sleep(250)

            ' Each instance thread loops until the kill event is set, it throws or it is aborted,
            ' so this loop ends only when all four have ended. Join(250) polls the threads in turn
            ' and clears each finished slot, so every thread is counted once.
            While i > 0
                For j As Integer = 0 To numThreads - 1
                    If Table(j) IsNot Nothing Then
                        If Table(j).Join(250) Then
                            Table(j) = Nothing
                            i -= 1
                        End If
                    End If
                Next j
            End While
            RecordAction("Server exhausted, exiting.")

        Catch ex As Exception
            RecordAction("Error in server cycle.")
        End Try
    End Sub

    ''' <summary>
    ''' In domain and workgroup modes, builds one PipeSecurity for this thread and reuses it for
    ''' every stream. It then serves one connection at a time until the kill event is set. An
    ''' exception outside the inner Try blocks ends this instance for good, and the dispatcher
    ''' counts it as finished.
    ''' </summary>
    Private Sub ServerInstanceThread(i As Integer)

        Try

            RecordAction("Beginning Server Instance: " & i.ToString)
            Dim PS As IO.Pipes.PipeSecurity = New IO.Pipes.PipeSecurity
            ' The kill event of the start that launched this instance; a later start makes its own.
            Dim Kill As Threading.EventWaitHandle = m_server_kill

            ' Both branches start from SetMainRights. Domain mode adds the enabled groups;
            ' workgroup mode adds only the site account's rule.
            If m_TransmissionMode = TransmissionMode.DOMAIN Or m_TransmissionMode = TransmissionMode.WORKGROUP Then
                SetMainRights(PS)

                If m_TransmissionMode = TransmissionMode.DOMAIN Then
                    For Each entry In ActiveStrings
                        PS.AddAccessRule(New IO.Pipes.PipeAccessRule(entry,
                                         IO.Pipes.PipeAccessRights.ReadWrite,
                                         Security.AccessControl.AccessControlType.Allow))
                    Next
                ElseIf m_TransmissionMode = TransmissionMode.WORKGROUP Then
                    If FLMSID IsNot "" Then
                        ' In workgroup mode the GarvaviaFLM account is either allowed read/write
                        ' or, when its registry flag is not TRUE, explicitly denied full control.
                        ' A deny entry takes precedence over the allow entries from SetMainRights.
                        If UseDRABERELAcc Then
                            PS.AddAccessRule(New IO.Pipes.PipeAccessRule(FLMSID,
                                        IO.Pipes.PipeAccessRights.ReadWrite,
                                        Security.AccessControl.AccessControlType.Allow))
                        Else
                            PS.AddAccessRule(New IO.Pipes.PipeAccessRule(FLMSID,
                                        IO.Pipes.PipeAccessRights.FullControl,
                                        Security.AccessControl.AccessControlType.Deny))
                        End If
                    End If
                End If

                ' One stream per connection: a new server instance is created, waits for a client,
                ' serves one request and is closed before the next. With numThreads as the
                ' instance limit, at most four clients are connected at a time. The loop ends once
                ' StopServerPipe sets the kill event and closes the waiting stream.
                Do Until Kill.WaitOne(0)

                    ' If this stream would exceed numThreads live instances of the name, the
                    ' constructor throws, and the outer Catch ends the thread. Message mode
                    ' delivers each client write as one message, with 2048-byte buffers in each
                    ' direction.
                    Pipes(i) = New IO.Pipes.NamedPipeServerStream(PIPENAME, IO.Pipes.PipeDirection.InOut, numThreads,
                                                IO.Pipes.PipeTransmissionMode.Message, IO.Pipes.PipeOptions.None, 2048, 2048, PS)

                    Dim waitOK As Boolean = False
                    Try
                        ' Blocks until a client connects. When the call fails, for example because
                        ' StopServerPipe closed the stream, no packet is read, the stream is
                        ' closed and the kill check runs.
                        Pipes(i).WaitForConnection()
                        waitOK = True
                    Catch ex As Exception
                        RecordAction("Connection Error: " & i.ToString)
                    End Try
                    If waitOK Then
                        ReadWritePacket(Pipes(i), i)
                    End If
                    Try
                        ' Flush before Close lets the reply be written out before the instance is
                        ' torn down for the next connection.
                        Pipes(i).Flush()
                        Pipes(i).Close()
                    Catch ex As Exception
                        RecordAction("Disconnection Error: " & i.ToString)
                    End Try

                Loop

            End If

        Catch ex As Exception
            RecordAction("Error with server instance: " & i.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Serves exactly one request per connection: it reads once, decodes the request, answers and
    ''' returns, after which the caller closes the stream. A read failure ends the call with no
    ''' reply.
    ''' </summary>
    Private Sub ReadWritePacket(ByRef ioStream As IO.Pipes.NamedPipeServerStream, threadID As Integer)

        Tag += 1

        Try

            Dim Packet As New PSPack
            Dim serverRecvArray() As Byte
            serverRecvArray = New Byte(0 To 4096) {}
            Dim nReadBytes As Integer
            Dim Connected As Boolean = False

            Try
                ' A single Read of up to 4096 bytes is treated as the whole request, and
                ' nReadBytes tells UnpackFLMData how much of the buffer is valid.
                nReadBytes = ioStream.Read(serverRecvArray, 0, 4096)
                Connected = True
            Catch ex As Exception
                RecordAction("Iostream error")
                Connected = False
            End Try

            If Connected Then

                Dim userName As String = "-"
                Dim pcName As String = "-"
                Dim serial As String = "-"
                Dim access As String = "-"

                Dim Operation As FLMOP = FLMOP.NONE
                Dim prod As GARVAVIA_PRODUCT = GARVAVIA_PRODUCT.GARVAVIAPRODUCT_NONE
                Dim Process As Integer = 0
                Dim DT As Long = 0&

                Dim msgOut As String = ""
                Dim buffer(0 To 4096) As Byte
                Dim bufleng As Integer = 10

                Dim Randvalue(0 To 4096) As Byte
                Dice.GetBytes(Randvalue)
                ' On success, UnpackFLMData fills the operation, product, process, user, PC,
                ' serial, access and timestamp. A failure yields an INVALIDPARAM reply instead of
                ' a DBQuery call.
                If Packet.UnpackFLMData(serverRecvArray, nReadBytes,
                    Operation, prod, Process, userName, pcName, serial, access, DT) Then

                    Dim code As PSLICENSE_ERRORCODE

                    ' DBQuery takes the PC name before the user name, the reverse of UnpackFLMData.
                    ' Swapping these arguments would file the user and PC under each other's names
                    ' in the active seats and in the database log.
                    code = DBQuery(Operation, prod, pcName, userName,
                                       Process, serial, access, DT, msgOut)
                    ' PackFLMret writes the reply into the random-filled buffer and returns its
                    ' length, which sets how many bytes are sent.
                    bufleng = Packet.PackFLMret(Randvalue, code, msgOut)

                Else
                    RecordAction("Message appears corrupted.")
                    bufleng = Packet.PackFLMret(Randvalue, PSLICENSE_ERRORCODE.INVALIDPARAM, "Packet Appears Corrupted.")
                End If

                RecordAction("Writing to Pipe.")
                ioStream.Write(Randvalue, 0, bufleng)

            End If
        Catch ex As Exception
            RecordAction("Read/Write Error")

        End Try

    End Sub

    ''' <summary>
    ''' Maps an error code to display text and returns True when the code is known. Every text
    ''' except SUCCESS starts with a space, so it can be appended directly after other text.
    ''' Unlisted codes yield "&lt;unknown error code&gt;" and False.
    ''' </summary>
    Friend Function GetErrorString(err As PSLICENSE_ERRORCODE, ByRef txt As String) As Boolean

        Dim bRet As Boolean = True

        Select Case err

            Case PSLICENSE_ERRORCODE.FILENOTFOUND
                txt = " FILENOTFOUND"

            Case PSLICENSE_ERRORCODE.PATHNOTFOUND
                txt = " PATHNOTFOUND"

            Case PSLICENSE_ERRORCODE.DDEFAILURE
                txt = " DDEFAILURE"

            Case PSLICENSE_ERRORCODE.BADEXTENSION
                txt = " BADEXTENSION"

            Case PSLICENSE_ERRORCODE.ACCESSDENIED
                txt = " ACCESSDENIED"

            Case PSLICENSE_ERRORCODE.DLLNOTFOUND
                txt = " DLLNOTFOUND"

            Case PSLICENSE_ERRORCODE.NOTENOUGHMEMORY
                txt = " NOTENOUGHMEMORY"

            Case PSLICENSE_ERRORCODE.SHARINGVIOLATION
                txt = " SHARINGVIOLATION"

            Case PSLICENSE_ERRORCODE.INVALIDPARAM
                txt = " INVALIDPARAM"

            Case PSLICENSE_ERRORCODE.PRODUCTNOTFOUND
                txt = " PRODUCTNOTFOUND"

            Case PSLICENSE_ERRORCODE.CANNOTACCESSSIMDB
                txt = " CANNOTACCESSSIMDB"

            Case PSLICENSE_ERRORCODE.PIPEFAILED
                txt = " PIPEFAILED. Failed Connection with the License Server"

            Case PSLICENSE_ERRORCODE.CANCELLED
                txt = " CANCELLED. Operation cancelled by user"

            Case PSLICENSE_ERRORCODE.INTERNALERROR
                txt = " INTERNALERROR"

            Case PSLICENSE_ERRORCODE.UNDEFINED
                txt = " UNDEFINED"

            Case PSLICENSE_ERRORCODE.FAILED
                txt = " FAILED"

            Case PSLICENSE_ERRORCODE.SUCCESS
                txt = "SUCCESS"

            Case PSLICENSE_ERRORCODE.NODRIVER
                txt = " NODRIVER. No Sentinel Driver installed"

            Case PSLICENSE_ERRORCODE.NOSIM
                txt = " NOSIM. No SIM(s) found"

            Case PSLICENSE_ERRORCODE.BADSIM
                txt = " BADSIM. SIM(s) found is defective"

            Case PSLICENSE_ERRORCODE.EXPIRED
                txt = " EXPIRED. Temporary License has expired"

            Case PSLICENSE_ERRORCODE.BADSERACC
                txt = " BADSERACC. Serial and Access codes not valid for present SIM(s)"

            Case PSLICENSE_ERRORCODE.DESFAILURE
                txt = " DESFAILURE. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.CRCFAILURE
                txt = " CRCFAILURE. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.SIMWRITE
                txt = " SIMWRITE. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.SIMREAD
                txt = " SIMREAD. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.CLOCKALTER
                txt = " CLOCKALTER. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.REGISTRYALTER
                txt = " REGISTRYALTER. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.SIMALTER
                txt = " SIMALTER. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.BADREGISTRY
                txt = " BADREGISTRY. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.REGISTRYWRITE
                txt = " REGISTRYWRITE. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.BADPRODUCT
                txt = " BADPRODUCT. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.BADDATETIME
                txt = " BADDATETIME. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.WRONGVERSION
                txt = " WRONGVERSION. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.WRONGPRODUCT
                txt = " WRONGPRODUCT. Internal error. Please check software installed components"

            Case PSLICENSE_ERRORCODE.ALREADYRUNNING
                txt = " ALREADYRUNNING. Failed to allocate a license because it is already in use by another app instance"

            Case PSLICENSE_ERRORCODE.FLMSERVERNOTFOUND
                txt = " FLMSERVERNOTFOUND. FLM failed to initialize."

            ' failed to allocate a license because FLM seems to not hold licenses for this product
            Case PSLICENSE_ERRORCODE.FLMNOLICENSES
                txt = " FLMNOLICENSES. FLM Does not hold licenses for this product."

            ' failed to create or initialize FLM object
            Case PSLICENSE_ERRORCODE.UNABLETOCREATEFLM
                txt = " UNABLETOCREATEFLM. FLM failed to initialize."

            ' FLM is not enabled in this computer
            Case PSLICENSE_ERRORCODE.FLMNOTENABLED
                txt = " FLMNOTENABLED. FLM is not enabled in this computer.. Please check the program installation"

            Case PSLICENSE_ERRORCODE.LOCKEDBYOTHERUSER
                txt = " LOCKEDBYOTHERUSER. Failed to allocate a license because it is locked by another user"

            ' program bug; function call w/o a valid WPHANDLE...
            Case PSLICENSE_ERRORCODE.NOHANDLE
                txt = " NOHANDLE. Internal error. Please check the program installation"

            Case PSLICENSE_ERRORCODE.NODIALOG
                txt = " NODIALOG. Internal error. Please check the program installation"

            ' failed to access the COM server license manager library
            Case PSLICENSE_ERRORCODE.COMERROR
                txt = " COMERROR. Failed to communicate with registered license objects. Please check the program installation"

            Case PSLICENSE_ERRORCODE.SIGNATUREERROR
                txt = " SIGNATUREERROR. Failed to check digital signature in one or more app. files"

            Case PSLICENSE_ERRORCODE.CLASSNOTREGISTERED
                txt = " CLASSNOTREGISTERED. COM Error.. Please check the program installation"

            Case PSLICENSE_ERRORCODE.AGGREGATIONFAILED
                txt = " AGGREGATIONFAILED. COM Error.. Please check the program installation"

            Case PSLICENSE_ERRORCODE.NOINTERFACE
                txt = " NOINTERFACE. COM Error.. Please check the program installation"

            Case PSLICENSE_ERRORCODE.ELEVATIONDISABLED
                txt = " ELEVATIONDISABLED. COM Error.. Please check the program installation"

            Case PSLICENSE_ERRORCODE.UNKNOWNCOMERROR
                txt = " UNKNOWNCOMERROR. COM Error.. Please check the program installation"

            Case Else
                txt = "<unknown error code>"
                bRet = False

        End Select

        Return bRet

    End Function

    ''' <summary>
    ''' The mode string is compared case-insensitively, so "tcpip" selects TCP/IP. A missing or
    ''' unrecognised value, or a missing key, falls back to domain mode.
    ''' </summary>
    Private Sub ReadConfig()
        Dim Mode As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config", "Transmission Mode", "")

        If Mode = "DOMAIN" Then
            RecordAction("Set to Domain Mode")
            ReadDomain()
        ElseIf Mode = "WORKGROUP" Then
            RecordAction("Set to WorkGroup Mode")
            ReadWorkGroup()
        ElseIf Mode = "TCPIP" Then
            RecordAction("Set to TCP/IP Mode")
            ReadPort()
        Else
            RecordAction("Mode Preference not found, defaulting to Domain Mode")
            ReadDomain()
        End If

    End Sub

    ''' <summary>
    ''' Appends to ActiveStrings without clearing it, so it relies on being called once, from the
    ''' constructor. Each group whose registry value is TRUE and whose name resolves is allowed on
    ''' the pipes.
    ''' </summary>
    Private Sub ReadDomain()

        m_TransmissionMode = TransmissionMode.DOMAIN

        For Each entry In ConfigOptions

            Dim Result As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                        entry, "")
            RecordAction(entry & ": " & Result)

            If Result = "TRUE" Then
                RecordAction("Match for " & entry)
                ' A group that cannot be resolved returns "" and is skipped, so one bad entry does
                ' not stop the others.
                Dim SID As String = GetLocalizedSIDString(entry)
                If SID IsNot "" Then
                    ActiveStrings.Add(SID)
                    RecordAction("Granting permissions for: " & entry)
                End If
            End If

        Next

        Const SITEACC As String = "GarvaviaFLM"
        Dim Result2 As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                        SITEACC, "")
        RecordAction(SITEACC & ": " & Result2)

        Try
            ' The round trip from name to SID and back throws when the account does not exist,
            ' which sends control to the Catch. On success it yields the account's resolved name.
            Dim MacID = (New Security.Principal.NTAccount("GarvaviaFLM")).Translate(GetType(Security.Principal.SecurityIdentifier))
            Dim Account As String = MacID.Translate(GetType(Security.Principal.NTAccount)).ToString
            FLMSID = Account
            RecordAction("GarvaviaFLM ID Found")
            ' UseDRABERELAcc is set only when the account exists and the registry value is TRUE.
            If Result2 = "TRUE" Then
                UseDRABERELAcc = True
            End If
        Catch ex As Exception
            RecordAction("GarvaviaFLM ID not found")
            UseDRABERELAcc = False
            FLMSID = ""
        End Try

    End Sub

    ''' <summary>
    ''' Every domain or workgroup pipe gets full control for Creator Owner and Local System. The
    ''' registry value Current ID, when present, is used as an account name and also granted full
    ''' control. Names that fail to localise are skipped.
    ''' </summary>
    Private Sub SetMainRights(ps As IO.Pipes.PipeSecurity)

        Dim Creator As String = GetLocalizedSIDString("Creator Owner")
        If Creator IsNot "" Then
            ps.AddAccessRule(New IO.Pipes.PipeAccessRule(Creator,
                        IO.Pipes.PipeAccessRights.FullControl,
                        Security.AccessControl.AccessControlType.Allow))
            RecordAction("Granting permissions for: Creator Owner")
        End If

        Dim System As String = GetLocalizedSIDString("System")
        If System IsNot "" Then
            ps.AddAccessRule(New IO.Pipes.PipeAccessRule(System,
                    IO.Pipes.PipeAccessRights.FullControl,
                    Security.AccessControl.AccessControlType.Allow))
            RecordAction("Granting permissions for: System")
        End If

        Dim CU As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config", "Current ID", "")
        If CU <> "" Then
            ps.AddAccessRule(New IO.Pipes.PipeAccessRule(CU,
                    IO.Pipes.PipeAccessRights.FullControl,
                    Security.AccessControl.AccessControlType.Allow))
            RecordAction("Granting permissions for: Current")
        End If

    End Sub
    ''' <summary>
    ''' Only the site account is resolved here, and ActiveStrings stays empty. This matches
    ''' ServerInstanceThread, which uses ActiveStrings only in domain mode.
    ''' </summary>
    Private Sub ReadWorkGroup()

        m_TransmissionMode = TransmissionMode.WORKGROUP

        Const SITEACC As String = "GarvaviaFLM"
        Dim Result2 As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                    SITEACC, "")

        RecordAction(SITEACC & ": " & Result2)

        Try
            Dim MacID = (New Security.Principal.NTAccount("GarvaviaFLM")).Translate(GetType(Security.Principal.SecurityIdentifier))
            Dim Account As String = MacID.Translate(GetType(Security.Principal.NTAccount)).ToString
            FLMSID = Account
            RecordAction("GarvaviaFLM ID Found")
            If Result2 = "TRUE" Then
                UseDRABERELAcc = True
            End If
        Catch ex As Exception
            RecordAction("GarvaviaFLM ID not found")
            UseDRABERELAcc = False
            FLMSID = ""
        End Try

    End Sub

    ''' <summary>
    ''' Sets TCP/IP mode and validates the IP and port from the registry. Any invalid value falls
    ''' back to a default and is logged.
    ''' </summary>
    Private Sub ReadPort()

        m_TransmissionMode = TransmissionMode.TCPIP

        'This block tries to find the designated Server IP from the Config File
        Dim IP As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                        "Server IP", "")
        Dim Port As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                          "Server Port", "")

        Dim QIP As Net.IPAddress

        If IP = "" Then
            m_IP = "0.0.0.0"
        ElseIf Net.IPAddress.TryParse(IP, QIP) Then
            m_IP = IP
        Else
            m_IP = "0.0.0.0"
            RecordAction("IP address " & IP & "is invalid, defaulting to 0.0.0.0")
        End If

        Dim PortIssue As Boolean = True
        Dim PT As Integer

        ' Ports below 1024 and non-numbers become 1024. For example, "80" and "abc" both give
        ' 1024, while "5000" is kept as given. No upper bound is checked here.
        If Integer.TryParse(Port, PT) Then
            If PT >= 1024 Then
                m_Port = Port
                PortIssue = False
            End If
        End If

        If PortIssue Then
            m_Port = "1024"
            RecordAction("Port " & Port & " is invalid, defaulting to 1024.")
        End If

        RecordAction("Target IP is " & m_IP & " and Target Port is " & m_Port)

    End Sub

    ''' <summary>
    ''' Turns a fixed English group name into the account name the local system uses, so the pipe
    ''' rules work on any language setting. Returns "" for an unknown name or when localisation
    ''' fails.
    ''' </summary>
    Private Function GetLocalizedSIDString(Input As String) As String

        Const DomainTarg As String = "Domain ID"
        Dim Curr As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\GARVAVIA\FLM\12.0\Config",
                        DomainTarg, "")

        Dim ID As Security.Principal.WellKnownSidType

        ' Case labels match without regard to case, so "system" is also accepted.
        Select Case Input

            Case "Authenticated Users"
                ID = Security.Principal.WellKnownSidType.AuthenticatedUserSid

            Case "Domain Guests"
                ID = Security.Principal.WellKnownSidType.AccountDomainGuestsSid

            Case "Domain Users"
                ID = Security.Principal.WellKnownSidType.AccountDomainUsersSid

            Case "Everyone"
                ID = Security.Principal.WellKnownSidType.WorldSid

            Case "This Organization"
                ID = Security.Principal.WellKnownSidType.ThisOrganizationSid

            Case "Other Organization"
                ID = Security.Principal.WellKnownSidType.OtherOrganizationSid

            Case "Creator Owner"
                ID = Security.Principal.WellKnownSidType.CreatorOwnerSid

            Case "System"
                ID = Security.Principal.WellKnownSidType.LocalSystemSid

            Case Else
                ID = Security.Principal.WellKnownSidType.NullSid

        End Select

        ' NullSid is used only as the marker for an unrecognised input, so no rule is ever built
        ' from it.
        If ID = Security.Principal.WellKnownSidType.NullSid Then
            Return ""
        End If

        Try

            ' The two domain groups need the domain SID read from the Domain ID value. If that
            ' value is empty or malformed, the SecurityIdentifier constructor throws and the Catch
            ' returns "".
            If ID = Security.Principal.WellKnownSidType.AccountDomainUsersSid Or
                ID = Security.Principal.WellKnownSidType.AccountDomainGuestsSid Then

                Dim MainSID As New Security.Principal.SecurityIdentifier(Curr)
                RecordAction("Setting Domain Target")
                Return (New Security.Principal.SecurityIdentifier(ID, MainSID).Translate(GetType(Security.Principal.NTAccount)).ToString)

            Else
                ' The other groups are well-known SIDs that need no domain SID, so Nothing is
                ' passed.
                Return (New Security.Principal.SecurityIdentifier(ID, Nothing).Translate(GetType(Security.Principal.NTAccount)).ToString)

            End If

        Catch ex As Exception
            RecordAction("Error Localizing " & Input)
            Return ""

        End Try

    End Function

#End Region

End Class
