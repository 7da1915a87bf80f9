Imports System.IO
Imports System.Xml
Imports System.Data


'BackBurner - Database class
' this providers ways for us to manipulate and synch with
' our xml database file

Public Class clsDatabase
    Public DBFile As String
    Dim DorroFenDB As DataSet

    Public Sub New()
        DorroFenDB = New Dataset
    End Sub

    Public Sub InitDB()
        'Check if db file is specified
        If DBFile = "" Then
            MsgBox("No DBFile specified in database class.")
            Exit Sub
        End If

        'Check if db exists
        If Not System.IO.File.Exists(DBFile) Then
            'If no database, create new one.
            CreateNewFile()
            Exit Sub
        End If

        'Read XML File
        DorroFenDB.ReadXmlSchema(Left(DBFile, Len(DBFile) - 4) & "_schema.xml")
        DorroFenDB.ReadXml(DBFile)
    End Sub

    Public Sub CreateNewFile()
        DorroFenDB.DataSetName = "DorroFenDB"

        '=Initialize Settings Table
        Dim myTable As DataTable = DorroFenDB.Tables.Add("Settings")
        Dim NewRow As  DataRow
        myTable.Columns.Add("Name")
        myTable.Columns.Add("Value")

        'Create Default Settings
        NewRow = myTable.NewRow()
        NewRow("Name") = "Server Name"
        NewRow("Value") = "DorroFen MUD Server"
        myTable.Rows.Add(NewRow)


        '=Initialize LoginAudit
        myTable = DorroFenDB.Tables.Add("LoginAudit")
        myTable.Columns.Add("Name")
        myTable.Columns.Add("IP")
        myTable.Columns.Add("DateTime")
       
        'Create Default Record
        NewRow = myTable.NewRow()
        NewRow("Name") = "Jane Sample"
        NewRow("IP") = "10.1.1.1"
        NewRow("DateTime") = DateTime.Now.ToString
        myTable.Rows.Add(NewRow)

        '=Initialize CharacterData
        myTable = DorroFenDB.Tables.Add("CharacterData")
        myTable.Columns.Add("CharacterName")
        myTable.Columns.Add("CharacterPass")
        myTable.Columns.Add("CharacterAge")
        myTable.Columns.Add("CharacterGender")
        myTable.Columns.Add("CharacterHeight")
        myTable.Columns.Add("CharacterWeight")
        myTable.Columns.Add("CharacterRaceName")
        myTable.Columns.Add("CharacterHomePlanet")
        myTable.Columns.Add("CharacterBio")
        myTable.Columns.Add("RealName")
        myTable.Columns.Add("RealAge")
        myTable.Columns.Add("RealGender")
        myTable.Columns.Add("RealBio")
        
        'Possible Location Information for the Radar 
        'X, Y, Z, Planet...
        myTable.Columns.Add("CharacterLocation")

        'Create Default Records
        NewRow = myTable.NewRow()
        NewRow("CharacterName") = "Admin"
        NewRow("CharacterPass") = "password"
        NewRow("CharacterAge") = 100
        NewRow("CharacterGender") = "M"
        NewRow("CharacterHeight") = "10' 2"""
        NewRow("CharacterWeight") = 250
        NewRow("CharacterRaceName") = "Admin"
        NewRow("CharacterHomePlanet") = "Admin"
        NewRow("CharacterBio") = "Long believed to be only a legend, the Admin rules all."
        NewRow("CharacterLocation") = New Long() {&H64, &H64, &H64, &H64}
        myTable.Rows.Add(NewRow)


        DorroFenDB.AcceptChanges()

        'Save XML
        DorroFenDB.WriteXmlSchema(Left(DBFile, Len(DBFile) - 4) & "_schema.xml")
        DorroFenDB.WriteXml(DBFile)
        MsgBox("Done writing to XML")
    End Sub

    Private Function EscapeFilter(ByVal Value As String) As String
        'Quotes inside a filter value must be doubled
        Return Replace(Value, "'", "''")
    End Function

    Public Function GetSetting(ByVal SettingName As String)
        '**************************************************************
        ' Purpose: Returns specified setting from Settings table
        '**************************************************************
        Dim Setting As Object

        'Get setting test
        Try
            Setting = DorroFenDB.Tables("Settings").Select("Name = '" & EscapeFilter(SettingName) & "'")(0)("Value")
        Catch ex As Exception

        End Try

        Return Setting
    End Function

    Public Sub AddAudit(ByVal LoginName As String, ByVal IP As String)
        '**************************************************************
        ' Purpose: Adds login record to LoginAudit
        '**************************************************************
        Dim NewRow As DataRow

        NewRow = DorroFenDB.Tables("LoginAudit").NewRow()
        NewRow("Name") = LoginName
        NewRow("IP") = IP
        NewRow("DateTime") = DateTime.Now.ToString
        DorroFenDB.Tables("LoginAudit").Rows.Add(NewRow)
        DorroFenDB.WriteXml(DBFile)
    End Sub

    Public Sub AddCharacter(ByVal CharacterInfo() As Object)
        '**************************************************************
        ' Purpose: Creates a new record in the CharacterData table
        ' Parameters: Structured with the following spec:
        '    Index    Value
        '      0         Name
        '      1         Pass
        '      2         Age
        '      3         Gender
        '      4         Height
        '      5         Weight
        '      6         Bio
        '**************************************************************
        Dim NewRow As DataRow

        NewRow = DorroFenDB.Tables("CharacterData").NewRow()
        NewRow("CharacterName") = CharacterInfo(0)
        NewRow("CharacterPass") = CharacterInfo(1)
        NewRow("CharacterAge") = CharacterInfo(2)
        NewRow("CharacterGender") = CharacterInfo(3)
        NewRow("CharacterHeight") = CharacterInfo(4)
        NewRow("CharacterWeight") = CharacterInfo(5)
        NewRow("CharacterBio") = CharacterInfo(6)
        DorroFenDB.Tables("CharacterData").Rows.Add(NewRow)
        DorroFenDB.WriteXml(DBFile)
    End Sub

    Public Function ValidatePass(ByVal CharacterName As String, ByVal CharacterPass As String) As Boolean
        '**************************************************************
        ' Purpose: Checks if password is the same as password entered
        ' Returns: Boolean
        '**************************************************************
        Dim myDT As DataTable


        Try
            myDT = DorroFenDB.Tables("CharacterData")
            ValidatePass = myDT.Select("CharacterName = '" & EscapeFilter(CharacterName) & "' AND CharacterPass = '" & EscapeFilter(CharacterPass) & "'").GetLength(0) <> 0
        Catch ex As Exception
            ValidatePass = False
        End Try
    End Function

    Public Sub LoadCharacter(ByRef myCharacter As clsCharacter)
        Dim NewRow As DataRow

        'get row from character from db
        Try
            NewRow = DorroFenDB.Tables("CharacterData").Select("CharacterName = '" & EscapeFilter(myCharacter.Name) & "'")(0)
            myCharacter.Age = NewRow("CharacterAge")
            myCharacter.Gender = NewRow("CharacterGender")
            myCharacter.Height = NewRow("CharacterHeight")
            myCharacter.Weight = NewRow("CharacterWeight")

            myCharacter.Race.Name = NewRow("CharacterRaceName")
            myCharacter.Race.HomePlanet = NewRow("CharacterHomePlanet")


        Catch ex As Exception

        End Try

    End Sub

End Class
