''' <summary>
''' Plain data holder for one character's login and profile fields; the constructor always creates
''' its Race object.
''' </summary>
Public Class clsCharacter
    Public ID As Long
    Public Name As String
    Public Password As String
    Public Gender As String
    Public Description As String
    Public Age As Long
    Public Height As String
    Public Weight As Long
    Public Race As clsRace


    Sub New()
        Race = New clsRace
    End Sub
End Class
