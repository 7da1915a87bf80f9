Imports System.ServiceProcess

Public Class DorroFenService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' The ServiceName that InitializeComponent sets must equal the name the installer registers,
    ''' DorroFen.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    'DorroFenService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, add a second service object to
        ' the following array.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DorroFenService}

        ' Run blocks until every service in the array has stopped, so Main returns only then.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'DorroFenService
        '
        Me.ServiceName = "DorroFen"
    End Sub

#Region " Start/Stop "
    Private comClass As clsCommunication.clsListener

    ' This method starts the service.
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Kept in a field so the listener stays referenced while the service runs.
        comClass = New clsCommunication.clsListener
        comClass.Port = 8100
        comClass.StartListening()
    End Sub

    ''' <summary>
    ''' Stopping the listener ends its threads and clients, so the process ends once the host is done.
    ''' </summary>
    Protected Overrides Sub OnStop()
        comClass.StopListening()
    End Sub
#End Region
End Class
