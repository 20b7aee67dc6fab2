' Stand-in for Excel 2003: the cell store of a worksheet and A1 / R1C1 address text.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>A rectangle of cells, rows and columns counted from 1.</summary>
    <Serializable()> _
    Friend Structure Rect
        Public R1, C1, R2, C2 As Integer
        Public Const MaxRow As Integer = 65536
        Public Const MaxCol As Integer = 256
        Public Sub New(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2)
            Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub
        Public ReadOnly Property Rows() As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property
        Public ReadOnly Property Cols() As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property
        Public Function Contains(ByVal r As Integer, ByVal c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
        Public Function Contains(ByVal o As Rect) As Boolean
            Return Contains(o.R1, o.C1) AndAlso Contains(o.R2, o.C2)
        End Function
        Public Function Intersect(ByVal o As Rect, ByRef result As Rect) As Boolean
            Dim top As Integer = Math.Max(R1, o.R1), bottom As Integer = Math.Min(R2, o.R2)
            Dim left As Integer = Math.Max(C1, o.C1), right As Integer = Math.Min(C2, o.C2)
            If top > bottom OrElse left > right Then Return False
            result = New Rect(top, left, bottom, right)
            Return True
        End Function
        Public Function Offset(ByVal dr As Integer, ByVal dc As Integer) As Rect
            Return New Rect(R1 + dr, C1 + dc, R2 + dr, C2 + dc)
        End Function
        Public ReadOnly Property WholeCols() As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxRow
            End Get
        End Property
        Public ReadOnly Property WholeRows() As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxCol
            End Get
        End Property
        Public ReadOnly Property CellCount() As Long
            Get
                Return CLng(Rows) * Cols
            End Get
        End Property
    End Structure

    ''' <summary>What one cell holds.</summary>
    Friend Class CellData
        Public Value As Object
        Public Formula As String
        Public ColorIndex As Integer = Constants.xlNone
        Public Pattern As Integer = Constants.xlNone
        Public Locked As Boolean = True
        Public Function Clone() As CellData
            Return DirectCast(MemberwiseClone(), CellData)
        End Function
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return Value Is Nothing AndAlso Formula Is Nothing AndAlso ColorIndex = Constants.xlNone
            End Get
        End Property
    End Class

    Friend Class Constants
        Public Const xlNone As Integer = -4142
    End Class

    ''' <summary>Sparse cells of one sheet. A change to a large rectangle is kept as a layer
    ''' (a fill) that cells not yet stored take on, so a whole sheet can be assigned at once.</summary>
    Friend Class CellStore
        Private ReadOnly cells As New Dictionary(Of Integer, CellData)
        Private ReadOnly fills As New List(Of KeyValuePair(Of Rect, Action(Of CellData)))
        Public ReadOnly Merges As New List(Of Rect)
        Private Const LargeRange As Long = 4096

        Private Shared Function Key(ByVal r As Integer, ByVal c As Integer) As Integer
            Return (r - 1) * Rect.MaxCol + (c - 1)
        End Function

        Public Function GetCell(ByVal r As Integer, ByVal c As Integer) As CellData
            Dim cell As CellData = Nothing
            If cells.TryGetValue(Key(r, c), cell) Then Return cell
            cell = New CellData()
            For Each f In fills
                If f.Key.Contains(r, c) Then f.Value.Invoke(cell)
            Next
            Return cell
        End Function

        Public Function EditCell(ByVal r As Integer, ByVal c As Integer) As CellData
            Dim k As Integer = Key(r, c)
            Dim cell As CellData = Nothing
            If Not cells.TryGetValue(k, cell) Then
                cell = GetCell(r, c)
                cells(k) = cell
            End If
            Return cell
        End Function

        Public Sub PutCell(ByVal r As Integer, ByVal c As Integer, ByVal cell As CellData)
            cells(Key(r, c)) = cell
        End Sub

        ''' <summary>Applies a change to every cell of the rectangle.</summary>
        Public Sub Apply(ByVal rc As Rect, ByVal change As Action(Of CellData))
            If rc.CellCount <= LargeRange Then
                For r As Integer = rc.R1 To rc.R2
                    For c As Integer = rc.C1 To rc.C2
                        change(EditCell(r, c))
                    Next
                Next
                Return
            End If
            For Each p In StoredIn(rc)
                change(p.Value)
            Next
            fills.Add(New KeyValuePair(Of Rect, Action(Of CellData))(rc, change))
        End Sub

        ''' <summary>Empties the rectangle: values, formulas, interiors and merges.</summary>
        Public Sub Clear(ByVal rc As Rect)
            For Each p In StoredIn(rc)
                cells.Remove(Key(p.Key.R1, p.Key.C1))
            Next
            fills.RemoveAll(Function(f) rc.Contains(f.Key))
            If fills.Exists(Function(f)
                                Dim x As Rect
                                Return f.Key.Intersect(rc, x)
                            End Function) Then
                fills.Add(New KeyValuePair(Of Rect, Action(Of CellData))(rc, Sub(cd)
                                                                                    cd.Value = Nothing : cd.Formula = Nothing
                                                                                    cd.ColorIndex = Constants.xlNone : cd.Pattern = Constants.xlNone
                                                                                End Sub))
            End If
            Merges.RemoveAll(Function(m) rc.Contains(m))
        End Sub

        ''' <summary>The stored cells inside the rectangle, each as a one-cell Rect and its data,
        ''' row by row.</summary>
        Public Function StoredIn(ByVal rc As Rect) As List(Of KeyValuePair(Of Rect, CellData))
            Dim result As New List(Of KeyValuePair(Of Rect, CellData))
            For Each p In cells
                Dim r As Integer = p.Key \ Rect.MaxCol + 1, c As Integer = p.Key Mod Rect.MaxCol + 1
                If rc.Contains(r, c) Then result.Add(New KeyValuePair(Of Rect, CellData)(New Rect(r, c, r, c), p.Value))
            Next
            result.Sort(Function(a, b) If(a.Key.R1 <> b.Key.R1, a.Key.R1.CompareTo(b.Key.R1), a.Key.C1.CompareTo(b.Key.C1)))
            Return result
        End Function

        Public Function MergeAt(ByVal r As Integer, ByVal c As Integer) As Rect
            For Each m In Merges
                If m.Contains(r, c) Then Return m
            Next
            Return New Rect(r, c, r, c)
        End Function
    End Class

    ''' <summary>Address text of cells and rectangles.</summary>
    Friend Module AddressText
        Public Function ColumnLetters(ByVal c As Integer) As String
            Dim s As String = ""
            Do While c > 0
                Dim m As Integer = (c - 1) Mod 26
                s = Chr(65 + m) & s
                c = (c - 1) \ 26
            Loop
            Return s
        End Function

        Public Function ColumnNumber(ByVal letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Public Function FormatA1(ByVal rc As Rect, Optional ByVal rowAbs As Boolean = True, Optional ByVal colAbs As Boolean = True) As String
            Dim cr As String = If(colAbs, "$", ""), rr As String = If(rowAbs, "$", "")
            ' A rectangle covering the whole sheet counts as both whole columns and whole rows, so
            ' this check returns the column form, "$A:$IV". Excel instead gives the row form,
            ' "$1:$65536", for the address of the whole sheet.
            If rc.WholeCols Then Return cr & ColumnLetters(rc.C1) & ":" & cr & ColumnLetters(rc.C2)
            If rc.WholeRows Then Return rr & rc.R1 & ":" & rr & rc.R2
            Dim first As String = cr & ColumnLetters(rc.C1) & rr & rc.R1
            If rc.R1 = rc.R2 AndAlso rc.C1 = rc.C2 Then Return first
            Return first & ":" & cr & ColumnLetters(rc.C2) & rr & rc.R2
        End Function

        Public Function FormatR1C1(ByVal rc As Rect) As String
            If rc.WholeCols Then Return If(rc.C1 = rc.C2, "C" & rc.C1, "C" & rc.C1 & ":C" & rc.C2)
            If rc.WholeRows Then Return If(rc.R1 = rc.R2, "R" & rc.R1, "R" & rc.R1 & ":R" & rc.R2)
            Dim first As String = "R" & rc.R1 & "C" & rc.C1
            If rc.R1 = rc.R2 AndAlso rc.C1 = rc.C2 Then Return first
            Return first & ":R" & rc.R2 & "C" & rc.C2
        End Function

        Private ReadOnly partRx As New System.Text.RegularExpressions.Regex( _
            "^(?:\$?(?<col>[A-Za-z]{1,3})\$?(?<row>\d+)|\$?(?<col>[A-Za-z]{1,3})|\$?(?<row>\d+))$")

        ''' <summary>Parses "B2", "$B$2:$C$4", "A:A", "$3:$3" or "A1:$D$10" (no sheet, one area).</summary>
        Public Function ParseA1(ByVal text As String) As Rect
            Dim parts() As String = text.Trim().Split(":"c)
            If parts.Length > 2 Then Throw New ArgumentException("Bad address: " & text)
            Dim m1 = partRx.Match(parts(0))
            Dim m2 = partRx.Match(parts(parts.Length - 1))
            If Not m1.Success OrElse Not m2.Success Then Throw New ArgumentException("Bad address: " & text)
            Dim r1, c1, r2, c2 As Integer
            If m1.Groups("row").Success AndAlso m1.Groups("col").Success Then
                r1 = CInt(m1.Groups("row").Value) : c1 = ColumnNumber(m1.Groups("col").Value)
                r2 = CInt(m2.Groups("row").Value) : c2 = ColumnNumber(m2.Groups("col").Value)
            ElseIf m1.Groups("col").Success Then
                r1 = 1 : r2 = Rect.MaxRow
                c1 = ColumnNumber(m1.Groups("col").Value) : c2 = ColumnNumber(m2.Groups("col").Value)
            Else
                c1 = 1 : c2 = Rect.MaxCol
                r1 = CInt(m1.Groups("row").Value) : r2 = CInt(m2.Groups("row").Value)
            End If
            Dim rc As New Rect(r1, c1, r2, c2)
            If rc.R1 < 1 OrElse rc.C1 < 1 OrElse rc.R2 > Rect.MaxRow OrElse rc.C2 > Rect.MaxCol Then Throw New ArgumentException("Bad address: " & text)
            Return rc
        End Function
    End Module
End Namespace
