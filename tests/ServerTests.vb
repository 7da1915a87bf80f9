Imports clsCommunication
Imports Xunit

''' <summary>
''' xUnit builds a new instance per test, so the constructor and Dispose give each test its own
''' server, free port and empty folder.
''' </summary>
Public Class ServerTests
    Implements IDisposable
    Const Banner As String = "Welcome to the DorroFen Test Server"
    Const NamePrompt As String = "Please enter your name or NEW to start a new character: "
    Const Success As String = "Logged in successfully! Loading character data..."
    Private Server As New clsListener
    Private Port As Integer

    Public Sub New()
        EnterFreshFolder()
        ' FreePort asks the system for an unused loopback port by binding to port zero, then
        ' releases it for the server.
        Port = FreePort()
        Server.Port = Port
        Server.StartListening()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.StopListening()
    End Sub

    ''' <summary>
    ''' Checks each prompt of a correct login and returns the still-open client, which the caller
    ''' disposes.
    ''' </summary>
    Private Function LogIn(ByVal Name As String, ByVal Password As String) As TestClient
        LogIn = New TestClient(Port)
        ' EndsWith is used because the banner arrives ahead of the name prompt.
        Assert.EndsWith(NamePrompt, LogIn.Read())
        Assert.Equal("Please enter the password: ", LogIn.Send(Name))
        Assert.Equal(Success, LogIn.Send(Password))
    End Function

    <Fact>
    Public Sub LogInRightAndWrong()
        Dim Dropped As New TestClient(Port)
        Dropped.Read()
        ' A zero linger time makes the close send a reset; half a second later the first node,
        ' index 0, must be marked Disconnected.
        Dropped.Connection.LingerState = New Net.Sockets.LingerOption(True, 0)
        Dropped.Connection.Client.Close()
        Threading.Thread.Sleep(500)
        Assert.Equal(clsNode.StatusType.Disconnected, Server.myTCPClient(0).Status)
        Using Client As TestClient = LogIn("Admin", "password")
        End Using
        Using Client As New TestClient(Port)
            Client.Read()
            Client.Send("Admin")
            ' A wrong password sends the client back to the banner and name prompt rather than
            ' closing the connection.
            Dim Reply As String = Client.Send("wrong")
            Assert.Contains(Banner, Reply)
            Assert.EndsWith(NamePrompt, Reply)
        End Using
    End Sub

    <Fact>
    Public Sub NewCharacterIsStoredAndLogsIn()
        Using Client As New TestClient(Port)
            Client.Read()
            Assert.Equal("By what name will you be known: ", Client.Send("NEW"))
            Assert.Equal("Enter new password for Zed: ", Client.Send("Zed"))
            Assert.Equal("Re-enter password for verification: ", Client.Send("one"))
            ' A mismatch repeats only the new-password prompt; the next two sends enter and then
            ' confirm secret.
            Assert.Equal("Passwords do not match, lets try again..." & vbCrLf & "Enter new password for Zed: ", Client.Send("two"))
            Client.Send("secret")
            Assert.Equal("What age (years) is your character: ", Client.Send("secret"))
            ' A non-numeric age and a gender other than M or F each repeat their own prompt; the
            ' height is stored upper-cased, as checked below.
            Assert.Equal("What age (years) is your character: ", Client.Send("old"))
            Assert.Equal("What gender (M or F) is your character: ", Client.Send("30"))
            Assert.Equal("What gender (M or F) is your character: ", Client.Send("X"))
            Assert.Equal("Enter the height of your character: ", Client.Send("M"))
            Assert.Equal("How much does your character weigh: ", Client.Send("6 ft"))
            Assert.Equal("How much does your character weigh: ", Client.Send("heavy"))
            Assert.Equal("Creating..." & vbCrLf, Client.Send("180"))

            ' The first client is still open in node 0, so this login takes node 1.
            Using Second As TestClient = LogIn("Zed", "secret")
                Second.Send("")
                Dim Zed As clsCharacter = Server.myTCPClient(1).Character
                Assert.Equal({"30", "M", "6 FT", "180"}, {CStr(Zed.Age), Zed.Gender, Zed.Height, CStr(Zed.Weight)})
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub InPlayCommands()
        Using Client As TestClient = LogIn("Admin", "password")
            ' Look and unknown commands answer nothing, SAY echoes a quoted line ending in a bare
            ' CR, and MOVE echoes the command.
            Assert.Equal("", Client.Send("look"))
            Assert.Equal("Admin says, ""hello there""." & vbCr, Client.Send("SAY hello there"))
            Assert.Equal("MOVE north", Client.Send("MOVE north"))
            Assert.Equal("", Client.Send("DANCE"))
            Assert.Equal("MOVE south", Client.Send("MOVE south"))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyLinesDoNotStopTheServer()
        Using Client As New TestClient(Port)
            Client.Read()
            ' An empty line at the name prompt is taken as a name and leads to the password
            ' prompt; the login afterwards shows the server still serves.
            Assert.Equal("Please enter the password: ", Client.Send(""))
        End Using
        Using Client As TestClient = LogIn("Admin", "password")
            Assert.Equal("", Client.Send(""))
            Assert.Equal("", Client.Send(""))
            Assert.Equal("Admin says, ""hi""." & vbCr, Client.Send("SAY hi"))
        End Using
    End Sub
End Class
