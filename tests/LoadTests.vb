Imports System.Windows.Forms

<Collection("Excel")>
Public Class LoadTests
    Private ReadOnly app As Excel.Application

    Public Sub New(ByVal fx As ExcelFixture)
        app = fx.App
    End Sub

    <Fact>
    Public Sub J1_LoadAddsTheMenuWithItsSevenButtons()
        Dim captions = MenuPopup(app).Controls.Cast(Of Microsoft.Office.Core.CommandBarControl)().Select(Function(c) c.Caption)
        Assert.Equal({"鍵暗号", "パスワード暗号", "復号（参照）", "復号（復元）", "プロファイル", "グループ管理", "バージョン情報"}, captions)
    End Sub

    ''' <summary>Loads the add-in into an Excel 12 of an AppDomain of its own, where it is the first.</summary>
    Public Class VersionProbe
        Inherits MarshalByRefObject
        Public Function Start(ByVal version As String) As String()
            Using rec As New MsgRecorder()
                Dim excel As New Excel.Application(version)
                rec.Messages.Add("menu:" & (MenuPopup(excel) IsNot Nothing))
                Return rec.Messages.ToArray()
            End Using
        End Function
    End Class

    <Fact>
    Public Sub J1b_OtherExcelVersionRefusesAndUninstalls()
        Dim domain As AppDomain = AppDomain.CreateDomain("excel12", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim probe = DirectCast(domain.CreateInstanceAndUnwrap(GetType(VersionProbe).Assembly.FullName, GetType(VersionProbe).FullName), VersionProbe)
            Dim result() As String = probe.Start("12.0")
            Assert.Equal({"このバージョンはExcel2007以上には対応していません。Excel2007対応版をインストールしてください", "menu:False"}, result)
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(AddInKey)
                Assert.Equal(2, CInt(k.GetValue("LoadBehavior")))
            End Using
        Finally
            RegisterAddIn()
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub J8_VersionWindowOpensAndCloses()
        Click(app, "バージョン情報")
        Dim form As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Name = "FormDispVersion")
        Assert.True(form.Visible)
        form.Controls.OfType(Of Button)().Single(Function(c) c.Text = "閉じる").PerformClick()
        Assert.False(form.Visible)
    End Sub
End Class
