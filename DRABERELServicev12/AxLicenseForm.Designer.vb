<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AxLicenseForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AxLicenseForm))
        Me.FlmAPI = New AxLicenseControlLib.AxLicenseActiveXControl()
        CType(Me.FlmAPI, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FlmAPI
        '
        Me.FlmAPI.Enabled = True
        Me.FlmAPI.Location = New System.Drawing.Point(12, 12)
        Me.FlmAPI.Name = "FlmAPI"
        Me.FlmAPI.OcxState = CType(resources.GetObject("FlmAPI.OcxState"), System.Windows.Forms.AxHost.State)
        Me.FlmAPI.Size = New System.Drawing.Size(100, 50)
        Me.FlmAPI.TabIndex = 0
        '
        'AxLicenseForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(148, 77)
        Me.Controls.Add(Me.FlmAPI)
        Me.Name = "AxLicenseForm"
        Me.Text = "Form1"
        CType(Me.FlmAPI, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FlmAPI As AxLicenseControlLib.AxLicenseActiveXControl
End Class
