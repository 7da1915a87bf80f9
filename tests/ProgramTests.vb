Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' The window and the service, as their users start them, both on port 8100.
Public Class ProgramTests
    ''' <summary>
    ''' Reaches the private comClass field and the protected OnStart and OnStop members through
    ''' reflection.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    <Fact>
    Public Sub WindowServesUntilClosed()
        EnterFreshFolder()
        Dim Window As TelviTix.frmMain = Nothing
        ' Application.Run blocks, so the window gets its own message-loop thread and the test
        ' drives it through Invoke.
        Dim UI As New Thread(Sub()
                                 Window = New TelviTix.frmMain
                                 Application.Run(Window)
                             End Sub)
        UI.Start()
        ' WaitForPort returns quietly after ten seconds, so a server that never starts shows up as
        ' the following asserts failing.
        WaitForPort(8100)
        Assert.True(File.Exists("DorroFenDB.xml") And File.Exists("DorroFenDB_schema.xml"))

        Using First As New TestClient(8100), Second As New TestClient(8100)
            Assert.Contains("Welcome", First.Read())
            Second.Read()
            Dim Server As clsCommunication.clsListener = GetType(TelviTix.frmMain).GetField("comClass", Flags).GetValue(Window)
            Dim Before As Integer = ClosedBoxes.Count
            ' Each connected node should raise one message box; the Helpers closer thread closes
            ' and records each, so the new entries in ClosedBoxes must match the non-Nothing
            ' nodes.
            Window.Invoke(New MethodInvoker(AddressOf CType(Window.Controls("bntShowStacks"), Button).PerformClick))
            Assert.Equal(Server.myTCPClient.Count(Function(Node) Node IsNot Nothing), ClosedBoxes.Count - Before)

            Window.Invoke(New MethodInvoker(AddressOf Window.Close))
            Assert.True(UI.Join(10000))
            ' After closing, the port refuses new connections and the already connected client
            ' reads zero bytes, meaning end of stream; the five-second timeout throws instead of
            ' hanging if that never comes.
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 8100))
            First.Connection.ReceiveTimeout = 5000
            Assert.Equal(0, First.Connection.GetStream().Read(New Byte(9) {}, 0, 10))
        End Using
    End Sub

    <Fact>
    Public Sub ServiceAnswersWhenItsHostStartsIt()
        EnterFreshFolder()
        Dim Service As New AlvaTec.DorroFenService
        GetType(AlvaTec.DorroFenService).GetMethod("OnStart", Flags).Invoke(Service, {New String() {}})
        Try
            WaitForPort(8100)
            Using Client As New TestClient(8100)
                Assert.Contains("Welcome to the DorroFen Test Server", Client.Read())
            End Using
        Finally
            ' Finally stops the service even when an assert fails, so port 8100 is free for the
            ' other test.
            GetType(AlvaTec.DorroFenService).GetMethod("OnStop", Flags).Invoke(Service, Nothing)
        End Try
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 8100))
    End Sub

    <Fact>
    Public Sub InstallerRegistersTheServiceByItsName()
        Dim Installer As New AlvaTec.ProjectInstaller
        ' Single fails unless exactly one ServiceInstaller is present.
        Assert.Equal(New AlvaTec.DorroFenService().ServiceName, Installer.Installers.OfType(Of ServiceInstaller).Single().ServiceName)
    End Sub
End Class
