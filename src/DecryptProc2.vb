' Restores encrypted cell blocks on the active worksheet from companion worksheets that have
' "EncryptedData" in A1, either into a viewer copy opened in a second Excel instance or back into
' the sheet itself. Each entry point exports the matching data columns as XML files into the temp
' folder under the home path, runs an external batch program on that folder and waits for it to
' finish. It then reads the XML files the program leaves there. The files are processed in an
' order sorted from segments of their names. Each file's spreadsheet XML is written into the cell
' that its locate formula points to, and formula references are rewritten through DecEngine1. The
' temp folder is the shared state between the steps: it is emptied before export and again at the
' end, and its XML files are the only hand-over between the add-in and the external program.
Option Strict Off
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

''' <summary>
''' DecryptViewMulti and DecryptEditMulti are the entry points; the other members are helpers they
''' call in a fixed sequence.
''' </summary>
Public Class DecryptProc2


    ''' <summary>
    ''' View mode decrypts into a copy of the active sheet that createViewApp opens in a second
    ''' Excel instance, so the original workbook keeps its data sheets untouched. Mode "0" is passed
    ''' to the external program. Any exception, including the wrapped ones from helpers, ends in a
    ''' single message box.
    ''' </summary>
    Public Sub DecryptViewMulti()
        Try
            Dim targetSheet As Excel.Worksheet
            ' With no active window there is nothing to work on, so the method returns without a
            ' message.
            Dim wnd As Excel.Window = Globals.ThisAddIn.Application.ActiveWindow
            If wnd Is Nothing Then Exit Sub
            targetSheet = Globals.ThisAddIn.Application.ActiveSheet()
            Dim targetSheetName As String = targetSheet.Name
            Dim seagull_prog, seagull_home As String
            Dim encAdrColl As Collection
            Dim thereIsCipher As Boolean
            seagull_home = getSeagull_home()
            seagull_prog = getSeagull_prog()

            ' Both install paths must be non-empty; if either one is empty, an incomplete
            ' installation is reported.
            If Len(seagull_home) = 0 Or Len(seagull_prog) = 0 Then
                MsgBox("暗号化システムがインストールされていません。インストールを行ってください")
                Exit Sub
            End If
            ' The code later appends "temp", "Viewer.xls" and "bin\..." directly to these paths,
            ' so each must end in a backslash; e.g. "C:\sg" becomes "C:\sg\" and the work folder
            ' becomes "C:\sg\temp".
            If Right(seagull_home, 1) <> "\" Then
                seagull_home = seagull_home + "\"
            End If
            If Right(seagull_prog, 1) <> "\" Then
                seagull_prog = seagull_prog + "\"
            End If


            ' isExistViewer deletes a leftover viewer file and returns True only when that fails,
            ' as it does while the file is still open, so a second viewer is refused here.
            Dim res As Boolean = isExistViewer(seagull_home)
            If res = True Then
                MsgBox("Viewer.xlsの2重起動はできません(1)")
                Exit Sub
            End If

            '改ページプレビューから標準に切り替える（shapeがバグるため）
            If wnd.View = XlWindowView.xlPageBreakPreview Then
                MsgBox("改ページプレビューから標準に切り替えます")
                wnd.View = XlWindowView.xlNormalView
            End If

            '暗号化対象シートのセルデータを退避
            Dim workdir As String = cleanUpWorkDir(seagull_home)

            ' cleanUpWorkDir, just above, emptied the temp folder and returned its path without a
            ' trailing backslash. The export writes one XML file per matching data sheet into that
            ' folder and returns their address lists, keyed by data sheet name.
            encAdrColl = createSheetDataActive(workdir, targetSheet)


            '作業用ディレクトリを調べる（復号前）
            thereIsCipher = isExistCipher(seagull_home)
            ' An empty folder after export means no data sheet refers to this sheet in its B2
            ' formula.
            If thereIsCipher = False Then
                MsgBox("復号対象が存在しませんでした")
                Exit Sub
            End If

            ' Shell waits for the batch program to exit, so the folder check that follows sees its
            ' output.
            execCommand(seagull_prog, "0", seagull_home)

            '作業用ディレクトリを調べる（復号後）
            thereIsCipher = isExistCipher(seagull_home)
            ' If no XML file is left after the external run, the code treats it as nothing
            ' decrypted or a stopped run and goes no further.
            If thereIsCipher = False Then
                MsgBox("復号対象がない、もしくは処理が中止されました")
                Exit Sub
            End If

            'Viewer処理
            createViewApp(seagull_home, seagull_prog, targetSheet, encAdrColl)

            '作業用ディレクトリを調べる（Viewer.xls立ち上げ後）
            cleanUpWorkDir(seagull_home)

        Catch ex As Exception
            ' Each helper appends its own name in parentheses to the message before rethrowing, so
            ' the text shown tells which step failed.
            MsgBox("復号処理でエラーが発生しました==>" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Edit mode runs the same preparation as DecryptViewMulti but passes mode "1". It then writes
    ''' the decrypted blocks straight into the active sheet and deletes data sheets that are fully
    ''' restored.
    ''' </summary>
    Public Sub DecryptEditMulti()
        Try
            Dim targetSheet As Excel.Worksheet
            Dim wnd As Excel.Window = Globals.ThisAddIn.Application.ActiveWindow
            If wnd Is Nothing Then Exit Sub
            targetSheet = Globals.ThisAddIn.Application.ActiveSheet()
            Dim xlApp As Excel.Application = Globals.ThisAddIn.Application
            Dim targetSheetName As String = targetSheet.Name
            Dim seagull_prog, seagull_home As String
            Dim encAdrColl As Collection
            Dim thereIsCipher As Boolean


            seagull_home = getSeagull_home()
            seagull_prog = getSeagull_prog()

            If Len(seagull_home) = 0 Or Len(seagull_prog) = 0 Then
                MsgBox("暗号化システムがインストールされていません。インストールを行ってください")
                Exit Sub
            End If
            If Right(seagull_home, 1) <> "\" Then
                seagull_home = seagull_home + "\"
            End If
            If Right(seagull_prog, 1) <> "\" Then
                seagull_prog = seagull_prog + "\"
            End If


            Dim res As Boolean = isExistViewer(seagull_home)
            If res = True Then
                MsgBox("Viewer.xlsの2重起動はできません")
                Exit Sub
            End If


            '復号操作でシート全体の保護は解除しない
            If targetSheet.ProtectContents = True Then
                MsgBox("シートが保護されています。保護を解除してください。")
                Exit Sub
            End If

            '改ページプレビューから標準に切り替える（shapeがバグるため）
            If wnd.View = XlWindowView.xlPageBreakPreview Then
                MsgBox("改ページプレビューから標準に切り替えます")
                wnd.View = XlWindowView.xlNormalView
            End If

            '暗号化対象シートのセルデータを退避
            Dim workdir As String = cleanUpWorkDir(seagull_home)
            encAdrColl = createSheetDataActive(workdir, targetSheet)


            '作業用ディレクトリを調べる（復号前）
            thereIsCipher = isExistCipher(seagull_home)
            If thereIsCipher = False Then
                MsgBox("復号対象が存在しませんでした")
                Exit Sub
            End If

            ' The mode argument, "1" here and "0" in view mode, is the only difference in the
            ' external call.
            execCommand(seagull_prog, "1", seagull_home)

            '作業用ディレクトリを調べる（復号後）
            thereIsCipher = isExistCipher(seagull_home)
            If thereIsCipher = False Then
                MsgBox("復号対象がない、もしくは処理が中止されました")
                Exit Sub
            End If

            '**********復号後処理**********
            xlApp.ScreenUpdating = False
            ' Screen updating and alerts stay off while cells and formulas change and data sheets
            ' are deleted. The Catch below turns both back on, because an exception skips the
            ' restore lines.
            xlApp.DisplayAlerts = False
            ' With delCipherSheet True, every data sheet whose listed cells were all restored is
            ' removed from the active workbook.
            replaceCipherValueSheetMulti(seagull_home, targetSheet, True, encAdrColl)
            xlApp.DisplayAlerts = True
            xlApp.ScreenUpdating = True
            '作業用ディレクトリを調べる（後処理後）
            cleanUpWorkDir(seagull_home)
        Catch ex As Exception
            Globals.ThisAddIn.Application.DisplayAlerts = True
            Globals.ThisAddIn.Application.ScreenUpdating = True
            MsgBox("復号処理でエラーが発生しました==>" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when home\temp holds at least one .xml file; Dir returns an empty string when
    ''' nothing matches the pattern.
    ''' </summary>
    Private Function isExistCipher(ByVal seagull_home As String) As Boolean
        Try
            Dim tempdir As String
            Dim targetfile As String
            Dim res As String
            tempdir = seagull_home & "temp"
            targetfile = tempdir & "\*.xml"
            res = Dir(targetfile, Microsoft.VisualBasic.FileAttribute.Normal)
            If Len(res) <> 0 Then Return True
            Return False
        Catch ex As Exception
            Throw New Exception(ex.Message & "(isExistCipher)", ex)
        End Try

    End Function
    ' ブック内の暗号化データシートのうち、対象シートに対応するものを作業用ディレクトリに保存
    ' 復旧格納先のセルアドレスの一覧を取得
    '2005/11/18_index==>
    Private Function createSheetDataActive(ByVal saveDir As String, _
                                          ByRef targetSheet As Excel.Worksheet) As Collection
        ' Scans every worksheet. A sheet is a data sheet when A1 reads "EncryptedData", and it
        ' belongs to the target when the sheet part of its B2 formula equals the target's name;
        ' e.g. B2 "='Sales 1'!C4" matches a target named "Sales 1". Files are numbered by
        ' encSheetCount in scan order and suffixed with C2, so the second match with C2 "x" is
        ' saved as encrypted_1_x.xml.
        Try
            Dim result As New Collection
            Dim encFname As String
            Dim distFname As String
            Dim distFullname As String
            Dim cellstr As String
            Dim sheetNameStr As String
            Dim targetSheetName As String
            Dim formulastr As String
            Dim groupHeader As String
            Dim strAllStr As String

            Dim encSheetName As String
            Dim encCells As Collection
            Dim curInfo As EncAddressInfo
            Dim xmlDoc As System.Xml.XmlDocument
            Dim xmlEle As System.Xml.XmlNode

            Dim curTargetCell As String


            targetSheetName = targetSheet.Name
            encFname = "encrypted_"
            distFname = "psgroup_"
            xmlDoc = New System.Xml.XmlDocument

            Dim sheets As Excel.Sheets
            Dim sheetCount, idx, sheetScaned, encSheetCount As Integer
            Dim curSheet As Worksheet

            sheets = Globals.ThisAddIn.Application.Worksheets
            sheetCount = sheets.Count


            encSheetCount = 0
            sheetScaned = 0
            For sheetScaned = 1 To sheetCount
                curSheet = sheets(sheetScaned)
                encSheetName = curSheet.Name

                '暗号化データシートを調べる
                If String.Compare(curSheet.Range("A1").Value, "EncryptedData") = 0 Then
                    '処理の遅延を避けるため、対象Sheetを抽出
                    formulastr = CStr(curSheet.Range("B2").Formula)

                    ' Only B2 decides the match, so a data sheet whose first row points to another
                    ' sheet is not exported for this target, even if later rows point to it.
                    sheetNameStr = extractSheetName(formulastr)

                    If String.Compare(sheetNameStr, targetSheetName) = 0 Then

                        curTargetCell = CStr(curSheet.Range("A2").Value)
                        ' A negative result means the stored data names a newer schema; the user
                        ' is warned, but export continues.
                        idx = checkSchemaVersion(curTargetCell)
                        If idx < 0 Then
                            MsgBox("新しいバージョンの暗号化データが見つかりました" & vbCr + vbLf _
                                   + " B-CellCryptのバージョンアップを行ってください" + vbCr + vbLf _
                                   + "エラーが発生する可能性はありますが処理は続行されます")
                        End If
                        ' Column A is read as Excel XML Spreadsheet text, so the whole column
                        ' becomes one XML document that is saved to the work folder.
                        strAllStr = curSheet.Range("A:A").Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet)


                        xmlDoc.LoadXml(strAllStr)
                        Dim nsMgr5 As New Xml.XmlNamespaceManager(xmlDoc.NameTable)
                        nsMgr5.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                        xmlEle = xmlDoc.SelectSingleNode("/ss:Workbook/ss:Worksheet/ss:Table/ss:Row/ss:Cell/ss:Data", nsMgr5)

                        ' If the exported XML has no cell Data node, the method returns at once,
                        ' so data sheets later in the scan are neither exported nor collected.
                        If xmlEle Is Nothing Then
                            Return result
                        End If

                        cellstr = CStr(curSheet.Range("C2").Value)
                        ' The first Data element of the exported column is overwritten with this
                        ' data sheet's name, so the saved file carries the name of the sheet it
                        ' came from.
                        xmlEle.InnerText = curSheet.Name

                        distFullname = saveDir & "\" & encFname & encSheetCount & "_" & cellstr & ".xml"
                        xmlDoc.Save(distFullname)

                        'グループ用データがある場合はそれも保存する
                        groupHeader = CStr(curSheet.Range("F1").Value)
                        ' Column F is exported as a psgroup_ file only when F1 reads
                        ' "PersonalGroup"; that file shares the number and suffix of its
                        ' encrypted_ file.
                        If (groupHeader IsNot Nothing) AndAlso (String.Compare(groupHeader, "PersonalGroup") = 0) Then
                            strAllStr = curSheet.Range("F:F").Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet)
                            distFullname = saveDir & "\" & distFname & encSheetCount & "_" & cellstr & ".xml"
                            xmlDoc.LoadXml(strAllStr)
                            xmlDoc.Save(distFullname)

                        End If
                        ' makeAdrColl lists every cell address that this data sheet references,
                        ' from B2 down.
                        encCells = makeAdrColl(curSheet)
                        curInfo = New EncAddressInfo
                        curInfo.addressColl = encCells
                        curInfo.encSheetName = encSheetName
                        curInfo.targetSheetName = targetSheetName
                        ' The entry is keyed by data sheet name, and replaceCipherValueSheetMulti
                        ' looks it up by that key. Worksheet names are unique in a workbook, so
                        ' the key cannot repeat here.
                        result.Add(curInfo, encSheetName)

                        encSheetCount = encSheetCount + 1
                    End If
                End If
            Next
            Return result
        Catch ex As Exception

            Throw New Exception(ex.Message & "(createSheetDataActive)", ex)
        End Try
    End Function
    '2005/11/18_index<==
    Private Function makeAdrColl(ByRef encsheet As Excel.Worksheet) As Collection
        ' Walks column B from B2 down until the first empty formula and collects the referenced
        ' cell of each row; e.g. B2 "=Sheet1!D7" yields "D7". Entries are keyed by that address,
        ' so two rows pointing to the same cell make Collection.Add throw. There is no handler
        ' here, so the exception reaches createSheetDataActive's handler.
        Dim result As New Collection
        Dim idx As Integer
        Dim searchCell As String
        Dim encRange As Excel.Range
        Dim targetCell As String
        Dim formulastr As String
        idx = 2
        Do
            searchCell = "B" & idx
            encRange = encsheet.Range(searchCell)
            formulastr = encRange.Formula
            If formulastr Is Nothing Then Exit Do
            If formulastr.Length = 0 Then Exit Do
            targetCell = extractCellName(formulastr)
            result.Add(targetCell, targetCell)
            idx = idx + 1
        Loop While True
        Return result
    End Function
    ''' <summary>
    ''' Reads the processor element of the cryptInfo XML taken from A2 and compares it with
    ''' schemaVersion. It returns 0 for an identical string, -1 when both values are numeric and the
    ''' stored one is larger, and 1 otherwise, including a non-numeric stored value. E.g. stored
    ''' "2.1" against a schemaVersion of "2.0" gives -1. A missing processor element causes a null
    ''' reference, which is wrapped and rethrown.
    ''' </summary>
    Private Function checkSchemaVersion(ByVal cryptinfostr As String) As Integer

        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            Dim xmlElement As System.Xml.XmlNode
            xmlDoc.LoadXml(cryptinfostr)
            Dim namespaceManager As New Xml.XmlNamespaceManager(xmlDoc.NameTable)
            namespaceManager.AddNamespace("sgl", "http://garravo.co.jp/seagull")
            xmlElement = xmlDoc.SelectSingleNode("/sgl:cryptInfo/sgl:processor", namespaceManager)
            Dim processor As String
            Dim i_cur, i_standard As Double
            processor = xmlElement.InnerText
            If String.Compare(processor, schemaVersion) = 0 Then Return 0
            '浮動小数点変換+比較処理
            Dim isN As Boolean = IsNumeric(processor)
            If isN = False Then Return 1

            i_cur = CDbl(processor)
            i_standard = CDbl(schemaVersion)
            If i_cur > i_standard Then Return -1

            xmlDoc = Nothing
            Return 1
        Catch ex As Exception
            Throw New Exception(ex.Message & ":スキーマバージョン情報検査でエラーが発生しました(checkSchemaVersion)", ex)
        End Try
    End Function

    '2005/11/17_index==>
    Public Function extractSheetName(ByVal fstr As String) As String
        ' Returns the sheet part of a formula: "=Data!B5" gives "Data" and "='Sheet 1'!A1" gives
        ' "Sheet 1". Mid starts at 2, or at 3 when the name is quoted, and its length is the
        ' position of the first "!" minus 2 or minus 4; e.g. "!" at 11 gives length 7. Text that
        ' is not a formula, or a formula without "!", gives an empty string.
        Try
            Dim idxEx As Integer
            Dim idxAdj As Integer
            Dim idxBgn As Integer
            Dim result As String
            Dim work As String
            work = Left(fstr, 1)
            '数式でない場合
            If String.Compare(work, "=") <> 0 Then
                Return ""
            End If
            work = Mid(fstr, 2, 1)
            '数式シートがクォーテーションで囲まれている場合
            If String.Compare(work, "'") = 0 Then
                idxAdj = -4
                idxBgn = 3
            Else
                '数式シートがクォーテーションで囲まれていない場合
                idxAdj = -2
                idxBgn = 2
            End If
            idxEx = InStr(1, fstr, "!", CompareMethod.Text) + idxAdj
            ' InStr returns 0 when there is no "!", which leaves idxEx equal to the adjustment
            ' itself.
            If idxEx = idxAdj Then
                '数式に、!が含まれない場合（シートを含まない場合）
                Return ""

            End If

            result = Mid(fstr, idxBgn, idxEx)
            Return result
        Catch ex As Exception

            Throw New Exception(ex.Message & "(extractSheetName)", ex)
        End Try
    End Function
    '2005/11/17_index<==
    Private Function cleanUpWorkDir(ByVal seagull_home As String) As String
        ' Deletes every .xml file in home\temp and returns the folder path without a trailing
        ' backslash, so callers add "\" themselves. Kill runs only after Dir found a match,
        ' because Kill raises an error when its pattern matches no file.
        Try
            Dim workdir As String
            Dim tempdir As String
            Dim targetfile As String
            Dim res As String
            workdir = seagull_home
            tempdir = workdir & "temp"
            targetfile = tempdir & "\*.xml"
            res = Dir(targetfile, Microsoft.VisualBasic.FileAttribute.Normal)
            If Len(res) <> 0 Then
                Kill(targetfile)
            End If
            Return tempdir
        Catch ex As Exception

            Throw New Exception(ex.Message & "(cleanUpWorkDir)", ex)
        End Try
    End Function
    ''' <summary>
    ''' Uses Viewer.xls before Excel 12 and Viewer.xlsx from 12 on, the same rule createViewApp uses
    ''' when saving. An existing file is deleted and False is returned. Any exception, such as Kill
    ''' failing while the file is still open, becomes True, which callers treat as a viewer already
    ''' running.
    ''' </summary>
    Public Function isExistViewer(ByVal seagull_home As String) As Boolean
        Try
            Dim viewerFname As String
            Dim xlApp As Excel.Application
            Dim res As String
            Dim xlVer As Integer

            xlApp = Globals.ThisAddIn.Application

            ' Version is a string such as "12.0"; Option Strict Off lets it be assigned to an
            ' Integer through implicit conversion.
            xlVer = xlApp.Version


            If xlVer < 12 Then
                viewerFname = seagull_home & "Viewer.xls"
            Else
                viewerFname = seagull_home & "Viewer.xlsx"
            End If

            res = Dir(viewerFname, Microsoft.VisualBasic.FileAttribute.Normal)
            If String.Compare(res, "") <> 0 Then
                Kill(viewerFname)
            End If
            Return False
        Catch ex As Exception

            Return True
        End Try
    End Function
    ''' <summary>
    ''' Runs bin\jdecryptormate.bat under the program folder, passing the program folder, the mode
    ''' and the home folder as arguments, each opened with a double quote. Shell is called with Wait
    ''' set to True and a minimized, focused window, so this returns only after the batch exits and
    ''' callers can inspect the temp folder straight away.
    ''' </summary>
    Public Sub execCommand(ByVal seagull_prog As String, ByVal cmdArg0 As String, ByVal cmdArg1 As String)
        Try

            Dim args As String
            Dim prog As String

            args = """" & seagull_prog & """ """ & cmdArg0 & """"

            args = args & " """ & cmdArg1

            prog = """" & seagull_prog & "bin\jdecryptormate.bat""" & " " + args

            Shell(prog, vbMinimizedFocus, True)


        Catch ex As Exception

            Throw New Exception(ex.Message & "(execCommand)", ex)

        End Try
    End Sub
    ''' <summary>
    ''' Builds the viewer file in the home folder from the view template, saves it, and closes it.
    ''' The file is reopened in a second Excel instance held in viewerApp, which is created once and
    ''' reused while it stays set; an instance whose version differs from thisVersion is quit and
    ''' cleared. Decrypted data goes only into that copy, and data sheets are never deleted on this
    ''' path.
    ''' </summary>
    Public Sub createViewApp(ByVal seagull_home As String, ByVal seagull_prog As String, ByRef targetSheet As Excel.Worksheet, ByRef encAdrColl As Collection)
        Try

            Dim viewerFname As String
            Dim viewerTemplate As String
            Dim workbook As Excel.Workbook
            Dim viewerbook As Excel.Workbook
            Dim sheetName As String
            Dim sheet As Excel.Worksheet
            Dim xlApp As Excel.Application
            Dim xlVer As Integer

            sheet = targetSheet
            sheetName = sheet.Name

            xlApp = Globals.ThisAddIn.Application

            xlVer = xlApp.Version

            If xlVer < 12 Then
                viewerTemplate = seagull_prog & "excellib\view.xlt"
                viewerFname = seagull_home & "Viewer.xls"
            Else
                viewerTemplate = seagull_prog & "excellib\view.xltx"
                viewerFname = seagull_home & "Viewer.xlsx"
            End If

            viewerbook = Globals.ThisAddIn.Application.Workbooks.Add(viewerTemplate)

            For Each w As Excel.Worksheet In viewerbook.Worksheets
                If String.Compare(w.Name, sheetName) = 0 Then
                    ' Alerts are off so that Delete does not ask for confirmation.
                    Globals.ThisAddIn.Application.DisplayAlerts = False
                    w.Delete()
                    Globals.ThisAddIn.Application.DisplayAlerts = True

                End If
            Next
            ' Copy with a Before argument places the sheet at the front of viewerbook. Because any
            ' template sheet with the same name was deleted first, the copy keeps the exact name;
            ' otherwise Excel would add a suffix such as " (2)" and the lookup by sheetName after
            ' reopening would fail.
            sheet.Copy(viewerbook.Worksheets(1), Type.Missing)
            Globals.ThisAddIn.Application.DisplayAlerts = False
            ' With alerts off, SaveAs overwrites an existing file without prompting.
            viewerbook.SaveAs(viewerFname, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, _
                           XlSaveAsAccessMode.xlNoChange, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing)
            Globals.ThisAddIn.Application.DisplayAlerts = True
            viewerbook.Close(Type.Missing, Type.Missing, Type.Missing)

            If viewerApp Is Nothing Then
                viewerApp = CType(CreateObject("Excel.Application"), Excel.Application)
                Dim ver As Integer = viewerApp.Version
                If ver <> thisVersion Then
                    MsgBox("Excel2003以外のExcelが起動されました。" & vbCrLf & "複数のバージョンのExcelが存在している可能性があります。" & vbCrLf & "B-CellCryptは複数のバージョンがインストールしている環境には対応していません。" & vbCrLf & "このためViewerを起動できませんでした。")
                    viewerApp.Quit()
                    viewerApp = Nothing
                    Exit Sub
                End If
                viewerApp.Caption = viewerUseName
            End If

            ' The file opens in the separate instance, so the sheet found by name is the copy.
            ' replaceCipherValueSheetMulti still reads the data sheets from the add-in's active
            ' workbook.
            workbook = viewerApp.Workbooks.Open(viewerFname)


            'シートを書き換えたまま残す（上書き更新ができる）
            sheet = workbook.Sheets(sheetName)

            viewerApp.DisplayAlerts = False
            ' delCipherSheet False: view mode keeps all data sheets.
            replaceCipherValueSheetMulti(seagull_home, sheet, False, encAdrColl)
            viewerApp.DisplayAlerts = True
            viewerApp.Visible = True
            ' OnKey bindings are reset on the add-in's own instance, not on the viewer instance.
            resetKeyBehavor(xlApp)

        Catch ex As Exception

            Throw New Exception(ex.Message & "(createViewApp)", ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each XML file in home\temp, reads cryptInfo's sheetName, locateCell and targetCell. It
    ''' finds the cell at locateCell on the named sheet of the add-in's active workbook and follows
    ''' that cell's formula to the destination cell. Only when the formula names targetSheet is the
    ''' file's ss:Workbook written there. DecEngine1 then adjusts formulas, and each used locate
    ''' formula is recorded so delRemainEncSheetMulti can tell which data sheets are fully restored.
    ''' Only sheet names are compared, so targetSheet may belong to another workbook.
    ''' </summary>
    Private Sub replaceCipherValueSheetMulti(ByVal seagull_home As String, _
                                                           ByRef targetSheet As Excel.Worksheet, _
                                                           ByVal delCipherSheet As Boolean, _
                                                           ByRef encAdrColl As Collection)
        Try
            Dim tempdir As String
            Dim decFileCnt As Integer
            Dim decFiles() As String
            Dim idx As Integer
            Dim targetSheetName As String
            Dim decFname As String
            Dim decKey As String
            Dim linknames() As String
            Dim founded As Boolean
            Dim xmlDoc As System.Xml.XmlDocument
            Dim xmlEle As System.Xml.XmlNode
            Dim formulaEle As System.Xml.XmlNode
            Dim repedCells As Collection
            Dim replacedSheets As Collection
            Dim vbTargetRange As Excel.Range
            Dim repedCellstr As String
            Dim repTargetCellstr As String
            Dim targetSheets As Excel.Sheets
            Dim engine As DecEngine1
            Dim xmlDoc2 As System.Xml.XmlDocument
            Dim sheetName As String
            Dim encRes As EncAddressInfo
            Dim locateCellName As String
            Dim targetCellName As String
            Dim vbEncDatas As Excel.Range
            Dim targetSheetNameOfOrg As String

            targetSheetName = targetSheet.Name
            tempdir = seagull_home & "temp"

            ' With no XML files there is nothing to restore, and the method returns without
            ' touching the sheet.
            decFileCnt = countDecFiles(seagull_home)
            If decFileCnt = 0 Then

                Exit Sub
            End If


            ReDim decFiles(decFileCnt - 1)

            ' makeFnameArray fills the array through Dir and sorts it with asc False, so files are
            ' handled in descending order of their name segments. When two files write the same
            ' cell, the later file in this order overwrites the earlier one.
            makeFnameArray(seagull_home, decFiles, False)


            '復号したセルの数式のコレクション
            repedCells = New Collection

            idx = 0
            ReDim linknames(decFileCnt - 1)
            '参照数式を置換済みのシートのコレクション
            replacedSheets = New Collection

            xmlDoc = New System.Xml.XmlDocument
            targetSheets = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
            engine = New DecEngine1

            For decFileScaned As Integer = LBound(decFiles) To UBound(decFiles)
                decKey = decFiles(decFileScaned)
                decFname = tempdir & "\" & decKey
                xmlDoc.Load(decFname)

                Dim nsmgr As System.Xml.XmlNamespaceManager
                nsmgr = New Xml.XmlNamespaceManager(xmlDoc.NameTable)
                nsmgr.AddNamespace("sgl", "http://garravo.co.jp/seagull")
                nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

                Dim targetSheetNode As System.Xml.XmlNode
                targetSheetNode = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:cryptInfo/sgl:sheetName", nsmgr)

                xmlEle = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:cryptInfo/sgl:locateCell", nsmgr)
                Dim targetNode As System.Xml.XmlNode
                targetNode = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:cryptInfo/sgl:targetCell", nsmgr)
                ' Files lacking sheetName or locateCell are skipped without a message.
                If targetSheetNode Is Nothing Or xmlEle Is Nothing Then Continue For

                targetSheetNameOfOrg = targetSheetNode.InnerText

                sheetName = targetSheetNode.InnerText
                Dim targetSheetAtTheTimeOfEncrypt As Excel.Worksheet
                ' Looking up a sheet name that no longer exists throws, and the outer handler then
                ' ends the whole run.
                targetSheetAtTheTimeOfEncrypt = targetSheets.Item(sheetName)
                vbEncDatas = targetSheetAtTheTimeOfEncrypt.Range(xmlEle.InnerText)
                ' The locate cell's formula, e.g. "=Sheet1!C3", names the destination. Its sheet
                ' part decides whether this file belongs to the sheet being processed, and its
                ' cell part is where the data goes.
                locateCellName = CType(vbEncDatas.Formula, String)
                Dim targetSheetNameOfEncrypt As String
                targetSheetNameOfEncrypt = extractSheetName(locateCellName)
                targetCellName = extractCellName(locateCellName)

                '参照先が失われている場合は処理しない
                If String.Compare(targetCellName, "#REF!") = 0 Then Continue For
                '対象セルに登録されているシート名が処理対象シートと一致した場合のみ、その暗号化データを使用して復号
                If String.Compare(targetSheetName, targetSheetNameOfEncrypt) <> 0 Then
                    Continue For
                End If

                Dim workbookNode As System.Xml.XmlNode

                ' Only the ss:Workbook under encryptTarget is written; a file without it is passed
                ' over with nothing recorded.
                workbookNode = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:sheetData/sgl:encryptTarget/ss:Workbook", nsmgr)

                If workbookNode IsNot Nothing Then

                    xmlDoc2 = New System.Xml.XmlDocument
                    xmlDoc2.LoadXml(workbookNode.OuterXml)
                    Dim xmlDeclaration As System.Xml.XmlNode
                    ' An xml processing instruction is inserted before the root, so OuterXml
                    ' starts with an XML declaration.
                    xmlDeclaration = xmlDoc2.CreateProcessingInstruction("xml", "version='1.0'")
                    xmlDeclaration = xmlDoc2.InsertBefore(xmlDeclaration, xmlDoc2.ChildNodes.Item(0))
                    vbTargetRange = targetSheet.Range(targetCellName)
                    Try
                        ' If Excel rejects the data, that file is skipped after a message naming
                        ' the cell, and nothing is recorded for it.
                        vbTargetRange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = xmlDoc2.OuterXml
                    Catch ex As Exception
                        MsgBox("暗号化領域が編集されているため復元できませんでした：" & targetCellName)
                        Continue For
                    End Try

                    ' Any literal "&#10;" left in the written cells becomes a line feed.
                    replaceLF(vbTargetRange)

                    '暗号化時のシートの参照数式の置換はシートごとに一度だけ行う
                    founded = replacedSheets.Contains(targetSheetNameOfOrg)
                    If Not founded Then
                        engine.replaceRefFormura(targetSheet, targetSheetAtTheTimeOfEncrypt, encAdrColl)
                        replacedSheets.Add(targetSheetNameOfOrg, targetSheetNameOfOrg)
                    End If

                    ' targetCell is optional; when it is absent, replaceInnerFormula receives
                    ' Nothing.
                    repTargetCellstr = Nothing
                    If targetNode IsNot Nothing Then
                        repTargetCellstr = targetNode.InnerText

                    End If

                    formulaEle = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:sheetData/sgl:encryptTarget/sgl:formulaList", nsmgr)
                    If formulaEle IsNot Nothing Then

                        engine.replaceInnerFormula(targetSheet, repTargetCellstr, targetCellName, formulaEle, nsmgr, False)
                    Else
                        ' This fallback handles a formulaList element without a namespace, matched
                        ' by the unprefixed name in the XPath.
                        formulaEle = xmlDoc.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:sheetData/sgl:encryptTarget/formulaList", nsmgr)
                        If formulaEle IsNot Nothing Then
                            engine.replaceInnerFormula(targetSheet, repTargetCellstr, targetCellName, formulaEle, nsmgr, False)
                        End If
                    End If

                    repedCellstr = CType(vbEncDatas.Formula, String)
                    ' The key is the formula text itself, so a second file with the same locate
                    ' formula makes Add throw and aborts the run through the outer handler.
                    repedCells.Add(repedCellstr, repedCellstr)
                    ' sheetName from the file serves as the key that createSheetDataActive gave
                    ' each data sheet; Collection.Item throws for an unknown key rather than
                    ' returning Nothing.
                    encRes = encAdrColl.Item(sheetName)
                    If encRes IsNot Nothing Then encRes.isProcessed = True

                End If
            Next
            '全てのセルを復号済みの暗号化データシートを削除する
            If delCipherSheet Then
                delRemainEncSheetMulti(repedCells)
            End If
            Exit Sub
        Catch ex As Exception

            Throw New Exception(ex.Message & "(replaceCipherValueSheetMulti)", ex)
        End Try
    End Sub
    '全てのセルを復号済みの暗号化データシートを削除する

    Private Sub delRemainEncSheetMulti(ByRef repcellColl As Collection)
        ' A data sheet is deleted when every formula from B2 down to the first empty cell is a key
        ' in repcellColl, skipping those whose cell part reads "#REF!". E.g. B2 "=S!A1", B3
        ' "=S!#REF!" and an empty B4 lead to deletion once "=S!A1" has been recorded. Names are
        ' gathered first and deleted afterwards, since deleting inside the index loop would shift
        ' the sheets still to be scanned.
        Try
            Dim gotEncCol As Boolean
            Dim addressStr As String
            Dim targetSheet As Excel.Worksheet
            Dim sheetCount, idx, idx2, maxIdx As Integer
            Dim founded As Boolean
            Dim curSheetName As String
            Dim curAddress As String
            Dim sheets As Excel.Sheets
            Dim targetSheetName As String
            Dim del_sheets() As String
            Dim targetCell As String

            sheets = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
            sheetCount = sheets.Count

            ' Each sheet is added at most once, so one slot per sheet is enough; the array even
            ' has a spare slot.
            ReDim del_sheets(sheetCount)
            idx = 0
            For scanedSheet As Integer = 1 To sheetCount
                targetSheet = sheets(scanedSheet)
                curSheetName = CType(targetSheet.Range("A1").Value, String)
                If String.Compare(curSheetName, "EncryptedData") = 0 Then
                    gotEncCol = True
                    '全てのセルを復号済みでなければフラグをクリア(gotEncCol)
                    maxIdx = 2
                    Do While True

                        curAddress = "B" & maxIdx
                        addressStr = CType(targetSheet.Range(curAddress).Formula, String)
                        If addressStr Is Nothing Then Exit Do
                        If addressStr.Length = 0 Then Exit Do
                        targetCell = extractCellName(addressStr)
                        If String.Compare(targetCell, "#REF!") <> 0 Then
                            founded = repcellColl.Contains(addressStr)
                            If Not founded Then
                                gotEncCol = False
                                Exit Do
                            End If
                        End If
                        maxIdx = maxIdx + 1
                    Loop


                    If gotEncCol Then

                        del_sheets(idx) = targetSheet.Name
                        idx = idx + 1
                    End If

                End If


            Next

            If idx > 0 Then

                ' Alerts are off so each Delete goes through without a confirmation dialog.
                Globals.ThisAddIn.Application.DisplayAlerts = False
                For idx2 = 0 To idx - 1
                    targetSheetName = del_sheets(idx2)
                    targetSheet = sheets(targetSheetName)
                    targetSheet.Delete()

                Next
                Globals.ThisAddIn.Application.DisplayAlerts = True
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message & "(delRemainEncSheetMulti)", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes each data sheet whose B2 formula equals one of the first linknum entries of
    ''' linknames. gotEncCol is reset per sheet and stops a sheet from being listed twice when
    ''' several entries match. As in the multi version, names are collected before any sheet is
    ''' deleted.
    ''' </summary>
    Private Sub delRemainEncSheet(ByRef linknames() As String, ByVal linknum As Integer)
        Try
            Dim gotEncCol As Boolean
            Dim addressStr As String
            Dim targetSheet As Excel.Worksheet
            Dim sheetCount, idx, idx2 As Integer
            Dim cmpName As String
            Dim curSheetName As String
            Dim sheets As Excel.Sheets
            Dim targetSheetName As String
            Dim del_sheets() As String

            sheets = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
            sheetCount = sheets.Count

            ReDim del_sheets(sheetCount)
            idx = 0
            For scanedSheet As Integer = 1 To sheetCount
                targetSheet = sheets(scanedSheet)
                gotEncCol = False
                curSheetName = CType(targetSheet.Range("A1").Value, String)
                If String.Compare(curSheetName, "EncryptedData") = 0 Then
                    addressStr = CType(targetSheet.Range("B2").Formula, String)
                    For cno As Integer = 0 To linknum - 1
                        cmpName = linknames(cno)
                        If String.Compare(addressStr, cmpName) = 0 And gotEncCol = False Then
                            del_sheets(idx) = targetSheet.Name
                            idx = idx + 1
                            '一回まで(keyはシート名でありユニーク)
                            gotEncCol = True
                        End If
                    Next

                End If

            Next
            If idx > 0 Then
                For idx2 = 0 To idx - 1
                    targetSheetName = del_sheets(idx2)
                    targetSheet = sheets(targetSheetName)
                    Globals.ThisAddIn.Application.DisplayAlerts = False
                    targetSheet.Delete()
                    Globals.ThisAddIn.Application.DisplayAlerts = True
                Next
            End If

        Catch ex As Exception

            Throw New Exception(ex.Message & "(delRemainEncSheet)", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the .xml files in home\temp by calling Dir() until it returns an empty string; the
    ''' count sizes the array that makeFnameArray fills.
    ''' </summary>
    Public Function countDecFiles(ByVal seagull_home As String) As Integer
        Try

            Dim workdir As String
            Dim tempdir As String
            Dim targetfile As String
            Dim res As String
            Dim i As Integer
            workdir = seagull_home
            tempdir = workdir & "temp"
            targetfile = tempdir & "\*.xml"
            i = 0
            res = Dir(targetfile, Microsoft.VisualBasic.FileAttribute.Normal)
            Do While Len(res) <> 0

                i = i + 1
                res = Dir()
            Loop
            Return i
        Catch ex As Exception

            Throw New Exception(ex.Message & "(countDecFiles)", ex)
        End Try

    End Function
    ''' <summary>
    ''' Fills fnames from index 0 in Dir order, then sorts it. The array must have a slot for every
    ''' file, so the folder must not gain files between countDecFiles and this call; otherwise the
    ''' store goes out of range and is rethrown.
    ''' </summary>
    Private Sub makeFnameArray(ByVal seagull_home As String, ByRef fnames() As String, ByVal asc As Boolean)
        Try
            Dim workdir As String
            Dim tempdir As String
            Dim targetfile As String
            Dim res As String
            Dim i As Integer
            i = 0
            workdir = seagull_home
            tempdir = workdir & "temp"
            targetfile = tempdir & "\*.xml"

            res = Dir(targetfile, Microsoft.VisualBasic.FileAttribute.Normal)
            Do While Len(res) <> 0
                fnames(i) = res
                i = i + 1
                res = Dir()
            Loop

            fnameSort(fnames, asc)

        Catch ex As Exception

            Throw New Exception(ex.Message & "(makeFnameArray)", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sorts in place with a bubble sort driven by fnameCompare and returns 0. With garSortAsc
    ''' True, each pair (j, j+1) is swapped when the left item is greater, giving ascending order.
    ''' With False the operands are flipped, so a swap happens when the right item is greater,
    ''' giving descending order.
    ''' </summary>
    Private Function fnameSort(ByRef nameArray() As String, _
                                      Optional ByVal garSortAsc As Boolean = True) As Long
        Dim result As Long
        Dim i, j As Integer
        Dim fname1, fname2 As String
        Dim compRes As Integer
        Dim work_name As String
        Try
            For i = LBound(nameArray) To UBound(nameArray) - 1
                ' The inner bound shrinks each pass because the last position is settled; for
                ' bounds 0..3, pass 0 compares j=0..2, pass 1 compares j=0..1 and pass 2 compares
                ' only j=0.
                For j = LBound(nameArray) To ((LBound(nameArray) + UBound(nameArray)) - i - 1)
                    fname1 = nameArray(CInt(IIf(garSortAsc, j, j + 1)))
                    fname2 = nameArray(CInt(IIf(garSortAsc, j + 1, j)))
                    compRes = fnameCompare(fname1, fname2)
                    If compRes > 0 Then
                        work_name = nameArray(j)
                        nameArray(j) = nameArray(j + 1)
                        nameArray(j + 1) = work_name
                    End If

                Next
            Next
        Catch ex As Exception

            Throw New Exception(ex.Message & "(fnameSort)", ex)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Orders names by the segment after the second underscore, then by the one between the first
    ''' and second, then by the one after the third. Each comparison is textual, so "10" sorts
    ''' before "9". E.g. "a_1_20_3.xml" gives time "20", index "1" and subindex "3".
    ''' </summary>
    Public Function fnameCompare(ByVal fname1 As String, ByVal fname2 As String) As Integer
        Try
            Dim time1, time2 As String
            Dim idx1, idx2 As String
            Dim subidx1, subidx2 As String
            Dim compRes As Integer

            time1 = extractTimestr(fname1)
            time2 = extractTimestr(fname2)
            compRes = String.Compare(time1, time2)
            If compRes = 0 Then
                idx1 = extractIndexstr(fname1)
                idx2 = extractIndexstr(fname2)
                Dim compRes2 As Integer = String.Compare(idx1, idx2)
                If compRes2 = 0 Then
                    subidx1 = extractSubIndexstr(fname1)
                    subidx2 = extractSubIndexstr(fname2)
                    Return String.Compare(subidx1, subidx2)
                Else
                    Return compRes2

                End If

            Else
                Return compRes
            End If
        Catch ex As Exception

            Throw New Exception(ex.Message & "(fnameCompare)", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the text between the third underscore and the last ".xml", matched in any case, or
    ''' "0" when there are fewer than three underscores or no ".xml". E.g. in "a_1_20_3.xml" the
    ''' third underscore is at 6 and ".xml" at 8, so the length is 1 and the result is "3".
    ''' </summary>
    Public Function extractSubIndexstr(ByVal fname As String) As String
        Try
            Dim idx1, idx2 As Integer
            Dim resStr As String
            Dim idx3 As Integer
            Dim idx4 As Integer
            Dim lenStr As Integer

            idx1 = fname.IndexOf("_", 0)
            idx2 = fname.IndexOf("_", idx1 + 1)
            idx3 = fname.IndexOf("_", idx2 + 1)
            Dim fname_lower As String = fname.ToLower
            idx4 = fname_lower.LastIndexOf(".xml")
            If idx1 = -1 Or idx2 = -1 Or idx3 = -1 Or idx4 = -1 Then
                Return "0"
            Else
                lenStr = idx4 - idx3 - 1
                resStr = fname.Substring(idx3 + 1, lenStr)
            End If

            Return resStr
        Catch ex As Exception

            Throw New Exception(ex.Message & "(extractSubIndextr)", ex)
        End Try
    End Function


    ''' <summary>
    ''' Takes the text between the second and third underscores, or up to the last ".xml" when there
    ''' is no third; fewer than two underscores give "0". E.g. "encrypted_0_X.xml" has underscores
    ''' at 9 and 11 and ".xml" at 13, so the result is "X". A name with neither a third underscore
    ''' nor ".xml" makes Substring throw, and the error is rethrown.
    ''' </summary>
    Public Function extractTimestr(ByVal fname As String) As String
        Try
            Dim idx1, idx2 As Integer
            Dim resStr As String
            Dim idx3 As Integer
            Dim lenStr As Integer
            idx1 = fname.IndexOf("_", 0)
            idx2 = fname.IndexOf("_", idx1 + 1)
            idx3 = fname.IndexOf("_", idx2 + 1)
            If idx1 = -1 Or idx2 = -1 Then
                Return "0"
            Else
                If idx3 = -1 Then
                    Dim fname_lower As String = fname.ToLower
                    idx3 = fname_lower.LastIndexOf(".xml")
                End If

                lenStr = idx3 - idx2 - 1
                resStr = fname.Substring(idx2 + 1, lenStr)
            End If

            Return resStr
        Catch ex As Exception

            Throw New Exception(ex.Message & "(extractTimestr)", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the text between the first two underscores, e.g. "1" from "a_1_20_3.xml"; fewer than
    ''' two underscores give "0".
    ''' </summary>
    Public Function extractIndexstr(ByVal fname As String) As String
        Try
            Dim idx1, idx2 As Integer
            Dim resStr As String
            Dim lenStr As Integer
            idx1 = fname.IndexOf("_", 0)
            idx2 = fname.IndexOf("_", idx1 + 1)
            If idx1 = -1 Or idx2 = -1 Then
                Return "0"
            Else
                lenStr = idx2 - idx1 - 1
                resStr = fname.Substring(idx1 + 1, lenStr)
            End If

            Return resStr
        Catch ex As Exception

            Throw New Exception(ex.Message & "(extractIndexstr)", ex)
        End Try
    End Function
    '2005/11/17_index<==
    Public Function extractCellName(ByVal fstr As String) As String
        ' Returns everything after the first "!": "=Data!B5" has "!" at position 6 of 8, so the
        ' last 2 characters, "B5", come back. Without "!", InStr gives 0 and the whole string is
        ' returned. A broken reference such as "=S!#REF!" yields "#REF!", which callers test for.
        Dim idxEx As Integer
        Dim tgtLen As Integer
        idxEx = InStr(1, fstr, "!", CompareMethod.Text)
        tgtLen = Len(fstr) - idxEx
        Return Right(fstr, tgtLen)
    End Function
    ''' <summary>
    ''' Works on the whole range handed in. Alerts are switched off only around the Replace call and
    ''' restored afterwards.
    ''' </summary>
    Private Sub replaceLF(ByRef selrange As Excel.Range)
        Dim newChar As String '2005/08/09_index
        Dim oldChar As String '2005/08/09_index

        newChar = vbLf
        oldChar = "&#10;"

        Globals.ThisAddIn.Application.DisplayAlerts = False
        selrange.Replace(oldChar, newChar)
        Globals.ThisAddIn.Application.DisplayAlerts = True
    End Sub
    ''' <summary>
    ''' OnKey with only the key argument returns Ctrl+C, Ctrl+X and Ctrl+O, in both letter cases, to
    ''' Excel's normal behaviour in the given instance.
    ''' </summary>
    Private Sub resetKeyBehavor(ByRef xlApp As Excel.Application)
        xlApp.OnKey("^c")
        xlApp.OnKey("^C")
        xlApp.OnKey("^x")
        xlApp.OnKey("^X")
        xlApp.OnKey("^o")
        xlApp.OnKey("^O")
    End Sub
End Class
