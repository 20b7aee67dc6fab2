''' <summary>
''' Tests in the Excel collection that encrypt cells through the add-in's buttons and then press
''' restore, checking the values, formulas, colours, sheet counts, temp files and messages that
''' follow. Each test builds a sheet, encrypts it, sometimes changes the answers or the sheet, and
''' then restores it.
''' </summary>
<Collection("Excel")>
Public Class DecryptTests
    Inherits ExcelTest

    Public Sub New(ByVal fx As ExcelFixture)
        MyBase.New(fx)
        ' Every test starts from these answers and a profile made with them, which the
        ' key-encrypted cells below rely on.
        SetAnswers(user:="alice", password:="secret")
        Click(app, "プロファイル")
    End Sub

    ''' <summary>B2:C3 and E5 encrypted with keys, G2:H3 with a password; C3 =A1*2, B6 =B2+C3 outside.</summary>
    Private Function EncryptedSheet() As Excel.Worksheet
        Dim ws As Excel.Worksheet = J2Sheet(app)
        ws.Range("G2").Value = "pw"
        ws.Range("H3").Value = 3
        ws.Range("H3").Interior.ColorIndex = 6
        ' An empty result means the click showed no message.
        Assert.Empty(Click(app, "鍵暗号"))
        ws.Range("G2:H3").Select()
        Assert.Empty(Click(app, "パスワード暗号"))
        ' Three sheets: the working sheet plus one data sheet for each of the two encryptions.
        Assert.Equal(3, app.Worksheets.Count)
        Return ws
    End Function

    Private Sub AssertKeyCellsBack(ByVal ws As Excel.Worksheet)
        Assert.Equal(10.0, ws.Range("B2").Value)
        Assert.Equal("text", ws.Range("C2").Value)
        Assert.Equal(5.0, ws.Range("B3").Value)
        Assert.Equal("=A1*2", ws.Range("C3").Formula)
        Assert.Equal(7.0, ws.Range("E5").Value)
        Assert.Equal("=B2+C3", ws.Range("B6").Formula)
        ' -4142 is Excel's "no colour" index, so restore takes the encryption colour off B2.
        Assert.Equal(-4142, ws.Range("B2").Interior.ColorIndex)
    End Sub

    <Fact>
    Public Sub J5_RestoreBringsBackValuesFormulasAndDeletesTheDataSheets()
        Dim ws As Excel.Worksheet = EncryptedSheet()
        Assert.Empty(Click(app, "復号（復元）"))
        AssertKeyCellsBack(ws)
        Assert.Equal("pw", ws.Range("G2").Value)
        Assert.Equal(3.0, ws.Range("H3").Value)
        ' H3 keeps the colour 6 it was given before encryption.
        Assert.Equal(6, ws.Range("H3").Interior.ColorIndex)
        Assert.Equal(1, app.Worksheets.Count)
        ' A full restore leaves nothing behind in the temp folder.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(home, "temp")))
    End Sub

    <Fact>
    Public Sub RestoreWithoutThePasswordKeepsThatDataSheet()
        Dim ws As Excel.Worksheet = EncryptedSheet()
        ' Without a password answer the password area can't be decrypted, so G2 keeps its
        ' placeholder and that data sheet stays.
        SetAnswers(user:="alice")
        Assert.Empty(Click(app, "復号（復元）"))
        AssertKeyCellsBack(ws)
        Assert.Equal("*", ws.Range("G2").Value)
        Assert.Equal(2, app.Worksheets.Count)
    End Sub

    <Fact>
    Public Sub RestoreErrorPathsShowTheirMessages()
        Dim ws As Excel.Worksheet = NewSheet(app)
        Assert.Equal({"復号対象が存在しませんでした"}, Click(app, "復号（復元）"))
        ws.Range("B2").Value = "10"
        ws.Range("B2").Select()
        ' Mode "0" data is left alone by restore, which gives the "nothing to decrypt or
        ' cancelled" message and keeps B2 masked.
        SetAnswers(user:="alice", mode:="0")
        Assert.Empty(Click(app, "鍵暗号"))
        Assert.Equal(34, ws.Range("B2").Interior.ColorIndex)
        Assert.Equal({"復号対象がない、もしくは処理が中止されました"}, Click(app, "復号（復元）"))
        Assert.Equal("*", ws.Range("B2").Value)
        ws.Protect()
        ' A protected sheet is reported before any decryption is tried.
        Assert.Equal({"シートが保護されています。保護を解除してください。"}, Click(app, "復号（復元）"))
        ' A cell encrypted twice is named by two data sheets, which ends the write-back.
        ws = NewSheet(app)
        ws.Range("B2").Value = "10"
        ws.Range("B2").Select()
        SetAnswers(user:="alice")
        Click(app, "鍵暗号")
        Click(app, "鍵暗号")
        Assert.StartsWith("復号処理でエラーが発生しました", Click(app, "復号（復元）").Single())
        ' The screen and alert settings are back on even after the error.
        Assert.True(app.ScreenUpdating)
        Assert.True(app.DisplayAlerts)
    End Sub

    <Fact>
    Public Sub RestoreAfterTheAreaMovedUpAndLeftWritesItsFormulasThere()
        Dim ws As Excel.Worksheet = NewSheet(app)
        ws.Range("D4").Value = 5
        ws.Range("D5").Value = "=B2*2"
        ws.Range("D4:D5").Select()
        Assert.Empty(Click(app, "鍵暗号"))
        ' Moving the area one row up and one column left makes restore write there, with the
        ' formula's reference moved by the same amount (B2 to A1).
        ws.Range("D4:D5").Cut(ws.Range("C3"))
        Assert.Empty(Click(app, "復号（復元）"))
        Assert.Equal(5.0, ws.Range("C3").Value)
        Assert.Equal("=A1*2", ws.Range("C4").Formula)
        Assert.Equal("", ws.Range("D5").Formula)
    End Sub
End Class
