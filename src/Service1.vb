Imports System.ServiceProcess
Imports System.Configuration.Install
Imports Microsoft.Win32

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase


    Private newSMSServer As New SMSServer()

    Private t As System.Threading.Thread

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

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

    ' The main entry point for the process
    <MTAThread()> Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        ' 
        ' Service1
        ' 
        Me.ServiceName = "SMSServer"

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        t = New System.Threading.Thread(AddressOf newSMSServer.StartSMSServer)
        t.Start()
    End Sub

    Protected Overrides Sub OnStop()
        newSMSServer.StopSMSServer()
    End Sub

End Class
