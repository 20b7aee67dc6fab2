' Exports and relocates Excel formulas for a selected range through Excel interop and XML.
' makeFormulaMulti splits a selection into its areas and turns each one into XML Spreadsheet text
' through Range.Value. It rebuilds 1-based row and column positions from the Row and Cell nodes,
' then saves the address and formula of each formula cell whose direct precedents are not all
' inside the area. makeDependentInfoAppendWithSheet works the other way: it takes the direct
' dependents of a selection that are not wholly inside one selected range and writes a link and a
' moved copy of each formula into columns D and E of a save sheet, using a temporary sheet. It
' then rewrites each dependent from XML captured before the loop. Containment tests compare the
' address of Application.Intersect with the address of the tested range, and several helpers read
' Globals.ThisAddIn.Application, so they only run inside the add-in.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class EncEngine2

    ''' <summary>
    ''' Carries a position and two merge spans, all set to zero by the constructor; the attribute
    ''' readers below create one per call.
    ''' </summary>
    Private Class CellShiftInfo
        Public index As Integer
        Public mergeAcross As Integer
        Public mergeDown As Integer
        Public Sub New()
            index = 0
            mergeAcross = 0
            mergeDown = 0
        End Sub
    End Class

#Region "マージセルの左上ではないセルの参照数式をマージセルの左上参照に変化する"
    ''' <summary>
    ''' Pairs a cell address with the formula text it held; getIndirectDependentsMulti stores one
    ''' per address, keyed by that address.
    ''' </summary>
    Private Class AddressFormula
        Public address As String
        Public formula As String
        Public Sub New(ByVal padr As String, ByVal pfml As String)
            address = padr
            formula = pfml
        End Sub
    End Class
#End Region

#Region "htmlcrypt用関数"
    ''' <summary>セル選択範囲の数式と属性をfmFilePathにxmlformatで保存する</summary>
    ''' <param name="selrange">選択範囲のrange</param>
    ''' <param name="fmFilePath">暗号化の拡張子の名前をつけた文字列</param>
    ''' <remarks></remarks>
    Public Sub makeFormulaMulti(ByRef selrange As Range, ByVal fmFilePath As String)
        ' Builds a single XML document: a declaration, then a root sgl:formulaListMulti element,
        ' then one sgl:formulaList child per area, each built by makeFormulaInfoCore from this
        ' same oDoc so the nodes can be appended here. The file is written only after every area
        ' has been processed; any failure is rethrown with ":makeFormulaMulti" appended and the
        ' inner exception kept.
        Dim oDoc As XmlDocument
        Dim formulaListElement As XmlElement
        Dim declaration As XmlProcessingInstruction
        Dim declarationNode As XmlNode
        Dim baseElement As XmlElement
        Dim confstr As String

        Try

            oDoc = New XmlDocument()

            'encodingの指定
            confstr = "version='1.0'"
            'encodingの指定をxmlに挿入
            declaration = oDoc.CreateProcessingInstruction("xml", confstr)
            ' On the new, empty document ChildNodes.Item(0) is Nothing, and XmlNode.InsertBefore
            ' with a null reference node appends, so the declaration becomes the first node.
            declarationNode = oDoc.InsertBefore(declaration, oDoc.ChildNodes.Item(0))
            'ルート要素 
            baseElement = oDoc.CreateElement("sgl:formulaListMulti", "http://vendor.example/seagull")
            'rootで定義されているnodeの次に入る。
            oDoc.InsertAfter(baseElement, declarationNode)
            ' The prefix binding is declared on the root so the saved file carries it once for
            ' every sgl element created below.
            baseElement.SetAttribute("xmlns:sgl", "http://vendor.example/seagull")

            Dim aRange As Range
            ' Areas yields each rectangular block of a multi-area selection, such as A1:B2 and D4
            ' from "A1:B2,D4". Each block is processed alone because Cells(row, col) in
            ' makeFormulaInfoCore counts from that block's top-left cell.
            For Each aRange In selrange.Areas
                'ベースエレメントにセル範囲のXML elementのaddをはめて返す
                formulaListElement = makeFormulaInfoCore(oDoc, aRange)
                baseElement.AppendChild(formulaListElement)
            Next

            ' XMLドキュメントをfmFilePathに保存する
            oDoc.Save(fmFilePath)

        Catch ex As Exception
            Throw New Exception(ex.Message + ":makeFormulaMulti", ex)
        End Try
    End Sub

    ''' <summary>シート内に一つのセル範囲の数式XMLを返す</summary>
    ''' <param name="selrange">選択範囲のrange</param>
    ''' <remarks></remarks>
    Private Function makeFormulaInfoCore(ByRef oDoc As XmlDocument, ByRef selrange As Excel.Range) As XmlElement
        ' Returns an sgl:formulaList element that stays empty when the exported XML has no
        ' Worksheet, no Row nodes, or no qualifying formula cells.
        Try

            Dim cellAddress As String = selrange.Address
            ' MergeCells is DBNull when a range is only partly merged, so it is tested before
            ' being used as a Boolean.
            Dim checkflag As Boolean = Not IsDBNull(selrange.MergeCells) AndAlso selrange.MergeCells

            Dim formulaUnitElement As XmlNode
            Dim addressElement As XmlNode
            Dim formulaListElement As XmlElement

            formulaListElement = oDoc.CreateElement("sgl:formulaList", "http://vendor.example/seagull")

            Dim odom As New System.Xml.XmlDocument()
            'Workbookの部分（Worksheet以下）をXMLDocumentに追加する。
            odom.LoadXml(selrange.Value(XlRangeValueDataType.xlRangeValueXMLSpreadsheet))
            Dim nsmgr As XmlNamespaceManager
            nsmgr = New XmlNamespaceManager(odom.NameTable)
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")

            Dim wkNode As XmlNode

            wkNode = odom.SelectSingleNode("/ss:Workbook/ss:Worksheet", nsmgr)
            If wkNode Is Nothing Then
                Return formulaListElement
            End If

            Dim wkRowNodes As XmlNodeList
            ' The path starts at the document root, so it collects Row nodes from the whole
            ' exported document rather than only under wkNode.
            wkRowNodes = wkNode.SelectNodes("//ss:Row", nsmgr)
            If wkRowNodes Is Nothing Then
                Return formulaListElement
            End If

            Dim rowcount As Integer = wkRowNodes.Count
            If rowcount = 0 Then
                Return formulaListElement
            End If

            Dim i As Integer

            Dim wkCellNodes As XmlNodeList
            Dim wkCellNode As XmlNode

            Dim wkCellCount As Integer

            Dim j As Integer
            Dim rowindex As Integer
            Dim cellindex As Integer
            Dim mergeAcross As Integer

            Dim outFormula As String
            Dim wkdeprange As Range
            Dim hasFml As Object
            Dim isFmlCell As Boolean    '数式がはいっているセルかどうか。
            Dim isPrecedent As Boolean

            Dim xmlIndex As Integer '三種のインデックスの番号 cellindex=column number  rowindex=y軸のindex
            Dim fmnum As Integer
            Dim adinfo As RangeAddressInfo
            Dim shiftnum As Integer
            Dim mergenum As Integer

            shiftnum = 0
            adinfo = New RangeAddressInfo(selrange)
            fmnum = 0
            mergenum = 0
            rowindex = 0

            ' A Row without ss:Index follows the previous one, while one with ss:Index jumps to
            ' that row. For example, rows with no index, none, then Index="5" give rowindex 1, 2,
            ' 5, because empty rows are left out of the export.
            For i = 0 To rowcount - 1
                wkNode = wkRowNodes.Item(i)
                'Rowノードの場合はIndex属性を探し、あればrowindexに設定する
                xmlIndex = getAttributeIndex(wkNode, nsmgr)
                If xmlIndex = 0 Then
                    rowindex = rowindex + 1
                Else
                    rowindex = xmlIndex
                End If
                '各セルNodeのベースセルNodeをRowノードから探し出す。
                wkCellNodes = wkNode.SelectNodes("ss:Cell", nsmgr)

                If wkCellNodes Is Nothing Then
                    Continue For
                End If

                wkCellCount = wkCellNodes.Count

                If wkCellCount = 0 Then
                    Continue For
                End If

                ' Both are reset per row because Cell positions and merge spans only count within
                ' one row.
                cellindex = 0
                mergeAcross = 0

                For j = 0 To wkCellCount - 1
                    wkCellNode = wkCellNodes.Item(j)
                    'cellNodeの場合はIndex属性があればcellindexに設定する
                    'MergeAcross属性を探しあればmergeAcrossに設定する。
                    xmlIndex = getAttributeIndex(wkCellNode, nsmgr)
                    ' A Cell without ss:Index starts right after the previous cell's span. If the
                    ' previous cell sat at column 2 with MergeAcross 2, it covered columns 2–4, so
                    ' the next cell is 2+2+1 = 5. mergeAcross still holds the previous cell's
                    ' value here because it is read only after this step.
                    If xmlIndex = 0 Then
                        cellindex = cellindex + mergeAcross + 1
                    Else
                        cellindex = xmlIndex
                    End If
                    ' Kept for the next cell of the row; cells covered by a merge have no Cell
                    ' node of their own.
                    mergeAcross = getAttributeMergeAcross(wkCellNode, nsmgr)

                    ' Cells is relative to selrange's top-left, so the XML's 1-based positions
                    ' land on the same sheet cell even when the block does not start at A1.
                    wkdeprange = selrange.Cells(rowindex, cellindex)

                    ''addressはRange.Cells()にすでにオフセットファンクションが動いて相対参照になっている。

                    hasFml = wkdeprange.HasFormula

                    ' A missing HasFormula result skips the cell; otherwise it is converted to
                    ' Boolean.
                    If hasFml Is Nothing Then
                        Continue For
                    Else
                        isFmlCell = CBool(hasFml)
                        If isFmlCell Then
                            '選択範囲の外側を必要としている数式を持つセルを選択範囲の外側に作る。
                            isPrecedent = checkIncludePrecedents(selrange, wkdeprange)
                            If isPrecedent = True Then
                                Continue For
                            End If
                            ' The recorded formula is A1 text as stored in the cell, and Address
                            ' is absolute without a sheet name, such as $B$3.
                            outFormula = wkdeprange.Formula

                            formulaUnitElement = oDoc.CreateElement("sgl:formulaUnit", "http://vendor.example/seagull")
                            addressElement = oDoc.CreateElement("sgl:address", "http://vendor.example/seagull")
                            addressElement.InnerText = wkdeprange.Address
                            Dim formulaElement As XmlNode
                            formulaElement = oDoc.CreateElement("sgl:formula", "http://vendor.example/seagull")
                            formulaElement.InnerText = outFormula
                            formulaUnitElement.AppendChild(addressElement)
                            formulaUnitElement.AppendChild(formulaElement)
                            formulaListElement.AppendChild(formulaUnitElement)
                            fmnum = fmnum + 1
                        End If
                    End If
                Next

            Next
            Return formulaListElement

        Catch ex As Exception
            ' Appends the method name so the message chain shows where the failure arose, and
            ' keeps the inner exception.
            Throw New Exception(ex.Message + ":makeFormulaInfoCore", ex)
        End Try
    End Function

#End Region

#Region "addresscrypt用関数"

    ''' <summary> セルのxml中の属性"Index"のint値を返す</summary>
    ''' <param name="node">セルのインデックスを取得するxmlnode</param>
    ''' <param name="nsmgr">xmlnode に関連しているxmlnamespacemanager</param>
    ''' <remarks></remarks>
    Private Function getAttributeIndex( _
            ByRef node As XmlNode, ByRef nsmgr As XmlNamespaceManager) As Integer
        ' Returns the ss:Index attribute as an integer, or 0 when it is absent. Callers treat 0 as
        ' "no index" since positions in this format start at 1. A non-numeric value makes
        ' Integer.Parse throw, and that error is rewrapped.
        Try

            Dim attrValue As Integer
            Dim attnode As XmlNode
            Dim cellShiftInfo As CellShiftInfo

            cellShiftInfo = New CellShiftInfo()
            attrValue = 0

            ' "@ss:Index" selects the attribute node of node itself, resolved through the ss
            ' prefix registered in nsmgr.
            attnode = node.SelectSingleNode("@" & "ss:Index", nsmgr)

            If Not attnode Is Nothing Then
                attrValue = Integer.Parse(attnode.Value)
            End If

            Return attrValue

        Catch ex As Exception
            Throw New Exception(ex.Message + ":getAttributeIndex", ex)
        End Try
    End Function

    ''' <summary> セルのxml中の属性"MergeAcross"のint値を返す</summary>
    ''' <param name="node">セルのMergeAcross属性を取得するxmlnode</param>
    ''' <param name="nsmgr">xmlnode に関連しているxmlnamespacemanager</param>
    ''' <remarks></remarks>
    Private Function getAttributeMergeAcross( _
            ByRef node As XmlNode, ByRef nsmgr As XmlNamespaceManager) As Integer
        ' Returns ss:MergeAcross, the number of extra columns a merged cell spans to its right, or
        ' 0 when absent, meaning a single-column cell.
        Try

            Dim attrValue As Integer
            Dim attnode As XmlNode
            Dim cellShiftInfo As CellShiftInfo

            cellShiftInfo = New CellShiftInfo()
            attrValue = 0

            attnode = node.SelectSingleNode("@" & "ss:MergeAcross", nsmgr)

            If Not attnode Is Nothing Then
                attrValue = Integer.Parse(attnode.Value)
            End If

            Return attrValue

        Catch ex As Exception
            Throw New Exception(ex.Message + ":getAttributeIndex", ex)
        End Try
    End Function


#End Region

#Region "セルの範囲の数式のprecedent関連関数"
    ''' <summary>
    ''' Returns True when every area of tarrange's direct precedents lies wholly inside selrange,
    ''' and False at the first area that lies outside or only partly inside. It also returns True
    ''' when there are no precedents or any call throws, for instance when DirectPrecedents finds no
    ''' cells.
    ''' </summary>
    Private Function checkIncludePrecedents(ByRef selrange As Excel.Range, ByRef tarrange As Excel.Range) As Boolean
        Try
            Dim dpRange As Excel.Range = tarrange.DirectPrecedents
            If dpRange Is Nothing Then
                Return True
            End If
            If dpRange.Areas Is Nothing Then
                Return True
            End If
            Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
            Dim rangeAA2 As Microsoft.Office.Interop.Excel.Range

            Dim strcheck As String
            Dim str As String

            For Each aRng As Microsoft.Office.Interop.Excel.Range In dpRange.Areas
                ' Application.Intersect returns Nothing when the two ranges share no cell.
                rangeAA2 = app.Intersect(selrange, aRng) 'ActiveRangeの任意の領域を交差（部分的に重なっているセル範囲）で得られる範囲を取得

                If rangeAA2 Is Nothing Then
                    Return False
                End If

                strcheck = aRng.Address
                str = rangeAA2.Address

                ' Containment is judged by address text. For precedents $C$1:$C$5 and a selection
                ' $A$1:$C$3, the intersection is $C$1:$C$3, which differs, so the result is False.
                If Not strcheck.Equals(str) Then
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the text after the first "!" and prefixes "=". For "=Sheet1!A1" (length 10, "!"
    ''' at position 8), cutlen is 2, Right gives "A1", and the result is "=A1". Any text before the
    ''' sheet name is dropped too, and a formula with no "!" is returned unchanged.
    ''' </summary>
    Private Function removeSheetFromFormula(ByVal fstr As String) As String
        Dim ofst As String

        Dim nIndex As Integer = InStr(1, fstr, "!", CompareMethod.Text)  '一致する文字列が見つかった位置を返す
        If nIndex = 0 Then Return fstr

        Dim cutlen As Integer = Len(fstr) - nIndex
        '文字列の"!"より後ろの文字列を返す
        ofst = Right(fstr, cutlen)

        Return "=" + ofst
    End Function
#End Region

    ''' <summary>
    ''' Returns startnum plus the number of dependent areas written, so repeated calls with the
    ''' previous result append below earlier rows. It returns startnum unchanged when the selection
    ''' has no direct dependents, including when DirectDependents throws. The D1/E1 headers are
    ''' written only when startnum is 0 and at least one dependent is written.
    ''' </summary>
    Public Function makeDependentInfoAppendWithSheet(ByVal selrange As Range, ByRef actSheet As Worksheet, _
                                                     ByRef saveSheet As Worksheet, ByVal startnum As Integer, _
                                                     ByRef selrgColl As Collection, ByRef tempSheet As Worksheet) As Integer
        Try
            Dim actwsname As String = actSheet.Name
            Dim svwsname As String = saveSheet.Name
            Dim twsname As String = tempSheet.Name

            Dim selrgAddress As String = selrange.Address
            Dim deprange As Range

            Dim directDepAddress As String

            Try
                deprange = selrange.DirectDependents
                If deprange Is Nothing Then
                    Return startnum
                End If
                If deprange.Areas Is Nothing Then
                    Return startnum
                End If

            Catch ex As Exception
                Return startnum
            End Try

            directDepAddress = deprange.Address

            Dim saved_formula_index As Integer
            Dim readr As Integer
            Dim firstflag As Boolean = True

            ' Data rows start at row 2 plus startnum, below the header row; for example, startnum
            ' 3 writes its first dependent to row 5.
            readr = 2 + startnum
            saved_formula_index = startnum
            Dim addrColl As Collection
            Dim accessDependent As AddressXml

            Dim depaddr As String

            ' The collection is built before any sheet is changed, so each AddressXml holds the
            ' dependent area's XML as it was at this point. Areas lying wholly inside one selected
            ' range are left out.
            addrColl = makeSaveAddressXmlMulti(actSheet, selrgColl, deprange)
            Dim outputval As String
            Dim outputXml As String
            For Each accessDependent In addrColl
                If startnum = 0 And firstflag = True Then
                    saveSheet.Range("D1").Value = "FormuraCell"
                    saveSheet.Range("E1").Value = "Expression"
                    firstflag = False

                End If
                depaddr = accessDependent.address
                outputXml = accessDependent.xml
                Dim dsRange As Range

                dsRange = actSheet.Range(depaddr)
                Dim isMerge As Boolean
                isMerge = dsRange.MergeCells
                Dim wscRange As Range
                ' dsRange is a whole merge area; a merged block keeps its formula in its top-left
                ' cell, while an unmerged cell is used as it is.
                If isMerge Then
                    wscRange = dsRange.Cells(1, 1)
                Else
                    wscRange = dsRange
                End If

                outputval = wscRange.Formula

                Dim iiwsWscRange As Range
                Dim wsIIaddress As String
                wsIIaddress = wscRange.Address
                ' The formula is written at the same address on tempSheet, so its unqualified
                ' references point at the same positions, but on the temporary sheet.
                iiwsWscRange = tempSheet.Range(wsIIaddress)
                iiwsWscRange.Formula = outputval
                iiwsWscRange = tempSheet.Range(wsIIaddress)

                Dim pasterange As Range
                Dim pasteaddress As String

                pasteaddress = "D" & readr
                pasterange = saveSheet.Range(pasteaddress)

                Dim setstr As String
                ' Column D gets a live link to the dependent's top-left cell, such as
                ' ='Data'!$B$4. The quotes let sheet names with spaces or symbols parse.
                setstr = "='" & actwsname & "'!" & wscRange.Address
                pasterange.Formula = setstr

                Dim prepastestr As String
                prepastestr = "E" & readr

                Dim prcpasterange As Range
                prcpasterange = saveSheet.Range(prepastestr)
                ' Cutting moves the cell without changing what its references point to, so in
                ' column E they stay on tempSheet and gain that sheet's name as a qualifier.
                iiwsWscRange.Cut(prcpasterange)

                Dim beforePastestr As String

                Dim wsprepastestr As String

                Dim prcpasterange2 As Range
                prcpasterange2 = saveSheet.Range(prepastestr)
                beforePastestr = prcpasterange2.Formula
                ' The pasted formula is passed with the temporary and active sheet names to
                ' Module1.replaceStrNoComment, and its result is written back into the E cell.
                wsprepastestr = Module1.replaceStrNoComment(beforePastestr, twsname, actwsname)
                prcpasterange2.Formula = wsprepastestr

                ' Rewrites the whole dependent area from the XML captured before the loop,
                ' returning its content and formatting to that state.
                dsRange.Value(XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = outputXml

                readr = readr + 1
                saved_formula_index = saved_formula_index + 1

            Next
            Return saved_formula_index

        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.makeDependentInfoAppendWithSheet", ex)
        End Try
    End Function

#Region "セルの範囲の数式のDependent関連関数"

    ''' <summary>
    ''' Snapshot of one range: its absolute address and its XML Spreadsheet text. The Range
    ''' constructor reads both at construction time.
    ''' </summary>
    Private Class AddressXml
        Public address As String
        Public xml As String
        Public Sub New(ByVal padr As String, ByVal pxml As String)
            address = padr
            xml = pxml
        End Sub
        Public Sub New(ByRef prange As Range)
            address = prange.Address
            xml = prange.Value(XlRangeValueDataType.xlRangeValueXMLSpreadsheet)
        End Sub

    End Class

    ''' <summary>
    ''' Visits every cell of every dependent area and replaces it with its MergeArea; an unmerged
    ''' cell's MergeArea is itself. The collection is keyed by the merge area's address, so a merged
    ''' block reached from several dependent cells is stored once.
    ''' </summary>
    Private Function makeSaveAddressXmlMulti(ByRef actSheet As Excel.Worksheet, ByRef selrgColl As Collection, _
                                             ByRef deprange As Excel.Range) As Collection
        Dim saveAddrColl As New Collection
        Try

            Dim dependentaddress As String
            dependentaddress = deprange.Address

            Dim partialAddress As String
            Dim addxml As AddressXml
            Dim isIncludeAllRange As Boolean

            Dim saveaddress As String
            Dim mergeRange As Excel.Range
            Dim dpRange As Excel.Range
            Dim depsaverange As Excel.Range

            For Each dpRange In deprange.Areas
                For Each depsaverange In dpRange
                    partialAddress = depsaverange.Address

                    mergeRange = depsaverange.MergeArea
                    saveaddress = mergeRange.Address

                    'マージエリアの最後が選択されるので、マージエリアを構成するセルのコレクションで先頭のセルかどうか比較
                    If Not saveAddrColl.Contains(saveaddress) Then
                        ' A merge area is kept only when it is not wholly inside any single
                        ' selected range.
                        isIncludeAllRange = isIncludeMultiRangeByColl(actSheet, mergeRange, selrgColl)
                        If isIncludeAllRange = False Then
                            addxml = New AddressXml(mergeRange)
                            saveAddrColl.Add(addxml, saveaddress)
                        End If
                    End If
                Next
            Next
            Return saveAddrColl

        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.makeSaveAddressXml", ex)
        End Try
    End Function

    ''' <summary> rangeの領域を構成するセル範囲のいずれかが範囲selrangeに含まれる場合はtrueを返す</summary>
    ''' <param name="actSheet">執筆中のシート</param>
    ''' <param name="deprange">Dependentのrange</param>
    ''' <param name="selrgColl">選択されたRangeコレクション</param>
    ''' <remarks></remarks>
    Public Function isIncludeMultiRangeByColl(ByRef actSheet As Excel.Worksheet, ByRef deprange As Excel.Range, ByRef selrgColl As Collection) As Boolean
        ' selrgColl holds address strings, read 1-based and resolved on actSheet. The result is
        ' True as soon as deprange fits wholly inside one of them, so a range spread across two
        ' selected ranges gives False. A missing collection also gives False.
        If selrgColl Is Nothing Then
            Return False
        End If

        Dim srgAddress As String
        Dim targetRange As Excel.Range
        Dim rslt As Boolean

        Dim srgnum As Integer = selrgColl.Count
        Dim i As Integer

        For i = 1 To srgnum
            srgAddress = selrgColl(i)
            targetRange = actSheet.Range(srgAddress)
            rslt = isIncludeRange(targetRange, deprange)
            If rslt Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary> rangeの領域が範囲selrangeに含まれる場合はtrueを返す</summary>
    ''' <remarks></remarks>
    Private Function isIncludeRange(ByRef selrange As Excel.Range, ByRef tarrange As Excel.Range) As Boolean

        ' Full containment by address equality: for tarrange $B$2:$B$3 and selrange $A$1:$B$2, the
        ' intersection is $B$2, so the result is False.
        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
        Dim rangeAA2 As Microsoft.Office.Interop.Excel.Range

        rangeAA2 = app.Intersect(selrange, tarrange) 'selrangeの任意の領域を交差（部分的に重なっているセル範囲）で得られる範囲を取得

        If rangeAA2 Is Nothing Then
            Return False   '交差範囲が得られなければ含まれていないとみなす。
        End If

        Dim targetaddress As String = tarrange.Address
        Dim resultaddress As String = rangeAA2.Address

        Return targetaddress.Equals(resultaddress)

    End Function


    ''' <summary>ある範囲の数式及び値XMLのcollectionを返す。値はインニットではなく後で上書きするために使用</summary>
    ''' <param name="selrgColl">選択範囲のコレクション</param>
    ''' <param name="deprange">依存範囲</param>
    ''' <remarks></remarks>
    Private Function getIndirectDependentsMulti(ByRef actSheet As Excel.Worksheet, ByVal deprange As Excel.Range, ByVal alldeprange As Excel.Range, _
                                                ByRef selrgColl As Collection) As Collection
        ' Collects, cell by cell, the address and formula of each cell in alldeprange that is not
        ' inside a selected range, keyed by address. It then drops any address that is also a cell
        ' of deprange and returns what remains. Adding a key that already exists throws, and that
        ' error is rewrapped.
        Dim saveAddrCollInd As New Collection
        Dim targetaddress As String
        Dim alldadress As String, depaddress As String
        Try
            alldadress = alldeprange.Address
            Dim dep1 As Range
            Dim dep2 As Range
            Dim rslt As Boolean
            Dim targetformula As String
            depaddress = deprange.Address
            'alldeprange: select範囲のすべてのDependentRange
            'deprange : select範囲の数式のDependent
            Dim ade As AddressFormula
            For Each dep1 In alldeprange
                rslt = isIncludeMultiRangeByColl(actSheet, dep1, selrgColl)
                If rslt Then
                Else
                    targetaddress = dep1.Address
                    targetformula = dep1.Formula
                    ade = New AddressFormula(targetaddress, targetformula)
                    saveAddrCollInd.Add(ade, targetaddress)
                End If
            Next
            '選択範囲の数式のDependentであるセルを内部参照AutoMove間接参照含めて求めた場合、存在する場合があり、移動前後に変化が生じる。それを防ぐため
            For Each dep2 In deprange
                targetaddress = dep2.Address
                If saveAddrCollInd.Contains(targetaddress) Then
                    saveAddrCollInd.Remove(targetaddress)
                End If
            Next

            Dim addressnumber As Integer
            Dim eachaddress As String
            Dim eachformula As String
            Dim ade3 As AddressFormula
            addressnumber = 0
            For Each ade3 In saveAddrCollInd
                eachaddress = ade3.address
                eachformula = ade3.formula
                addressnumber = addressnumber + 1
            Next

            Return saveAddrCollInd

        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.getIndirectDependents", ex)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Reads the active window's selection and stops silently when it has no direct precedents or
    ''' Excel raises an error looking for them. It converts each precedent cell's address to R1C1,
    ''' then converts the selection's formula to relative R1C1 and passes it to
    ''' Module1.makeCommentIndexs, reading each returned start and end index. All results stay in
    ''' locals.
    ''' </summary>
    Public Sub testAddress()
        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
        Dim wsAA As Microsoft.Office.Interop.Excel.Worksheet = Globals.ThisAddIn.Application.ActiveSheet
        Dim windowAA As Microsoft.Office.Interop.Excel.Window = Globals.ThisAddIn.Application.ActiveWindow

        Dim rangeAA As Microsoft.Office.Interop.Excel.Range = windowAA.RangeSelection

        Dim selrgAddress As String = rangeAA.Address

        unionWrapRange(rangeAA)

        '-------------PrecedentsをConvertFormula関数を使う必要はないが一般的に使用する場合の例になっている。ConvertFormula()はA1形式表記からR1C1形式表記への変換
        '-------------ExcelからPrecedentsRangeを取得してsprecedentsRangeAA/formulareに作成する
        Dim sprecedentsRangeAA As Microsoft.Office.Interop.Excel.Range

        Try
            sprecedentsRangeAA = rangeAA.DirectPrecedents
            If sprecedentsRangeAA Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try

        Dim rangenumber As Integer = 0
        Dim areasAA As Microsoft.Office.Interop.Excel.Areas
        areasAA = sprecedentsRangeAA.Areas
        If areasAA Is Nothing Then Exit Sub

        Dim rowFomlaR1C1, changeFormula As String
        Dim rowFomla As String
        Dim eachrange, multiAAArea As Microsoft.Office.Interop.Excel.Range

        Dim precstr As String
        For Each multiAAArea In areasAA
            precstr = multiAAArea.Address
            For Each eachrange In multiAAArea
                rowFomlaR1C1 = eachrange.Address
                rowFomla = "=" & rowFomlaR1C1
                ' The address is made into a formula so it can be converted; Address is absolute,
                ' so "=$B$3" becomes "=R3C2".
                changeFormula = app.ConvertFormula(rowFomla, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlR1C1)
                '        '------ConvertFormulaはR1C1形式に変換　絶対参照Absoluteを強制する引数をつけることも出来る。整合性に問題ないため強制しない
                rangenumber = rangenumber + 1
            Next
        Next
        '  '絶対相対列行のコメント付加
        Dim fmstr As String

        Dim awsAA As Microsoft.Office.Interop.Excel.Range = wsAA.Range("A1")

        fmstr = rangeAA.Formula
        ' With xlRelative and rangeAA as the base, references become offsets from the selection.
        ' For example, =B3 entered in D5 becomes =R[-2]C[-2], since row 3−5 = −2 and column 2−4 =
        ' −2.
        changeFormula = app.ConvertFormula(fmstr, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlR1C1, Microsoft.Office.Interop.Excel.XlReferenceType.xlRelative, rangeAA)
        Dim ccoll As Collection
        ccoll = Module1.makeCommentIndexs(changeFormula)
        Dim oindex1 As StartEndIndex
        Dim start1 As Integer
        Dim end1 As Integer
        For Each oindex1 In ccoll
            start1 = oindex1.start_index
            end1 = oindex1.end_index
        Next

    End Sub

#Region "セルの範囲のunion関数"
    ''' <summary>
    ''' Folds the areas into one range: the first area is taken as it is, and each later one is
    ''' joined with Application.Union. The result is Nothing only if there are no areas.
    ''' </summary>
    Public Function unionWrapRange(ByVal multiranges As Excel.Range) As Excel.Range
        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

        Dim allareas As Microsoft.Office.Interop.Excel.Areas
        Dim aRangeAA, resultrangeAA As Microsoft.Office.Interop.Excel.Range
        Dim isfirsttime As Boolean

        allareas = multiranges.Areas

        resultrangeAA = Nothing
        isfirsttime = True

        For Each aRangeAA In allareas
            If isfirsttime Then
                resultrangeAA = aRangeAA
                isfirsttime = False
            Else
                resultrangeAA = app.Union(resultrangeAA, aRangeAA) '各領域を結合した範囲を取得
            End If
        Next
        Return resultrangeAA
    End Function
#End Region

End Class
