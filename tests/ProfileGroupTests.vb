''' <summary>
''' Covers the profile and group-management buttons. A profile file for the answered user is written
''' under home, and a group file is created from the group answer. Group encryption then lets only
''' members restore the cells. Answers reach the dialogs through environment variables set by
''' SetAnswers. SheetWithValue gives a fresh sheet with B2:C2 selected.
''' </summary>
<Collection("Excel")>
Public Class ProfileGroupTests
    Inherits ExcelTest

    Public Sub New(ByVal fx As ExcelFixture)
        MyBase.New(fx)
    End Sub

    Private Function SheetWithValue() As Excel.Worksheet
        Dim ws As Excel.Worksheet = NewSheet(app)
        ws.Range("B2").Value = "10"
        ws.Range("C2").Value = "x"
        ws.Range("B2:C2").Select()
        Return ws
    End Function

    <Fact>
    Public Sub J6_ProfileIsWrittenForTheUserAndKeysWork()
        SetAnswers(user:="alice")
        Assert.Empty(Click(app, "プロファイル"))
        Dim profile As New Xml.XmlDocument()
        profile.Load(IO.Path.Combine(home, "profile.xml"))
        Assert.Equal("alice", profile.SelectSingleNode("/profile/user").InnerText)
        Dim ws As Excel.Worksheet = SheetWithValue()
        Assert.Empty(Click(app, "鍵暗号"))
        Assert.Equal("*", ws.Range("B2").Value)
    End Sub

    <Fact>
    Public Sub J7_GroupEncryptionIsForItsMembersOnly()
        ' The answer team:alice,bob names the group and its members. When encrypting, only team is
        ' answered.
        SetAnswers(user:="alice", group:="team:alice,bob")
        Assert.Empty(Click(app, "グループ管理"))
        Assert.True(IO.File.Exists(IO.Path.Combine(home, "group_team.xml")))
        Click(app, "プロファイル")
        Dim ws As Excel.Worksheet = SheetWithValue()
        SetAnswers(user:="alice", group:="team")
        Assert.Empty(Click(app, "鍵暗号"))
        Dim data As Excel.Worksheet = DirectCast(app.Worksheets(app.Worksheets.Count), Excel.Worksheet)
        Assert.Contains("<sgl:keyDevice>PersonalGroup</sgl:keyDevice>", CStr(data.Range("A3").Value))
        ' F1 to F5 hold the key type, the group name, the member count 2 and the two members.
        Assert.Equal({"PersonalGroup", "team", "2", "alice", "bob"}, {"F1", "F2", "F3", "F4", "F5"}.Select(Function(a) CStr(data.Range(a).Formula)))
        Assert.Equal("G", ws.Range("B2").Value)
        ' Group encryption masks with G and colour 37 instead of *.
        Assert.Equal(37, ws.Range("B2").Interior.ColorIndex)

        ' Writing carol's profile makes the current user a non-member, so the restore is refused
        ' and B2 stays masked.
        SetAnswers(user:="carol")
        Click(app, "プロファイル")
        Assert.Equal({"復号対象がない、もしくは処理が中止されました"}, Click(app, "復号（復元）"))
        Assert.Equal("G", ws.Range("B2").Value)
        SetAnswers(user:="alice")
        Click(app, "プロファイル")
        ' Back as alice, the restore brings B2 back as the number 10.
        Assert.Empty(Click(app, "復号（復元）"))
        Assert.Equal(10.0, ws.Range("B2").Value)
    End Sub

    <Fact>
    Public Sub ProfileAndGroupCheckTheInstallation()
        For Each caption In {"プロファイル", "グループ管理"}
            ' These buttons have install messages of their own. Removing the home value and
            ' pointing the program value at a missing directory each give a different one.
            WithSeagullSetting("SEAGULL_HOME", Nothing, Sub() Assert.Equal({"暗号化システムがインストールされていません。インストールを行ってください"}, Click(app, caption)))
            WithSeagullSetting("SEAGULL_PROG_1_0", IO.Path.Combine(home, "missing"), Sub() Assert.Equal({"暗号化システムディレクトリが存在しません。"}, Click(app, caption)))
        Next
    End Sub
End Class
