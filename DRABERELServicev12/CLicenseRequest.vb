''' <summary>
''' Holds one request's data: a serial number and access code, matching the fields CLicense carries,
''' plus the requester's PCName, UserName and ProcID. It has no behaviour beyond get and set.
''' </summary>
Class CLicenseRequest
	Private m_strSerialNumber As String
	Private m_strAccessCode As String
	Private m_strPCName As String
	Private m_strUserName As String
	Private m_ProcID As Integer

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

	Public Property PCName() As String
		Get
			Return m_strPCName
		End Get
		Set(ByVal Value As String)
			m_strPCName = Value
		End Set
	End Property

	Public Property UserName() As String
		Get
			Return m_strUserName
		End Get
		Set(ByVal Value As String)
			m_strUserName = Value
		End Set
	End Property

	Public Property ProcID() As Integer
		Get
			Return m_ProcID
		End Get
		Set(ByVal Value As Integer)
			m_ProcID = Value
		End Set
	End Property

	''' <summary>
	''' Strings start as empty rather than Nothing and ProcID starts at 0, so an unfilled request
	''' can still be concatenated or compared.
	''' </summary>
	Public Sub New()
		m_strSerialNumber = String.Empty
		m_strAccessCode = String.Empty
		m_strPCName = String.Empty
		m_strUserName = String.Empty
		m_ProcID = 0
	End Sub

End Class
