Option Compare Text

Imports System
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Public Class DRABERELService_v12
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        ' Created with the service object, before OnStart runs.
        m_ServiceController = New DRABERELServiceController_v12
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'This method is required by the Component Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        '
        'DRABERELService_v12
        '
        Me.ServiceName = "Garvavia FLM Service v12"

    End Sub

    'Dispose overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ' The main entry point for the process
    <MTAThread()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DRABERELService_v12}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    Private m_ServiceController As DRABERELServiceController_v12


    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            ' Tracing is on only when the value reads "1". A missing value defaults to "0", and a
            ' read error also leaves tracing off.
            If CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\Paths", "FLMLogActive", "0")) = "1" Then
                B_TRACE = True
            Else
                B_TRACE = False
            End If
        Catch ex As Exception
            B_TRACE = False
        End Try

        ' If the controller cannot start, the service stops itself and releases its components
        ' instead of staying in the running state.
        If Not m_ServiceController.StartService() Then
            Me.Stop()
            Dispose(True)
            Exit Sub
        End If

    End Sub

    Protected Overrides Sub OnStop()

        m_ServiceController.StopService()

    End Sub

End Class
