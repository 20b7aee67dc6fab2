' Stand-in for Excel 2003: the XML Spreadsheet 2003 form of a range (Range.Value with
' xlRangeValueXMLSpreadsheet) and of a workbook file.

Namespace Global.Microsoft.Office.Interop.Excel

    Friend Module XmlSpreadsheet
        Public Const SS As String = "urn:schemas-microsoft-com:office:spreadsheet"
        Private Const XL As String = "urn:schemas-microsoft-com:office:excel"

        ''' <summary>Excel 2003's 56 colours, ColorIndex 1 to 56.</summary>
        Public ReadOnly Palette() As Integer = { _
            &H0, &HFFFFFF, &HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF, &HFFFF, &H800000, &H8000, &H80, &H808000, &H800080, &H8080, _
            &HC0C0C0, &H808080, &H9999FF, &H993366, &HFFFFCC, &HCCFFFF, &H660066, &HFF8080, &H66CC, &HCCCCFF, &H80, &HFF00FF, _
            &HFFFF00, &HFFFF, &H800080, &H800000, &H8080, &HFF, &HCCFF, &HCCFFFF, &HCCFFCC, &HFFFF99, &H99CCFF, &HFF99CC, &HCC99FF, _
            &HFFCC99, &H3366FF, &H33CCCC, &H99CC00, &HFFCC00, &HFF9900, &HFF6600, &H666699, &H969696, &H3366, &H339966, &H3300, _
            &H333300, &H993300, &H993366, &H333399, &H333333}

        Public Function NativePath(ByVal path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return path.Replace("\"c, "/"c)
            Return path
        End Function

        Private Function NewWorkbookDoc(ByRef root As XmlElement, ByRef styles As XmlElement) As XmlDocument
            Dim doc As New XmlDocument()
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", Nothing, Nothing))
            root = doc.CreateElement("Workbook", SS)
            root.SetAttribute("xmlns:ss", SS)
            doc.AppendChild(root)
            styles = doc.CreateElement("Styles", SS)
            root.AppendChild(styles)
            Return doc
        End Function

        Private Function Attr(ByVal el As XmlElement, ByVal name As String, ByVal v As Object) As XmlElement
            el.SetAttribute(name, SS, Convert.ToString(v, CultureInfo.InvariantCulture))
            Return el
        End Function

        ''' <summary>Writes the used cells of rc as a Worksheet element; positions count from rc's top-left.</summary>
        Private Sub AppendSheet(ByVal doc As XmlDocument, ByVal root As XmlElement, ByVal styles As XmlElement, ByVal ws As Worksheet, ByVal rc As Rect)
            ' Only cell values, formulas, merges and interior colour and pattern styles are
            ' written; column widths, fonts and number formats, which Excel writes, are left out.
            Dim sheetEl As XmlElement = Attr(doc.CreateElement("Worksheet", SS), "Name", ws.Name)
            root.AppendChild(sheetEl)
            Dim table As XmlElement = doc.CreateElement("Table", SS)
            Attr(table, "ExpandedColumnCount", rc.Cols)
            Attr(table, "ExpandedRowCount", rc.Rows)
            sheetEl.AppendChild(table)
            Dim store As CellStore = ws.Store
            Dim used As New SortedDictionary(Of Long, Rect)
            For Each p In store.StoredIn(rc)
                If Not p.Value.IsEmpty Then used(CLng(p.Key.R1) * 1000 + p.Key.C1) = p.Key
            Next
            For Each m In store.Merges
                Dim x As Rect
                If m.Intersect(rc, x) Then used(CLng(x.R1) * 1000 + x.C1) = x
            Next
            Dim lastRow As Integer = 0, lastEnd As Integer = 0
            Dim rowEl As XmlElement = Nothing
            For Each cellRect In used.Values
                Dim merge As Rect = store.MergeAt(cellRect.R1, cellRect.C1)
                If (merge.R1 <> cellRect.R1 OrElse merge.C1 <> cellRect.C1) AndAlso rc.Contains(merge.R1, merge.C1) Then Continue For
                Dim r As Integer = cellRect.R1 - rc.R1 + 1, c As Integer = cellRect.C1 - rc.C1 + 1
                If rowEl Is Nothing OrElse r <> lastRow Then
                    rowEl = doc.CreateElement("Row", SS)
                    If r <> lastRow + 1 Then Attr(rowEl, "Index", r)
                    table.AppendChild(rowEl)
                    lastRow = r : lastEnd = 0
                End If
                Dim cellEl As XmlElement = doc.CreateElement("Cell", SS)
                If c <> lastEnd + 1 Then Attr(cellEl, "Index", c)
                lastEnd = c
                Dim clipped As Rect
                merge.Intersect(rc, clipped)
                If clipped.Cols > 1 Then Attr(cellEl, "MergeAcross", clipped.Cols - 1) : lastEnd += clipped.Cols - 1
                If clipped.Rows > 1 Then Attr(cellEl, "MergeDown", clipped.Rows - 1)
                Dim cell As CellData = store.GetCell(cellRect.R1, cellRect.C1)
                If cell.ColorIndex <> Constants.xlNone Then Attr(cellEl, "StyleID", StyleId(doc, styles, cell))
                If cell.Formula IsNot Nothing Then
                    Attr(cellEl, "Formula", Formulas.ConvertRefs(cell.Formula, XlReferenceStyle.xlA1, XlReferenceStyle.xlR1C1, Nothing, cellRect.R1, cellRect.C1))
                End If
                If cell.Value IsNot Nothing Then
                    Dim data As XmlElement = doc.CreateElement("Data", SS)
                    If TypeOf cell.Value Is Double Then
                        Attr(data, "Type", "Number")
                    ElseIf TypeOf cell.Value Is Boolean Then
                        Attr(data, "Type", "Boolean")
                    Else
                        ' Any value that is neither Double nor Boolean goes out as String, where
                        ' Excel writes dates with Type DateTime.
                        Attr(data, "Type", "String")
                    End If
                    data.InnerText = If(TypeOf cell.Value Is Boolean, If(CBool(cell.Value), "1", "0"), Range.CellText(cell))
                    cellEl.AppendChild(data)
                End If
                rowEl.AppendChild(cellEl)
            Next
        End Sub

        Private Function StyleId(ByVal doc As XmlDocument, ByVal styles As XmlElement, ByVal cell As CellData) As String
            Dim id As String = "s" & (cell.ColorIndex + 5000) & "_" & (cell.Pattern + 5000)
            If styles.SelectSingleNode("*[@ss:ID='" & id & "']", Ns(doc)) Is Nothing Then
                Dim style As XmlElement = Attr(doc.CreateElement("Style", SS), "ID", id)
                Dim interior As XmlElement = doc.CreateElement("Interior", SS)
                If cell.ColorIndex >= 1 AndAlso cell.ColorIndex <= 56 Then Attr(interior, "Color", "#" & Palette(cell.ColorIndex - 1).ToString("X6"))
                Attr(interior, "Pattern", If(cell.Pattern = 1, "Solid", CStr(cell.Pattern)))
                style.AppendChild(interior)
                styles.AppendChild(style)
            End If
            Return id
        End Function

        Private Function Ns(ByVal doc As XmlDocument) As XmlNamespaceManager
            Dim m As New XmlNamespaceManager(doc.NameTable)
            m.AddNamespace("ss", SS)
            m.AddNamespace("x", XL)
            Return m
        End Function

        Public Function RangeXml(ByVal ws As Worksheet, ByVal rc As Rect) As String
            Dim root As XmlElement = Nothing, styles As XmlElement = Nothing
            Dim doc As XmlDocument = NewWorkbookDoc(root, styles)
            AppendSheet(doc, root, styles, ws, rc)
            Return doc.OuterXml
        End Function

        ''' <summary>Writes the first Worksheet of an XML Spreadsheet document from (top, left).</summary>
        Public Sub WriteXml(ByVal ws As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal xml As String)
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.LoadXml(xml)
            Dim sheetEl As XmlElement = DirectCast(doc.SelectSingleNode("/ss:Workbook/ss:Worksheet", Ns(doc)), XmlElement)
            If sheetEl IsNot Nothing Then WriteTable(ws, top, left, sheetEl, ReadStyles(doc))
        End Sub

        Private Function ReadStyles(ByVal doc As XmlDocument) As Dictionary(Of String, Integer())
            Dim result As New Dictionary(Of String, Integer())
            For Each style As XmlElement In doc.SelectNodes("/ss:Workbook/ss:Styles/ss:Style", Ns(doc))
                Dim interior As XmlElement = DirectCast(style.SelectSingleNode("ss:Interior", Ns(doc)), XmlElement)
                If interior Is Nothing Then Continue For
                Dim color As String = interior.GetAttribute("Color", SS), pattern As String = interior.GetAttribute("Pattern", SS)
                Dim index As Integer = Constants.xlNone
                If color.StartsWith("#") Then index = Array.IndexOf(Palette, Integer.Parse(color.Substring(1), NumberStyles.HexNumber)) + 1
                result(style.GetAttribute("ID", SS)) = {If(index > 0, index, Constants.xlNone), If(pattern = "Solid", 1, If(pattern = "", Constants.xlNone, CInt(pattern)))}
            Next
            Return result
        End Function

        Private Function IntAttr(ByVal el As XmlElement, ByVal name As String) As Integer
            Dim v As String = el.GetAttribute(name, SS)
            Return If(v = "", 0, Integer.Parse(v, CultureInfo.InvariantCulture))
        End Function

        Private Sub WriteTable(ByVal ws As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal sheetEl As XmlElement, ByVal styles As Dictionary(Of String, Integer()))
            Dim m As XmlNamespaceManager = Ns(sheetEl.OwnerDocument)
            Dim table As XmlElement = DirectCast(sheetEl.SelectSingleNode("ss:Table", m), XmlElement)
            If table Is Nothing Then Return
            Dim rows As Integer = IntAttr(table, "ExpandedRowCount"), cols As Integer = IntAttr(table, "ExpandedColumnCount")
            If rows > 0 AndAlso cols > 0 Then
                ws.Store.Clear(New Rect(top, left, Math.Min(Rect.MaxRow, top + rows - 1), Math.Min(Rect.MaxCol, left + cols - 1)))
            End If
            Dim r As Integer = 0
            For Each rowEl As XmlElement In table.SelectNodes("ss:Row", m)
                Dim ri As Integer = IntAttr(rowEl, "Index")
                r = If(ri > 0, ri, r + 1)
                Dim c As Integer = 0, lastEnd As Integer = 0
                For Each cellEl As XmlElement In rowEl.SelectNodes("ss:Cell", m)
                    Dim ci As Integer = IntAttr(cellEl, "Index")
                    c = If(ci > 0, ci, lastEnd + 1)
                    Dim across As Integer = IntAttr(cellEl, "MergeAcross"), down As Integer = IntAttr(cellEl, "MergeDown")
                    lastEnd = c + across
                    Dim sr As Integer = top + r - 1, sc As Integer = left + c - 1
                    Dim cell As New CellData
                    Dim formula As String = cellEl.GetAttribute("Formula", SS)
                    If formula <> "" Then cell.Formula = Formulas.ConvertRefs(formula, XlReferenceStyle.xlR1C1, XlReferenceStyle.xlA1, Nothing, sr, sc)
                    Dim data As XmlElement = DirectCast(cellEl.SelectSingleNode("ss:Data", m), XmlElement)
                    If data IsNot Nothing AndAlso cell.Formula Is Nothing Then
                        Select Case data.GetAttribute("Type", SS)
                            Case "Number" : cell.Value = Double.Parse(data.InnerText, CultureInfo.InvariantCulture)
                            Case "Boolean" : cell.Value = (data.InnerText = "1")
                            Case Else : cell.Value = data.InnerText
                        End Select
                    End If
                    Dim st() As Integer = Nothing
                    If styles.TryGetValue(cellEl.GetAttribute("StyleID", SS), st) Then cell.ColorIndex = st(0) : cell.Pattern = st(1)
                    ws.Store.PutCell(sr, sc, cell)
                    If across > 0 OrElse down > 0 Then
                        Dim mr As New Rect(sr, sc, sr + down, sc + across)
                        ws.Store.Merges.RemoveAll(Function(x)
                                                      Dim y As Rect
                                                      Return x.Intersect(mr, y)
                                                  End Function)
                        ws.Store.Merges.Add(mr)
                    End If
                Next
            Next
        End Sub

        ''' <summary>Writes all sheets of the workbook to an XML Spreadsheet 2003 file.</summary>
        Public Sub SaveWorkbook(ByVal wb As Workbook, ByVal path As String)
            Dim root As XmlElement = Nothing, styles As XmlElement = Nothing
            Dim doc As XmlDocument = NewWorkbookDoc(root, styles)
            Dim all As New Rect(1, 1, Rect.MaxRow, Rect.MaxCol)
            For Each ws In wb.SheetList
                AppendSheet(doc, root, styles, ws, all)
                If ws.ProtectContents Then
                    ' Sheet protection is the only WorksheetOptions entry written; Excel also
                    ' writes selection, pane and print settings there.
                    Dim opts As XmlElement = doc.CreateElement("WorksheetOptions", XL)
                    opts.AppendChild(doc.CreateElement("ProtectContents", XL)).InnerText = "True"
                    root.LastChild.AppendChild(opts)
                End If
            Next
            doc.Save(NativePath(path))
            wb.FullName = path
            wb.Name = IO.Path.GetFileName(NativePath(path))
        End Sub

        Public Function LoadWorkbook(ByVal app As Application, ByVal path As String) As Workbook
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.Load(NativePath(path))
            Dim wb As New Workbook(app, IO.Path.GetFileName(NativePath(path)))
            wb.FullName = path
            ' Column widths and any style beyond interior colour and pattern are not read back,
            ' unlike Excel.
            Dim styles = ReadStyles(doc)
            Dim m As XmlNamespaceManager = Ns(doc)
            For Each sheetEl As XmlElement In doc.SelectNodes("/ss:Workbook/ss:Worksheet", m)
                Dim ws As Worksheet = wb.AddSheet(sheetEl.GetAttribute("Name", SS), wb.SheetList.Count)
                WriteTable(ws, 1, 1, sheetEl, styles)
                ws.ProtectContents = sheetEl.SelectSingleNode("x:WorksheetOptions/x:ProtectContents[.='True']", m) IsNot Nothing
            Next
            Return wb
        End Function
    End Module
End Namespace
