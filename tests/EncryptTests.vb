''' <summary>
''' Exercises the key and password encryption buttons on the shared Excel. Each test builds a sheet
''' and clicks a menu caption through Click, which returns the texts of the message boxes that were
''' shown. It then inspects the data sheet that encryption appends as the workbook's last sheet, and
''' the masked cells left on the source sheet. The constructor writes alice's profile before every
''' test, because each test gets a new instance. Failure paths go through AssertRefused, some with a
''' registry value changed only for the click.
''' </summary>
<Collection("Excel")>
Public Class EncryptTests
    Inherits ExcelTest

    Public Sub New(ByVal fx As ExcelFixture)
        MyBase.New(fx)
        ' A profile must exist before any encryption button is clicked, so it is written here with
        ' the answered user.
        SetAnswers(user:="alice")
        Click(app, "プロファイル")
    End Sub

    <Fact>
    Public Sub J2_KeyEncryptionMakesADataSheetAndMarksTheCells()
        Dim ws As Excel.Worksheet = J2Sheet(app)
        Assert.Empty(Click(app, "鍵暗号"))
        ' Encryption appends its data sheet after all the others, so the last worksheet is taken
        ' to be that sheet.
        Dim data As Excel.Worksheet = DirectCast(app.Worksheets(app.Worksheets.Count), Excel.Worksheet)
        Assert.Equal("EncryptedData", data.Range("A1").Value)
        Assert.Contains("<sgl:processor>1.0</sgl:processor>", CStr(data.Range("A2").Value))
        Assert.Contains("<sgl:mode>1</sgl:mode>", CStr(data.Range("A2").Value))
        ' Key encryption names keystore as its key device here, where password encryption names
        ' PBE.
        Assert.Contains("<sgl:keyDevice>keystore</sgl:keyDevice>", CStr(data.Range("A3").Value))
        ' C2 held "text" before encryption, and its plain value must not appear in A4.
        Assert.DoesNotContain("text", CStr(data.Range("A4").Value))
        ' Each area of the selection B2:C3,E5 gets its own row: B2 links the first area and B3 the
        ' second, both absolute and qualified by the sheet name.
        Assert.Equal("='Sheet1'!$B$2:$C$3", data.Range("B2").Formula)
        Assert.Equal("='Sheet1'!$E$5", data.Range("B3").Formula)
        Assert.Matches("^\d{14}$", CStr(data.Range("C2").Formula))
        ' B6 (=B2+C3) lies outside the selection but reads from it. D2 therefore links B6, and E2
        ' keeps its formula with every reference qualified by the sheet name.
        Assert.Equal("='Sheet1'!$B$6", data.Range("D2").Formula)
        Assert.Equal("='Sheet1'!B2+'Sheet1'!C3", data.Range("E2").Formula)
        Assert.True(data.ProtectContents)
        ' Every cell of both areas ends up as * with the same fill, including the number in B3 and
        ' the formula in C3.
        For Each a In {"B2", "C2", "B3", "C3", "E5"}
            Assert.Equal("*", ws.Range(a).Value)
            Assert.Equal(40, ws.Range(a).Interior.ColorIndex)
            Assert.Equal(16, ws.Range(a).Interior.Pattern)
        Next
        ' The dependent formula itself stays unchanged on the source sheet.
        Assert.Equal("=B2+C3", ws.Range("B6").Formula)
        ' No files may remain in the tube directory under home once encryption has finished.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(home, "tube")))
        ' The added data sheet must not stay active.
        Assert.Same(ws, app.ActiveSheet)
    End Sub

    <Fact>
    Public Sub J3_PasswordEncryptionUsesPbe()
        Dim ws As Excel.Worksheet = J2Sheet(app)
        ' Giving a password answers the password dialog. Without one, password encryption is
        ' refused, as the error-path test shows.
        SetAnswers(user:="alice", password:="secret")
        Assert.Empty(Click(app, "パスワード暗号"))
        Dim data As Excel.Worksheet = DirectCast(app.Worksheets(app.Worksheets.Count), Excel.Worksheet)
        Assert.Contains("<sgl:keyDevice>PBE</sgl:keyDevice>", CStr(data.Range("A3").Value))
        Assert.Equal("*", ws.Range("C2").Value)
        ' Password encryption fills with colour 46, where key encryption used 40.
        Assert.Equal(46, ws.Range("C2").Interior.ColorIndex)
    End Sub

    <Fact>
    Public Sub WholeSheetSelectionEncryptsInSheetMode()
        Dim ws As Excel.Worksheet = J2Sheet(app)
        ' Selecting every cell switches encryption to sheet mode.
        ws.Cells.Select()
        Assert.Empty(Click(app, "鍵暗号"))
        Dim data As Excel.Worksheet = DirectCast(app.Worksheets(app.Worksheets.Count), Excel.Worksheet)
        Assert.Contains("<sgl:selectMode>sheet</sgl:selectMode>", CStr(data.Range("A2").Value))
        ' The range then runs from A1 to the last used cell E6, and only its end is absolute.
        Assert.Equal("='Sheet1'!A1:$E$6", data.Range("B2").Formula)
        ' Z100 is empty and outside the used range, yet it is masked as well.
        Assert.Equal("*", ws.Range("Z100").Value)
    End Sub

    <Fact>
    Public Sub MergedDependentIsLinkedByItsTopLeftCell()
        Dim ws As Excel.Worksheet = NewSheet(app)
        ws.Range("B2").Value = 10
        ' The XML spreadsheet value writes a cell merged across one extra column, so D5:E5 becomes
        ' one area. Its R1C1 formula points three rows up and two columns left of D5, which is B2,
        ' so it reads =B2*2.
        ws.Range("D5").Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = _
            "<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet"">" & _
            "<Worksheet ss:Name=""x""><Table><Row><Cell ss:MergeAcross=""1"" ss:Formula=""=R[-3]C[-2]*2""/></Row></Table></Worksheet></Workbook>"
        ' Only B2 is encrypted, and the merged cell is its dependent.
        ws.Range("B2").Select()
        Assert.Empty(Click(app, "鍵暗号"))
        Dim data As Excel.Worksheet = DirectCast(app.Worksheets(app.Worksheets.Count), Excel.Worksheet)
        ' The dependent is linked by the merge's top-left cell D5, not by E5.
        Assert.Equal("='Sheet1'!$D$5", data.Range("D2").Formula)
        Assert.Equal("$D$5:$E$5", ws.Range("D5").MergeArea.Address)
        ' Restoring must put the formula back into D5 only and leave E5 empty.
        Assert.Empty(Click(app, "復号（復元）"))
        Assert.Equal("=B2*2", ws.Range("D5").Formula)
        Assert.Equal("", ws.Range("E5").Formula)
    End Sub

    <Fact>
    Public Sub BrokenToolOutputLeavesNoHelperSheet()
        Dim ws As Excel.Worksheet = J2Sheet(app)
        Dim prog As String = IO.Path.Combine(home, "brokenprog")
        Dim tool As String = IO.Path.Combine(prog, "bin/jencryptormate.bat")
        IO.Directory.CreateDirectory(IO.Path.Combine(prog, "bin"))
        IO.File.WriteAllText(IO.Path.Combine(prog, "bin/jdecryptormate.bat"), "")
        ' The encryptor is a shell script that only writes <x/> into EncData_1.xml. The path goes
        ' two levels above its bin directory, which is home, into the tube directory there.
        IO.File.WriteAllText(tool, "#!/bin/sh" & vbLf & "echo '<x/>' > ""$(dirname ""$0"")/../../tube/EncData_1.xml""" & vbLf)
        ' Without the execute bit the script could not be started.
        Process.Start("chmod", "+x " & tool).WaitForExit()
        ' The program-directory value points here only during the click, and the first message
        ' must be the data-creation error.
        WithSeagullSetting("SEAGULL_PROG_1_0", prog, Sub() Assert.Equal("暗号データ作成でエラーが発生しました", Click(app, "鍵暗号").First()))
        ' The helper sheet, recognised by FormuraCell in D1, must be gone from the workbook.
        For Each s As Excel.Worksheet In app.Worksheets
            Assert.NotEqual("FormuraCell", s.Range("D1").Value)
        Next
        ' B2 keeps its value instead of being masked.
        Assert.Equal("10", CStr(ws.Range("B2").Value))
    End Sub

    ''' <summary>Each refusal shows the code's own message and leaves the workbook as it was.</summary>
    Private Sub AssertRefused(ByVal ws As Excel.Worksheet, ByVal caption As String, ByVal message As String)
        Dim sheets As Integer = app.Worksheets.Count
        ' Exactly one message must appear, and it must be the expected one.
        Assert.Equal({message}, Click(app, caption))
        Assert.Equal(sheets, app.Worksheets.Count)
        Assert.Equal(10.0, ws.Range("B2").Value)
    End Sub

    <Fact>
    Public Sub EncryptionErrorPathsLeaveTheWorkbookUnchanged()
        Dim ws As Excel.Worksheet = J2Sheet(app)
        ' There is no password answer, so the password dialog counts as cancelled.
        SetAnswers(user:="alice")
        AssertRefused(ws, "パスワード暗号", "暗号化処理が行われませんでした")
        ' Removing the program-directory value makes the installation look absent.
        WithSeagullSetting("SEAGULL_PROG_1_0", Nothing, Sub() AssertRefused(ws, "鍵暗号", "B-CellCryptがインストールされていません。インストールを行ってください"))
        WithSeagullSetting("SEAGULL_HOME", IO.Path.Combine(home, "missing"), Sub() AssertRefused(ws, "鍵暗号", _
            "B-CellCryptディレクトリ（SEAGULL_HOME）が存在しません。環境変数SEAGULL_HOMEに正しいディレクトリを指定してください"))
        ' Pointing that value at home gives the incorrect-installation message instead.
        WithSeagullSetting("SEAGULL_PROG_1_0", home, Sub() AssertRefused(ws, "鍵暗号", "B-CellCryptが正しくインストールされていません。再インストールを行ってください"))
        ' A whole column is refused as a selection.
        ws.Range("B:B").Select()
        AssertRefused(ws, "鍵暗号", "行もしくは列指定はできません。領域を選択してください")
        ' B2 is selected before protecting, so the protected sheet is the only reason left to
        ' refuse.
        ws.Range("B2").Select()
        ws.Protect()
        AssertRefused(ws, "鍵暗号", "シートが保護されています。保護を解除してください。")
    End Sub
End Class
