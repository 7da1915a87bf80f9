Imports System.IO
Imports clsCommunication
Imports Xunit

''' <summary>
''' InitDB on a missing file creates both the data file and a schema file named with _schema before
''' the extension.
''' </summary>
Public Class DatabaseTests
    <Fact>
    Public Sub DatabaseRules()
        EnterFreshFolder()
        Dim Created As New clsDatabase With {.DBFile = "Game.xml"}
        Created.InitDB()
        Assert.True(File.Exists("Game.xml") And File.Exists("Game_schema.xml"))

        ' A second instance reads the files just created, so the Admin account and the settings
        ' come from disk.
        Dim DB As New clsDatabase With {.DBFile = "Game.xml"}
        DB.InitDB()
        Assert.True(DB.ValidatePass("Admin", "password"))
        Assert.False(DB.ValidatePass("Admin", "wrong"))
        ' Names and passwords that hold quotes and an always-true condition must still fail
        ' validation.
        Assert.False(DB.ValidatePass("Admin' OR '1'='1", "x"))
        Assert.False(DB.ValidatePass("Admin", "' OR '1'='1"))
        Assert.Equal("DorroFen MUD Server", DB.GetSetting("Server Name"))
        Assert.Null(DB.GetSetting("No Such Setting"))

        Dim Admin As New clsCharacter With {.Name = "Admin"}
        DB.LoadCharacter(Admin)
        ' Numbers are compared as text; the expected height holds both a foot mark and an inch
        ' quote.
        Assert.Equal({"100", "M", "10' 2""", "250"}, {CStr(Admin.Age), Admin.Gender, Admin.Height, CStr(Admin.Weight)})

        DB.AddCharacter(New Object() {"Zed", "secret", 30, "M", "6 FT", 180, "Tall"})
        DB.AddAudit("Zed", "127.0.0.1")
        Dim Reopened As New clsDatabase With {.DBFile = "Game.xml"}
        Reopened.InitDB()
        Assert.True(Reopened.ValidatePass("Zed", "secret"))
        Assert.Contains("<IP>127.0.0.1</IP>", File.ReadAllText("Game.xml"))
    End Sub
End Class
