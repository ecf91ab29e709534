''' <summary>
''' Sends messages to the Windows Application event log under one fixed source, registering that
''' source on first use if it is missing. Information, error and warning writes happen only while
''' B_TRACE is set. Debug writes depend only on the WriteDebugLog flag.
''' </summary>
Public Class CErrorLog

    Dim m_bWriteDebugLog As Boolean = False

    Public Sub WriteInformation(ByVal strInformation As String)
		If B_TRACE Then Write(strInformation, EventLogEntryType.Information)
	End Sub

	Public Sub WriteError(ByVal strError As String)
		If B_TRACE Then Write(strError, EventLogEntryType.Error)
	End Sub

	Public Sub WriteWarning(ByVal strWarning As String)
		If B_TRACE Then Write(strWarning, EventLogEntryType.Warning)
	End Sub

	Public Sub WriteDebugMessage(ByVal strDebugMessage As String)
		If m_bWriteDebugLog Then Write(strDebugMessage, EventLogEntryType.Information)
	End Sub

	''' <summary>
	''' Write ignores both flags. Any exception from checking or creating the source, or from
	''' writing the entry, is caught and discarded, so logging never raises errors to callers.
	''' </summary>
	Public Sub Write(ByVal strError As String, ByVal elType As System.Diagnostics.EventLogEntryType)
		Try
			Dim logErr As New EventLog
			If Not EventLog.SourceExists("Garvavia FLM Service v12") Then EventLog.CreateEventSource("Garvavia FLM Service v12", "Application")
			logErr.Source = "Garvavia FLM Service v12"
			logErr.WriteEntry(strError, elType)
			logErr.Close()
		Catch
		End Try
	End Sub

	Public WriteOnly Property WriteDebugLog() As Boolean
		Set(ByVal Value As Boolean)
			m_bWriteDebugLog = Value
			' Only enabling writes a notice. Setting the flag to False writes nothing.
			If m_bWriteDebugLog Then Write("Enabling extended error logging", EventLogEntryType.Information)
		End Set
	End Property
End Class
