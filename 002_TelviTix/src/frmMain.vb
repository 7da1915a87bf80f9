' Runs a clsListener on port 8100 for the form's lifetime: it is started on load and stopped on
' closing, and a button shows each client's command stack.
Option Strict On

Imports clsCommunication

Partial Public Class frmMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Set on load and cleared on closing, so the button handler relies on load having run first.
    ''' </summary>
    Private comClass As clsListener

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        comClass = New clsListener
        comClass.Port = 8100
        comClass.StartListening()

    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        comClass.StopListening()
        comClass = Nothing
    End Sub

    Private Sub bntShowStacks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntShowStacks.Click
        For intCount As Integer = LBound(comClass.myTCPClient) To UBound(comClass.myTCPClient)
            ' Empty slots in the client array are skipped, so only filled ones get a message box.
            If (Not comClass.myTCPClient(intCount) Is Nothing) Then
                ' One message box per client, with its stack entries one per line.
                MsgBox(Join(comClass.myTCPClient(intCount).CommandStack.ToArray, vbNewLine))
            End If
        Next
    End Sub
End Class
