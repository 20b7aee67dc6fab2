''' <summary>
''' Tests viewing decryption. It decrypts an encrypted sheet into a second Excel that the add-in
''' keeps in a field, read here by reflection, while the main sheet stays masked. The viewer blocks
''' saving, printing, the copy keys, the formula bar and some menu controls until its workbook
''' closes. Closing a workbook in the main Excel quits the viewer. Each test writes alice's profile
''' first, and EncryptedSheet encrypts a J2Sheet.
''' </summary>
<Collection("Excel")>
Public Class ViewerTests
    Inherits ExcelTest

    Public Sub New(ByVal fx As ExcelFixture)
        MyBase.New(fx)
        SetAnswers(user:="alice")
        Click(app, "プロファイル")
    End Sub

    ''' <summary>The viewer Excel that the add-in keeps (Module1.viewerApp).</summary>
    Private Function Viewer() As Excel.Application
        ' viewerApp is a public shared field, so GetValue takes Nothing, and it reads Nothing when
        ' no viewer exists.
        Return DirectCast(GetType(ValvoRa.ThisAddIn).Assembly.GetType("ValvoRa.Module1").GetField("viewerApp").GetValue(Nothing), Excel.Application)
    End Function

    Private Function EncryptedSheet() As Excel.Worksheet
        Dim ws As Excel.Worksheet = J2Sheet(app)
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
        ' The main sheet stays masked, because viewing decrypts only into the viewer.
        Assert.Equal("*", ws.Range("B2").Value)
        ' Viewing adds no sheet, so only the original and the data sheet are there.
        Assert.Equal(2, app.Worksheets.Count)
        Assert.True(IO.File.Exists(IO.Path.Combine(home, "Viewer.xls")))
    End Sub

    Private Shared Function Enabled(ByVal v As Excel.Application, ByVal bar As String, ByVal id As Integer) As Boolean
        ' Controls are matched by Id rather than caption, and First throws if the bar has no such
        ' Id.
        Return v.CommandBars(bar).Controls.Cast(Of Microsoft.Office.Core.CommandBarControl)().First(Function(c) c.Id = id).Enabled
    End Function

    <Fact>
    Public Sub J9_ViewerRefusesSaveAndPrintAndLocksKeysAndMenusUntilItsWorkbookCloses()
        EncryptedSheet()
        Assert.Empty(Click(app, "復号（参照）"))
        Dim v As Excel.Application = Viewer()
        ' The write time is taken before trying to save, so Save can be shown to have written
        ' nothing.
        Dim written As Date = IO.File.GetLastWriteTimeUtc(IO.Path.Combine(home, "Viewer.xls"))
        Using rec As New MsgRecorder()
            v.ActiveWorkbook.Save()
            v.ActiveWorkbook.Print()
            ' Both calls are refused, with one message each in call order.
            Assert.Equal({"保存はできません", "印刷はできません"}, rec.Messages)
        End Using
        Assert.Equal(written, IO.File.GetLastWriteTimeUtc(IO.Path.Combine(home, "Viewer.xls")))
        For Each key In {"^s", "^c", "^x", "^p"}
            Assert.False(v.KeyEnabled(key), key)
        Next
        Assert.False(v.DisplayFormulaBar)
        ' Ids 21, 30002 and 3 are looked up on their named bars, and each must be disabled while
        ' viewing.
        Assert.False(Enabled(v, "Cell", 21))
        Assert.False(Enabled(v, "Worksheet Menu Bar", 30002))
        Assert.False(Enabled(v, "Standard", 3))
        Assert.False(MenuPopup(v).Enabled)

        ' Closing the viewer's workbook restores the formula bar, both controls and the copy and
        ' cut keys.
        v.ActiveWorkbook.Close()
        Assert.True(v.DisplayFormulaBar)
        Assert.True(Enabled(v, "Cell", 21))
        Assert.True(Enabled(v, "Worksheet Menu Bar", 30002))
        Assert.True(v.KeyEnabled("^c") AndAlso v.KeyEnabled("^x"))
    End Sub

    <Fact>
    Public Sub ClosingAWorkbookInTheMainExcelQuitsTheViewer()
        EncryptedSheet()
        Click(app, "復号（参照）")
        Dim v As Excel.Application = Viewer()
        Assert.True(v.Visible)
        ' A new workbook is added and closed, so the workbook being closed is not the encrypted
        ' one.
        NewSheet(app)
        app.ActiveWorkbook.Close()
        Assert.False(v.Visible)
        ' The add-in also clears its viewer field.
        Assert.Null(Viewer())
    End Sub

    <Fact>
    Public Sub ViewWithNothingToDecryptSaysSo()
        ' A fresh sheet holds nothing encrypted.
        NewSheet(app)
        Assert.Equal({"復号対象が存在しませんでした"}, Click(app, "復号（参照）"))
    End Sub
End Class
