' Holds the state shared across the process: the error log, the trace switch that OnStart sets
' from the registry, the b_rsvp flag that the license timer updates, and a text log that
' RecordAction writes to only while tracing is on.
Imports System
Imports System.Diagnostics
Imports AxLicenseControlLib
Imports LicenseControlLib
Imports Garvavia


Friend Module Globals
    Public g_ErrorLog As New CErrorLog
    Public B_TRACE As Boolean = False
    Public G_LOG As Garvavia.Logging.LogSystem
    ''' <summary>
    ''' Serializes log writes, because the service thread, the license thread and the timer thread
    ''' can all call RecordAction.
    ''' </summary>
    Private LogLock As New Object

    Public b_rsvp As Boolean = True

    ''' <summary>
    ''' Builds the shared log with one file target. Any failure is swallowed, and RecordAction
    ''' then skips its writes.
    ''' </summary>
    Public Sub InitLog(ByVal LogTarget As String)
        Try
            G_LOG = New Garvavia.Logging.LogSystem

            Dim tempfilelog As New Logging.FileLog(LogTarget)

            G_LOG.AddLog(Garvavia.Logging.LogSystem.MainTextLogKey, tempfilelog)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RecordAction(ByVal entry As String)
        If B_TRACE = True Then
            SyncLock LogLock
                Try
                    G_LOG(Garvavia.Logging.LogSystem.MainTextLogKey).WriteEntry(entry, EventLogEntryType.Error)
                Catch ex As Exception

                End Try
            End SyncLock
        End If
    End Sub

End Module
