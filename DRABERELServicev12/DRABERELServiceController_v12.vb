' Starts and stops the licensing service. StartService checks the existing license through
' LicenseWrapper, reads the serial number and access code from the registry, and starts a
' CPFLMServerClient listener with them. StopService shuts down the listener and then the wrapper.
' Both objects are created only when their fields are Nothing and are reset to Nothing after a
' failed start or a stop, so a later start builds fresh ones. Outcomes go to RecordAction, the
' error log and the debug log.
#Region "Imports"
Imports System
Imports System.Threading
Imports System.Timers
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
#End Region

Public Class DRABERELServiceController_v12

#Region "Member Variables"
    ''' <summary>
    ''' Read once, when the instance is created; it falls back to an empty string when the key or
    ''' the value is missing.
    ''' </summary>
    Private LogTarget As String = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\Paths", "FLMLogPath", ""))
    Private m_udtServerClient As CPFLMServerClient = Nothing
    Private m_SIMWrapper As LicenseWrapper = Nothing
    Private m_bWriteDebugLog As Boolean = False
#End Region

#Region " Component Designer generated code "

#Region "Members"
    Private components As System.ComponentModel.IContainer
#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.m_bWriteDebugLog = True 'Have to set this here too
    End Sub

    ' Dispose is overloaded to dispose the component.
    Public Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Releases only the designer container; the listener and the wrapper are shut down by
        ' StopService.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
    End Sub

    ' Required by the Visual Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Returns True only when the license check passes and the listener starts. Every other path
    ''' logs the outcome and, because success stays False, both objects are dropped before
    ''' returning.
    ''' </summary>
    Public Function StartService() As Boolean
        ' Log output to LogTarget is set up only when B_TRACE is set.
        If B_TRACE Then InitLog(Me.LogTarget)
        Dim success As Boolean = False
        Try
            Dim lCustomerNumber As Int32
            ' Both values start at zero and are passed to VerifyExistingUser; this method does not
            ' read them afterward.
            Dim strSerialNumber As Int32

            g_ErrorLog.WriteDebugMessage("The Garvavia FLM service is attempting to read registry information.")
            'Usually just reads the name of the extended error log file...
            ReadFromRegistry()
            g_ErrorLog.WriteDebugMessage("The Garvavia FLM service successfully read registry information.")

            WriteToErrorLog("Attempting to start the Garvavia FLM Service.", EventLogEntryType.Information)


            g_ErrorLog.WriteDebugMessage("The Garvavia FLM service is attempting to create licensing components.")
            If m_SIMWrapper Is Nothing Then
                m_SIMWrapper = New LicenseWrapper()
            End If
            g_ErrorLog.WriteDebugMessage("The Garvavia FLM service successfully created licensing components.")

            If Not m_SIMWrapper.VerifyExistingUser(lCustomerNumber, strSerialNumber) Then
                RecordAction("The Garvavia FLM Service is not licensed correctly.")
                WriteToErrorLog("The Garvavia FLM Service is not licensed correctly.", EventLogEntryType.Error)
            Else
                Dim lErrCode As Long = 0
                Dim strError As String = ""

                Dim strSN As String = ""
                Dim strAC As String = ""
                ' The empty value name reads each key's default value. A missing key makes
                ' GetValue return Nothing, so ToString throws and the Catch reports the start as
                ' failed.
                strSN = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\FLM\12.0\Serial Number", "", "").ToString
                strAC = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\FLM\12.0\Access Code", "", "").ToString

                g_ErrorLog.WriteDebugMessage("The Garvavia FLM service is attempting to create listening components.")

                'Start ye olde server!!!
                If m_udtServerClient Is Nothing Then
                    m_udtServerClient = New CPFLMServerClient()
                End If

                g_ErrorLog.WriteDebugMessage("The Garvavia FLM service successfully created listening components.")

                'Start it listening...
                If Not m_udtServerClient.StartListening(strSN, strAC, lErrCode, strError) Then
                    RecordAction("Critical Listener Error: " & strError)
                    WriteToErrorLog("Critical Listener Error: " & strError, EventLogEntryType.Error)
                    g_ErrorLog.WriteDebugMessage("Critical Listener Error: " & strError)
                Else
                    success = True
                    RecordAction("The DRABEREL Service started successfully")
                    WriteToErrorLog("The DRABEREL Service started successfully", EventLogEntryType.Information)
                End If

            End If
        Catch e As Exception
            WriteToErrorLog("The DRABEREL Service Failed to Start.", EventLogEntryType.Error)
            RecordAction("The DRABEREL Service Failed to Start.")
            g_ErrorLog.WriteDebugMessage(e.ToString)
            success = False
        End Try

        If success = False Then
            'memory cleanup
            m_SIMWrapper = Nothing
            m_udtServerClient = Nothing
        End If

        Return success

    End Function

    Private Sub ReadFromRegistry()
        Dim subkey As Microsoft.Win32.RegistryKey
        Dim sKeyName As String

        Try
            sKeyName = "Software\Garvavia\FLMService_v12"
            ' The key is opened read-only and closed after the scan. A missing key gives Nothing
            ' and is skipped, and any exception is swallowed so start-up can go on with defaults.
            subkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKeyName, False)

            If Not (subkey Is Nothing) Then
                Dim aValues As String() = subkey.GetValueNames()
                For Each sValue As String In aValues
                    If sValue.CompareTo("ExtendedErrorLog") = 0 Then
                        Exit For
                    End If
                Next
                subkey.Close()
            End If
        Catch ex As Exception
            'failed reading from registry. must still go on using defaults.
        End Try

    End Sub

    ''' <summary>
    ''' The listener is stopped before the wrapper is shut down, and each field is then set to
    ''' Nothing, so a second call skips work that was already done.
    ''' </summary>
    Public Sub StopService()
        Try
            RecordAction("Attempting to stop the Garvavia FLM Service.")

            'Stop the server:
            If Not m_udtServerClient Is Nothing Then
                RecordAction("Trying to close down the Server.")
                m_udtServerClient.StopListening()
                RecordAction("Server Closed.")
                m_udtServerClient = Nothing
            End If

            If Not m_SIMWrapper Is Nothing Then
                RecordAction("Trying to close down the license wrapper.")
                m_SIMWrapper.ShutdownSequence()
                RecordAction("License Wrapper Closed.")
                m_SIMWrapper = Nothing
            End If

            RecordAction("All closed out.")

            ' Forces a collection and waits for finalizers, so the objects just released are
            ' finalized before the stop is reported as successful.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            RecordAction("Garbage Collected.")

            'Final breathing space perhaps for this or the operating system...
            System.Threading.Thread.Sleep(500)

            RecordAction("The Garvavia FLM Service stopped successfully.")
        Catch e As Exception
            WriteToErrorLog("Failed to Stop Service.", EventLogEntryType.Error)
            g_ErrorLog.WriteDebugMessage(e.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Routes the message and entry type to g_ErrorLog.Write.
    ''' </summary>
    Private Sub WriteToErrorLog(ByVal strError As String, ByVal elType As EventLogEntryType)
        g_ErrorLog.Write(strError, elType)
    End Sub
End Class
