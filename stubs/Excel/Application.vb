' Stand-in for Excel 2003's Application: workbooks, events, keys, command bars, its window,
' and the loading of the add-ins registered for Excel.

Namespace Global.Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application"), ComVisible(True)> _
    Public Class Application
        Inherits ExcelObject
        Friend ReadOnly WorkbookList As Workbooks
        Private ReadOnly bars As Microsoft.Office.Core.CommandBars
        Private ReadOnly versionText As String
        Private ReadOnly windowObj As Window
        Friend ReadOnly Keys As New Dictionary(Of String, String)
        Friend Clipboard As Range
        Private ReadOnly loaded As New List(Of Microsoft.Office.Tools.AddIn)
        Private form As ExcelWindow
        Private visibleValue As Boolean
        Private Shared firstMade As Boolean

        Public Event WorkbookOpen(ByVal Wb As Workbook)
        Public Event WorkbookBeforeSave(ByVal Wb As Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
        Public Event WorkbookBeforePrint(ByVal Wb As Workbook, ByRef Cancel As Boolean)
        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)
        Public Event WorkbookDeactivate(ByVal Wb As Workbook)

        Public Sub New()
            Me.New("11.0")
        End Sub

        ''' <summary>An Excel of the given version; its registered add-ins load at once (AddInRegistry.LoadAll).</summary>
        Public Sub New(ByVal version As String)
            versionText = version
            WorkbookList = New Workbooks(Me)
            windowObj = New Window(Me)
            bars = New Microsoft.Office.Core.CommandBars()
            Dim first As Boolean = Not firstMade
            firstMade = True
            loaded.AddRange(AddInRegistry.LoadAll(Me, first))
        End Sub

        Public Property Caption() As String = "Microsoft Excel"
        Public ReadOnly Property Version() As String
            Get
                Return versionText
            End Get
        End Property
        Public Property ScreenUpdating() As Boolean = True
        Public Property DisplayAlerts() As Boolean = True
        Private formulaBar As Boolean = True
        Public Property DisplayFormulaBar() As Boolean
            Get
                Return formulaBar
            End Get
            Set(ByVal value As Boolean)
                formulaBar = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property Workbooks() As Workbooks
            Get
                Return WorkbookList
            End Get
        End Property
        ''' <summary>
        ''' The active workbook here is always the last one in WorkbookList; Excel instead gives the
        ''' workbook of the active window, wherever it stands in Workbooks.
        ''' </summary>
        Public ReadOnly Property ActiveWorkbook() As Workbook
            Get
                If WorkbookList.List.Count = 0 Then Return Nothing
                Return WorkbookList.List(WorkbookList.List.Count - 1)
            End Get
        End Property
        Public ReadOnly Property ActiveSheet() As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return ActiveWorkbook.Active
            End Get
        End Property
        Public ReadOnly Property Worksheets() As Sheets
            Get
                Return ActiveWorkbook.Worksheets
            End Get
        End Property
        ''' <summary>
        ''' One Window object serves every workbook in this stub, whereas Excel gives each workbook
        ''' its own windows.
        ''' </summary>
        Public ReadOnly Property ActiveWindow() As Window
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return windowObj
            End Get
        End Property
        Public ReadOnly Property CommandBars() As Microsoft.Office.Core.CommandBars
            Get
                Return bars
            End Get
        End Property
        ''' <summary>
        ''' Index is always read as a name here, so a number is not taken as a position, and a name
        ''' without a Manifest entry gives Nothing, where Excel raises an error.
        ''' </summary>
        Public ReadOnly Property AddIns(ByVal Index As Object) As AddIn
            Get
                If AddInRegistry.Value(CStr(Index), "Manifest") Is Nothing Then Return Nothing
                Return New AddIn(CStr(Index))
            End Get
        End Property

        ''' <summary>Shows or hides this Excel's window.</summary>
        Public Property Visible() As Boolean
            Get
                Return visibleValue
            End Get
            Set(ByVal value As Boolean)
                visibleValue = value
                If value AndAlso form Is Nothing Then form = New ExcelWindow(Me)
                If form IsNot Nothing Then form.Visible = value
                Changed()
            End Set
        End Property


        ''' <summary>Shuts the add-ins down and closes the window.</summary>
        Public Sub Quit()
            ' Unlike Excel, quitting here closes no workbooks, raises no WorkbookBeforeClose and
            ' asks nothing about unsaved changes; it only shuts the loaded add-ins down and drops
            ' the window.
            For Each a In loaded
                a.OnShutdown()
            Next
            loaded.Clear()
            If form IsNot Nothing Then
                form.Quitting = True
                form.Close()
                form = Nothing
            End If
            visibleValue = False
            RaiseEvent Quitted()
        End Sub
        Friend Event Quitted()

        ''' <summary>Procedure "" turns the key off; no procedure gives it back its default.</summary>
        Public Sub OnKey(ByVal Key As String, Optional ByVal Procedure As Object = Nothing)
            If Given(Procedure) Then Keys(Key) = CStr(Procedure) Else Keys.Remove(Key)
        End Sub

        Friend Function KeyEnabled(ByVal key As String) As Boolean
            Dim p As String = Nothing
            Return Not (Keys.TryGetValue(key, p) AndAlso p = "")
        End Function

        ''' <summary>
        ''' Arg3 is ignored here, while Excel's Intersect and Union take up to thirty ranges.
        ''' </summary>
        Public Function Intersect(ByVal Arg1 As Range, ByVal Arg2 As Range, Optional ByVal Arg3 As Object = Nothing) As Range
            If Arg1.Sheet IsNot Arg2.Sheet Then Return Nothing
            Dim result As New List(Of Rect)
            For Each a In Arg1.AreaList
                For Each b In Arg2.AreaList
                    Dim x As Rect
                    If a.Intersect(b, x) AndAlso Not result.Contains(x) Then result.Add(x)
                Next
            Next
            If result.Count = 0 Then Return Nothing
            Return New Range(Arg1.Sheet, result)
        End Function

        ''' <summary>
        ''' Ranges on different sheets are not checked and take Arg1's sheet here; Excel raises an
        ''' error for them.
        ''' </summary>
        Public Function Union(ByVal Arg1 As Range, ByVal Arg2 As Range, Optional ByVal Arg3 As Object = Nothing) As Range
            Return New Range(Arg1.Sheet, Arg1.AreaList.Concat(Arg2.AreaList).ToList())
        End Function

        ''' <summary>Converts a formula between A1 and R1C1 and between absolute and relative
        ''' references, relative to the top-left cell of RelativeTo (A1 when omitted).</summary>
        Public Function ConvertFormula(ByVal Formula As Object, ByVal FromReferenceStyle As XlReferenceStyle, _
                                       Optional ByVal ToReferenceStyle As Object = Nothing, Optional ByVal ToAbsolute As Object = Nothing, _
                                       Optional ByVal RelativeTo As Object = Nothing) As Object
            Dim baseR As Integer = 1, baseC As Integer = 1
            If Given(RelativeTo) Then
                Dim rc As Rect = DirectCast(RelativeTo, Range).AreaList(0)
                baseR = rc.R1 : baseC = rc.C1
            End If
            Dim toStyle As XlReferenceStyle = If(Given(ToReferenceStyle), CType(CInt(ToReferenceStyle), XlReferenceStyle), FromReferenceStyle)
            Return Formulas.ConvertRefs(CStr(Formula), FromReferenceStyle, toStyle, If(Given(ToAbsolute), ToAbsolute, Nothing), baseR, baseC)
        End Function

        Friend Sub RaiseWorkbookOpen(ByVal wb As Workbook)
            RaiseEvent WorkbookOpen(wb)
        End Sub
        Friend Function RaiseWorkbookBeforeSave(ByVal wb As Workbook, ByVal saveAsUI As Boolean) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeSave(wb, saveAsUI, cancel)
            Return cancel
        End Function
        Friend Function RaiseWorkbookBeforePrint(ByVal wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforePrint(wb, cancel)
            Return cancel
        End Function
        Friend Function RaiseWorkbookBeforeClose(ByVal wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function
        Friend Sub RaiseWorkbookDeactivate(ByVal wb As Workbook)
            RaiseEvent WorkbookDeactivate(wb)
        End Sub

        ''' <summary>Repaints the window after a change.</summary>
        Friend Sub Changed()
            If form IsNot Nothing AndAlso ScreenUpdating Then form.RefreshAll()
        End Sub
    End Class
End Namespace
