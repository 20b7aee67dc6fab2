''' <summary>
''' Checks what loading the add-in does. In the shared Excel its menu appears with seven buttons in
''' a fixed order. An Excel reporting another version shows a refusal, adds no menu and sets
''' LoadBehavior to 2 in the registry. The version window is also opened from its button and closed
''' by its own close button.
''' </summary>
<Collection("Excel")>
Public Class LoadTests
    Inherits ExcelTest

    Public Sub New(ByVal fx As ExcelFixture)
        MyBase.New(fx)
    End Sub

    <Fact>
    Public Sub J1_LoadAddsTheMenuWithItsSevenButtons()
        Dim captions = MenuPopup(app).Controls.Cast(Of Microsoft.Office.Core.CommandBarControl)().Select(Function(c) c.Caption)
        ' The captions must match in this exact order.
        Assert.Equal({"鍵暗号", "パスワード暗号", "復号（参照）", "復号（復元）", "プロファイル", "グループ管理", "バージョン情報"}, captions)
    End Sub

    <Theory>
    <InlineData("12.0", "このバージョンはExcel2007以上には対応していません。Excel2007対応版をインストールしてください")>
    <InlineData("10.0", "B-CellCryptはExcel2003以上で使用可能です。そのためインストールを中止します")>
    Public Sub J1b_OtherExcelVersionRefusesAndUninstalls(ByVal version As String, ByVal message As String)
        ' The Finally block registers the add-in again, which resets LoadBehavior to 3, so later
        ' tests still load it.
        Try
            Using rec As New MsgRecorder()
                ' The recorder already runs when the other Excel starts, because the refusal
                ' message appears during its construction.
                Dim other As New Excel.Application(version)
                Assert.Equal({message}, rec.Messages)
                Assert.Null(MenuPopup(other))
                other.Quit()
            End Using
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AddInKey)
                Assert.Equal(2, CInt(k.GetValue("LoadBehavior")))
            End Using
        Finally
            RegisterAddIn()
        End Try
    End Sub

    <Fact>
    Public Sub J8_VersionWindowOpensAndCloses()
        Click(app, "バージョン情報")
        ' The window is found by its form name among the open forms.
        Dim form As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Name = "FormDispVersion")
        Assert.True(form.Visible)
        form.Controls.OfType(Of Button)().Single(Function(c) c.Text = "閉じる").PerformClick()
        Assert.False(form.Visible)
    End Sub
End Class
