' Stand-in for Excel 2003's Range, Areas and Interior: the members the add-in calls.

Namespace Global.Microsoft.Office.Interop.Excel

    Public Class Range
        Inherits ExcelObject
        Implements IEnumerable
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly AreaList As List(Of Rect)

        Friend Sub New(ByVal ws As Worksheet, ByVal areas As List(Of Rect))
            Sheet = ws
            AreaList = New List(Of Rect)(areas)
        End Sub
        Friend Sub New(ByVal ws As Worksheet, ByVal rc As Rect)
            Me.New(ws, New List(Of Rect) From {rc})
        End Sub

        Private ReadOnly Property First() As Rect
            Get
                Return AreaList(0)
            End Get
        End Property
        Private ReadOnly Property Store() As CellStore
            Get
                Return Sheet.Store
            End Get
        End Property

        Public ReadOnly Property Worksheet() As Worksheet
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property Application() As Application
            Get
                Return Sheet.Application
            End Get
        End Property

        ''' <summary>"$B$2:$C$4", areas joined by ","; R1C1 style gives "R2C2:R4C3".</summary>
        Public ReadOnly Property Address(Optional ByVal RowAbsolute As Boolean = True, Optional ByVal ColumnAbsolute As Boolean = True, _
                                         Optional ByVal ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1, _
                                         Optional ByVal External As Object = Nothing, Optional ByVal RelativeTo As Object = Nothing) As String
            Get
                ' RowAbsolute and ColumnAbsolute shape only the A1 form, and External and
                ' RelativeTo are not used in this stub, unlike Excel, which writes relative R1C1
                ' offsets against RelativeTo and adds the book and sheet names when External is
                ' True.
                Return String.Join(",", AreaList.Select(Function(a) If(ReferenceStyle = XlReferenceStyle.xlR1C1, FormatR1C1(a), FormatA1(a, RowAbsolute, ColumnAbsolute))))
            End Get
        End Property


        ''' <summary>What typing the value into a cell gives: "=…" a formula, numeric text a number.</summary>
        Private Shared Sub Enter(ByVal cell As CellData, ByVal value As Object)
            cell.Formula = Nothing
            cell.Value = Nothing
            If TypeOf value Is String Then
                Dim s As String = CStr(value)
                Dim d As Double
                If s.Length > 1 AndAlso s.StartsWith("=") Then
                    cell.Formula = s
                ElseIf Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    cell.Value = d
                ElseIf s.Length > 0 Then
                    cell.Value = s
                End If
            ElseIf TypeOf value Is Boolean OrElse value Is Nothing Then
                cell.Value = value
            ElseIf TypeOf value Is Date Then
                ' Dates are kept as serial numbers, so Value later gives back a Double in this
                ' stub, unlike Excel, which returns a Date from Value for a date entered this way.
                cell.Value = CDate(value).ToOADate()
            Else
                cell.Value = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            End If
        End Sub

        ''' <summary>Writes every cell; a formula's relative references follow each cell, as in Excel.</summary>
        Private Sub EnterAll(ByVal value As Object)
            If TypeOf value Is String AndAlso CStr(value).StartsWith("=") AndAlso CStr(value).Length > 1 Then
                Dim top As Rect = First
                For Each a In AreaList
                    For r As Integer = a.R1 To a.R2
                        For c As Integer = a.C1 To a.C2
                            Enter(Store.EditCell(r, c), Formulas.ShiftRelative(CStr(value), r - top.R1, c - top.C1))
                        Next
                    Next
                Next
            Else
                For Each a In AreaList
                    Store.Apply(a, Sub(cd) Enter(cd, value))
                Next
            End If
            Sheet.Application.Changed()
        End Sub

        ''' <summary>The top-left cell's value (Nothing when empty or a formula), or with
        ''' xlRangeValueXMLSpreadsheet the XML Spreadsheet 2003 text of the range.</summary>
        Public Property Value(Optional ByVal RangeValueDataType As Object = Nothing) As Object
            Get
                If IsXml(RangeValueDataType) Then Return XmlSpreadsheet.RangeXml(Sheet, First)
                ' Only the top-left cell is read, and a formula cell gives Nothing in this stub,
                ' unlike Excel, which returns a two-dimensional array for a multi-cell range and
                ' the calculated result for a formula.
                Return Store.GetCell(First.R1, First.C1).Value
            End Get
            Set(ByVal v As Object)
                If IsXml(RangeValueDataType) Then
                    XmlSpreadsheet.WriteXml(Sheet, First.R1, First.C1, CStr(v))
                    Sheet.Application.Changed()
                Else
                    EnterAll(v)
                End If
            End Set
        End Property

        Private Shared Function IsXml(ByVal kind As Object) As Boolean
            Return Given(kind) AndAlso CInt(kind) = XlRangeValueDataType.xlRangeValueXMLSpreadsheet
        End Function

        Friend Shared Function CellText(ByVal cell As CellData) As String
            If cell.Formula IsNot Nothing Then Return cell.Formula
            If cell.Value Is Nothing Then Return ""
            If TypeOf cell.Value Is Boolean Then Return If(CBool(cell.Value), "TRUE", "FALSE")
            If TypeOf cell.Value Is Double Then Return CDbl(cell.Value).ToString("R", CultureInfo.InvariantCulture)
            Return CStr(cell.Value)
        End Function

        ''' <summary>The top-left cell's formula, or its value as text.</summary>
        Public Property Formula() As Object
            Get
                ' Only the top-left cell is read in this stub, unlike Excel, which returns an
                ' array of formulas for a multi-cell range.
                Return CellText(Store.GetCell(First.R1, First.C1))
            End Get
            Set(ByVal v As Object)
                EnterAll(v)
            End Set
        End Property

        ''' <summary>True when every cell holds a formula, False when none does, Nothing when mixed.</summary>
        Public ReadOnly Property HasFormula() As Object
            Get
                Dim total As Long = 0, withFormula As Long = 0
                For Each a In AreaList
                    total += a.CellCount
                    withFormula += Store.StoredIn(a).LongCount(Function(p) p.Value.Formula IsNot Nothing)
                Next
                If withFormula = 0 Then Return False
                If withFormula = total Then Return True
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property MergeArea() As Range
            Get
                Return New Range(Sheet, Store.MergeAt(First.R1, First.C1))
            End Get
        End Property

        ''' <summary>True when the range lies in merged cells, False when it touches none, Nothing when mixed.</summary>
        Public ReadOnly Property MergeCells() As Object
            Get
                Dim inside As Boolean = Store.Merges.Exists(Function(m) m.Contains(First))
                If inside Then Return True
                Dim touches As Boolean = Store.Merges.Exists(Function(m)
                                                                 Dim x As Rect
                                                                 Return m.Intersect(First, x)
                                                             End Function)
                If touches Then Return Nothing
                Return False
            End Get
        End Property

        Public ReadOnly Property Cells() As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Cells(row, column) counted from the first area's top-left cell, or Cells(n).</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Get
                Dim r, c As Integer
                If Given(ColumnIndex) Then
                    r = First.R1 + CInt(RowIndex) - 1 : c = First.C1 + CInt(ColumnIndex) - 1
                Else
                    Dim n As Integer = CInt(RowIndex) - 1
                    r = First.R1 + n \ First.Cols : c = First.C1 + n Mod First.Cols
                End If
                Return New Range(Sheet, New Rect(r, c, r, c))
            End Get
        End Property

        Public ReadOnly Property Areas() As Areas
            Get
                Return New Areas(AreaList.Select(Function(a) New Range(Sheet, a)).ToList())
            End Get
        End Property

        Public ReadOnly Property Interior() As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public Property Locked() As Object
            Get
                ' The top-left cell alone answers here, unlike Excel, which returns Null when the
                ' range mixes locked and unlocked cells.
                Return Store.GetCell(First.R1, First.C1).Locked
            End Get
            Set(ByVal v As Object)
                For Each a In AreaList
                    Store.Apply(a, Sub(cd) cd.Locked = CBool(v))
                Next
            End Set
        End Property

        Public Property ColumnWidth() As Object
            Get
                ' A fixed 8.43 stands for any column without a set width, and only the first
                ' column is read, unlike Excel, which uses the sheet's standard width and returns
                ' Null when the columns differ.
                Dim w As Double = 8.43
                Sheet.ColumnWidths.TryGetValue(First.C1, w)
                Return w
            End Get
            Set(ByVal v As Object)
                For Each a In AreaList
                    For c As Integer = a.C1 To a.C2
                        Sheet.ColumnWidths(c) = CDbl(v)
                    Next
                Next
            End Set
        End Property

        Public Function Offset(Optional ByVal RowOffset As Object = Nothing, Optional ByVal ColumnOffset As Object = Nothing) As Range
            Dim dr As Integer = If(Given(RowOffset), CInt(RowOffset), 0), dc As Integer = If(Given(ColumnOffset), CInt(ColumnOffset), 0)
            Return New Range(Sheet, AreaList.Select(Function(a) a.Offset(dr, dc)).ToList())
        End Function

        Public Sub [Select]()
            Sheet.Selection = New List(Of Rect)(AreaList)
            Sheet.Application.Changed()
        End Sub

        ''' <summary>Replaces text in the values and formulas of the range's cells.</summary>
        Public Function Replace(ByVal What As Object, ByVal Replacement As Object, Optional ByVal LookAt As Object = Nothing, _
                                Optional ByVal SearchOrder As Object = Nothing, Optional ByVal MatchCase As Object = Nothing) As Boolean
            ' LookAt, SearchOrder and MatchCase are not used, and matching is always
            ' case-sensitive in this stub, unlike Excel, which honours LookAt and MatchCase.
            Dim w As String = CStr(What), rep As String = CStr(Replacement)
            For Each a In AreaList
                For Each p In Store.StoredIn(a)
                    If p.Value.Formula IsNot Nothing Then
                        p.Value.Formula = p.Value.Formula.Replace(w, rep)
                    ElseIf TypeOf p.Value.Value Is String Then
                        p.Value.Value = CStr(p.Value.Value).Replace(w, rep)
                    End If
                Next
            Next
            Return True
        End Function

        Private Shared Function NoCells() As Exception
            Return New COMException("No cells were found.")
        End Function

        ''' <summary>The same-sheet cells that the range's formulas name.</summary>
        Public ReadOnly Property DirectPrecedents() As Range
            Get
                Dim found As New List(Of Rect)
                For Each a In AreaList
                    For Each p In Store.StoredIn(a)
                        If p.Value.Formula Is Nothing Then Continue For
                        For Each rc In Formulas.SameSheetRects(p.Value.Formula, Sheet.Name)
                            If Not found.Contains(rc) Then found.Add(rc)
                        Next
                    Next
                Next
                If found.Count = 0 Then Throw NoCells()
                Return New Range(Sheet, found)
            End Get
        End Property

        Private Function FormulaCellsReferring(ByVal targets As List(Of Rect)) As List(Of Rect)
            Dim found As New List(Of Rect)
            For Each p In Store.StoredIn(New Rect(1, 1, Rect.MaxRow, Rect.MaxCol))
                If p.Value.Formula Is Nothing Then Continue For
                Dim x As Rect
                If Formulas.SameSheetRects(p.Value.Formula, Sheet.Name).Exists(Function(rc) targets.Exists(Function(t) t.Intersect(rc, x))) Then found.Add(p.Key)
            Next
            Return found
        End Function

        ''' <summary>Same-sheet formula cells that refer into the range.</summary>
        Public ReadOnly Property DirectDependents() As Range
            Get
                Dim found As List(Of Rect) = FormulaCellsReferring(AreaList)
                If found.Count = 0 Then Throw NoCells()
                Return New Range(Sheet, found)
            End Get
        End Property

        ''' <summary>Same-sheet formula cells that depend on the range at any depth.</summary>
        Public ReadOnly Property Dependents() As Range
            Get
                Dim all As New List(Of Rect)
                Dim frontier As List(Of Rect) = AreaList
                Do
                    Dim fresh As List(Of Rect) = FormulaCellsReferring(frontier).Where(Function(rc) Not all.Contains(rc)).ToList()
                    If fresh.Count = 0 Then Exit Do
                    all.AddRange(fresh)
                    frontier = fresh
                Loop
                If all.Count = 0 Then Throw NoCells()
                all.Sort(Function(a, b) If(a.R1 <> b.R1, a.R1.CompareTo(b.R1), a.C1.CompareTo(b.C1)))
                Return New Range(Sheet, all)
            End Get
        End Property

        Private Function TakeCells(ByVal src As Rect) As List(Of KeyValuePair(Of Rect, CellData))
            Return Store.StoredIn(src).Select(Function(p) New KeyValuePair(Of Rect, CellData)(p.Key, p.Value.Clone())).ToList()
        End Function

        ''' <summary>Copies the first area; relative references move by the offset. Without a
        ''' destination it goes to the clipboard for Worksheet.Paste.</summary>
        Public Function Copy(Optional ByVal Destination As Object = Nothing) As Object
            If Not Given(Destination) Then
                Sheet.Application.Clipboard = Me
                Return True
            End If
            Dim dest As Range = DirectCast(Destination, Range)
            Dim src As Rect = First
            Dim dr As Integer = dest.First.R1 - src.R1, dc As Integer = dest.First.C1 - src.C1
            Dim moved = TakeCells(src)
            Dim merges As List(Of Rect) = Store.Merges.Where(Function(m) src.Contains(m)).ToList()
            dest.Sheet.Store.Clear(src.Offset(dr, dc))
            For Each p In moved
                If p.Value.Formula IsNot Nothing Then p.Value.Formula = Formulas.ShiftRelative(p.Value.Formula, dr, dc)
                dest.Sheet.Store.PutCell(p.Key.R1 + dr, p.Key.C1 + dc, p.Value)
            Next
            dest.Sheet.Store.Merges.AddRange(merges.Select(Function(m) m.Offset(dr, dc)))
            Sheet.Application.Changed()
            Return True
        End Function

        ''' <summary>Moves the first area. Moved formulas keep naming the same cells (with the source
        ''' sheet's name when they land on another sheet); formulas that named the moved cells follow them.</summary>
        Public Function Cut(Optional ByVal Destination As Object = Nothing) As Object
            ' A Destination is needed here, unlike Excel, where Cut without one puts the range on
            ' the clipboard.
            Dim dest As Range = DirectCast(Destination, Range)
            Dim src As Rect = First
            Dim srcSheet As Worksheet = Sheet, dstSheet As Worksheet = dest.Sheet
            Dim dr As Integer = dest.First.R1 - src.R1, dc As Integer = dest.First.C1 - src.C1
            Dim moved = TakeCells(src)
            Dim merges As List(Of Rect) = Store.Merges.Where(Function(m) src.Contains(m)).ToList()
            Store.Clear(src)
            dstSheet.Store.Clear(src.Offset(dr, dc))
            Dim follow = Function(ownSheet As Worksheet, homeSheet As Worksheet, keepOthers As Boolean) _
                             New Func(Of CellRef, String)(Function(ref)
                                                               Dim target As Worksheet = If(ref.Sheet Is Nothing, ownSheet, ownSheet.Book.FindSheet(ref.Sheet))
                                                               If target Is Nothing Then Return Nothing
                                                               If target Is srcSheet AndAlso src.Contains(ref.ToRect()) Then
                                                                   ref.Shift(dr, dc, False)
                                                                   ref.Sheet = If(dstSheet Is homeSheet AndAlso ref.Sheet Is Nothing, Nothing, dstSheet.Name)
                                                               ElseIf keepOthers AndAlso ref.Sheet Is Nothing AndAlso target IsNot homeSheet Then
                                                                   ref.Sheet = target.Name
                                                               Else
                                                                   Return Nothing
                                                               End If
                                                               Return FormatRef(ref, XlReferenceStyle.xlA1, 1, 1)
                                                           End Function)
            For Each ws In srcSheet.Book.SheetList
                For Each p In ws.Store.StoredIn(New Rect(1, 1, Rect.MaxRow, Rect.MaxCol))
                    If p.Value.Formula IsNot Nothing Then p.Value.Formula = MapRefs(p.Value.Formula, XlReferenceStyle.xlA1, 1, 1, follow(ws, ws, False))
                Next
            Next
            For Each p In moved
                If p.Value.Formula IsNot Nothing Then p.Value.Formula = MapRefs(p.Value.Formula, XlReferenceStyle.xlA1, 1, 1, follow(srcSheet, dstSheet, True))
                dstSheet.Store.PutCell(p.Key.R1 + dr, p.Key.C1 + dc, p.Value)
            Next
            dstSheet.Store.Merges.AddRange(merges.Select(Function(m) m.Offset(dr, dc)))
            Sheet.Application.Changed()
            Return True
        End Function

        ''' <summary>Each cell of each area as a one-cell range, row by row.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each a In AreaList.ToArray()
                For r As Integer = a.R1 To a.R2
                    For c As Integer = a.C1 To a.C2
                        Yield New Range(Sheet, New Rect(r, c, r, c))
                    Next
                Next
            Next
        End Function
    End Class

    Public Class Areas
        Inherits ExcelObject
        Implements IEnumerable
        Private ReadOnly list As List(Of Range)
        Friend Sub New(ByVal ranges As List(Of Range))
            list = ranges
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Return list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                Return list(Index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Interior
        Inherits ExcelObject
        Private ReadOnly rng As Range
        Friend Sub New(ByVal owner As Range)
            rng = owner
        End Sub
        Public Property ColorIndex() As Object
            Get
                ' The top-left cell alone answers here, unlike Excel, which returns Null when the
                ' cells' colours differ.
                Return rng.Sheet.Store.GetCell(rng.AreaList(0).R1, rng.AreaList(0).C1).ColorIndex
            End Get
            Set(ByVal v As Object)
                For Each a In rng.AreaList
                    rng.Sheet.Store.Apply(a, Sub(cd) cd.ColorIndex = CInt(v))
                Next
                rng.Sheet.Application.Changed()
            End Set
        End Property
        Public Property Pattern() As Object
            Get
                Return rng.Sheet.Store.GetCell(rng.AreaList(0).R1, rng.AreaList(0).C1).Pattern
            End Get
            Set(ByVal v As Object)
                For Each a In rng.AreaList
                    rng.Sheet.Store.Apply(a, Sub(cd) cd.Pattern = CInt(v))
                Next
            End Set
        End Property
    End Class
End Namespace
