Imports System.Net.Sockets
Imports System.Net
Imports System.Threading


''' <summary>
''' Accepts TCP clients on a background thread and keeps them in myTCPClient, either reusing a
''' Disconnected slot or growing the array; it owns the database and the interpreter that both
''' threads use.
''' </summary>
Public Class clsListener
    Dim myTCPListener As TcpListener
    ''' <summary>
    ''' clsInterpreter also reads this array from its own thread; the highest index is always left
    ''' Nothing.
    ''' </summary>
    Public myTCPClient() As clsNode
    Public myInterpreter As New clsInterpreter
    Dim thdListening As Thread
    Public myDB As New clsDatabase
    ''' <summary>
    ''' Port is read only when StartListening runs, so it must be set before that call.
    ''' </summary>
    Public Port As Integer = 8100

    Public Sub StartListening()
        'Initialize the database
        myDB.DBFile = "DorroFenDB.xml"
        myDB.InitDB()

        'Initialize Listener Settings
        myTCPListener = New TcpListener(System.Net.IPAddress.Any, Port)
        thdListening = New Thread(AddressOf threadListening)
        myTCPListener.Start()
        thdListening.Start()
        myInterpreter.comLink = Me
        myInterpreter.StartInterpreting()
    End Sub

    Public Sub StopListening()
        myInterpreter.StopInterpreting()
        thdListening.Abort()
        myTCPListener.Stop()
        For Each myNode As clsNode In myTCPClient
            ' The Nothing check is needed because the top slot of the array is never filled.
            If Not myNode Is Nothing AndAlso myNode.Status <> clsNode.StatusType.Disconnected Then myNode.closeConnection()
        Next
    End Sub

    Private Sub threadListening()
        While True
            'Someone is logging in
            Try
                Dim thisClient As TcpClient = myTCPListener.AcceptTcpClient
                Dim UpperBound As Long = myTCPClient.GetUpperBound(0)
                Dim LowerBound As Long = myTCPClient.GetLowerBound(0)
                Dim Spot As Long = -1

                ' For example, a fresh array is 0..1 with slot 0 Disconnected, so the first client
                ' gets slot 0; the second finds no free slot, grows the array to 0..2 and takes
                ' slot 1.
                For t = LowerBound To UpperBound - 1
                    If myTCPClient(t).Status = clsNode.StatusType.Disconnected Then
                        Spot = t
                        Exit For
                    End If
                Next

                If Spot < 0 Then
                    UpperBound += 1
                    ReDim Preserve myTCPClient(0 To UpperBound)
                    Spot = UpperBound - 1
                End If

                ' A reused slot gets a new clsNode, which drops the old character and queue;
                ' setConnection has already sent the logon prompts by the time Name is set.
                myTCPClient(Spot) = New clsNode
                myTCPClient(Spot).setConnection(thisClient)
                myTCPClient(Spot).Character.Name = "Test Person"
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try

        End While
    End Sub

    Public Sub New()
        ReDim myTCPClient(0 To 1)
        myTCPClient(0) = New clsNode
    End Sub
End Class
