' Runs a threaded TCP server that answers requests from a fixed pool of worker slots.
' OpenServerSocket binds and listens on m_address:m_port, and then SocketServerLoop blocks in
' Accept. For each accepted connection the loop claims a slot through allocate_thread_handle and
' starts ServerInstance on a background thread with that slot's event pair. ServerInstance reads
' one request, lets PS_SOCKETDATA.ServerProcessAnswer unpack it, query the parent and pack a
' reply, sends that reply and signals the slot done. The slot arrays and n_thread_handles are
' shared under threads_critsec, and Terminate or Close reaps every counted slot and closes the
' listening socket.
Option Compare Text

Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports DRABERELService_v12.Globals

Friend Class PS_Socket

    ''' <summary>
    ''' Failure codes returned by OpenServerSocket; each is a distinct negative value, so any result
    ''' below ERROR_SUCCESS means the server is not listening.
    ''' </summary>
    Private SOCKET_ERROR As Integer = -1
    Private SOCKET_CANNOTINITIALIZE As Integer = -100
    Private SOCKET_CANNOTCONNECT As Integer = -101
    Private SOCKET_CANNOTSEND As Integer = -102
    Private SOCKET_FAILSTOSHUTDOWNSEND As Integer = -103
    Private SOCKET_FAILSTORECEIVE As Integer = -104
    Private SOCKET_FAILSTOSTARTUP As Integer = -105
    Private SOCKET_FAILSTOBIND As Integer = -106
    Private SOCKET_FAILSTOLISTEN As Integer = -107


    Private ERROR_SUCCESS As Integer = 0
    ''' <summary>
    ''' Pool size: the event loops in Initialize and Finalize cover slots 0 to 15, although the
    ''' three arrays below are declared with upper bound 16.
    ''' </summary>
    Private SOCKET_NSUBTHREADS As Integer = 16

    ''' <summary>
    ''' One random generator, created in Initialize and handed to every worker through
    ''' ServerInstance.
    ''' </summary>
    Private Dice As System.Security.Cryptography.RNGCryptoServiceProvider
    Private m_Parent As CPFLMServerClient

    ''' <summary>
    ''' Parallel per-slot arrays: a slot index picks the worker thread, its started event and its
    ''' finished event.
    ''' </summary>
    Private thread_handles(SOCKET_NSUBTHREADS) As Threading.Thread
    Private thread_running(SOCKET_NSUBTHREADS) As Threading.EventWaitHandle
    Private thread_done(SOCKET_NSUBTHREADS) As Threading.EventWaitHandle
    ''' <summary>
    ''' Number of slots counted as in use; the counter only grows in allocate_thread_handle and only
    ''' shrinks from the top in terminate_thread.
    ''' </summary>
    Private n_thread_handles As Integer
    ''' <summary>
    ''' Lock for the slot arrays and the counter; Monitor locks are reentrant, so
    ''' allocate_thread_handle can call terminate_thread while it holds this lock.
    ''' </summary>
    Private threads_critsec As Object

    ''' <summary>
    ''' Per-connection state, copied by value into each worker's lambda; the two events are the
    ''' slot's shared handles, not copies.
    ''' </summary>
    Structure PS_SOCKETDATA
        Public acceptsocket As Socket
        Public ServerIsRunning As Threading.EventWaitHandle
        '  ServerBegin and ServerStop are somewhat ambiguous given the threaded nature of the server
        '  They are more accurately ServerThreadOpening and ServerThreadClosing as all active instances
        '  can continue to run in parallel
        Public ServerIsDone As Threading.EventWaitHandle

        ''' <summary>
        ''' Always leaves a packed reply in data_out, even on failure; it returns False only when an
        ''' exception escapes the inner handlers, and the caller then sends that reply as a
        ''' fallback.
        ''' </summary>
        Public Function ServerProcessAnswer(ByVal data_in() As Byte, ByVal size_in As Integer, ByVal data_out() As Byte, ByVal size_out As Integer, ByVal Dice As System.Security.Cryptography.RNGCryptoServiceProvider, parent As CPFLMServerClient) As Boolean
            RecordAction("Processing Socket Input")
            Dim code As PSPack.PSLICENSE_ERRORCODE = PSPack.PSLICENSE_ERRORCODE.FAILED

            Dim userName = "-"
            Dim pcName = "-"
            Dim serial = "-"
            Dim accessCode = "-"

            Dim op = PSPack.FLMOP.NONE
            Dim product = PSPack.GARVAVIA_PRODUCT.GARVAVIAPRODUCT_NONE
            Dim processId As Integer = 0
            Dim dT As Long = 0

            Dim psp As New PSPack
            Dim message = ""

            ' Scratch reply buffer of 4097 bytes, matching the length of ServerInstance's
            ' bytesout, so the whole-buffer BlockCopy fits.
            Dim data_tmp(4096) As Byte

            Try
                Dim CommandOK As Boolean = False
                ' A request that fails to unpack, or that throws while unpacking, counts as an
                ' unknown command.
                Try : CommandOK = psp.UnpackFLMData(data_in, size_in, op, product, processId, userName, pcName, serial, accessCode, dT) : Catch : CommandOK = False : End Try
                If CommandOK Then
                    RecordAction("Database query succeeds")
                    Try
                        ' DBQuery fills message by reference and gives the code that goes back to
                        ' the client; a throw here becomes FLMNOTENABLED.
                        code = parent.DBQuery(op, product, pcName, userName, processId, serial, accessCode, dT, message)
                    Catch ex As Exception
                        RecordAction("Exception During FLM Database Access.")
                        message = "Exception During FLM Database Access"
                        code = PSPack.PSLICENSE_ERRORCODE.FLMNOTENABLED
                    End Try
                Else
                    code = PSPack.PSLICENSE_ERRORCODE.FAILED
                    message = "Unknown command. Connection error"
                    RecordAction("Unknown command. Connection error")
                End If

                RecordAction("Got return code: " & code.ToString())
                'fake random data
                Dice.GetBytes(data_tmp)

                ' The buffer is filled with random bytes first, so any bytes PackFLMret does not
                ' write stay random instead of zero.
                size_out = psp.PackFLMret(data_tmp, code, message)
                If (size_out > 0) Then
                    RecordAction("Reply Prepared.")
                    ' Data_out is the caller's array, so the copy puts the reply straight into
                    ' ServerInstance's send buffer.
                    Buffer.BlockCopy(data_tmp, 0, data_out, 0, data_tmp.Length)
                    data_tmp = Nothing
                End If
            Catch
                ' Any exception outside the inner handlers still produces an INVALIDPARAM reply,
                ' built the same way as the normal reply.
                RecordAction("Exception during server handshake, probably caused by packet corruption.")
                code = PSPack.PSLICENSE_ERRORCODE.INVALIDPARAM
                message = "Exception during server handshake, probably caused by packet corruption."
                Dice.GetBytes(data_tmp)
                size_out = psp.PackFLMret(data_tmp, code, message)
                If (size_out > 0) Then
                    RecordAction("Reply Prepared.")
                    Buffer.BlockCopy(data_tmp, 0, data_out, 0, data_tmp.Length)
                    data_tmp = Nothing
                End If
                Return False
            End Try
            Return True
        End Function
    End Structure

    ''' <summary>
    ''' Resets the instance for a new address and port: it creates the cancel event and fresh
    ''' manual-reset event pairs for slots 0 to 15, and it sets the slot counter back to zero.
    ''' </summary>
    Public Overloads Sub Initialize(ByVal address As String, ByVal port As Integer)

        RecordAction("Initializing Socket: " & address & ":" & port.ToString())

        Dice = New System.Security.Cryptography.RNGCryptoServiceProvider()

        m_address = address
        m_port = port
        m_socket = Nothing
        n_thread_handles = 0

        m_Cancel = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)

        For i = 0 To SOCKET_NSUBTHREADS - 1
            thread_running(i) = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)
            thread_done(i) = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset)
        Next

        ' The lock object is created only once, so calling Initialize again keeps the lock that
        ' running threads may hold.
        If threads_critsec = Nothing Then threads_critsec = New Object()

    End Sub

    Public Sub New()
        Call Me.Initialize("", 0)
    End Sub

    Public Sub New(ByVal address As String, ByVal port As Integer, Parent As CPFLMServerClient)
        m_Parent = Parent
        Call Me.Initialize(address, port)
    End Sub

    ''' <summary>
    ''' Stops the server and then closes the cancel event and every slot event; errors are only
    ''' logged.
    ''' </summary>
    Public Sub Finalize()
        Try
            RecordAction("Finalizing Socket Server")
            Terminate()
            If m_Cancel IsNot Nothing Then m_Cancel.Close()
            For i = 0 To SOCKET_NSUBTHREADS - 1
                If thread_running(i) IsNot Nothing Then thread_running(i).Close()
                If thread_done(i) IsNot Nothing Then thread_done(i).Close()
            Next
        Catch ex As Exception
            RecordAction("Finalization Error")
        End Try
    End Sub

    ''' <summary>
    ''' Reaps all counted worker slots before it closes the listening socket.
    ''' </summary>
    Public Sub Close()
        Try
            RecordAction("Closing Socket")
            terminate_threads()
            If m_socket IsNot Nothing Then
                m_socket.Close()
                m_socket = Nothing
            End If
        Catch ex As Exception
            RecordAction("Failure Closing Socket")
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while a listening socket exists. It sets the cancel event and then closes the
    ''' socket, so a blocked Accept in SocketServerLoop throws and the loop ends.
    ''' </summary>
    Public Sub Terminate()
        RecordAction("Socket Server Terminating")
        If (m_socket IsNot Nothing) Then
            m_Cancel.Set()
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Worker body for one connection: it handles one receive and one send, then closes the
    ''' connection.
    ''' </summary>
    Public Sub ServerInstance(ByVal data As PS_SOCKETDATA)
        RecordAction("Server Instance initiated successfully.")
        data.ServerIsRunning.Set()
        ' Buffer for reading data 
        Dim bytes(1024) As Byte       'Receive
        Dim bytesout(4096) As Byte    'Respond
        Try
            ' A single Receive of up to 1025 bytes; a request split across packets is processed
            ' from only the part read here.
            Dim socketrecv As Integer = data.acceptsocket.Receive(bytes, bytes.Length, 0)
            RecordAction("Server recieved socket transmission")
            Dim socketsend As Integer = bytesout.Length
            Dim socketreturn As Integer = 0
            ' Socketsend starts at the full buffer length of 4097, so the reply is sent as the
            ' whole buffer.
            If data.ServerProcessAnswer(bytes, socketrecv, bytesout, socketsend, Me.Dice, Me.m_Parent) Then
                RecordAction("Primary transmission.")
                socketreturn = data.acceptsocket.Send(bytesout, socketsend, 0)
                If socketreturn <> socketsend Then
                    RecordAction("ERROR: Socket fails to reply.")
                Else
                    RecordAction("Socket replied.")
                End If
            Else
                RecordAction("Fallback transmission.")
                data.acceptsocket.Send(bytesout, socketsend, 0)
            End If
        Catch
            RecordAction("Socket Server Instance Failure.")
        Finally
            ' The connection is closed on every path, including receive or send failures.
            data.acceptsocket.Close()
        End Try
        ' Marks the slot finished; allocate_thread_handle polls thread_done to find slots it can
        ' reuse.
        data.ServerIsRunning.Reset()
        data.ServerIsDone.Set()
    End Sub

    ''' <summary>
    ''' Returns ERROR_SUCCESS once the socket is bound and listening; otherwise it returns one of
    ''' the negative SOCKET_ codes that says which step failed.
    ''' </summary>
    Public Function OpenServerSocket() As Integer
        RecordAction("Opening Server Socket")
        Dim serveraddress As System.Net.SocketAddress
        Try
            serveraddress = Me.CalculateSocketAddress()
            ' CalculateSocketAddress returns Nothing when the address text cannot be parsed as an
            ' IP address.
            If (serveraddress Is Nothing) Then Return SOCKET_CANNOTINITIALIZE
            If serveraddress.Family = AddressFamily.Unspecified Then
                RecordAction("ERROR: Socket failed on startup.")
                Return SOCKET_FAILSTOSTARTUP
            End If
            Me.m_socket = New Socket(serveraddress.Family, SocketType.Stream, ProtocolType.Tcp)
            If Me.m_socket Is Nothing Then
                RecordAction("ERROR: Socket cannot initialize.")
                Return SOCKET_CANNOTINITIALIZE
            End If
            'Setup the listening socket
            Dim serveripe As System.Net.IPEndPoint = New System.Net.IPEndPoint(0L, 0).Create(serveraddress)
            ' The endpoint is rebuilt from the serialized address, so binding uses the family
            ' computed above.
            Try : Me.m_socket.bind(serveripe) : Catch : RecordAction("Socket Bind Failure. Address may be invalid.") : Return SOCKET_FAILSTOBIND : End Try
            'The 5 here is the maximum number of pending connections
            Try : Me.m_socket.Listen(5) : Catch : RecordAction("ERROR: Socket fails to listen.") : Return SOCKET_FAILSTOLISTEN : End Try
        Catch
            RecordAction("Critical Socket Failure")
            Return SOCKET_ERROR
        End Try
        RecordAction("Successfully opened server socket.")
        Return ERROR_SUCCESS
    End Function

    ''' <summary>
    ''' Returns a slot index for a new worker. While fewer than 15 slots are counted, it returns the
    ''' next counter value: first call 1, then 2, up to 15. After that, it takes the first slot with
    ''' no thread, such as the unused slot 0.
    ''' </summary>
    Public Function allocate_thread_handle() As Integer

        RecordAction("Allocating Thread Handle")

        Dim h As Integer = -1

        ' Every so often, we'll grab a new thread handle
        ' Partially due to the use thread number as an index above, partially otherwise
        ' It might not always be the lowest availabe index
        SyncLock (threads_critsec)
            If (n_thread_handles < SOCKET_NSUBTHREADS - 1) Then
                n_thread_handles += 1
                h = n_thread_handles
            End If
            If h = -1 Then
                Dim k As Integer = 0
                While (h = -1 And k < SOCKET_NSUBTHREADS)
                    If thread_handles(k) Is Nothing Then h = k
                    k += 1
                End While
            End If
        End SyncLock

        If h >= 0 Then Return h

        ' Wait patiently, 100 cycles times 10ms = 1 second tops
        Dim iwait As Integer = 0
        ' All slots are busy: it polls for a slot whose worker has set thread_done and reaps that
        ' slot so it can be reused.
        While (iwait < 100)
            SyncLock (threads_critsec)
                Dim k As Integer = 0
                While (h = -1 And k < n_thread_handles)
                    If thread_handles(k) Is Nothing Then
                        ' Not entirely sure this is possible, but whatever
                        h = k
                    ElseIf (thread_done(k).WaitOne(0)) Then
                        ' Terminate_thread lowers the counter when k is the top slot; the next
                        ' line raises it back because the slot is being reused.
                        terminate_thread(k)
                        ' Clearing the top slot lowered the counter, but the slot is handed out
                        ' again here, so it stays counted.
                        If k = n_thread_handles Then n_thread_handles += 1
                        h = k
                    End If
                    k += 1
                End While
            End SyncLock
            If h >= 0 Then Return h
            System.Threading.Thread.Sleep(10)
            iwait += 1
        End While

        Return 0  ' Likely to beg a crash, but a crash is still better than a hang

    End Function

    ''' <summary>
    ''' Reaps one counted slot. It gives the worker 100 ms to signal done, then 100 ms more before
    ''' aborting it, and it clears the thread reference. Indexes outside 0 to n_thread_handles-1 are
    ''' ignored.
    ''' </summary>
    Public Sub terminate_thread(ByVal i As Integer)
        Try
            RecordAction("Terminating Socket Thread " & i.ToString())
            SyncLock (threads_critsec)
                If (i >= 0 And i < n_thread_handles) Then
                    If (thread_handles(i) IsNot Nothing AndAlso thread_handles(i).IsAlive) Then
                        thread_done(i).WaitOne(100)
                        If (thread_handles(i).IsAlive) Then
                            System.Threading.Thread.Sleep(100)
                            thread_handles(i).Abort()
                            RecordAction("Killed Socket Thread " & i.ToString())
                        End If
                        thread_handles(i) = Nothing
                    End If
                    ' Only the started event is reset here; SocketServerLoop resets thread_done
                    ' when it starts the slot's next thread.
                    thread_running(i).Reset()
                    ' The count shrinks only when the top slot is reaped; reaping a lower slot
                    ' leaves the counter unchanged.
                    If i = n_thread_handles - 1 Then n_thread_handles -= 1
                End If
            End SyncLock
            Return
        Catch
            RecordAction("Exception terminating Socket Thread " & i.ToString())
            Return
        End Try
    End Sub

    Public Sub terminate_threads()
        RecordAction("Socket Threads Terminating")
        ' Reaps from the top down. Each call on slot n_thread_handles-1 lowers the count by one,
        ' so the loop ends at zero.
        While (n_thread_handles > 0) : terminate_thread(n_thread_handles - 1) : End While
    End Sub

    ''' <summary>
    ''' Accept loop. It runs until cancel is set or any exception occurs, then sets ended and calls
    ''' Close, which reaps all workers and releases the listening socket.
    ''' </summary>
    Public Sub SocketServerLoop(ByVal cancel As Threading.EventWaitHandle, ByVal ended As Threading.EventWaitHandle)
        RecordAction("Launching Server Loop")
        Dim acceptsocket As Socket
        Try
            Do Until cancel.WaitOne(0)
                Try

                    RecordAction("Is m_socket connected? " & Me.m_socket.Connected.ToString())
                    RecordAction("Is m_socket blocking? " & Me.m_socket.Blocking.ToString())

                    ' Accept blocks, so cancel is checked again only after a connection arrives or
                    ' the socket is closed and Accept throws.
                    acceptsocket = Me.m_socket.Accept()

                    RecordAction("Socket Accepted.")
                    ' This can wait up to one second when all slots are busy, and no new
                    ' connection is accepted during that time.
                    Dim i As Integer = allocate_thread_handle()
                    RecordAction("Thread Handle Allocated: " & i.ToString())
                    Dim data As PS_SOCKETDATA
                    data.acceptsocket = acceptsocket
                    data.ServerIsRunning = thread_running(i)
                    data.ServerIsDone = thread_done(i)
                    RecordAction("Data vals set")
                    ' The lambda captures the structure copy, so each worker keeps its own
                    ' accepted socket and its slot's events.
                    thread_handles(i) = New Threading.Thread(Sub() ServerInstance(data))
                    thread_handles(i).IsBackground = True
                    RecordAction("Server Instance prepped")
                    If thread_handles(i) IsNot Nothing Then
                        RecordAction("Server accepts socket " & i.ToString())
                        ' Both events are cleared before Start so the wait below and the
                        ' allocator's done check see only this thread's signals.
                        data.ServerIsRunning.Reset()
                        data.ServerIsDone.Reset()
                        thread_handles(i).Start()
                        RecordAction("Socket thread launched.")
                        ' Gives the worker up to 100 ms to report that it has started before the
                        ' loop accepts again; a timeout does not stop the loop.
                        data.ServerIsRunning.WaitOne(100)
                    Else
                        RecordAction("Server did not accept socket.")
                    End If
                Catch
                    ' Despite the log text, the Exit Do below ends the loop after any failure,
                    ' including Accept throwing once Terminate closes the socket.
                    RecordAction("Socket Loop Failure, retrying.")
                    If m_Cancel.WaitOne(0) Then m_Cancel.Reset()
                    Exit Do
                End Try
            Loop
        Catch
            RecordAction("Critical Socket Server Failure.")
        End Try
        ended.Set()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Serializes m_address and m_port into a SocketAddress, or returns Nothing if parsing fails.
    ''' </summary>
    Public Function CalculateSocketAddress() As System.Net.SocketAddress
        Dim SocketAddress As System.Net.SocketAddress

        Try
            RecordAction("Calculating Socket Address for: " & m_address & ":" & m_port.ToString())
            SocketAddress = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(m_address), m_port).Serialize()
            RecordAction("Calculated Family: " & SocketAddress.Family.ToString())
            Return SocketAddress
        Catch
            RecordAction("Unable to calculate socket address for: " & m_address & ":" & m_port.ToString())
            SocketAddress = Nothing
            Return SocketAddress
        End Try
    End Function

    Private m_address As String
    Private m_port As Integer
    Private m_socket As Socket

    Private m_Cancel As Threading.EventWaitHandle

    ''' <summary>
    ''' Fills the FLMreturn structure p with random bytes. B holds size+1 bytes, and PtrToStructure
    ''' reads the structure's marshaled size from it, so size must cover that length.
    ''' </summary>
    Public Sub LCS_RandomData(ByRef p As PSPack.FLMreturn, ByVal size As Integer)
        Dim b(size) As Byte
        Dice.GetBytes(b)
        ' Pinning keeps the array from being moved by the garbage collector while its address is
        ' read; the pin is freed once the structure has been copied.
        Dim pin = GCHandle.Alloc(b, GCHandleType.Pinned)
        Dim ptr = Marshal.UnsafeAddrOfPinnedArrayElement(b, 0)
        p = Runtime.InteropServices.Marshal.PtrToStructure(Of PSPack.FLMreturn)(ptr)
        pin.Free()
    End Sub
End Class
