<Collection("Excel")>
Public Class ViewerTests
    Private ReadOnly app As Excel.Application
    Private ReadOnly home As String

    Public Sub New(ByVal fx As ExcelFixture)
        app = fx.App
        home = fx.Home
        SetAnswers(user:="alice")
        Click(app, "プロファイル")
    End Sub

    ''' <summary>The viewer Excel that the add-in keeps (Module1.viewerApp).</summary>
    Private Function Viewer() As Excel.Application
        Return DirectCast(GetType(ValvoRa.ThisAddIn).Assembly.GetType("ValvoRa.Module1").GetField("viewerApp").GetValue(Nothing), Excel.Application)
    End Function

    Private Function EncryptedSheet() As Excel.Worksheet
        Dim ws As Excel.Worksheet = NewSheet(app)
        ws.Range("B2").Value = "10"
        ws.Range("C2").Value = "text"
        ws.Range("C3").Value = "=A1*2"
        ws.Range("B6").Value = "=B2+C3"
        ws.Range("B2:C3").Select()
        Assert.Empty(Click(app, "鍵暗号"))
        Return ws
    End Function

    <Fact>
    Public Sub J4_ViewShowsTheDecryptedSheetInASecondExcel()
        Dim ws As Excel.Worksheet = EncryptedSheet()
        Assert.Empty(Click(app, "復号（参照）"))
        Dim v As Excel.Application = Viewer()
        Assert.Equal("B-PriberexB-Cellcrypt", v.Caption)
        Assert.True(v.Visible)
        Dim shown As Excel.Worksheet = DirectCast(v.ActiveWorkbook.Worksheets("Sheet1"), Excel.Worksheet)
        Assert.Equal(10.0, shown.Range("B2").Value)
        Assert.Equal("text", shown.Range("C2").Value)
        Assert.Equal("=A1*2", shown.Range("C3").Formula)
        Assert.Equal("=B2+C3", shown.Range("B6").Formula)
        Assert.Equal("*", ws.Range("B2").Value)
        Assert.Equal(2, app.Worksheets.Count)
        Assert.True(IO.File.Exists(IO.Path.Combine(home, "Viewer.xls")))
    End Sub
End Class
