' Stand-in for Excel 2003's window: the worksheet menu bar with its own File menu, Ctrl keys that
' obey OnKey, a formula bar, a grid of the active sheet and its sheet tabs.

Namespace Global.Microsoft.Office.Interop.Excel

    Friend Class ExcelWindow
        Inherits Form
        Private ReadOnly app As Application
        Private ReadOnly menuBar As New MenuStrip()
        Private ReadOnly formulaBox As New TextBox()
        Private ReadOnly grid As New DataGridView()
        Private ReadOnly tabs As New ToolStrip()
        Private selecting As Boolean
        Friend Quitting As Boolean
        ''' <summary>
        ''' Only the first 200 rows and 40 columns are shown, where Excel 2003 shows 65536 rows and
        ''' 256 columns.
        ''' </summary>
        Private Const ShownRows As Integer = 200, ShownCols As Integer = 40

        Public Sub New(ByVal owner As Application)
            app = owner
            Size = New Size(900, 600)
            KeyPreview = True
            formulaBox.Dock = DockStyle.Top
            tabs.Dock = DockStyle.Bottom
            tabs.GripStyle = ToolStripGripStyle.Hidden
            grid.Dock = DockStyle.Fill
            grid.VirtualMode = True
            grid.AllowUserToAddRows = False
            grid.SelectionMode = DataGridViewSelectionMode.CellSelect
            grid.RowHeadersWidth = 50
            grid.ColumnCount = ShownCols
            For c As Integer = 1 To ShownCols
                grid.Columns(c - 1).HeaderText = ColumnLetters(c)
                grid.Columns(c - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                grid.Columns(c - 1).Width = 70
            Next
            grid.RowCount = ShownRows
            For r As Integer = 1 To ShownRows
                grid.Rows(r - 1).HeaderCell.Value = CStr(r)
            Next
            Controls.Add(grid)
            Controls.Add(formulaBox)
            Controls.Add(tabs)
            Controls.Add(menuBar)
            MainMenuStrip = menuBar
            AddHandler grid.CellValueNeeded, AddressOf CellValueNeeded
            AddHandler grid.CellValuePushed, AddressOf CellValuePushed
            AddHandler grid.CellFormatting, AddressOf CellFormatting
            AddHandler grid.SelectionChanged, AddressOf SelectionChanged
            AddHandler grid.ColumnHeaderMouseClick, Sub(s, e) SelectWhole(New Rect(1, e.ColumnIndex + 1, Rect.MaxRow, e.ColumnIndex + 1))
            AddHandler grid.RowHeaderMouseClick, Sub(s, e) SelectWhole(New Rect(e.RowIndex + 1, 1, e.RowIndex + 1, Rect.MaxCol))
            AddHandler grid.MouseDown, Sub(s, e)
                                           Dim hit = grid.HitTest(e.X, e.Y)
                                           If hit.Type = DataGridViewHitTestType.TopLeftHeader Then SelectWhole(New Rect(1, 1, Rect.MaxRow, Rect.MaxCol))
                                       End Sub
            AddHandler formulaBox.KeyDown, AddressOf FormulaKeyDown
            RefreshAll()
        End Sub

        Private ReadOnly Property Sheet() As Worksheet
            Get
                Return TryCast(app.ActiveSheet, Worksheet)
            End Get
        End Property

        Friend Sub RefreshAll()
            Text = app.Caption
            formulaBox.Visible = app.DisplayFormulaBar
            BuildMenu()
            BuildTabs()
            ShowFormula()
            grid.Enabled = Sheet IsNot Nothing
            grid.Invalidate()
        End Sub

        Private Sub BuildMenu()
            menuBar.Items.Clear()
            ' The File menu is built here and not from a command bar control, so it cannot be
            ' found, disabled or deleted through CommandBars as in Excel.
            Dim file As New ToolStripMenuItem("ファイル(&F)")
            file.DropDownItems.Add("開く(&O)...", Nothing, Sub() OpenFile())
            file.DropDownItems.Add("上書き保存(&S)", Nothing, Sub() Command(Sub() app.ActiveWorkbook.Save()))
            file.DropDownItems.Add("印刷(&P)...", Nothing, Sub() Command(Sub() app.ActiveWorkbook.Print()))
            file.DropDownItems.Add("閉じる(&C)", Nothing, Sub() Command(Sub() app.ActiveWorkbook.Close()))
            For Each item As ToolStripItem In file.DropDownItems
                item.Enabled = app.ActiveWorkbook IsNot Nothing OrElse item.Text.StartsWith("開く")
            Next
            menuBar.Items.Add(file)
            For Each ctl As Microsoft.Office.Core.CommandBarControl In app.CommandBars.ActiveMenuBar.Controls
                Dim item As New ToolStripMenuItem(ctl.Caption)
                item.Enabled = ctl.Enabled
                If TypeOf ctl Is Microsoft.Office.Core.CommandBarPopup Then
                    For Each inner As Microsoft.Office.Core.CommandBarControl In DirectCast(ctl, Microsoft.Office.Core.CommandBarPopup).Controls
                        Dim target As Microsoft.Office.Core.CommandBarControl = inner
                        Dim sub1 As ToolStripItem = item.DropDownItems.Add(inner.Caption, Nothing, Sub() Command(Sub() target.Execute()))
                        sub1.Enabled = inner.Enabled
                    Next
                Else
                    Dim target As Microsoft.Office.Core.CommandBarControl = ctl
                    AddHandler item.Click, Sub() Command(Sub() target.Execute())
                End If
                menuBar.Items.Add(item)
            Next
        End Sub

        Private Sub BuildTabs()
            tabs.Items.Clear()
            If app.ActiveWorkbook Is Nothing Then Return
            For Each ws As Worksheet In app.ActiveWorkbook.SheetList
                Dim target As Worksheet = ws
                Dim b As New ToolStripButton(ws.Name)
                b.Checked = ws Is Sheet
                AddHandler b.Click, Sub() Command(Sub() target.Activate())
                tabs.Items.Add(b)
            Next
        End Sub

        ''' <summary>Runs a command, shows an error as Excel would, then repaints.</summary>
        Private Sub Command(ByVal action As Action)
            Try
                action()
            Catch ex As Exception
                MessageBox.Show(ex.Message, app.Caption)
            End Try
            If Not Quitting Then RefreshAll()
        End Sub

        Private Sub OpenFile()
            Using dlg As New OpenFileDialog()
                If dlg.ShowDialog(Me) = DialogResult.OK Then Command(Sub() app.Workbooks.Open(dlg.FileName))
            End Using
        End Sub

        Private Sub CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            If Sheet Is Nothing Then Return
            e.Value = Range.CellText(Sheet.Store.GetCell(e.RowIndex + 1, e.ColumnIndex + 1))
        End Sub

        Private Sub CellValuePushed(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            If Sheet Is Nothing Then Return
            Dim target As New Range(Sheet, New Rect(e.RowIndex + 1, e.ColumnIndex + 1, e.RowIndex + 1, e.ColumnIndex + 1))
            Command(Sub() target.Value = CStr(e.Value))
        End Sub

        Private Sub CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            If Sheet Is Nothing Then Return
            Dim ci As Integer = Sheet.Store.GetCell(e.RowIndex + 1, e.ColumnIndex + 1).ColorIndex
            ' Only ColorIndex 1 to 56 is painted; Pattern is not drawn, unlike Excel.
            If ci >= 1 AndAlso ci <= 56 Then e.CellStyle.BackColor = Color.FromArgb(&HFF000000 Or XmlSpreadsheet.Palette(ci - 1))
        End Sub

        ''' <summary>The grid's rectangles become the sheet's selection, one area each.</summary>
        Private Sub SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            If selecting OrElse Sheet Is Nothing OrElse grid.SelectedCells.Count = 0 Then Return
            Dim cells As New HashSet(Of Long)
            For Each c As DataGridViewCell In grid.SelectedCells
                cells.Add(CLng(c.RowIndex + 1) * 1000 + c.ColumnIndex + 1)
            Next
            Dim areas As New List(Of Rect)
            For Each k In cells.OrderBy(Function(x) x).ToList()
                If Not cells.Contains(k) Then Continue For
                Dim r As Integer = CInt(k \ 1000), c As Integer = CInt(k Mod 1000)
                Dim c2 As Integer = c
                Do While cells.Contains(CLng(r) * 1000 + c2 + 1)
                    c2 += 1
                Loop
                Dim r2 As Integer = r
                Do While Enumerable.Range(c, c2 - c + 1).All(Function(x) cells.Contains(CLng(r2 + 1) * 1000 + x))
                    r2 += 1
                Loop
                For rr As Integer = r To r2
                    For cc As Integer = c To c2
                        cells.Remove(CLng(rr) * 1000 + cc)
                    Next
                Next
                areas.Add(New Rect(r, c, r2, c2))
            Next
            Sheet.Selection = areas
            ShowFormula()
        End Sub

        Private Sub SelectWhole(ByVal rc As Rect)
            If Sheet Is Nothing Then Return
            selecting = True
            grid.ClearSelection()
            For r As Integer = rc.R1 To Math.Min(rc.R2, ShownRows)
                For c As Integer = rc.C1 To Math.Min(rc.C2, ShownCols)
                    grid.Rows(r - 1).Cells(c - 1).Selected = True
                Next
            Next
            selecting = False
            Sheet.Selection = New List(Of Rect) From {rc}
            ShowFormula()
        End Sub

        Private Sub ShowFormula()
            If Sheet Is Nothing Then formulaBox.Text = "" : Return
            Dim rc As Rect = Sheet.Selection(0)
            formulaBox.Text = Range.CellText(Sheet.Store.GetCell(rc.R1, rc.C1))
        End Sub

        Private Sub FormulaKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode <> Keys.Enter OrElse Sheet Is Nothing Then Return
            Dim rc As Rect = Sheet.Selection(0)
            Dim target As New Range(Sheet, New Rect(rc.R1, rc.C1, rc.R1, rc.C1))
            Command(Sub() target.Value = formulaBox.Text)
            e.Handled = True
        End Sub

        ''' <summary>Ctrl+S, Ctrl+P, Ctrl+C and Ctrl+X do nothing once OnKey turned them off.</summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
            ' Only these four Ctrl keys consult OnKey here; a procedure name given to OnKey is
            ' stored but never run, where Excel runs that macro when the key is pressed.
            Dim key As String = Nothing
            Select Case keyData
                Case Keys.Control Or Keys.S : key = "^s"
                Case Keys.Control Or Keys.P : key = "^p"
                Case Keys.Control Or Keys.C : key = "^c"
                Case Keys.Control Or Keys.X : key = "^x"
            End Select
            If key Is Nothing OrElse app.ActiveWorkbook Is Nothing Then Return MyBase.ProcessCmdKey(msg, keyData)
            If Not app.KeyEnabled(key) Then Return True
            If key = "^s" Then Command(Sub() app.ActiveWorkbook.Save()) : Return True
            If key = "^p" Then Command(Sub() app.ActiveWorkbook.Print()) : Return True
            ' Ctrl+C and Ctrl+X, when enabled, fall to the form's controls and do not set
            ' Application.Clipboard, whereas Excel copies or cuts the selection.
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' Closing the window becomes a deferred Application.Quit, which asks nothing about
            ' unsaved workbooks as Excel does.
            If Not Quitting Then
                e.Cancel = True
                BeginInvoke(New Action(AddressOf app.Quit))
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class
End Namespace
