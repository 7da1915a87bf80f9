Imports System.threading
Imports System.net.sockets
Imports System.text

''' <summary>
''' Polls each client's command queue on a background thread and acts on the queued lines, sending
''' each line either to the login dialogue or to in-game commands depending on the client's Status.
''' </summary>
Public Class clsInterpreter
    'Connect this class to tell the listener when to tell the client class to send data

    Public comLink As clsListener
    ''' <summary>
    ''' Background thread that runs threadInterpreting; StopInterpreting aborts it, so
    ''' StartInterpreting must have run before it.
    ''' </summary>
    Dim thdInterpreter As Thread


    ''' <summary>
    ''' clsListener calls this after setting comLink; the loop skips all work while comLink is
    ''' Nothing, so setting it later only delays processing.
    ''' </summary>
    Public Sub StartInterpreting()
        thdInterpreter = New Thread(AddressOf threadInterpreting)
        thdInterpreter.Start()
    End Sub

    Public Sub StopInterpreting()
        thdInterpreter.Abort()
    End Sub

    ''' <summary>
    ''' Endless polling loop: each pass handles at most one queued line per client, so five lines
    ''' sent at once are handled over five passes, about one second at the 200 ms sleep.
    ''' </summary>
    Private Sub threadInterpreting()
        While True
            If Not comLink Is Nothing Then
                ' The bounds are re-read on every pass because clsListener grows the array with
                ' ReDim Preserve as clients connect.
                Dim UpperBound As Integer = comLink.myTCPClient.GetUpperBound(0)
                Dim LowerBound As Integer = comLink.myTCPClient.GetLowerBound(0)
                ' The top slot is skipped; clsListener always leaves the highest index of the
                ' array unassigned, so reading it here would hit Nothing.
                For t = LowerBound To UpperBound - 1
                    ' Only the oldest line (index 0) is passed on; interpretCommand removes it
                    ' afterwards, so the next pass sees the following line.
                    If comLink.myTCPClient(t).CommandStack.Count > 0 Then
                        interpretCommand(comLink.myTCPClient(t).CommandStack(0), t)
                    End If
                Next
            End If

            'Sleeping makes while loops not destroy performance... 
            'yes, it does take blazing fast to sleeping slowly...
            'But want to make things not bog down performance
            Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>
    ''' Handles one queued line for client intIndex and then removes it from the front of that
    ''' client's queue, in both branches.
    ''' </summary>
    Private Sub interpretCommand(ByVal strCommand As String, ByVal intIndex As Integer)

        ' Status values 10 through 20 (Logging_In_User up to Logging_In_New_Gender) count as the
        ' login dialogue; Logging_In_New_Creating (21) and the in-game values from 40 go to
        ' command handling.
        If comLink.myTCPClient(intIndex).Status >= clsNode.StatusType.Logging_In_User And comLink.myTCPClient(intIndex).Status <= clsNode.StatusType.Logging_In_New_Gender Then
            'The person is logging in.
            interpretLogin(comLink.myTCPClient(intIndex).CommandStack(0), intIndex)
            comLink.myTCPClient(intIndex).CommandStack.RemoveAt(0)
        Else
        'Everything past here is normal
            'Trim Returns - they bork KEE
            strCommand = Replace(strCommand, vbCrLf, "")

            'Parse Command Arguements
            Dim myCommandString() As String = Split(strCommand, " ")
            ' The first space-separated word, upper-cased, selects the command, so "say hi" and
            ' "SAY hi" behave the same.
            Dim mainCommand As String = UCase(myCommandString(0))


            Select Case mainCommand
                Case "MOVE"
                    ' MOVE sends the whole line back to the sender only.
                    comLink.myTCPClient(intIndex).sendData(strCommand)
                Case "SAY"
                    Dim strSay As String
                    ' The words after the first are rejoined with single spaces; for example, Name
                    ' "Test Person" and the line "say hello there" produce: Test Person says,
                    ' "hello there". followed by a CR.
                    strSay = comLink.myTCPClient(intIndex).Character.Name & " says, " & """" & Join(myCommandString.Skip(1).ToArray(), " ") & """." & vbCr
                    comLink.myTCPClient(intIndex).sendData(strSay)
                ' ATTACK, FLY, CAST and BLOCK are matched but take no action; like any
                ' unrecognised word, their line is just removed below.
                Case "ATTACK"
                Case "FLY"
                Case "CAST"
                Case "BLOCK"
            End Select

            'Remove the command from the stack
            comLink.myTCPClient(intIndex).CommandStack.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Moves a client's login or character-creation state machine forward one step for one input
    ''' line. Each state stores the answer, sets the next Status and sends the next prompt. An
    ''' invalid answer re-sends the same prompt and leaves Status unchanged.
    ''' </summary>
    Private Sub interpretLogin(ByVal strCommand As String, ByVal intIndex As Integer)
        Dim strWelcomeMessage As String
        strWelcomeMessage = "      Welcome to the DorroFen Test Server running DorroFen MUD Server v0.1" & vbCr
        strWelcomeMessage = strWelcomeMessage & "-----------------------------------------------------------------------------" & vbCr
        strWelcomeMessage = strWelcomeMessage & "If you have questions about this server, please email support@mudserver.example." & vbCr
        strWelcomeMessage = strWelcomeMessage & vbCr
        strWelcomeMessage = strWelcomeMessage & vbCr
        'End Welcome Message

        Dim strPromptMessage As String
        Dim strPromptPassword As String
        Dim strPromptSuccess As String
        Dim strPromptNewCharacterName As String
        Dim strPromptNewCharacterPass As String
        Dim strPromptNewCharacterPass2 As String
        Dim strPromptNewCharacterPassMismatch As String
        Dim strPromptNewCharacterAge As String
        Dim strPromptNewCharacterHeight As String
        Dim strPromptNewCharacterWeight As String
        Dim strPromptNewCharacterGender As String
        Dim strPromptNewCharacterCreating As String


        strPromptMessage = "Please enter your name or NEW to start a new character: "
        strPromptPassword = "Please enter the password: "
        strPromptSuccess = "Logged in successfully! Loading character data..."
        strPromptNewCharacterName = "By what name will you be known: "
        strPromptNewCharacterPass = "Enter new password for "
        strPromptNewCharacterPass2 = "Re-enter password for verification: "
        strPromptNewCharacterPassMismatch = "Passwords do not match, lets try again..." & vbCrLf
        strPromptNewCharacterAge = "What age (years) is your character: "
        strPromptNewCharacterGender = "What gender (M or F) is your character: "
        strPromptNewCharacterHeight = "Enter the height of your character: "
        strPromptNewCharacterWeight = "How much does your character weigh: "
        strPromptNewCharacterCreating = "Creating..." & vbCrLf
        'End Prompt Message

        'Trim Returns - they bork KEE
        strCommand = Replace(strCommand, vbCrLf, "")

        'Parse Command Arguements
        Dim myCommandString() As String = Split(strCommand, " ")
        Dim mainCommand As String

        'The person is logging in.

        Select Case comLink.myTCPClient(intIndex).Status
            Case clsNode.StatusType.Logging_In_User
                ' Only the word NEW starts character creation, in any case and with surrounding
                ' spaces ignored; any other text is taken as an existing character name.
                If Trim(UCase(strCommand)) = "NEW" Then
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_User
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterName)
                Else
                    ' The name is stored as typed, without Trim, and ValidatePass checks it in the
                    ' next state.
                    comLink.myTCPClient(intIndex).Character.Name = strCommand
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_Pass
                    comLink.myTCPClient(intIndex).sendData(strPromptPassword)
                End If
            Case clsNode.StatusType.Logging_In_Pass
                'Check the password to see if it is right.
                comLink.myTCPClient(intIndex).Character.Password = Trim(strCommand)
                ' A rejected password starts over at the name prompt, because DoLogon resets
                ' Status to Logging_In_User and sends the welcome text again.
                If comLink.myDB.ValidatePass(comLink.myTCPClient(intIndex).Character.Name, comLink.myTCPClient(intIndex).Character.Password) = False Then
                    comLink.myTCPClient(intIndex).DoLogon()
                Else
                    ' The character is loaded in the Logging_In_Loading case, which only runs when
                    ' the client sends its next line.
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_Loading
                    comLink.myTCPClient(intIndex).sendData(strPromptSuccess)
                End If
            Case clsNode.StatusType.Logging_In_New_User
                comLink.myTCPClient(intIndex).Character.Name = Trim(strCommand)
                comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Pass
                comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterPass & comLink.myTCPClient(intIndex).Character.Name & ": ")
            Case clsNode.StatusType.Logging_In_New_Pass
                comLink.myTCPClient(intIndex).Character.Password = Trim(strCommand)
                comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Pass2
                comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterPass2)
            Case clsNode.StatusType.Logging_In_New_Pass2
                ' The comparison is case-sensitive; a mismatch goes back to Logging_In_New_Pass,
                ' so both entries are asked for again.
                If comLink.myTCPClient(intIndex).Character.Password = Trim(strCommand) Then
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Age
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterAge)
                Else
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Pass
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterPassMismatch)
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterPass & comLink.myTCPClient(intIndex).Character.Name & ": ")
                End If
            Case clsNode.StatusType.Logging_In_New_Age
                ' IsNumeric accepts decimals, so "12.7" passes this check and CType then rounds it
                ' to 13.
                If Not IsNumeric(Trim(strCommand)) Then
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterAge)
                Else
                    comLink.myTCPClient(intIndex).Character.Age = CType(Trim(strCommand), Long)
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Gender
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterGender)
                End If
            Case clsNode.StatusType.Logging_In_New_Gender
                ' The input is trimmed and upper-cased before the check, so "m" is accepted and
                ' stored as "M".
                If UCase(Trim(strCommand)) <> "M" And UCase(Trim(strCommand)) <> "F" Then
                    'They are an idiot.
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterGender)
                    'They are either M or F
                Else
                    comLink.myTCPClient(intIndex).Character.Gender = UCase(Trim(strCommand))
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Height
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterHeight)
                End If
            Case clsNode.StatusType.Logging_In_New_Height
                ' Height is free text with no validation, stored upper-cased.
                comLink.myTCPClient(intIndex).Character.Height = UCase(Trim(strCommand))
                comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Weight
                comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterWeight)
            Case clsNode.StatusType.Logging_In_New_Weight
                If Not IsNumeric(Trim(strCommand)) Then
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterWeight)
                Else
                    ' Val reads the leading number, so "150" gives 150, which is stored in the
                    ' Long Weight field.
                    comLink.myTCPClient(intIndex).Character.Weight = Val(Trim(strCommand))
                    ' Logging_In_New_Creating lies outside the login range tested in
                    ' interpretCommand, so later lines from this client go to normal command
                    ' handling.
                    comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Creating
                    comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterCreating)
                    With comLink.myTCPClient(intIndex).Character
                        ' The array is positional, and AddCharacter receives the fields in this
                        ' order: Name, Password, Age, Gender, Height, Weight, Description.
                        comLink.myDB.AddCharacter(New Object() {.Name, .Password, .Age, .Gender, .Height, .Weight, .Description})
                    End With
                End If
            Case clsNode.StatusType.Logging_In_New_Race
                comLink.myTCPClient(intIndex).Character.Race.Name = CType(UCase(Trim(strCommand)), Integer)
                comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Logging_In_New_Creating
                comLink.myTCPClient(intIndex).sendData(strPromptNewCharacterCreating)
            Case clsNode.StatusType.Logging_In_Loading
                ' LoadCharacter receives the node's Character object, whose Name and Password were
                ' set in earlier states; after it returns the client is in Normal play.
                comLink.myDB.LoadCharacter(comLink.myTCPClient(intIndex).Character)
                comLink.myTCPClient(intIndex).Status = clsNode.StatusType.Normal
            Case Else
                'Do Nothing
        End Select
    End Sub

End Class
