''' <summary>
''' One queued item: a checkout request, a check-in of an active license, or a bare event code.
''' </summary>
Class CheckInfo
    Public CheckIn As Boolean
    Public NonCheck As Boolean = False
    Public License As CLicense
    Public Request As CLicenseRequest
    Public Active As CActiveLicense
    Public EventCode As Integer
    Public Shutdown As Boolean = False 'Set this boolean to true when we want to proceed to shutdown the app (class submit code 999)
    Public WipeCheckouts As Boolean = False 'Used to delete all checkout users from DB (class submit code 888)

    Public Sub New(ByVal L As CLicense, ByVal R As CLicenseRequest)
        License = L
        Request = R
        CheckIn = False
    End Sub

    Public Sub New(ByVal L As CLicense, ByVal A As CActiveLicense)
        License = L
        Active = A
        CheckIn = True
    End Sub

    ''' <summary>
    ''' Code 999 sets Shutdown and 888 sets WipeCheckouts. Any other code only records EventCode
    ''' with NonCheck set.
    ''' </summary>
    Public Sub New(ByVal codeNumber As Integer)
        NonCheck = True
        EventCode = codeNumber
        If (codeNumber = 999) Then
            Me.Shutdown = True
        ElseIf (codeNumber = 888) Then
            Me.WipeCheckouts = True
        End If
    End Sub
End Class
