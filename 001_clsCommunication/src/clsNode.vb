Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Wraps one client's TCP connection: a reader thread splits incoming bytes into lines on
''' CommandStack, sendData writes replies, and Status tracks where the client is in login or play.
''' </summary>
Public Class clsNode
    'Add Communication to an object
    Public CommandStack As ArrayList
    Dim myConnection As TcpClient
    Dim myHandler As Thread
    ''' <summary>
    ''' Characters received since the last CR.
    ''' </summary>
    Dim myStorage As String

    Public Character As clsCharacter
    Public Index As Long
    Public Status As StatusType

    ''' <summary>
    ''' The reader thread starts before DoLogon sends the welcome, so input typed straight away is
    ''' still queued.
    ''' </summary>
    Public Function setConnection(ByVal inConnection As TcpClient) As Boolean
        Try
            Status = StatusType.Connected
            myConnection = inConnection
            myHandler = New Thread(AddressOf threadHandling)
            myHandler.Start()
            DoLogon()
        Catch ex As Exception
            Err.Raise(1, Me, "Problem with setConnection: " & Err.Description)
            Status = StatusType.Disconnected
        End Try
    End Function

    Private Sub threadHandling()
        Dim thisByte As Byte
        While True
            Try
                If myConnection.GetStream.CanRead Then
                    thisByte = 0
                    ' ReadByte returns -1 at the end of the stream; storing that in a Byte raises
                    ' OverflowException, which the handler below treats as a disconnect.
                    While thisByte <> -1
                        'Read all incoming data
                        thisByte = myConnection.GetStream.ReadByte
                        'add the incoming data to the stack
                        If thisByte = Asc(vbCr) Then
                            ' CR ends a line and LF is dropped, so "say hi" followed by CR and LF
                            ' queues "say hi".
                            CommandStack.TrimToSize()
                            CommandStack.Add(myStorage)
                            myStorage = ""
                        ElseIf Not thisByte = Asc(vbCr) And Not thisByte = Asc(vbLf) Then
                            myStorage = myStorage & Chr(thisByte)
                        End If
                    End While
                Else
                    myConnection.Close()
                    myHandler.Abort()
                End If

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                ' Only these exception types end the loop and mark the node Disconnected, which
                ' lets clsListener reuse the slot; any other exception is logged and reading
                ' continues.
                If TypeOf ex Is OverflowException OrElse TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is InvalidOperationException Then
                    'Disconnect given no data, or a dropped connection
                    myConnection.Close()
                    Status = StatusType.Disconnected
                    Exit While
                End If
            End Try
        End While
    End Sub

    Sub sendData(ByVal strMessage As String)
        'call this function with a String or an exception
        'will be hit.

        If myConnection Is Nothing Then
            Err.Raise(1, , "Connection must be set before using sendData")
            Exit Sub
        End If

        ' An empty message gives a zero-length buffer, so nothing is written.
        Dim outBuf(strMessage.Length - 1) As Byte
        Dim intCount As Long

        'Convert String to Byte
        For intCount = 1 To strMessage.Length
            ' Asc gives each character's code in the system ANSI code page, and each character
            ' becomes one byte.
            outBuf(intCount - 1) = Asc(Mid(strMessage, intCount, 1))
        Next

        Try
            ' Write failures are only logged; the caller is not told.
            myConnection.GetStream.Write(outBuf, 0, outBuf.Length)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            'Do i really need to tell myself there was a problem?
            'No, let stuff figure it out.
        End Try
    End Sub

    Sub closeConnection()
        ' The reader is stopped before the buffer and queue are cleared, so it cannot add to them
        ' afterwards.
        myHandler.Abort()
        myStorage = ""
        myConnection.Close()
        myConnection = Nothing
        Status = StatusType.Disconnected
        CommandStack.Clear()
    End Sub

    Public Sub New()
        CommandStack = New ArrayList
        Character = New clsCharacter
    End Sub

    ''' <summary>
    ''' Login states run in sequence from 10 (Logging_In_User) to 21 (Logging_In_New_Creating);
    ''' clsInterpreter tests 10 to 20 as a numeric range, so reordering or inserting members here
    ''' changes which states it treats as login.
    ''' </summary>
    Enum StatusType
        Disconnected
        Connected

        'Logging In
        Logging_In_User = 10
        Logging_In_Pass
        Logging_In_Loading
        Logging_In_New_User
        Logging_In_New_Pass
        Logging_In_New_Pass2
        Logging_In_New_Race
        Logging_In_New_Age
        Logging_In_New_Weight
        Logging_In_New_Height
        Logging_In_New_Gender
        Logging_In_New_Creating

        'Character Options
        Normal = 40
        AFK
        In_Transit
        Battling = 50
        Sleeping
    End Enum

    ''' <summary>
    ''' Used both when a client connects and after a failed password: it resets Status to the
    ''' name-prompt state and sends the welcome text and then the prompt.
    ''' </summary>
    Friend Sub DoLogon()
        Dim strWelcomeMessage As String
        strWelcomeMessage = "      Welcome to the DorroFen Test Server running DorroFen MUD Server v0.1" & vbCrLf
        strWelcomeMessage = strWelcomeMessage & "-----------------------------------------------------------------------------" & vbCrLf
        strWelcomeMessage = strWelcomeMessage & "If you have questions about this server, please email support@mudserver.example." & vbCrLf
        strWelcomeMessage = strWelcomeMessage & vbCrLf
        strWelcomeMessage = strWelcomeMessage & vbCrLf
        'End Welcome Message


        Dim strPromptMessage As String
        strPromptMessage = "Please enter your name or NEW to start a new character: "
        'End Prompt Message


        Status = StatusType.Logging_In_User
        sendData(strWelcomeMessage)
        sendData(strPromptMessage)
    End Sub
End Class
