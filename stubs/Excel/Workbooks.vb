' Stand-in for the Excel 2003 object model: Application, workbooks, worksheets and windows,
' with the members the add-in calls.

Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum
    Public Enum XlReferenceType
        xlAbsolute = 1
        xlAbsRowRelColumn = 2
        xlRelRowAbsColumn = 3
        xlRelative = 4
    End Enum
    Public Enum XlRangeValueDataType
        xlRangeValueDefault = 10
        xlRangeValueXMLSpreadsheet = 11
    End Enum
    Public Enum XlWindowView
        xlNormalView = 1
        xlPageBreakPreview = 2
    End Enum
    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
        xlShared = 2
        xlExclusive = 3
    End Enum

    ''' <summary>Base of every object (MarshalByRefObject, as DESIGN.md asks of the object model).</summary>
    Public MustInherit Class ExcelObject
        Inherits MarshalByRefObject
        Friend Shared Function Given(ByVal arg As Object) As Boolean
            Return arg IsNot Nothing AndAlso Not TypeOf arg Is Missing
        End Function
    End Class

    Public Class AddIn
        Inherits ExcelObject
        Private ReadOnly regName As String
        Friend Sub New(ByVal name As String)
            regName = name
        End Sub
        ''' <summary>False sets LoadBehavior 2, so the add-in is not loaded at the next start.</summary>
        Public Property Installed() As Boolean
            Get
                Return CInt(AddInRegistry.Value(regName, "LoadBehavior")) = 3
            End Get
            Set(ByVal value As Boolean)
                AddInRegistry.SetValue(regName, "LoadBehavior", If(value, 3, 2))
            End Set
        End Property
    End Class

    Public Class Workbooks
        Inherits ExcelObject
        Private ReadOnly app As Application
        Friend ReadOnly List As New List(Of Workbook)
        Private counter As Integer
        Friend Sub New(ByVal owner As Application)
            app = owner
        End Sub
        ''' <summary>A new workbook: one sheet, or the sheets of the template file.</summary>
        Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            counter += 1
            Dim wb As Workbook
            If Given(Template) Then
                wb = XmlSpreadsheet.LoadWorkbook(app, CStr(Template))
                wb.Name = IO.Path.GetFileNameWithoutExtension(CStr(Template).Replace("\", "/")) & counter
                wb.FullName = Nothing
            Else
                ' Without a template the new workbook has one sheet and no NewWorkbook event is
                ' raised; Excel 2003 makes as many sheets as Application.SheetsInNewWorkbook
                ' (three unless changed) and raises that event.
                wb = New Workbook(app, "Book" & counter)
                wb.AddSheet("Sheet1", 0)
            End If
            Activate(wb)
            Return wb
        End Function
        Public Function Open(ByVal Filename As String) As Workbook
            Dim wb As Workbook = XmlSpreadsheet.LoadWorkbook(app, Filename)
            Activate(wb)
            app.RaiseWorkbookOpen(wb)
            Return wb
        End Function
        ''' <summary>
        ''' Only WorkbookDeactivate is raised here, for the workbook left; Excel also raises
        ''' WorkbookActivate for the one activated.
        ''' </summary>
        Friend Sub Activate(ByVal wb As Workbook)
            Dim previous As Workbook = app.ActiveWorkbook
            List.Remove(wb)
            List.Add(wb)
            If previous IsNot Nothing AndAlso previous IsNot wb Then app.RaiseWorkbookDeactivate(previous)
            app.Changed()
        End Sub
    End Class

    Public Class Workbook
        Inherits ExcelObject
        Private ReadOnly app As Application
        Friend ReadOnly SheetList As New List(Of Worksheet)
        Friend Active As Worksheet
        Friend FullName As String
        Private ReadOnly sheetsObj As Sheets
        Friend Sub New(ByVal owner As Application, ByVal bookName As String)
            app = owner
            Name = bookName
            sheetsObj = New Sheets(Me)
        End Sub
        Public Property Name() As String
        Public ReadOnly Property Application() As Application
            Get
                Return app
            End Get
        End Property
        Public ReadOnly Property Worksheets() As Sheets
            Get
                Return sheetsObj
            End Get
        End Property
        Public ReadOnly Property Sheets() As Sheets
            Get
                Return sheetsObj
            End Get
        End Property
        Public ReadOnly Property ActiveSheet() As Object
            Get
                Return Active
            End Get
        End Property
        Friend Function AddSheet(ByVal sheetName As String, ByVal index As Integer) As Worksheet
            Dim ws As New Worksheet(Me, sheetName)
            SheetList.Insert(index, ws)
            If Active Is Nothing Then Active = ws
            Return ws
        End Function
        Friend Function FindSheet(ByVal sheetName As String) As Worksheet
            Return SheetList.Find(Function(s) String.Equals(s.Name, sheetName, StringComparison.OrdinalIgnoreCase))
        End Function
        Friend Function NextSheetName() As String
            Dim n As Integer = 1
            Do While FindSheet("Sheet" & n) IsNot Nothing
                n += 1
            Loop
            Return "Sheet" & n
        End Function
        Friend Sub Activate()
            app.WorkbookList.Activate(Me)
        End Sub
        ''' <summary>Raises WorkbookBeforeSave; not cancelled, writes the file.</summary>
        Public Sub Save()
            If app.RaiseWorkbookBeforeSave(Me, False) Then Return
            XmlSpreadsheet.SaveWorkbook(Me, If(FullName, IO.Path.Combine(Environment.CurrentDirectory, Name & ".xls")))
        End Sub
        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, _
                          Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing, _
                          Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing, _
                          Optional ByVal AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange, _
                          Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, _
                          Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, _
                          Optional ByVal Local As Object = Nothing)
            If app.RaiseWorkbookBeforeSave(Me, True) Then Return
            ' FileFormat, passwords and the other options are ignored, and the file is always XML
            ' Spreadsheet 2003, where Excel writes the format FileFormat names.
            XmlSpreadsheet.SaveWorkbook(Me, CStr(Filename))
        End Sub
        ''' <summary>Raises WorkbookBeforeClose; not cancelled, closes without saving and activates
        ''' the workbook active before.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, _
                         Optional ByVal RouteWorkbook As Object = Nothing)
            ' SaveChanges, Filename and RouteWorkbook are ignored and nothing is saved, unlike
            ' Excel, which saves the workbook first when SaveChanges is True.
            If app.RaiseWorkbookBeforeClose(Me) Then Return
            Dim list As List(Of Workbook) = app.WorkbookList.List
            Dim wasActive As Boolean = app.ActiveWorkbook Is Me
            list.Remove(Me)
            If wasActive Then app.RaiseWorkbookDeactivate(Me)
            app.Changed()
        End Sub
        ''' <summary>What the window's File > Print does: raises WorkbookBeforePrint; there is no printer.</summary>
        Friend Function Print() As Boolean
            Return Not app.RaiseWorkbookBeforePrint(Me)
        End Function
    End Class

    Public Class Sheets
        Inherits ExcelObject
        Implements IEnumerable
        Private ReadOnly book As Workbook
        Friend Sub New(ByVal owner As Workbook)
            book = owner
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Return book.SheetList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim ws As Worksheet = book.FindSheet(CStr(Index))
                    ' An unknown name throws ArgumentException here; Excel through interop throws
                    ' a COMException.
                    If ws Is Nothing Then Throw New ArgumentException("Subscript out of range: " & CStr(Index))
                    Return ws
                End If
                Return book.SheetList(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Adds "SheetN" before the active sheet and activates it.</summary>
        Public Function Add(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing, _
                            Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Object
            ' Before, After, Count and Type are ignored and WorkbookNewSheet is not raised; Excel
            ' honours the arguments and raises that event.
            Dim index As Integer = Math.Max(0, book.SheetList.IndexOf(book.Active))
            Dim ws As Worksheet = book.AddSheet(book.NextSheetName(), index)
            ws.Activate()
            Return ws
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return book.SheetList.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Inherits ExcelObject
        Private ReadOnly app As Application
        Friend Sub New(ByVal owner As Application)
            app = owner
        End Sub
        ''' <summary>The selected cells of the active sheet.</summary>
        Public ReadOnly Property RangeSelection() As Range
            Get
                Dim ws As Worksheet = app.ActiveWorkbook.Active
                Return New Range(ws, ws.Selection)
            End Get
        End Property
        Public Property View() As XlWindowView = XlWindowView.xlNormalView
    End Class

    Public Class Worksheet
        Inherits ExcelObject
        Friend ReadOnly Store As New CellStore
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)
        Friend Selection As New List(Of Rect) From {New Rect(1, 1, 1, 1)}
        Friend Book As Workbook
        Friend Sub New(ByVal owner As Workbook, ByVal sheetName As String)
            Book = owner
            Name = sheetName
        End Sub
        Public Property Name() As String
        Public Property ProtectContents() As Boolean
        Public ReadOnly Property Application() As Application
            Get
                Return Book.Application
            End Get
        End Property
        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            ' Cell2 is ignored here, while Excel returns the block spanning Cell1 and Cell2.
            If TypeOf Cell1 Is Range Then Return DirectCast(Cell1, Range)
            Dim areas As New List(Of Rect)
            For Each part As String In CStr(Cell1).Split(","c)
                areas.Add(ParseA1(part))
            Next
            Return New Range(Me, areas)
        End Function
        Public ReadOnly Property Cells() As Range
            Get
                Return New Range(Me, New Rect(1, 1, Rect.MaxRow, Rect.MaxCol))
            End Get
        End Property
        Public ReadOnly Property Columns(ByVal Index As Object) As Range
            Get
                ' Only a column number is taken; Excel also accepts letters such as "A" or "A:C",
                ' which CInt rejects here.
                Dim c As Integer = CInt(Index)
                Return New Range(Me, New Rect(1, c, Rect.MaxRow, c))
            End Get
        End Property
        Public Sub Activate()
            ' No SheetActivate or SheetDeactivate event is raised here, unlike Excel.
            Dim app As Application = Book.Application
            If app.ActiveWorkbook IsNot Book Then Book.Activate()
            Book.Active = Me
            app.Changed()
        End Sub
        Public Sub Protect(Optional ByVal Password As Object = Nothing)
            ' The password is not kept; Excel keeps it and requires it to unprotect the sheet.
            ProtectContents = True
        End Sub
        ''' <summary>Refused for the only sheet of a workbook.</summary>
        Public Sub Delete()
            If Book.SheetList.Count = 1 Then Throw New InvalidOperationException("A workbook must contain at least one visible worksheet.")
            Dim i As Integer = Book.SheetList.IndexOf(Me)
            Book.SheetList.Remove(Me)
            If Book.Active Is Me Then Book.Active = Book.SheetList(Math.Min(i, Book.SheetList.Count - 1))
            Book.Application.Changed()
        End Sub
        Public Sub Move(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            ' With neither Before nor After the sheet goes to the end of its own workbook, while
            ' Excel moves it into a new workbook.
            Book.SheetList.Remove(Me)
            Book.SheetList.Insert(InsertIndex(Book, Before, After), Me)
            Book.Application.Changed()
        End Sub
        Private Shared Function InsertIndex(ByVal target As Workbook, ByVal Before As Object, ByVal After As Object) As Integer
            If Given(Before) Then Return target.SheetList.IndexOf(DirectCast(Before, Worksheet))
            If Given(After) Then Return target.SheetList.IndexOf(DirectCast(After, Worksheet)) + 1
            Return target.SheetList.Count
        End Function
        ''' <summary>Copies the sheet, whole, before or after a sheet of any workbook.</summary>
        Public Sub Copy(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            ' With neither Before nor After the copy lands at the end of this workbook, while
            ' Excel puts it in a new workbook.
            Dim target As Workbook = If(Given(Before), DirectCast(Before, Worksheet).Book, If(Given(After), DirectCast(After, Worksheet).Book, Book))
            Dim sheetName As String = Name
            Dim n As Integer = 2
            Do While target.FindSheet(sheetName) IsNot Nothing
                sheetName = Name & " (" & n & ")" : n += 1
            Loop
            Dim ws As Worksheet = target.AddSheet(sheetName, InsertIndex(target, Before, After))
            Dim all As New Rect(1, 1, Rect.MaxRow, Rect.MaxCol)
            For Each p In Store.StoredIn(all)
                ws.Store.PutCell(p.Key.R1, p.Key.C1, p.Value.Clone())
            Next
            ws.Store.Merges.AddRange(Store.Merges)
            For Each w In ColumnWidths
                ws.ColumnWidths(w.Key) = w.Value
            Next
            ws.ProtectContents = ProtectContents
            target.Active = ws
            Book.Application.Changed()
        End Sub
        ''' <summary>Pastes what Range.Copy() put on the clipboard at the selection; with Link,
        ''' formulas that name the copied cells.</summary>
        Public Sub Paste(Optional ByVal Destination As Object = Nothing, Optional ByVal Link As Object = Nothing)
            Dim source As Range = Book.Application.Clipboard
            If source Is Nothing Then Return
            Dim dest As Range = If(Given(Destination), DirectCast(Destination, Range), New Range(Me, Selection(0)))
            If Given(Link) AndAlso CBool(Link) Then
                Dim a As Rect = source.AreaList(0), d As Rect = dest.AreaList(0)
                For r As Integer = 0 To a.Rows - 1
                    For c As Integer = 0 To a.Cols - 1
                        Dim cell As CellData = Store.EditCell(d.R1 + r, d.C1 + c)
                        cell.Value = Nothing
                        cell.Formula = "=" & If(source.Sheet Is Me, "", QuoteSheet(source.Sheet.Name) & "!") & FormatA1(New Rect(a.R1 + r, a.C1 + c, a.R1 + r, a.C1 + c))
                    Next
                Next
            Else
                source.Copy(dest)
            End If
        End Sub
    End Class
End Namespace
