Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The programs keep their database in the working folder and say so in message boxes:
' each test works in a new folder, and a background thread closes every box but the window.
Friend Module Helpers
    Public ClosedBoxes As New List(Of Form)
    Private Closer As Thread

    Sub EnterFreshFolder()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        If Closer Is Nothing Then
            Closer = New Thread(AddressOf CloseBoxes)
            Closer.IsBackground = True
            Closer.Start()
        End If
    End Sub

    Private Sub CloseBoxes()
        Do
            For Each Box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If Not TypeOf Box Is TelviTix.frmMain AndAlso Not ClosedBoxes.Contains(Box) Then
                    ClosedBoxes.Add(Box)
                    Box.BeginInvoke(New MethodInvoker(AddressOf Box.Close))
                End If
            Next
            Thread.Sleep(100)
        Loop
    End Sub

    Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ' Waits until the port answers, or gives up after ten seconds.
    Sub WaitForPort(ByVal Port As Integer)
        For Tries As Integer = 1 To 100
            Try
                Using Probe As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Sub
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
    End Sub
End Module

' A client as a terminal is: lines ended by CR LF, and what the server answers.
Friend Class TestClient
    Implements IDisposable
    Public Connection As TcpClient

    Sub New(ByVal Port As Integer)
        Connection = New TcpClient("127.0.0.1", Port)
    End Sub

    ' Reads what arrives within two seconds, until the server has been quiet for half a second.
    Function Read() As String
        Dim Reply As New StringBuilder
        Dim Buffer(4095) As Byte
        Dim Stream As NetworkStream = Connection.GetStream()
        Dim Waited As Integer = 0
        Do While Waited < 2000 AndAlso Not (Reply.Length > 0 AndAlso Waited >= 500)
            If Stream.DataAvailable Then
                Reply.Append(Encoding.ASCII.GetString(Buffer, 0, Stream.Read(Buffer, 0, Buffer.Length)))
                Waited = 0
            Else
                Thread.Sleep(50)
                Waited += 50
            End If
        Loop
        Return Reply.ToString()
    End Function

    Function Send(ByVal Line As String) As String
        Dim Data() As Byte = Encoding.ASCII.GetBytes(Line & vbCrLf)
        Connection.GetStream().Write(Data, 0, Data.Length)
        Return Read()
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub
End Class
