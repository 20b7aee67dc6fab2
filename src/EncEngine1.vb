' Moves the formulas of cells that depend on a selected range onto a save sheet and then puts the
' worksheet back as it was. It also writes the formulas that reach outside a selection to an XML
' file, and loads a group block from XML onto the save sheet. makeDependentInfo drives the first
' path: it snapshots the dependent areas as XML spreadsheet text and collects direct, chained and
' indirect dependents with their formulas. It then cuts each direct dependent to column E of the
' save sheet and back again, writes a link formula in column D, and finally pastes the snapshots
' and the indirect formulas back. makeFormulaFile walks the selection's XML spreadsheet form row
' by row, using ss:Index to find each cell, and keeps only formulas whose precedents lie outside
' the selection. On the save sheet, columns D and E hold formula rows from row 2, and column F
' holds the group block.
Imports Microsoft.Office.Interop

Public Class EncEngine1
    ''' <summary>
    ''' Holds a position and two merge spans for one cell; every field starts at zero.
    ''' </summary>
    Private Class CellShiftInfo
        Sub New()
            MyBase.New()
            index = 0
            mergeAcross = 0
            mergeDown = 0
        End Sub
        Public index As Integer
        Public mergeAcross As Integer
        Public mergeDown As Integer
    End Class
    ''' <summary>
    ''' Pairs a cell address with that cell's formula text, so formulas can be written back by
    ''' address after cells have been cut and moved.
    ''' </summary>
    Private Class AddressFormula
        Sub New(ByVal padr As String, ByVal pfml As String)
            MyBase.New()
            address = padr
            formula = pfml
        End Sub
        Public address As String
        Public formula As String
    End Class
    ''' <summary>
    ''' Pairs an area address with the area's XML spreadsheet form, which carries the values,
    ''' formulas and formatting of the whole area.
    ''' </summary>
    Private Class AddressXml
        Sub New(ByVal padr As String, ByVal pxml As String)
            MyBase.New()
            address = padr
            xml = pxml
        End Sub
        ''' <summary>
        ''' Reads the address and the XML spreadsheet value when it is constructed, so later edits
        ''' to the range do not change the stored text.
        ''' </summary>
        Sub New(ByRef prange As Excel.Range)
            address = prange.Address
            xml = prange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet)
        End Sub
        Public address As String
        Public xml As String
    End Class
    '-----------------------------------------
    ' 依存先情報をセットする
    ' 外部依存のデータを退避する
    ' * 実際の参照先を結合セルのアドレスへ置き換える
    ' * 置き換えの際に式も削除する
    '-----------------------------------------
    Public Sub makeDependentInfo(ByVal selrange As Excel.Range, ByRef actSheet As Excel.Worksheet, ByRef saveSheet As Excel.Worksheet)
        Try
            Dim fapp As Excel.Application = Globals.ThisAddIn.Application
            Dim ssht_name As String = actSheet.Name
            Dim dsht_name As String = saveSheet.Name
            Dim seladdress As String = selrange.Address
            Dim deprange As Excel.Range
            ' DirectDependents raises an error when the selection has no dependents, so that
            ' error, like an empty result, ends the method with nothing changed.
            Try
                deprange = selrange.DirectDependents
                If deprange Is Nothing Then Exit Sub
                If deprange.Areas Is Nothing Then Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
            '退避用XMLを作成する
            Dim addressXmlColl As Collection
            ' Snapshots are taken before any cut so that each dependent area can be pasted back
            ' exactly at the end.
            addressXmlColl = makeSaveAddressXml(selrange, deprange)
            ' Dependents follows chains to any depth; getIndirectDependents keeps only the cells
            ' that are not direct dependents, together with their current formulas.
            Dim alldeprange As Excel.Range = selrange.Dependents
            Dim indirectColl As Collection
            indirectColl = getIndirectDependents(deprange, alldeprange)
            Dim deprange1 As Excel.Range
            Dim depcoll1 As Collection
            Dim depcoll2 As Collection
            ' depcoll1 holds one merge area per direct dependent outside the selection; depcoll2
            ' holds the formulas of those members that in turn depend on another member, captured
            ' before any cut.
            depcoll1 = makeDirectDependentsColl(selrange, deprange)
            depcoll2 = makeDirectAndIndirectDependentsColl(depcoll1)
            Dim depAddress As String
            Dim depFormula As String
            Dim cnt As Integer
            cnt = 0
            Dim rcnt As Integer
            ' Save-sheet rows start at 2 because row 1 carries the headers.
            rcnt = 2
            Dim caddr As String
            cnt = 0
            For Each fco As AddressFormula In depcoll2
                depAddress = fco.address
                depFormula = fco.formula
                cnt += 1
            Next
            '退避シートのフォーマット作成
            If depcoll1.Count > 0 Then
                saveSheet.Range("D1").Value = "FormuraCell"
                saveSheet.Range("E1").Value = "Expression"
            End If
            For Each deprange1 In depcoll1
                depAddress = deprange1.Address
                ' Cutting an earlier member makes Excel re-point formulas that referred to it, so
                ' members that depend on other members first get their captured formula back. The
                ' cut then moves the original references.
                If depcoll2.Contains(depAddress) Then
                    Dim fco As AddressFormula
                    fco = depcoll2.Item(depAddress)
                    depFormula = fco.formula
                    deprange1.Formula = depFormula
                End If
                caddr = "E" & rcnt.ToString
                Dim srange As Excel.Range = saveSheet.Range(caddr)
                ' Cut moves the whole cell into column E of the save sheet; the formula read there
                ' afterwards becomes the saved expression.
                deprange1.Cut(srange)
                Dim tsrange As Excel.Range = saveSheet.Range(caddr)
                Dim cutFormula As String = tsrange.Formula
                Dim dsrange As Excel.Range = tsrange.MergeArea
                '元に戻す
                Dim wdeprange As Excel.Range = actSheet.Range(depAddress)
                ' The merge area is cut back to its original address so the active sheet keeps its
                ' cell, and formulas that followed the first move follow it back.
                dsrange.Cut(wdeprange)
                Dim xsrange As Excel.Range = saveSheet.Range(caddr)
                ' The cut back leaves the E cell empty, so the formula text read before it is
                ' written there again.
                xsrange.Formula = cutFormula
                '参照式用セルの作成
                Dim linkaddress As String = "D" & rcnt.ToString
                ' Column D on the same row links to the top-left cell of the original area, with
                ' the sheet name quoted. Example: sheet Data with area $B$3:$C$3 gives
                ' ='Data'!$B$3.
                Dim linkformula As String = "=" & "'" & ssht_name & "'" & "!" & wdeprange.Cells(1, 1).Address
                Dim linkrange As Excel.Range = saveSheet.Range(linkaddress)
                linkrange.Formula = linkformula
                rcnt += 1
            Next
            '退避用XMLの貼り付け
            Dim addressxmlco As AddressXml
            Dim selxml As String
            ' Pasting the XML snapshots restores the values, formulas and formatting of each saved
            ' area over whatever the cuts left.
            For Each addressxmlco In addressXmlColl
                selAddress = addressxmlco.address
                selxml = addressxmlco.xml
                Dim srange As Excel.Range
                srange = actSheet.Range(selAddress)
                srange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = selxml
            Next
            '削除した式の復活
            For Each afo As AddressFormula In indirectColl
                selAddress = afo.address
                selxml = afo.formula
                Dim srange As Excel.Range
                srange = actSheet.Range(selAddress)
                srange.Formula = selxml
            Next
        Catch ex As Exception
            ' Wraps any failure with a method tag and keeps the original as the inner exception.
            Throw New Exception(ex.Message + ":EncEngine1.addFormulaLink", ex)
        End Try
    End Sub
    '-----------------------------------------
    ' 複数範囲と範囲の一致を判定する
    '-----------------------------------------
    Public Function isIncludeMultiRange(ByRef deprange As Excel.Range, ByRef multirange As Excel.Range) As Boolean
        ' Returns True as soon as Module1.isIncludeRange accepts one area of multirange together
        ' with deprange; returns False for Nothing or when no area matches.
        If multirange Is Nothing Then Return (False)
        Dim multirangeareas As Excel.Areas
        multirangeareas = multirange.Areas
        If multirangeareas Is Nothing Then Return (False)
        Dim singlerange As Excel.Range
        Dim ans As Boolean
        For Each singlerange In multirangeareas
            ans = Module1.isIncludeRange(singlerange, deprange)
            If ans Then Return (True)
        Next
        Return (False)
    End Function
    '---------------------------------------------
    '第１依存セル範囲からアドレスをキーとするコレクション
    '選択範囲のセルは含まれない
    '---------------------------------------------
    Private Function makeDirectDependentsColl(ByRef selrange As Excel.Range, ByRef deplrange As Excel.Range) As Collection
        ' Keys are merge-area addresses, so a merged block reached through several of its cells is
        ' stored once, as the whole merge area. Cells for which Module1.isIncludeRange(selrange,
        ' cell) is True are skipped. Example: merged dependents $B$2:$C$2 give one entry,
        ' "$B$2:$C$2".
        Dim retcollg As New Collection
        Try
            Dim deprngaddrg As String
            Dim deprnga As String
            Dim depmrngg As Excel.Range
            Dim ansflagg As Boolean
            For Each depmrng As Excel.Range In deplrange.Areas
                deprngaddrg = depmrng.Address
                ' For Each over an area visits it one cell at a time.
                For Each seldeprng As Excel.Range In depmrng
                    ansflagg = Module1.isIncludeRange(selrange, seldeprng)
                    If ansflagg Then Continue For
                    depmrngg = seldeprng.MergeArea
                    deprnga = depmrngg.Address
                    If Not (retcollg.Contains(deprnga)) Then retcollg.Add(depmrngg, deprnga)
                Next
            Next
            makeDirectDependentsColl = retcollg
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.makeDirectDependentsColl", ex)
        End Try
    End Function
    '---------------------------------------------
    '直接、間接依存のコレクションを作成する
    '---------------------------------------------
    Private Function makeDirectAndIndirectDependentsColl(ByRef dcoll1 As Collection) As Collection
        ' For each member, checks its direct dependents and records those that are also members,
        ' keyed by merge-area address with the formula of the first cell reached. Example: members
        ' $B$1 and $C$1, where C1 is =B1*2, give the entry $C$1 with "=B1*2".
        Dim retcollg As New Collection
        Try
            Dim drnga As String
            For Each drng As Excel.Range In dcoll1
                ' DirectDependents raises an error when a member has none; the empty Catch skips
                ' that member and lets the loop go on.
                Try

                    Dim ddrng As Excel.Range = drng.DirectDependents
                    Dim ddrngaddr As String = ddrng.Address
                    For Each ddmrng As Excel.Range In ddrng.Areas
                        Dim ddmrngaddr As String = ddmrng.Address
                        For Each sddrng As Excel.Range In ddmrng
                            drnga = sddrng.MergeArea.Address
                            ' The first entry wins: a merge area met again through another member
                            ' is not added twice, which would raise on the duplicate key.
                            If dcoll1.Contains(drnga) AndAlso Not retcollg.Contains(drnga) Then
                                Dim frm As String = sddrng.Formula
                                Dim fmco As New AddressFormula(drnga, frm)
                                retcollg.Add(fmco, drnga)
                            End If
                        Next
                    Next
                Catch ex As Exception

                End Try
            Next
            makeDirectAndIndirectDependentsColl = retcollg
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.makeDirectAndIndirectDependentsColl", ex)
        End Try
    End Function

    Public Sub copyFormulaInfo(ByRef sourceSheet As Excel.Worksheet, ByRef saveSheet As Excel.Worksheet)
        Try
            ' An empty D1 reads as Nothing, so a sheet without the header copies nothing.
            Dim header As String = sourceSheet.Range("D1").Value
            If header Is Nothing Then Exit Sub
            If header.Length = 0 Then Exit Sub
            ' Whole columns D:E are copied, so the destination's D:E is replaced entirely,
            ' including rows below the source data.
            Dim srcrange As Excel.Range = sourceSheet.Range("D:E")
            Dim dstrange As Excel.Range = saveSheet.Range("D:E")
            srcrange.Copy(dstrange)
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.copyFormulaInfo", ex)
        End Try
    End Sub
    '退避用XMLを作成する
    Private Function makeSaveAddressXml(ByRef selrange As Excel.Range, ByRef deprange As Excel.Range) As Collection
        ' Makes one snapshot per area, not per cell, and leaves out areas that
        ' Module1.isIncludeRange treats as included in the selection.
        Dim retcoll As New Collection
        Try
            Dim depaddr As String = deprange.Address
            Dim addressxmlco As AddressXml
            Dim selrangeaddress As String
            Dim ansflag As Boolean
            For Each deptgtrange As Excel.Range In deprange.Areas
                selrangeaddress = deptgtrange.Address
                ansflag = Module1.isIncludeRange(selrange, deptgtrange)
                If Not (ansflag) Then
                    addressxmlco = New AddressXml(deptgtrange)
                    ' The collection has no keys, so snapshots are pasted back in area order.
                    retcoll.Add(addressxmlco)
                End If
            Next
            makeSaveAddressXml = retcoll
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.makeSaveAddressXml", ex)
        End Try
    End Function
    '-----------------------------------------
    ' 間接依存セルを取得する
    ' 依存式は一部セルは間接的な参照となる
    '-----------------------------------------
    Private Function getIndirectDependents(ByVal deprange As Excel.Range, ByVal alldeprange As Excel.Range) As Collection
        ' Builds address-to-formula pairs for every dependent cell, then removes each direct
        ' dependent, which leaves only cells reached through a chain. Example: A1 selected, B1
        ' =A1, C1 =B1; all dependents are B1 and C1, the direct one is B1, so the result is $C$1
        ' with "=B1".
        Dim retcoll As New Collection
        Try
            Dim alldepaddress As String = alldeprange.Address
            Dim depaddress As String = deprange.Address
            Dim depformula As String
            Dim daddress As String
            ' Iterates single cells, so keys are single-cell addresses such as $C$1, even inside
            ' merged blocks.
            For Each adeparea As Excel.Range In alldeprange
                daddress = adeparea.Address
                depformula = adeparea.Formula
                Dim dfmco As New AddressFormula(daddress, depformula)
                retcoll.Add(dfmco, daddress)
            Next
            ' Keys match because both loops use the same single-cell absolute address form.
            For Each ldeparea As Excel.Range In deprange
                daddress = ldeparea.Address
                If retcoll.Contains(daddress) Then
                    retcoll.Remove(daddress)
                End If
            Next
            Dim cnt As Integer = 0
            For Each afco As AddressFormula In retcoll
                daddress = afco.address
                depformula = afco.formula
                cnt += 1
            Next
            getIndirectDependents = retcoll
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.getIndirectDependents", ex)
        End Try
    End Function
    '-----------------------------------------
    ' 2つの範囲との位置関係を元にして、相対参照をする
    '-----------------------------------------
    Private Function offsetRange(ByVal fromRange As Excel.Range, ByVal basePnt As Excel.Range) As String
        ' Rewrites fromRange's address with ConvertFormula twice: first as relative to its own
        ' top-left cell, then read as R1C1 and made absolute A1 against basePnt. The "=" added for
        ' ConvertFormula is dropped from the result.
        Try
            Dim xapp As Excel.Application = Globals.ThisAddIn.Application
            Dim ffrom As String = "=" & fromRange.Address
            Dim tmp1, tmp2 As String
            Dim fromStartRange As Excel.Range = fromRange.Cells(1, 1)
            tmp1 = xapp.ConvertFormula(ffrom, Excel.XlReferenceStyle.xlA1, , Excel.XlReferenceType.xlRelative, fromStartRange)
            tmp2 = xapp.ConvertFormula(tmp1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceType.xlAbsolute, basePnt)
            offsetRange = tmp2.Substring(1)
        Catch ex As Exception
            Throw New Exception(ex.Message + ":EncEngine1.offsetRange", ex)
        End Try
    End Function
    Public Sub test1()
        ' Copies the active window's selection and pastes it as links into the second worksheet,
        ' at that sheet's current selection; errors are shown in a message box instead of being
        ' passed to the caller.
        Try
            Dim xapp As Excel.Application = Globals.ThisAddIn.Application
            Dim xshts As Excel.Sheets = Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets
            Dim srcSheet As Excel.Worksheet = Globals.ThisAddIn.Application.ActiveWorkbook.ActiveSheet
            Dim tgtSheet As Excel.Worksheet = xshts.Item(2)
            Dim xwin As Excel.Window = Globals.ThisAddIn.Application.ActiveWindow
            Dim srcRange As Excel.Range = xwin.RangeSelection
            If srcRange Is Nothing Then Exit Sub
            srcRange.Copy()
            tgtSheet.Paste(, True)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    '-----------------------------------------
    ' 数式を抽出したファイルを作成する
    '-----------------------------------------
    Public Sub makeFormulaFile(ByRef selrange As Excel.Range, ByVal fmFilePath As String)
        Try
            ' The old file is removed first, and the error for a missing file is ignored, so an
            ' earlier file never survives a run that writes nothing.
            Try
                Kill(fmFilePath)
            Catch ex As Exception
            End Try
            Dim fmlaflag As Boolean
            Dim fmlaf As Object = selrange.HasFormula
            fmlaflag = False
            ' HasFormula gives True, False or Null for a mixed range. Null and Nothing count as
            ' having formulas, so only a range with no formulas at all skips extraction. Example:
            ' A1 =1+1 with A2 5 gives Null, and extraction runs.
            If fmlaf Is Nothing OrElse IsDBNull(fmlaf) Then fmlaflag = True Else fmlaflag = fmlaf
            If fmlaflag Then makeFormulaInfo(selrange, fmFilePath)
        Catch ex As Exception
            Throw New Exception(ex.Message + ":makeFormulaFile", ex)
        End Try
    End Sub
    '-----------------------------------------
    ' 数式情報を抽出する
    '-----------------------------------------
    Private Sub makeFormulaInfo(ByRef selrange As Excel.Range, ByVal fmFilePath As String)
        Try
            ' Output layout: a formulaList element holding one formulaUnit per formula, each with
            ' an address and a formula child.
            Dim xdoc As New System.Xml.XmlDocument
            Dim xform As String = "version='1.0'"
            Dim xpi As System.Xml.XmlProcessingInstruction
            xpi = xdoc.CreateProcessingInstruction("xml", xform)
            Dim root As System.Xml.XmlNode
            ' The declaration goes in first; root then refers to it, so the list element is placed
            ' right after it.
            root = xdoc.InsertBefore(xpi, xdoc.ChildNodes.Item(0))
            Dim areaNode As System.Xml.XmlElement
            'エリアの基本情報
            areaNode = xdoc.CreateElement("sgl:formulaList", "http://maker.example/seagull")
            xdoc.InsertAfter(areaNode, root)
            '名前空間が設定されているので、以下の設定を行う
            areaNode.SetAttribute("xmlns:sgl", "http://maker.example/seagull")
            Dim selrangexmlstring As String
            ' The XML spreadsheet form lists only rows and cells that have content; ss:Index marks
            ' the position after a gap.
            selrangexmlstring = selrange.Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet)
            Dim selxmldoc As New System.Xml.XmlDocument
            selxmldoc.LoadXml(selrangexmlstring)
            Dim nsmgr As New System.Xml.XmlNamespaceManager(selxmldoc.NameTable)
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
            Dim rowNode As System.Xml.XmlNode, rowNodeList As System.Xml.XmlNodeList
            Dim cellNode As System.Xml.XmlNode, cellNodeList As System.Xml.XmlNodeList
            Dim worksheetNode As System.Xml.XmlNode
            worksheetNode = selxmldoc.SelectSingleNode("/ss:Workbook/ss:Worksheet", nsmgr)
            If worksheetNode Is Nothing Then Exit Sub
            rowNodeList = worksheetNode.SelectNodes("//ss:Row", nsmgr)
            If rowNodeList Is Nothing Then Exit Sub
            Dim rowCount As Integer
            rowCount = rowNodeList.Count
            If rowCount = 0 Then Exit Sub
            Dim cellIndex, rowIndex As Integer
            Dim saveCellInfo As New Collection
            Dim saveRowInfo As New Collection
            Dim rcnt As Integer
            Dim fmcnt As Integer
            Dim tmpAddress As String
            Dim cellInfov As Object
            rcnt = 0
            Dim rinfo As New RangeAddressInfo(selrange)
            fmcnt = 0
            rowIndex = 0
            For index As Integer = 0 To rowCount - 1
                rowNode = rowNodeList.Item(index)
                ' An ss:Index value is the 1-based row within the selection; without it the row
                ' follows the previous one. Example: a first row with no index, then Index=4,
                ' gives rows 1 and 4.
                cellIndex = getAttributeIndex(rowNode, nsmgr)
                If cellIndex = 0 Then
                    rowIndex = rowIndex + 1
                Else
                    rowIndex = cellIndex
                End If
                cellNodeList = rowNode.SelectNodes("ss:Cell", nsmgr)
                If cellNodeList Is Nothing Then Continue For
                Dim cellcount As Integer
                cellcount = cellNodeList.Count
                If cellcount = 0 Then Continue For
                Dim cellj As Integer
                cellj = 0
                ' The same position rule applies to cells; cellj restarts at 0 on each row.
                For m As Integer = 0 To cellcount - 1
                    cellNode = cellNodeList.Item(m)
                    cellIndex = getAttributeIndex(cellNode, nsmgr)
                    If cellIndex = 0 Then
                        cellj = cellj + 1
                    Else
                        cellj = cellIndex
                    End If
                    ' Cells(rowIndex, cellj) is relative to the selection's top-left cell,
                    ' matching the positions in the XML.
                    Dim targetCell As Excel.Range = selrange.Cells(rowIndex, cellj)
                    tmpAddress = targetCell.Address
                    Dim hasformula As Boolean
                    cellInfov = targetCell.HasFormula
                    If cellInfov Is Nothing Then Continue For
                    hasformula = cellInfov
                    If Not (hasformula) Then Continue For
                    ' Cells whose precedents all lie inside the selection, or whose precedents
                    ' cannot be read, are left out; only formulas reaching outside it are
                    ' recorded.
                    Dim ansflg As Boolean = checkIncludePrecedents(selrange, targetCell)
                    If ansflg Then Continue For

                    Dim formula As String = targetCell.Formula
                    Dim formulaUnit As System.Xml.XmlNode
                    Dim formulaAddress As System.Xml.XmlNode
                    Dim formulaText As System.Xml.XmlNode
                    formulaUnit = xdoc.CreateElement("sgl:formulaUnit", "http://maker.example/seagull")
                    formulaAddress = xdoc.CreateElement("sgl:address", "http://maker.example/seagull")
                    formulaAddress.InnerText = targetCell.Address
                    formulaText = xdoc.CreateElement("sgl:formula", "http://maker.example/seagull")
                    formulaText.InnerText = formula
                    formulaUnit.AppendChild(formulaAddress)
                    formulaUnit.AppendChild(formulaText)
                    areaNode.AppendChild(formulaUnit)
                    fmcnt = fmcnt + 1
                Next
            Next
            ' The file is written only when at least one formula was recorded.
            If fmcnt > 0 Then
                xdoc.Save(fmFilePath)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message + ":makeFormulaInfo", ex)
        End Try
    End Sub
    '-----------------------------------------------------------
    '先頭に「=」が付与されていない数式から先頭のシート名を除去する
    '-----------------------------------------------------------
    Private Function removeSheetFromFormula(ByVal fstr As String) As String
        ' Keeps the text after the first "!" and puts "=" in front of it. Example: for
        ' "Sheet1!A1+1" the "!" is at 7 and the length is 11, which gives "A1+1" and then "=A1+1".
        ' Without "!" the input comes back unchanged, with no "=" added.
        Dim ekword As String = "!"
        Dim fml2 As String
        Dim ivl As Integer = InStr(1, fstr, ekword, vbTextCompare)
        If ivl = 0 Then Return (fstr)
        Dim revlen As Integer = Len(fstr) - ivl
        fml2 = Right(fstr, revlen)
        fml2 = "=" + fml2
        Return (fml2)
    End Function

    Private Function checkIncludePrecedents(ByRef selrange As Excel.Range, ByRef tarrange As Excel.Range) As Boolean
        ' Returns True when every precedent area lies wholly within selrange, that is, when the
        ' intersection's address equals the area's address. Example: selection $A$1:$C$3 and
        ' target =A1+D1; D1 does not overlap, so the result is False.
        Try
            Dim interngAddress, tarAddress As String
            Dim internrangec, deprange As Excel.Range
            Dim deparea As Excel.Range = tarrange.DirectPrecedents
            ' DirectPrecedents raises an error when the target has none; that lands in the Catch,
            ' which also returns True.
            If deparea Is Nothing Then
                Return (True)
            End If
            If deparea.Areas Is Nothing Then
                Return (True)
            End If
            Dim xapp As Excel.Application = Globals.ThisAddIn.Application
            For Each deprange In deparea.Areas
                internrangec = xapp.Intersect(selrange, deprange)
                ' Intersect gives Nothing when there is no overlap; a partial overlap gives a
                ' smaller address and also returns False.
                If internrangec Is Nothing Then Return (False)
                tarAddress = deprange.Address
                interngAddress = internrangec.Address
                If Not (tarAddress.Equals(interngAddress)) Then Return (False)
            Next
            Return (True)
        Catch ex As Exception
            Return (True)
        End Try

    End Function

    Private Function getAttributeIndex(ByRef node As System.Xml.XmlNode, ByRef nsmgr As System.Xml.XmlNamespaceManager) As Integer
        Try
            Dim cellinfo As New CellShiftInfo
            Dim ansInt As Integer
            ansInt = 0
            ' Returns ss:Index as an integer, or 0 when it is absent, which callers read as "next
            ' position"; a non-numeric index raises the wrapped error.
            Dim atrnode As System.Xml.XmlNode = node.SelectSingleNode("@ss:Index", nsmgr)
            If Not (atrnode Is Nothing) Then
                ansInt = Int32.Parse(atrnode.Value)
            End If
            getAttributeIndex = ansInt
        Catch ex As Exception
            Throw New Exception(ex.Message + ":getAttributeIndex", ex)
        End Try

    End Function
    Public Sub loadPsGroup(ByVal xmlPath As String, ByRef saveSheet As Excel.Worksheet)
        Try
            ' A missing file leaves the save sheet untouched.
            If Not (My.Computer.FileSystem.FileExists(xmlPath)) Then Exit Sub
            Dim psGroupDoc As New System.Xml.XmlDocument
            ' With no resolver the loader does not fetch external DTDs or entities.
            psGroupDoc.XmlResolver = Nothing
            psGroupDoc.Load(xmlPath)
            Dim nsmgr As New System.Xml.XmlNamespaceManager(psGroupDoc.NameTable)
            nsmgr.AddNamespace("sgl", "http://maker.example/seagull")
            nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
            Dim groupNameNode As System.Xml.XmlNode
            Dim memberNumNode As System.Xml.XmlNode
            Dim worksheetNode As System.Xml.XmlNode
            ' Expects a personalGroupSheet root with groupName, memberNum and an embedded
            ' ss:Workbook. If any of these is missing, the InnerText access below raises an error,
            ' which is wrapped.
            groupNameNode = psGroupDoc.SelectSingleNode("/sgl:personalGroupSheet/sgl:groupName", nsmgr)
            memberNumNode = psGroupDoc.SelectSingleNode("/sgl:personalGroupSheet/sgl:memberNum", nsmgr)
            worksheetNode = psGroupDoc.SelectSingleNode("/sgl:personalGroupSheet/ss:Workbook", nsmgr)
            saveSheet.Range("F1").Value = "PersonalGroup"
            saveSheet.Range("F2").Value = groupNameNode.InnerText
            saveSheet.Range("F3").Value = memberNumNode.InnerText
            Dim memberNum As Integer
            memberNum = CType(memberNumNode.InnerText, Integer)
            Dim savePsGroupRange As String = "F4"
            ' The target spans one row per member starting at F4: memberNum 3 gives rows 4 to 6,
            ' so F4:F6. A value of 1 or less, including 0 or a negative number, keeps F4.
            If memberNum > 1 Then
                Dim rowNumItr As Integer = memberNum + 3
                savePsGroupRange = "F4:F" & rowNumItr
            ElseIf memberNum = 1 Then
                savePsGroupRange = "F4"
            End If
            Dim workBookDoc As New System.Xml.XmlDocument
            ' The embedded Workbook element is copied into its own document and given an XML
            ' declaration so it can be assigned as an XML spreadsheet value.
            workBookDoc.LoadXml(worksheetNode.OuterXml)
            Dim workBookXmlPi As System.Xml.XmlProcessingInstruction
            workBookXmlPi = workBookDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='Shift_JIS'")
            Dim workBookRoot As System.Xml.XmlNode
            workBookRoot = workBookDoc.InsertBefore(workBookXmlPi, workBookDoc.ChildNodes.Item(0))
            saveSheet.Range(savePsGroupRange).Value(Excel.XlRangeValueDataType.xlRangeValueXMLSpreadsheet) = workBookDoc.OuterXml

            psGroupDoc = Nothing
            workBookDoc = Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message + ":loadPsGroup", ex)
        End Try
    End Sub

End Class
