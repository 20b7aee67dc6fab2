' Encrypts the cells selected in the active Excel sheet by handing them to an external batch tool
' and storing its output in new protected sheets. EncryptMulti is the entry point: it checks the
' environment, sheet and selection, then writes seagullProcess.xml, workbook.xml and formula.xml
' into the "tube" folder. It runs the chosen batch file, waits for it, and reads back each
' EncData_*.xml file it produces. Each of those files becomes a locked worksheet, and the original
' areas are then overwritten with a marker and a fill. The tube folder is the only channel between
' the add-in and the tool, so it is emptied before writing, on cancel and at the end.
Imports Microsoft.Office.Interop
Imports System.Xml
Public Class EncryptProc2
    ''' <summary>
    ''' Runs one complete encryption of the current selection; enctype must be "pki" or "pbe" and
    ''' picks the batch file to run. Every failure inside, including the enctype check, lands in the
    ''' outer Catch. That Catch turns screen updating back on and shows the exception message
    ''' instead of letting it propagate to the caller.
    ''' </summary>
    Sub EncryptMulti(ByVal enctype As String)
        Try
            Dim myWindow As Excel.Window = Globals.ThisAddIn.Application.ActiveWindow
            ' With no active window (for example, no workbook open) there is no selection to work
            ' on, so the method returns silently.
            If (myWindow Is Nothing) Then
                Exit Sub
            End If
            Dim activeSheet As Excel.Worksheet
            Dim selectedWindow As Excel.Window
            Dim selrange As Excel.Range
            Dim coll As Collection
            Dim selectMode As String = ""
            Dim selectAddress As String
            Dim seladdr As String
            Dim targetSheet As String
            Dim srPath As String
            Dim rsPath As String
            Dim seagull_home As String = getSeagull_home()
            Dim seagull_prog As String = Module2.getSeagull_prog()
            Dim pm As Integer
            Dim ExistEncryptorFlag As Boolean
            Dim retval As MsgBoxResult
            Dim dir2 As String
            ' Both locations must be set before anything is written; an empty home or program path
            ' stops here with an install message.
            If Len(seagull_home) = 0 Or Len(seagull_prog) = 0 Then
                MsgBox("B-CellCryptがインストールされていません。インストールを行ってください")
                Exit Sub
            End If
            ' Dir with the Directory attribute returns an empty string when the folder does not
            ' exist, which is what the check below relies on.
            dir2 = Dir(seagull_home, FileAttribute.Directory)
            If Len(dir2) = 0 Then
                MsgBox("B-CellCryptディレクトリ（SEAGULL_HOME）が存在しません。環境変数SEAGULL_HOMEに正しいディレクトリを指定してください")
                Exit Sub
            End If
            ' The paths are built by plain concatenation, so the folder must end in a backslash
            ' before "tube\" or "bin\" is appended.
            If Right(seagull_home, 1) <> "\" Then
                seagull_home = seagull_home & "\"
            End If
            ' rsPath keeps the home folder without the "tube\" suffix and is passed as a
            ' command-line argument to the batch tool; from here on, seagull_home means the tube
            ' folder where all exchange files live.
            rsPath = seagull_home
            seagull_home = seagull_home & "tube\"
            If Right(seagull_prog, 1) <> "\" Then
                seagull_prog = seagull_prog & "\"
            End If
            If Right(rsPath, 1) = "\" Then
                rsPath = rsPath & "\"
            End If
            ' The check looks for bin\jdecryptormate.bat under the program folder, not under the
            ' home folder.
            ExistEncryptorFlag = isExistEncryptor(seagull_prog)
            ' Both branches of the message result leave the method, so a missing batch file always
            ' aborts.
            If ExistEncryptorFlag = False Then
                retval = MsgBox("B-CellCryptが正しくインストールされていません。再インストールを行ってください", MsgBoxStyle.Critical, "インストール確認")
                If retval = MsgBoxResult.Yes Then
                    Exit Sub
                Else
                    Exit Sub
                End If
            End If

            activeSheet = Globals.ThisAddIn.Application.ActiveSheet
            ' A protected sheet is rejected up front because the last step writes markers and
            ' fills into the selected cells.
            If activeSheet.ProtectContents = True Then
                MsgBox("シートが保護されています。保護を解除してください。")
                Exit Sub
            End If
            selectedWindow = Globals.ThisAddIn.Application.ActiveWindow
            With selectedWindow
                selrange = .RangeSelection
                If selrange Is Nothing Then
                    Exit Sub
                End If
                Dim encEng2 As New EncEngine2
                Dim selwrapRange As Excel.Range
                ' From here on the code works on the widened range returned by unionWrapRange
                ' rather than on the raw selection, and every later file and sheet is built from
                ' its areas.
                selwrapRange = encEng2.unionWrapRange(selrange)
                selectAddress = selwrapRange.Address
                '暗号化範囲を含む領域を取得
                If selectedWindow.View = Excel.XlWindowView.xlPageBreakPreview Then    'xlPageBreakPreview
                    '改ページプレビューから標準に変更
                    MsgBox("改ページプレビューから標準に切り替えます")
                    selectedWindow.View = Excel.XlWindowView.xlNormalView        'xlNormalView
                End If
                ' The check returns 0 for no areas, -1 for a single area given as a whole row or
                ' column such as "$3:$3", and otherwise the area count (1 or more).
                pm = chkSelectRange(selwrapRange)
                If pm = 0 Then
                    MsgBox("暗号化対象セルを選択してください")
                    Exit Sub
                ElseIf pm = -1 Then
                    MsgBox("行もしくは列指定はできません。領域を選択してください")
                    Exit Sub
                End If
                ' The area addresses are captured once, and the formula sheet, the reference
                ' formulas and the fill all iterate this collection in the same order.
                coll = makeSelRangeAddress(selwrapRange)
                '選択範囲をAddressに変換
                seladdr = selwrapRange.Address
                '(ロジック修正)selectModeはユーザの意図に合わせる
                Dim wholeAddress As String
                wholeAddress = activeSheet.Cells.Address
                ' The addresses match only when the widened range covers every cell of the sheet.
                ' "sheet" mode makes createEncDataSheetMulti reference the target cell reported by
                ' the tool (restarted at A1), while "range" mode references each area's own
                ' address.
                If String.Compare(seladdr, wholeAddress) = 0 Then
                    selectMode = "sheet"
                Else
                    selectMode = "range"
                End If
                targetSheet = activeSheet.Name
                '(個別ファイル生成）seagullProcess.xml 作成
                srPath = seagull_home & "seagullProcess.xml"
                Dim wbPath2 As String
                wbPath2 = seagull_home & "workbook.xml"
                '(個別ファイル生成）formula.xml 作成
                Dim formPath As String
                formPath = seagull_home & "formula.xml"

                ' This second instance is used only for makeFormulaMulti below.
                Dim ee As New EncEngine2
                Dim sheetNameForFormula As String
                sheetNameForFormula = targetSheet
                'xmlファイルを掃除する
                cleanUpXmlFile(seagull_home)
                'seagullProclessMultinew関数を呼び出す
                Call makeSeagullProcessMulti(srPath, sheetNameForFormula, selwrapRange, selectMode)
                '(個別ファイル生成）workboeMulti.xml 作成
                Call makeWorkbookMulti(selwrapRange, wbPath2)
                'formula.xml作成
                Call ee.makeFormulaMulti(selwrapRange, formPath)
                ' The initial "pki" value is never used as a file name, because every path below
                ' either replaces it or throws.
                Dim encryptMate As String = "pki"
                If enctype = "pki" Then
                    encryptMate = "jencryptormate.bat"
                ElseIf enctype = "pbe" Then
                    encryptMate = "jencryptormatepw.bat"
                Else
                    Throw New System.Exception("EncryptMateBaseでエラーが発生しました：enctype error")
                End If
                '+-----------------------------------+
                '| JEnryptorMateコマンド実行          |
                '| JEnryptorMate8にバージョンアップ   |
                '+-----------------------------------+
                execJEncryptorMateBase(seagull_prog, encryptMate, rsPath)
                '(個別ファイル生成）workbookファイル削除
                deleteWorkbookFile(wbPath2)
                ' The tool's output is judged only by its files: if no EncData_*.xml appeared in
                ' the tube folder, the user is treated as having cancelled, and the leftover XML
                ' is cleared.
                Dim isCancelFlag As Boolean
                isCancelFlag = isCancel(seagull_home)
                If isCancelFlag = True Then
                    MsgBox("暗号化処理が行われませんでした")
                    cleanUpXmlFile(seagull_home)
                    Exit Sub
                End If
                'EncDataシートの作成
                '1)EncData_xxx.xmlファイル名推定
                '2)シートを作成
                '3)作成したシートにデータをロード
                '4)シートのProtection
                Globals.ThisAddIn.Application.ScreenUpdating = False
                ' The temporary formula sheet holds dependency information for the selected areas
                ' and is copied into each encrypted-data sheet. It must exist before
                ' createEncDataSheetMulti runs and is deleted right after it.
                Dim formulaSheet As Excel.Worksheet = makeOuterFormulaSheet(activeSheet, coll)
                ' Worksheets have just been added, so the user's sheet is activated again before
                ' the encrypted-data sheets are built.
                activeSheet.Activate()
                Dim enInfo As EncDataInfo
                ' The Finally block ensures the temporary formula sheet is removed even when
                ' building the encrypted-data sheets throws. DisplayAlerts is switched off so that
                ' Excel does not ask for confirmation on delete.
                Try
                    enInfo = createEncDataSheetMulti(activeSheet, seagull_home, targetSheet, selectMode, coll, formulaSheet)
                Finally
                    '暗号化時に作成した計算式シートを削除
                    Globals.ThisAddIn.Application.DisplayAlerts = False
                    formulaSheet.Delete()
                    Globals.ThisAddIn.Application.DisplayAlerts = True
                End Try
                'sheetオブジェクトの再取得
                Dim activeSheet2 As Excel.Worksheet
                ' The sheet is looked up again by name and activated, because new sheets were
                ' added and moved while the data sheets were being created.
                activeSheet2 = Globals.ThisAddIn.Application.Worksheets(targetSheet)
                activeSheet2.Activate()
                ' Only the areas recorded in coll are overwritten; enInfo supplies the decrypt
                ' mode and key device that choose the marker and colours.
                Call fillEncryptedRangeMulti(activeSheet, coll, enInfo)
            End With
            ' Reached only on success; the exception path skips this cleanup, so XML files can
            ' remain in the tube folder after an error.
            cleanUpXmlFile(seagull_home)
            Globals.ThisAddIn.Application.ScreenUpdating = True
        Catch ex As Exception
            Globals.ThisAddIn.Application.ScreenUpdating = True
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the address of each area of the range, in area order, both as item and as key.
    ''' Collection.Add raises an error if the same key is added twice, so two areas with the same
    ''' address would fail here.
    ''' </summary>
    Private Function makeSelRangeAddress(ByRef selrange As Excel.Range) As Collection
        Dim coll As New Collection
        Dim trange As Excel.Range
        Dim selAddr As String
        Dim areas As Excel.Areas
        areas = selrange.Areas
        For Each trange In areas
            selAddr = trange.Address
            Call coll.Add(selAddr, selAddr)
        Next
        Return coll
    End Function
    ''' <summary>
    ''' Builds the formula-dependency sheet for all areas in selrgColl. Two scratch sheets are
    ''' created: dpnWs receives the results and selWs is only a helper. stnum is threaded through
    ''' each makeDependentInfoAppendWithSheet call so that each area continues where the previous
    ''' one stopped. On success selWs is deleted and dpnWs is returned, and the caller must delete
    ''' it. On failure both are deleted and the error is rethrown with the method name appended.
    ''' </summary>
    Private Function makeOuterFormulaSheet(ByRef activeSheet As Excel.Worksheet, ByRef selrgColl As Collection) As Excel.Worksheet
        Dim dpnWs As Excel.Worksheet = Nothing
        Dim selWs As Excel.Worksheet = Nothing
        Try
            Dim helper As New EncDecHepler1
            Dim encEngine As New EncEngine2
            Dim wcnt As Integer
            Dim cnt As Integer
            Dim address As String
            Dim selrg As Excel.Range
            Dim stnum As Integer
            dpnWs = helper.addWorksheet()
            selWs = helper.addWorksheet()
            If dpnWs Is Nothing OrElse selWs Is Nothing Then
                Throw New System.Exception("作業用ワークシートの作成ができませんでした(EncryptProc2.makeOuterFormulaSheet)")
            End If
            ' stnum starts at 0 and is replaced by the value returned for each area, so the order
            ' of selrgColl decides where each area's data lands.
            stnum = 0
            wcnt = selrgColl.Count
            For cnt = 1 To wcnt
                address = selrgColl.Item(cnt)
                selrg = activeSheet.Range(address)
                stnum = encEngine.makeDependentInfoAppendWithSheet(selrg, activeSheet, dpnWs, stnum, selrgColl, selWs)
            Next
            Globals.ThisAddIn.Application.DisplayAlerts = False
            selWs.Delete()
            selWs = Nothing
            Globals.ThisAddIn.Application.DisplayAlerts = True
            Return dpnWs
        Catch oExcept As Exception
            Globals.ThisAddIn.Application.DisplayAlerts = False
            If Not dpnWs Is Nothing Then
                dpnWs.Delete()
                dpnWs = Nothing
            End If
            If Not selWs Is Nothing Then
                selWs.Delete()
                selWs = Nothing
            End If
            Globals.ThisAddIn.Application.DisplayAlerts = True
            Throw New System.Exception(oExcept.Message & "makeOuterFormulaSheet", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Deletes every .xml file directly inside the folder, without recursing into subfolders; a
    ''' trailing backslash is added when missing. Anything the tool left there, including
    ''' EncData_*.xml, is removed.
    ''' </summary>
    Private Sub cleanUpXmlFile(ByVal targetDir As String)
        Dim tdir As String
        Dim fileName As String
        If Right(targetDir, 1) <> "\" Then
            tdir = targetDir & "\"
        Else
            tdir = targetDir
        End If
        For Each fileName In My.Computer.FileSystem.GetFiles(tdir, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
            My.Computer.FileSystem.DeleteFile(fileName)
        Next
    End Sub
    ''' <summary>
    ''' Returns True only when bin\jdecryptormate.bat exists under the given folder. The caller
    ''' passes the program folder with a trailing backslash already added.
    ''' </summary>
    Public Function isExistEncryptor(ByVal seagull_home As String) As Boolean
        '存在チェック
        Try
            Dim target As String
            Dim buf As String
            target = seagull_home & "bin\jdecryptormate.bat"
            buf = Dir(target, vbNormal)
            If String.Compare(buf, "") = 0 Then
                Return False
            Else
                Return True
            End If
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "isExistEncryptor", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' The colon test works on the address text. "$B$2" has no colon and gives 1, "$B$2:$D$9" has
    ''' different halves and gives 1, and "$3:$3" or "$C:$C" has equal halves and gives -1. So -1
    ''' means a single area that is exactly one whole row or one whole column, not any one-row or
    ''' one-column block.
    ''' </summary>
    Public Function chkSelectRange(ByRef selrange As Excel.Range) As Integer
        'selRangeが複数エリアの場合は、その数を返す
        'selRangeが単一エリアで1行か1列なら-1を返す
        'selRangeが単一エリアでその他は1を返す
        Try
            Dim n As Integer
            Dim addr As String
            Dim x1 As String
            Dim x2 As String
            Dim l1 As Integer
            Dim lstr As Integer
            n = selrange.Areas.Count
            If n = 0 Then
                Return 0
            ElseIf n > 1 Then
                Return n
            End If
            addr = selrange.Address
            lstr = Len(addr)
            l1 = InStr(addr, ":")
            If l1 = 0 Then
                Return 1
            End If
            x1 = Mid(addr, 1, l1 - 1)
            x2 = Mid(addr, l1 + 1, lstr - l1)
            If String.Compare(x1, x2) = 0 Then
                Return -1
            Else
                Return 1
            End If
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(chkSelectRange)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when HasFormula is False, and otherwise the Japanese warning text
    ''' meant to be shown before continuing.
    ''' </summary>
    Public Function checkFormula(ByRef selrange As Excel.Range) As String
        Try
            Dim f As Boolean = selrange.HasFormula
            If f = False Then
                Return ""
            Else
                Return "選択したセルの中に計算式が含まれています。" & vbCrLf & _
     "計算式で参照しているセルが暗号対象領域に含まれていない場合は、計算式が失われ数値として暗号化されます。" & vbCrLf & _
     "暗号化処理を続行する場合は「はい」を押してください"
            End If
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(checkFormula)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Writes the process request file: a root element with one seagullProcess child per area of
    ''' the range, in area order. The i-th area gets locateCell "B" &amp; (i + 1), so the first area
    ''' is B2, the next B3, and so on. These match the cells where createEncDataSheetMulti writes
    ''' each area's reference formula. An encoding is added to the XML declaration only when
    ''' xmlEncoding is not empty.
    ''' </summary>
    Private Sub makeSeagullProcessMulti(ByVal path As String, ByVal targetSheet As String, ByRef selrange As Excel.Range, ByVal selectMode As String, Optional ByVal xmlEncoding As String = Nothing)
        Dim xDoc As New XmlDocument
        Dim locateCell As String
        Try
            Dim xPro As XmlProcessingInstruction
            Dim xRoot As XmlNode
            Dim rootElem As XmlElement
            Dim targetElem As XmlElement
            Dim strPro As String
            Dim areas As Excel.Areas
            Dim i As Integer
            Dim targetCell As String
            Dim trange As Excel.Range
            strPro = "version='1.0'"
            If Len(xmlEncoding) > 0 Then
                strPro = strPro & " encoding='" & xmlEncoding & "'"
            End If
            xPro = xDoc.CreateProcessingInstruction("xml", strPro)
            ' The declaration is inserted before the first child; on this freshly created document
            ' that places it at the very top.
            xRoot = xDoc.InsertBefore(xPro, xDoc.ChildNodes.Item(0))
            rootElem = xDoc.CreateElement("sgl", "seagullMultiProcess", _
                       "http://garravo.co.jp/seagull")
            xDoc.InsertAfter(rootElem, xRoot)
            ' The xmlns:sgl attribute is set explicitly on the root, in addition to the namespace
            ' given to CreateElement.
            rootElem.SetAttribute("xmlns:sgl", "http://garravo.co.jp/seagull")
            i = 2
            areas = selrange.Areas
            For Each trange In areas
                locateCell = "B" & i
                targetCell = trange.Address
                targetElem = makeSeagullProcessCore(xDoc, locateCell, targetSheet, targetCell, selectMode)
                rootElem.AppendChild(targetElem)
                i = i + 1
            Next
            xDoc.Save(path)
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(makeSeagullProcessMulti)", oExcept)
        Finally
            xDoc = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Builds one seagullProcess element. cryptInfo carries the locate cell, select mode, target
    ''' sheet name, target cell, the shared schemaVersion value and fixed procedure and status
    ''' texts. The sheetName element is written with no text, and encryptTarget holds empty
    ''' decryptMode and encryptorId elements. Nothing is added to the document here; the caller
    ''' appends the returned element.
    ''' </summary>
    Private Function makeSeagullProcessCore(ByRef oDoc As XmlDocument, ByVal locateCell As String, ByVal targetSheet As String, _
                      ByVal targetCell As String, ByVal selectMode As String) As XmlElement
        Try
            Dim root As XmlElement
            Dim elem1 As XmlNode
            Dim strAddress As String = ""
            Dim encryptTarget As XmlElement
            Dim decryptMode As XmlElement
            Dim encryptorId As XmlElement
            '暗号化処理対象をセット
            Dim cryptInfo As XmlElement
            Dim sheetData As XmlElement
            root = oDoc.CreateElement("sgl", "seagullProcess", "http://garravo.co.jp/seagull")
            cryptInfo = oDoc.CreateElement("sgl", "cryptInfo", "http://garravo.co.jp/seagull")
            elem1 = oDoc.CreateElement("sgl", "sheetName", "http://garravo.co.jp/seagull")
            elem1.InnerText = strAddress
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "locateCell", "http://garravo.co.jp/seagull")
            elem1.InnerText = locateCell
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "selectMode", "http://garravo.co.jp/seagull")
            elem1.InnerText = selectMode
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "targetSheetName", "http://garravo.co.jp/seagull")
            elem1.InnerText = targetSheet
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "targetCell", "http://garravo.co.jp/seagull")
            elem1.InnerText = targetCell
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "processor", "http://garravo.co.jp/seagull")
            elem1.InnerText = schemaVersion
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "procedure", "http://garravo.co.jp/seagull")
            elem1.InnerText = "vba_cellencrypt"
            cryptInfo.AppendChild(elem1)
            elem1 = oDoc.CreateElement("sgl", "status", "http://garravo.co.jp/seagull")
            elem1.InnerText = "normal"
            cryptInfo.AppendChild(elem1)
            root.AppendChild(cryptInfo)
            sheetData = oDoc.CreateElement("sgl", "sheetData", "http://garravo.co.jp/seagull")
            encryptTarget = oDoc.CreateElement("sgl", "encryptTarget", "http://garravo.co.jp/seagull")
            decryptMode = oDoc.CreateElement("sgl", "decryptMode", "http://garravo.co.jp/seagull")
            encryptTarget.AppendChild(decryptMode)
            encryptorId = oDoc.CreateElement("sgl", "encryptorId", "http://garravo.co.jp/seagull")
            encryptTarget.AppendChild(encryptorId)
            sheetData.AppendChild(encryptTarget)
            root.AppendChild(sheetData)
            Return root
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(makeSeagullProcessCore)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Writes workbook.xml: for each area, Excel's XML Spreadsheet form of its value is parsed, and
    ''' its root element's markup is appended in area order under a single workbookMulti root. Each
    ''' area therefore becomes its own complete Workbook element inside the file.
    ''' </summary>
    Private Sub makeWorkbookMulti(ByVal selrange As Excel.Range, ByVal path As String)
        Dim xDoc As New XmlDocument
        Dim xDoc2 As New XmlDocument
        ' Each area's XML is parsed with no resolver, so the parser does not fetch external
        ' resources.
        xDoc2.XmlResolver = Nothing
        Try
            Dim roo As XmlElement
            Dim xPro As XmlProcessingInstruction
            Dim xRoo As XmlNode
            Dim strPro As String
            Dim rootElem As XmlElement
            Dim areas As Excel.Areas
            Dim trange As Excel.Range
            Dim innerx As String
            strPro = "version='1.0'"
            xPro = xDoc.CreateProcessingInstruction("xml", strPro)
            xRoo = xDoc.InsertBefore(xPro, xDoc.ChildNodes.Item(0))
            rootElem = xDoc.CreateElement("sgl", "workbookMulti", _
                "http://garravo.co.jp/seagull")
            xDoc.InsertAfter(rootElem, xRoo)
            rootElem.SetAttribute("xmlns:sgl", "http://garravo.co.jp/seagull")
            areas = selrange.Areas
            innerx = ""
            For Each trange In areas
                ' The same XmlDocument is reused for each area; LoadXml replaces its contents, so
                ' only the root's OuterXml is kept.
                xDoc2.LoadXml(trange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet))
                roo = xDoc2.DocumentElement
                innerx = innerx & roo.OuterXml
            Next
            ' Assigning InnerXml parses the concatenated text in the context of the root, so the
            ' pieces must form well-formed content.
            rootElem.InnerXml = innerx
            xDoc.Save(path)
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "makeWorkbookMulti", oExcept)
        Finally
            xDoc = Nothing
            xDoc2 = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs the batch file in bin under the program folder. Its arguments are the quoted program
    ''' folder, the quoted home folder and the shared excel_mode value. Shell is called with Wait
    ''' set to True and a timeout of -1, so the add-in blocks until the batch process exits. The
    ''' output files can only be read after that.
    ''' </summary>
    Private Sub execJEncryptorMateBase(ByVal seagull_prog As String, ByVal exename As String, ByVal cmdArg0 As String)
        Dim encryptorPath As String
        Dim arg0 As String
        Try
            arg0 = """" & seagull_prog & """ " & """" & cmdArg0 & """ " & excel_mode
            encryptorPath = """" & seagull_prog & "bin\" & exename & """ " & arg0
            Shell(encryptorPath, AppWinStyle.MinimizedFocus, True, -1)
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "execJEncryptorMate", oExcept)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the file only if Dir finds it, so a missing file is not an error; any other failure
    ''' is rethrown with the method name appended.
    ''' </summary>
    Private Sub deleteWorkbookFile(ByVal wbFilePath As String)
        Try
            Dim dsfile As String
            dsfile = Dir(wbFilePath, vbNormal)
            If String.Compare(dsfile, "") <> 0 Then
                Kill(wbFilePath)
            End If
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "deleteWorkbookFile", oExcept)
        End Try
    End Sub

    ''' <summary>
    ''' Reports cancellation purely from the absence of any EncData_*.xml file in the folder; a
    ''' single matching file counts as success.
    ''' </summary>
    Public Function isCancel(ByVal seagull_home As String) As Boolean
        Try
            Dim target As String
            Dim buf As String
            target = seagull_home & "EncData_*.xml"
            buf = Dir(target, vbNormal)
            If String.Compare(buf, "") = 0 Then
                Return True
            Else
                Return False
            End If
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "isCancel", oExcept)
        End Try
    End Function

    ''' <summary>
    ''' Creates one protected worksheet per EncData_*.xml file found in the tube folder. Decrypt
    ''' mode, key device and target cell are read only from the first file and returned in the
    ''' EncDataInfo. If no file exists, the result keeps decrypt mode "-1". Each sheet gets the
    ''' encrypted data in column A, reference formulas to the original areas in column B, and a
    ''' timestamp in column C. The formula information and the distribution-list data are then added
    ''' before the sheet is locked.
    ''' </summary>
    Private Function createEncDataSheetMulti(ByRef activesheet As Excel.Worksheet, ByVal seagull_home As String, _
                                       ByVal awname As String, ByVal selectMode As String, ByRef selrgColl As Collection, ByRef dependSheet As Excel.Worksheet) As EncDataInfo
        Try
            Dim decryptorInfo As String
            Dim cryptInfo As String
            Dim targetstr As String
            Dim refAddress As String = ""
            Dim fName As String
            Dim wsh As Excel.Worksheet
            Dim dataInfo As New EncDataInfo
            dataInfo.setDecryptMode("-1")
            Dim headInfoFlag As Boolean = False
            targetstr = seagull_home & "EncData_*.xml"
            ' Dir with a wildcard returns the first match. The parameterless Dir() call at the end
            ' of the loop returns the next match and an empty string when none are left, which
            ' ends the loop.
            fName = Dir(targetstr, vbNormal)
            ' 循環処理
            Dim encEngine1 As New EncEngine1
            Dim psGroupXmlPath As String
            psGroupXmlPath = seagull_home & "psgroup.xml"
            Dim wbhs As Excel.Sheets
            wbhs = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
            Dim newSheet As Excel.Worksheet
            Dim newSheetName As String
            Dim lsheet As Excel.Worksheet
            Dim rrange As Excel.Range
            Dim encDataRange As String
            Dim timebuf As Date
            Dim encryptedTime As String
            Dim cnt As Integer
            Dim cnt2 As Integer
            Dim wcnt As Integer
            Dim locateCell As String
            Dim rngaddr As String
            Dim selrg As Excel.Range
            Do While Not Len(fName) = 0
                fName = seagull_home & fName
                wcnt = wbhs.Count
                lsheet = wbhs.Item(wcnt)
                ' Sheets.Add inserts and activates a new sheet, so the active sheet read below is
                ' the one being filled. It is then moved after the sheet at index wcnt + 1.
                wbhs.Add()      '新しいシートが追加される
                newSheet = wbhs.Item(wcnt + 1)  '新しいシートの取得
                newSheetName = newSheet.Name
                wsh = Globals.ThisAddIn.Application.ActiveWorkbook.ActiveSheet
                '暗号化データシートの読み込み
                encDataRange = loadEncryptXML(fName, wsh)
                wsh.Move(, wbhs.Item(wcnt + 1))
                ' An empty result from loadEncryptXML means one of the three required nodes was
                ' missing; this stops the whole loop with an error.
                If Len(encDataRange) = 0 Then
                    MsgBox("暗号データ作成でエラーが発生しました")
                    Throw New System.Exception("暗号データ作成でエラーが発生しました")
                End If
                If headInfoFlag = False Then
                    rrange = wsh.Range("A2")
                    cryptInfo = rrange.Value()
                    rrange = wsh.Range("A3")
                    decryptorInfo = rrange.Value()
                    getDecryptMode(cryptInfo, dataInfo)
                    getKeyDevice(decryptorInfo, dataInfo)
                    ' In "sheet" mode every area gets the same reference: the tool's target cell
                    ' with its start moved to A1, for example "$B$2:$D$9" becomes "A1:$D$9".
                    If String.Compare(selectMode, "sheet") = 0 Then
                        refAddress = changeStartCell(dataInfo.getTargetCell())
                    End If
                    headInfoFlag = True

                End If
                '暗号化対象範囲の取得
                'Bx:...に暗号化対象範囲を書き込むように修正
                wsh.Range("B1").Value = "DataReference"
                cnt2 = 2
                wcnt = selrgColl.Count
                For cnt = 1 To wcnt
                    locateCell = selrgColl.Item(cnt)
                    selrg = activesheet.Range(locateCell)
                    If String.Compare(selectMode, "sheet") <> 0 Then
                        refAddress = selrg.Address
                    End If
                    rngaddr = "B" & cnt2
                    ' For example, sheet name Data and area $B$2:$C$4 write ='Data'!$B$2:$C$4 into
                    ' B2. The quotes keep sheet names that contain spaces valid.
                    wsh.Range(rngaddr).Value = "='" & awname & "'!" & refAddress
                    cnt2 = cnt2 + 1
                Next

                '処理日時の記録
                timebuf = Now()
                ' The timestamp is written as a 14-digit string of year, month, day, hour, minute
                ' and second, each part after the year padded to two digits.
                encryptedTime = makeDateString(timebuf)
                wsh.Range("C1").Value = "EncryptedTime"
                wsh.Range("C2").Value = encryptedTime
                '数式情報追加
                encEngine1.copyFormulaInfo(dependSheet, wsh)
                '配布リスト情報をコピー
                Call encEngine1.loadPsGroup(psGroupXmlPath, wsh)
                'エンクリプト情報の幅変更
                '列Aの列幅を80に変更
                rrange = wsh.Columns(1)
                rrange.ColumnWidth = 80
                rrange = wsh.Columns(2)
                rrange.ColumnWidth = 20
                rrange = wsh.Columns(3)
                rrange.ColumnWidth = 20
                ' Locked only takes effect once the sheet is protected, so Protect must come after
                ' these assignments.
                wsh.Range(encDataRange).Locked = True
                wsh.Range("A1:A3").Locked = True
                wsh.Range("B1:B2").Locked = True
                wsh.Range("C1:C2").Locked = True
                'シートの保護
                wsh.Protect()
                fName = Dir()
            Loop
            Return dataInfo
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "createEncDataSheet", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Copies one tool output file into a sheet: the cryptInfo and decryptor elements as raw XML
    ''' into A2 and A3, and the encrypted Workbook as XML Spreadsheet data starting at A4. It
    ''' returns the address that received the data, or an empty string if any of the three nodes is
    ''' missing. The file is read with no resolver.
    ''' </summary>
    Public Function loadEncryptXML(ByVal xmlPath As String, ByRef saveSheet As Excel.Worksheet) As String
        Try
            Dim xmldoc1 As New XmlDocument
            Dim targetCryptInfo As XmlNode
            Dim targetDecryptor As XmlNode
            Dim workbookDoc As XmlDocument
            Dim encTarget As XmlNode
            Dim xpros As XmlProcessingInstruction
            Dim xnode As XmlNode
            Dim nsmgr As XmlNamespaceManager
            Dim ncount As Integer
            Dim setCellCord As String
            xmldoc1.XmlResolver = Nothing
            xmldoc1.Load(xmlPath)
            nsmgr = New XmlNamespaceManager(xmldoc1.NameTable)
            nsmgr.AddNamespace("sgl", "http://garravo.co.jp/seagull")
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
            targetCryptInfo = xmldoc1.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:cryptInfo", nsmgr)
            targetDecryptor = xmldoc1.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:decryptor", nsmgr)
            encTarget = xmldoc1.SelectSingleNode("/sgl:seagullMultiProcess/sgl:seagullProcess/sgl:sheetData/sgl:encryptTarget/ss:Workbook", _
                                                 nsmgr)
            ' Or does not short-circuit, but all three values are already computed, so the
            ' combined test is harmless.
            If targetCryptInfo Is Nothing Or targetDecryptor Is Nothing Or encTarget Is Nothing Then
                Return ""
            End If
            saveSheet.Range("A1").Value = "EncryptedData"
            saveSheet.Range("A2").Value = targetCryptInfo.OuterXml
            saveSheet.Range("A3").Value = targetDecryptor.OuterXml
            Dim rows As XmlNodeList
            rows = encTarget.SelectNodes("ss:Worksheet/ss:Table/ss:Row", nsmgr)
            ncount = rows.Count
            setCellCord = "A4"
            ' The target range is sized to the number of rows in the encrypted workbook. Five rows
            ' give "A4:A8" (5 + 3 = 8), one row gives "A4", and zero rows also leave "A4".
            If ncount > 1 Then
                '復号後のカラムを固定する
                Dim lastRow As Integer
                lastRow = ncount + 3
                setCellCord = "A4:A" & lastRow
            ElseIf ncount = 1 Then
                setCellCord = "A4"
            End If
            ' The Workbook node is copied into its own document so that it can get an XML
            ' declaration with Shift_JIS encoding before being written to the sheet as XML
            ' Spreadsheet data.
            workbookDoc = New XmlDocument
            workbookDoc.LoadXml(encTarget.OuterXml)
            xpros = workbookDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='Shift_JIS'")
            xnode = workbookDoc.InsertBefore(xpros, workbookDoc.ChildNodes.Item(0))
            saveSheet.Range(setCellCord).Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = workbookDoc.OuterXml
            xmldoc1 = Nothing
            workbookDoc = Nothing
            Return setCellCord
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(loadEncryptXML)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Parses the cryptInfo XML stored in A2. A missing mode element gives decrypt mode "0" and a
    ''' missing targetCell gives "A1". Malformed XML throws, and the error is rethrown with the
    ''' method name appended.
    ''' </summary>
    Private Sub getDecryptMode(ByVal CryptInfo As String, ByRef cdInfo As EncDataInfo)
        Try
            '暗号化コマンドから復号オプションを取得する（フォーマットエラーはチェックしない）
            Dim xDoc As New XmlDocument
            Dim resultNode As XmlNode
            Dim nsmgr As XmlNamespaceManager
            Dim tcell As XmlNode

            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(CryptInfo)
            'デコード時入力手段の取得
            nsmgr = New XmlNamespaceManager(xDoc.NameTable)
            nsmgr.AddNamespace("sgl", "http://garravo.co.jp/seagull")
            resultNode = xDoc.SelectSingleNode("/sgl:cryptInfo/sgl:mode", nsmgr)
            If resultNode Is Nothing Then
                cdInfo.setDecryptMode("0")
            Else
                cdInfo.setDecryptMode(resultNode.InnerText)
            End If
            tcell = xDoc.SelectSingleNode("/sgl:cryptInfo/sgl:targetCell", nsmgr)
            If tcell Is Nothing Then
                cdInfo.setTargetCell("A1")
            Else
                cdInfo.setTargetCell(tcell.InnerText)
            End If
            xDoc = Nothing
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(getDecryptMode)", oExcept)
        End Try
    End Sub
    ''' <summary>
    ''' Parses the decryptor XML stored in A3 and stores the text of its keyDevice element; when
    ''' that element is absent, an empty key device is stored. fillEncryptedRange then falls back to
    ''' its default colour.
    ''' </summary>
    Private Sub getKeyDevice(ByVal decryptInfo As String, ByRef cdInfo As EncDataInfo)
        Dim resultNode As XmlNode
        Try
            Dim xDoc As New XmlDocument
            Dim nsmgr As XmlNamespaceManager
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(decryptInfo)
            'デコード時入力手段の取得
            nsmgr = New XmlNamespaceManager(xDoc.NameTable)
            nsmgr.AddNamespace("sgl", "http://garravo.co.jp/seagull")
            resultNode = xDoc.SelectSingleNode("/sgl:decryptor/sgl:keyDevice", nsmgr)
            If resultNode Is Nothing Then
                cdInfo.setKeyDevice("")
            Else
                cdInfo.setKeyDevice(resultNode.InnerText)
            End If
            xDoc = Nothing
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(getKeyDevice)", oExcept)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the end cell of a range and replaces its start with A1. For "$B$2:$D$9" the colon is
    ''' at position 5 and 9 - 5 = 4 characters remain, giving "A1:$D$9". A single cell with no colon
    ''' is returned unchanged.
    ''' </summary>
    Public Function changeStartCell(ByVal orgRange As String) As String
        'startCellをRange文字列から"A1"に変更する
        'orgRangeは文字列形式"A1"
        Try
            Dim targetcell As String
            Dim tpos As Integer
            Dim rcnt As Integer
            tpos = InStr(orgRange, ":")
            If (tpos = 0) Then
                Return orgRange
            End If
            rcnt = Len(orgRange) - tpos
            targetcell = Right(orgRange, rcnt)
            Return "A1:" & targetcell
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(changeStartCell)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Builds a sortable yyyyMMddHHmmss string from the date; DatePart "h" gives the 24-hour hour
    ''' and "n" gives the minute.
    ''' </summary>
    Public Function makeDateString(ByRef timedata As Date) As String
        Try
            Dim rstr As String
            rstr = DatePart("yyyy", timedata)
            rstr = rstr & FixZero(DatePart("m", timedata), 2)
            rstr = rstr & FixZero(DatePart("d", timedata), 2)
            rstr = rstr & FixZero(DatePart("h", timedata), 2)
            rstr = rstr & FixZero(DatePart("n", timedata), 2)
            rstr = rstr & FixZero(DatePart("s", timedata), 2)
            Return rstr
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(makeDateString)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Pads n with zeros on the left to l characters: FixZero(3, 2) gives "003" and keeps the right
    ''' two, "03". Longer values are cut from the left, so FixZero(123, 2) gives "23".
    ''' </summary>
    Public Function FixZero(ByVal n As Long, ByVal l As Integer) As String
        Try
            Return Right(StrDup(l, "0") & n, l)
        Catch oExcept As Exception
            Throw New System.Exception(oExcept.Message & "(FixZero)", oExcept)
        End Try
    End Function
    ''' <summary>
    ''' Marks every area of the range with a text marker plus a fill colour index and pattern. The
    ''' choice comes from the decrypt mode ("1" or anything else) and the key device ("keystore",
    ''' "PBE", "PersonalGroup" or anything else). The marker is "*" except for PersonalGroup, which
    ''' uses "G". Any failure is reported in a message box, not thrown, because the encryption
    ''' itself has already finished.
    ''' </summary>
    Private Sub fillEncryptedRange(ByRef trange As Excel.Range, ByRef cdInfo As EncDataInfo)
        Dim iinterior As Integer
        Dim pnumber As Integer
        Dim dmode As String
        Dim cellname As String
        Dim keyDevice As String
        Try
            dmode = cdInfo.getDecryptMode()
            keyDevice = cdInfo.getKeyDevice()
            Dim wsheet As Excel.Worksheet
            Dim areas As Excel.Areas
            Dim trng As Excel.Range
            wsheet = trange.Worksheet
            cellname = "*"
            If String.Compare(dmode, "1") = 0 Then
                If String.Compare(keyDevice, "keystore") = 0 Then
                    iinterior = 40
                ElseIf String.Compare(keyDevice, "PBE") = 0 Then
                    iinterior = 46
                ElseIf String.Compare(keyDevice, "PersonalGroup") = 0 Then
                    cellname = "G"
                    iinterior = 37
                Else
                    iinterior = 2
                End If
                pnumber = 16
            Else
                If String.Compare(keyDevice, "keystore") = 0 Then
                    iinterior = 34
                ElseIf String.Compare(keyDevice, "PBE") = 0 Then
                    iinterior = 50
                ElseIf String.Compare(keyDevice, "PersonalGroup") = 0 Then
                    cellname = "G"
                    iinterior = 35
                Else
                    iinterior = 2
                End If
                pnumber = 17
            End If
            areas = trange.Areas
            For Each trng In areas
                trng.Value = cellname
                trng.Interior.ColorIndex = iinterior
                trng.Interior.Pattern = pnumber
            Next
        Catch oExcept As Exception
            ' Screen updating is turned back on before the message box appears, since the caller
            ' switched it off.
            If Globals.ThisAddIn.Application.ScreenUpdating = False Then
                Globals.ThisAddIn.Application.ScreenUpdating = True
            End If
            MsgBox("暗号化領域の一部を塗りつぶすことができませんでした。" & vbCrLf & _
                   "（暗号化処理には問題はありません）")
        End Try
    End Sub
    ''' <summary>
    ''' Applies fillEncryptedRange to each stored area address in order. Errors here, such as an
    ''' address that no longer resolves, are swallowed so that the fill never makes the encryption
    ''' fail.
    ''' </summary>
    Private Sub fillEncryptedRangeMulti(ByRef activeSheet As Excel.Worksheet, ByRef selrgColl As Collection, _
                                                                                           ByRef cdInfo As EncDataInfo)
        Try
            Dim wcnt As Integer
            Dim cnt As Integer
            Dim address As String
            Dim selrg As Excel.Range
            wcnt = selrgColl.Count
            For cnt = 1 To wcnt
                address = selrgColl.Item(cnt)
                selrg = activeSheet.Range(address)
                Call fillEncryptedRange(selrg, cdInfo)
            Next
        Catch oExcept As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads a fixed local XML file and writes it into B2:C3 as XML Spreadsheet data. It is
    ''' independent of the encryption flow and is not called by the other methods.
    ''' </summary>
    Public Sub SheetTest1()
        Dim txtReader As System.IO.StreamReader
        Dim xmlStr As String
        Dim activeSheet As Excel.Worksheet
        activeSheet = Globals.ThisAddIn.Application.ActiveSheet
        txtReader = New System.IO.StreamReader("C:\Seagull\develop\data\test1.xml")
        xmlStr = txtReader.ReadToEnd
        txtReader.Close()
        activeSheet.Range("B2:C3").Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = xmlStr
    End Sub

End Class
