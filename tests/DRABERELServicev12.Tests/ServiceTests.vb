<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a database made from FLM.sql, the registry values the service reads (TCP/IP on
''' 127.0.0.1 and a free port) and the licence file in the application folder; all are undone after.
''' The listener is created directly, as StartService would after a passed licence check.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private Const PathsKey As String = "SOFTWARE\Garvavia\Paths"
    Private Const ConfigKey As String = "SOFTWARE\Garvavia\FLM\12.0\Config"
    ''' <summary>
    ''' Taken when the instance is built, before SetValue creates any key. Dispose then either
    ''' deletes the whole tree or restores the saved values one by one.
    ''' </summary>
    Private ReadOnly hadKey As Boolean = Registry.LocalMachine.OpenSubKey("SOFTWARE\Garvavia") IsNot Nothing
    ''' <summary>
    ''' Each entry is the key path, the value name and the value it held before (Nothing if it was
    ''' absent). Dispose replays these to restore the registry.
    ''' </summary>
    Private ReadOnly saved As New List(Of Tuple(Of String, String, Object))
    ''' <summary>
    ''' The GUID in "N" form makes a fresh folder per test instance, so no two tests share a
    ''' database or trace file.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "flm-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly db As String = Path.Combine(dir, "flm.db")
    Private ReadOnly licPath As String = New CPXML().LicenseFilePath
    Private ReadOnly port As Integer

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' Runs the schema script against a database file that does not exist yet. A script that
        ' returns no rows makes Exec return an empty string.
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FLM.sql")))
        ' Port 0 lets the operating system choose a free port. The listener is stopped at once so
        ' the service under test can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        ' Every value goes through SetValue so that Dispose can undo it.
        SetValue(PathsKey, "FLMDataPath", db)
        SetValue(ConfigKey, "Transmission Mode", "TCPIP")
        SetValue(ConfigKey, "Server IP", "127.0.0.1")
        SetValue(ConfigKey, "Server Port", port.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' When the tree did not exist before, deleting it also removes every key SetValue created.
        ' False means a missing tree does not throw.
        If Not hadKey Then
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Garvavia", False)
        Else
            For Each s In saved
                Using k = Registry.LocalMachine.CreateSubKey(s.Item1)
                    ' A saved Nothing means the value was absent before the test, so it is
                    ' deleted, not written back.
                    If s.Item3 Is Nothing Then k.DeleteValue(s.Item2, False) Else k.SetValue(s.Item2, s.Item3)
                End Using
            Next
        End If
        ' The licence file is removed even in tests that never wrote one. File.Delete does not
        ' throw when the file is missing.
        File.Delete(licPath)
        Directory.Delete(dir, True)
    End Sub

    Private Sub SetValue(key As String, name As String, value As String)
        Using k = Registry.LocalMachine.CreateSubKey(key)
            ' The old value must be read before SetValue overwrites it, or Dispose could not
            ' restore it.
            saved.Add(Tuple.Create(key, name, k.GetValue(name)))
            k.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>
    ''' Opens a new connection per call and returns the first column of every row, joined with
    ''' commas. For example, two rows u1 and u2 give "u1,u2".
    ''' </summary>
    Private Function Exec(sql As String) As String
        Using con As New SQLiteConnection("Data Source=" & db & ";BusyTimeout=5000") ' waits while the service writes
            con.Open()
            Using r = New SQLiteCommand(sql, con).ExecuteReader()
                Dim rows As New List(Of String)
                While r.Read() : rows.Add(r(0).ToString()) : End While
                Return String.Join(",", rows)
            End Using
        End Using
    End Function

    ''' <summary>The History action codes in order, polled until they read as expected (the queue writes them).</summary>
    Private Sub AssertHistory(expected As String)
        Dim sw = Stopwatch.StartNew()
        ' History rows are written asynchronously, so this polls every 50 ms for up to 10 s. The
        ' final Assert reads again so that a timeout reports the actual sequence.
        While Exec("SELECT Action_Code FROM History ORDER BY History_ID") <> expected AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal(expected, Exec("SELECT Action_Code FROM History ORDER BY History_ID"))
    End Sub

    Private Function CheckedOutUsers() As String
        ' Joins each checkout to its user by User_ID, sorted by name, so the result does not
        ' depend on checkout order.
        Return Exec("SELECT User_Name FROM Checked_Out JOIN Users USING (User_ID) ORDER BY User_Name")
    End Function

    ''' <summary>
    ''' Each pool is "product|serial|access|seats". For example, "4021 Tool Crib|S1|A1|2" becomes
    ''' one License element with two seats. The header's FLM-S and FLM-A are the values Serve passes
    ''' to StartListening.
    ''' </summary>
    Private Sub WriteLicence(ParamArray pools() As String)
        Dim x = "<LicenseFile><CustomerNumber>77</CustomerNumber><FLMSerialNumber>FLM-S</FLMSerialNumber><FLMAccessCode>FLM-A</FLMAccessCode>"
        For Each p In pools
            Dim f = p.Split("|"c)
            x &= $"<License><ProductName>{f(0)}</ProductName><SerialNumber>{f(1)}</SerialNumber><AccessCode>{f(2)}</AccessCode><NumSeats>{f(3)}</NumSeats></License>"
        Next
        File.WriteAllText(licPath, New CEncrypt().EncryptAES(x & "</LicenseFile>"))
    End Sub

    ''' <summary>A request in the PSPack layout, sent over a socket; answers the reply's code and message.</summary>
    Private Function Ask(op As FLMOP, proc As Integer, user As String, serial As String, access As String, Optional dT As Long = 1000) As String
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        ' BinaryWriter writes little-endian, and the literal 0 is an Int32. This gives the 20-byte
        ' header: op at 0, product at 4, process id at 8 and Int64 dT at 12.
        w.Write(CInt(op)) : w.Write(0) : w.Write(proc) : w.Write(dT)
        ' For user u1 with S1 and A1, the strings are 2, 5, 2 and 2 bytes, each after a 4-byte
        ' count. The packet is 20+6+9+6+6 = 47 bytes.
        For Each s In {user, "PC-" & user, serial, access}
            Dim b = Encoding.UTF8.GetBytes(s)
            w.Write(b.Length) : w.Write(b)
        Next
        Return Send(ms.ToArray())
    End Function

    Private Function Send(packet() As Byte) As String
        Using c As New TcpClient("127.0.0.1", port)
            ' A read that waits longer than 10 s throws instead of hanging the test.
            c.ReceiveTimeout = 10000
            c.GetStream().Write(packet, 0, packet.Length)
            Dim r As New BinaryReader(c.GetStream())
            ' The code is shown by its enum name. For example, 21 reads as FLMNOLICENSES and 5 as
            ' BADSERACC.
            Dim code As PSLICENSE_ERRORCODE = r.ReadInt32()
            Dim reply = code.ToString() & " " & Encoding.UTF8.GetString(r.ReadBytes(r.ReadInt32()))
            c.GetStream().CopyTo(Stream.Null) ' the server closes the connection after its reply
            Return reply
        End Using
    End Function

    Private Function Code(op As FLMOP, proc As Integer, user As String, serial As String, access As String, Optional dT As Long = 1000) As String
        ' Keeps only the text before the first space, which is the enum name.
        Return Ask(op, proc, user, serial, access, dT).Split(" "c)(0)
    End Function

    Private Function Start(server As CPFLMServerClient, serial As String, access As String, ByRef err As String) As Long
        ' Returns -1 when StartListening succeeds; otherwise it returns the code StartListening
        ' wrote into lCode.
        Dim lCode As Long = -1
        Return If(server.StartListening(serial, access, lCode, err), -1, lCode)
    End Function

    ''' <summary>Starts a listener on a licence with this one pool, runs body, then stops it.</summary>
    Private Sub Serve(pool As String, body As Action(Of CPFLMServerClient))
        WriteLicence(pool)
        Dim server As New CPFLMServerClient()
        ' StopListening in Finally frees the port even when an assertion inside body fails.
        Try
            Assert.Equal(-1, Start(server, "FLM-S", "FLM-A", ""))
            body(server)
        Finally
            server.StopListening()
        End Try
    End Sub

    <Fact>
    Public Sub ServesSeatsOverTcpAndRecordsThem()
        ' The pool has two seats, so the third distinct ALLOC must be refused.
        Serve("4021 Tool Crib|S1|A1|2", Sub(server)
            Assert.Equal("SUCCESS Successful Test", Ask(FLMOP.TEST, 0, "u0", "", ""))
            Assert.Equal("SUCCESS Success: Allocated license.", Ask(FLMOP.ALLOC, 1, "u1", "S1", "A1"))
            Assert.Equal("SUCCESS", Code(FLMOP.ALLOC, 2, "u2", "S1", "A1"))
            Assert.Equal("FLMNOLICENSES", Code(FLMOP.ALLOC, 3, "u3", "S1", "A1"))
            ' The PING repeats process 1, user u1 and the same serial and access as the first
            ' ALLOC.
            Assert.Equal("SUCCESS Success: Request matches currently active license.", Ask(FLMOP.PING, 1, "u1", "S1", "A1"))
            ' One entry for the start and one per granted ALLOC. The refused ALLOC, the TEST and
            ' the PING add none.
            AssertHistory("0,5,5")
            Assert.Equal("u1,u2", CheckedOutUsers())
            ' Each checkout must link to the History row of its own ALLOC through both History_ID
            ' and User_ID.
            Assert.Equal("2", Exec("SELECT COUNT(*) FROM Checked_Out JOIN History USING (History_ID, User_ID) WHERE Action_Code = 5"))
            Assert.Equal("SUCCESS Success: License Released.", Ask(FLMOP.RELEASE, 2, "u2", "S1", "A1"))
            ' Releasing the same seat a second time is refused.
            Assert.Equal("BADSERACC", Code(FLMOP.RELEASE, 2, "u2", "S1", "A1"))
            Assert.Equal("SUCCESS", Code(FLMOP.ALLOC, 3, "u3", "S1", "A1"))
            ' SUBLICENSE succeeds for a new process and user when the parent serial and access
            ' match, and fails when either one differs.
            Assert.Equal("SUCCESS Success: Parent license is valid.", Ask(FLMOP.SUBLICENSE, 9, "u9", "S1", "A1"))
            Assert.Equal("BADSERACC", Code(FLMOP.SUBLICENSE, 9, "u9", "S1", "XX"))
            Assert.Equal("BADSERACC", Code(FLMOP.ALLOC, 9, "u9", "SX", "A1"))
            ' A 3-byte packet is shorter than the 20-byte header.
            Assert.Equal("FAILED Unknown command. Connection error", Send({1, 2, 3}))
            Assert.Equal("FAILED Unknown command. Connection error", Send(PacketWithLongCount()))
            ' The release and u3's ALLOC each add one entry. The refused and malformed requests
            ' add none.
            AssertHistory("0,5,5,8,5")
            Assert.Equal("u1,u3", CheckedOutUsers())
        End Sub)
        ' Runs after Serve has stopped the listener: stopping adds one entry and leaves no
        ' checkouts.
        AssertHistory("0,5,5,8,5,2")
        Assert.Equal("", CheckedOutUsers())
        ' With nothing listening, the TcpClient connect inside Ask throws.
        Assert.Throws(Of SocketException)(Function() Ask(FLMOP.TEST, 0, "u0", "", ""))
    End Sub

    ''' <summary>A TEST request whose first string count runs past the packet.</summary>
    Private Function PacketWithLongCount() As Byte()
        ' 28 bytes: the 20-byte header plus 8 more. Byte 20 is the low byte of the first string
        ' count, so that count is 200, while only 4 bytes follow it.
        Dim b(27) As Byte
        b(0) = FLMOP.TEST : b(20) = 200
        Return b
    End Function

    <Fact>
    Public Sub StartListeningRefusesAndLogsFailedStarts()
        File.Delete(licPath)
        Dim server As New CPFLMServerClient()
        Dim err As String = ""
        Try
            ' Without a licence file, the start fails with code 7.
            Assert.Equal(7, Start(server, "FLM-S", "FLM-A", err))
            Assert.Contains("does not exist", err)
            WriteLicence("4021 Tool Crib|S1|A1|2")
            ' The return value is ignored here; only the error text is checked.
            Start(server, "FLM-S", "OTHER", err)
            Assert.Equal("Wrong FLM License for this file.", err)
            ' Holding the chosen port makes the socket open fail with code 7.
            Dim busy As New TcpListener(IPAddress.Loopback, port)
            busy.Start()
            Assert.Equal(7, Start(server, "FLM-S", "FLM-A", err))
            Assert.Equal($"Unable to open the server socket on 127.0.0.1:{port}.", err)
            busy.Stop()
            Assert.Equal(-1, Start(server, "FLM-S", "FLM-A", err))
            ' Starting a listener that is already running answers 9.
            Assert.Equal(9, Start(server, "FLM-S", "FLM-A", err))
            ' One entry per start attempt: three failures, the success, then the refused second
            ' start.
            AssertHistory("1,1,1,0,1")
        Finally
            server.StopListening()
        End Try
    End Sub

    <Fact>
    Public Sub ReclaimsLapsedSeatsAndDropsMismatchedPings()
        Serve("4022 Gage Crib|S2|A2|1", Sub(server)
            Assert.Equal("SUCCESS", Code(FLMOP.ALLOC, 1, "u1", "S2", "A2"))
            Assert.Equal("FLMNOLICENSES", Code(FLMOP.ALLOC, 2, "u2", "S2", "A2"))
            ' Reads the private seat list by reflection and backdates the only seat's heartbeat by
            ' five minutes. After that, u2's ALLOC takes the seat, and History gains a release
            ' entry followed by an allocation entry.
            Dim seats As ArrayList = GetType(CPFLMServerClient).GetField("m_udtActiveLicenseArray", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(server)
            CType(seats(0), CActiveLicense).LastHeartbeat = DateTime.Now.AddMinutes(-5)
            Assert.Equal("SUCCESS", Code(FLMOP.ALLOC, 2, "u2", "S2", "A2"))
            AssertHistory("0,5,8,5")
            Assert.Equal("u2", CheckedOutUsers())
            ' Sends PINGs with dT 5000: the first three succeed and the fourth, identical one is
            ' refused.
            For i = 1 To 3
                Assert.Equal("SUCCESS", Code(FLMOP.PING, 2, "u2", "S2", "A2", 5000))
            Next
            Assert.Equal("FLMNOLICENSES", Code(FLMOP.PING, 2, "u2", "S2", "A2", 5000))
        End Sub)
    End Sub

    <Fact>
    Public Sub ParsesLicenceFilesAndReportsBadOnes()
        WriteLicence("4021 Tool Crib|S1|A1|2", "Gage Crib|S2|A2|5")
        Dim pools As New ArrayList, cust As Long, ser = "", acc = "", lCode As Long, err = ""
        Dim xml As New CPXML
        ' err is passed as the assertion message, so a failed parse shows the reason.
        Assert.True(xml.ParseLicenseFile(pools, cust, ser, acc, lCode, err, licPath), err)
        Assert.Equal("77 FLM-S FLM-A", $"{cust} {ser} {acc}")
        ' Pools keep the order they have in the file, and seat counts are parsed as given.
        Assert.Equal("4021 Tool Crib:S1:A1:2,Gage Crib:S2:A2:5", String.Join(",", pools.Cast(Of CLicense).Select(Function(l) $"{l.ProductName}:{l.SerialNumber}:{l.AccessCode}:{l.LicensedSeats}")))
        ' This licence has no FLMSerialNumber element, and parsing it fails with code 5.
        File.WriteAllText(licPath, New CEncrypt().EncryptAES("<LicenseFile><CustomerNumber>1</CustomerNumber><FLMAccessCode>a</FLMAccessCode></LicenseFile>"))
        Assert.False(xml.ParseLicenseFile(pools, cust, ser, acc, lCode, err, licPath))
        Assert.Equal(5, lCode)
        ' Plain text where encrypted data is expected, and a missing path, both fail with code 7.
        File.WriteAllText(licPath, "not an encrypted licence")
        Assert.False(xml.ParseLicenseFile(pools, cust, ser, acc, lCode, err, licPath))
        Assert.Equal(7, lCode)
        Assert.False(xml.ParseLicenseFile(pools, cust, ser, acc, lCode, err, Path.Combine(dir, "none.license")))
        Assert.Equal(7, lCode)
    End Sub

    <Fact>
    Public Sub AddProductAddsThenUpdatesSeats()
        ' In SQLite, || joins the four columns into one string per row.
        Const q As String = "SELECT Item_Number || '|' || Product_Name || '|' || App_Code || '|' || Seats FROM Products ORDER BY Product_ID"
        SQLiteMethods.AddProduct("4021 Tool Crib", 3, db)
        Assert.Equal("4021|Tool Crib|3|3", Exec(q))
        ' The same product name with a new seat count updates the existing row (3 to 7) and adds
        ' no new row.
        SQLiteMethods.AddProduct("4021 Tool Crib", 7, db)
        SQLiteMethods.AddProduct("MDC Export", 1, db)
        Assert.Equal("4021|Tool Crib|3|7,15|MDC Export|15|1", Exec(q))
    End Sub

    <Fact>
    Public Sub RefusedLicenceCheckEndsTheStart()
        Dim trace = Path.Combine(dir, "trace.log")
        ' Must be set before the controller is built, because its LogTarget field reads this value
        ' at construction.
        SetValue(PathsKey, "FLMLogPath", trace)
        B_TRACE = True
        Try
            ' Runs on a task with a 30-second limit, so a hanging start fails the test instead of
            ' blocking it.
            Dim start = Task.Run(Function() New DRABERELServiceController_v12().StartService())
            Assert.True(start.Wait(30000), "StartService did not return")
            Assert.False(start.Result)
            Dim log = File.ReadAllText(trace)
            Dim refused = log.IndexOf("Error 11985 - This application is corrupted.")
            ' Both messages must appear in the trace, with the refusal written before "not
            ' licensed correctly".
            Assert.True(refused >= 0 AndAlso log.IndexOf("The Garvavia FLM Service is not licensed correctly.") > refused, log)
        Finally
            ' B_TRACE is shared module state, so it is cleared even when an assertion fails.
            B_TRACE = False
        End Try
    End Sub

    ''' <summary>Tracing on in a process whose log was never set up.</summary>
    Private Shared Sub TraceBeforeInitLog()
        ' In a new AppDomain, the module's G_LOG was never built, so RecordAction hits an
        ' exception that its Catch swallows.
        B_TRACE = True
        RecordAction("no log yet")
    End Sub

    <Fact>
    Public Sub TracingWritesTraceFileAndEventLog()
        Dim trace = Path.Combine(dir, "trace.log")
        Dim oldType = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        ' Points the event log at a local store under the test folder. The old setting is restored
        ' in Finally.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(dir, "events"))
        Try
            Dim fresh = AppDomain.CreateDomain("no log", Nothing, AppDomain.CurrentDomain.SetupInformation)
            ' Shows that tracing before InitLog returns without throwing. Unloading the domain
            ' discards its module state.
            fresh.DoCallBack(AddressOf TraceBeforeInitLog)
            AppDomain.Unload(fresh)
            InitLog(trace)
            B_TRACE = True
            RecordAction("traced action")
            g_ErrorLog.WriteError("logged error")
            ' RecordAction's entry appears in the file after a tab.
            Assert.Contains(vbTab & "traced action", File.ReadAllText(trace))
            Dim entries = New EventLog("Application").Entries.Cast(Of EventLogEntry)()
            Assert.Contains(entries, Function(e) e.Message = "logged error" AndAlso e.Source = "Garvavia FLM Service v12" AndAlso e.EntryType = EventLogEntryType.Error)
        Finally
            B_TRACE = False
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", oldType)
        End Try
    End Sub
End Class
