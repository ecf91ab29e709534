''' <summary>
''' Form whose handler for the FlmAPI control's Enter event takes no action.
''' </summary>
Public Class AxLicenseForm

    Private Sub AxLicenseActiveXControl1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FlmAPI.Enter

    End Sub
End Class
