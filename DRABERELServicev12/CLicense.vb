''' <summary>
''' Tracks a pool of seats for one product, identified by a GUID handle. The number of seats in use
''' is never stored; each method derives it as licensed minus available. GrantLicense lowers the
''' available count and ReleaseLicense raises it. The LicensedSeats setter resizes the pool while
''' keeping the in-use count. Every grant or release, and every refusal, goes to RecordAction and to
''' g_ErrorLog.
''' </summary>
Class CLicense
	Private m_strProductName As String
	Private m_strSerialNumber As String
	Private m_strAccessCode As String
	Private m_lLicensedSeats As String
	Private m_lAvailableSeats As String
	Private m_strHandle As String

	Public Property Handle() As String
		Get
			Return m_strHandle
		End Get
		Set(ByVal Value As String)
			m_strHandle = Value
		End Set
	End Property

	Public Property ProductName() As String
		Get
			Return m_strProductName
		End Get
		Set(ByVal Value As String)
			m_strProductName = Value
		End Set
	End Property

	Public Property SerialNumber() As String
		Get
			Return m_strSerialNumber
		End Get
		Set(ByVal Value As String)
			m_strSerialNumber = Value
		End Set
	End Property

	Public Property AccessCode() As String
		Get
			Return m_strAccessCode
		End Get
		Set(ByVal Value As String)
			m_strAccessCode = Value
		End Set
	End Property

	Public Property LicensedSeats() As Long
		Get
			Return m_lLicensedSeats
		End Get
		Set(ByVal Value As Long)
			' The in-use count is kept across the resize. For example, with 5 licensed and 2
			' available, 3 are in use. Setting 4 leaves 1 available, while setting 2 is below 3
			' and is ignored.
			Dim lCheckedSeats As Long = m_lLicensedSeats - m_lAvailableSeats

			If Value >= lCheckedSeats Then
				m_lLicensedSeats = Value
				m_lAvailableSeats = m_lLicensedSeats - lCheckedSeats
			End If

		End Set
	End Property

	Public ReadOnly Property AvailableSeats() As Long
		Get
			Return m_lAvailableSeats
		End Get
	End Property

	Public Sub New()
		m_strProductName = ""
		m_strSerialNumber = ""
		m_strAccessCode = ""
		m_lLicensedSeats = 0
		m_lAvailableSeats = 0

		' Each instance gets a new GUID string, so two licenses with the same product data still
		' have different handles.
		m_strHandle = Guid.NewGuid.ToString
	End Sub

	Public Sub New(ByVal strProductName As String, ByVal strSerialNumber As String, ByVal strAccessCode As String, ByVal lLicensedSeats As Long)
		m_strProductName = strProductName
		m_strSerialNumber = strSerialNumber
		m_strAccessCode = strAccessCode

		' A licensed count below 1 is stored as zero.
		If lLicensedSeats < 1 Then
			m_lLicensedSeats = 0
		Else
			m_lLicensedSeats = lLicensedSeats
		End If

		m_lAvailableSeats = lLicensedSeats
		m_strHandle = Guid.NewGuid.ToString
	End Sub

	Public Function GrantLicense() As Boolean
		Dim lCheckedSeats As Long = m_lLicensedSeats - m_lAvailableSeats

		' For example, with 3 licensed and 1 available, 2 are in use. Since 2 < 3, the grant is
		' reported as "License 3 of 3" and available drops to 0. The next call sees 3 in use and
		' returns False.
		If lCheckedSeats < m_lLicensedSeats Then
			RecordAction("License " & (lCheckedSeats + 1).ToString & " of " & m_lLicensedSeats & " for " & m_strProductName & " granted.")
			g_ErrorLog.WriteInformation("License " & (lCheckedSeats + 1).ToString & " of " & m_lLicensedSeats & " for " & m_strProductName & " granted.")
			m_lAvailableSeats -= 1
			Return True
		Else
			RecordAction("Unable to grant " & m_strProductName & " license because all " & CStr(m_lLicensedSeats) & " Licenses are currently in use")
			g_ErrorLog.WriteInformation("Unable to grant " & m_strProductName & " license because of " & CStr(m_lLicensedSeats) & " Licenses all are currently in use")
			Return False
		End If
	End Function

	Public Function ReleaseLicense() As Boolean
		Dim lCheckedSeats As Long = m_lLicensedSeats - m_lAvailableSeats

		' The reported number is the current in-use count, which is the seat being freed. For
		' example, with 2 in use it reports "License 2 of N" and then available rises by one. With
		' none in use, nothing changes and False is returned.
		If lCheckedSeats > 0 Then
			RecordAction("License " & lCheckedSeats.ToString & " of " & m_lLicensedSeats & " for " & m_strProductName & " released.")
			g_ErrorLog.WriteInformation("License " & lCheckedSeats.ToString & " of " & m_lLicensedSeats & " for " & m_strProductName & " released.")
			m_lAvailableSeats += 1
			Return True
		Else
			RecordAction("Unable to release license for " & m_strProductName)
			g_ErrorLog.WriteInformation("Unable to release license for " & m_strProductName)
			Return False
		End If
	End Function

End Class
