' Stand-in for Excel 2003: a small scanner of the references in formula text (A1 and R1C1),
' used for ConvertFormula, Copy, Cut, precedents and dependents. Formulas are not evaluated.

Namespace Global.Microsoft.Office.Interop.Excel

    Friend Class RefPart
        Public Row, Col As Integer
        Public RowAbs, ColAbs, HasRow, HasCol As Boolean
    End Class

    ''' <summary>One reference: an optional sheet, a cell, a range, whole columns or whole rows.</summary>
    Friend Class CellRef
        Public Sheet As String
        ''' <summary>The sheet prefix as written (quoted or not), kept while Sheet is unchanged.</summary>
        Public SheetText, OriginalSheet As String
        Public P1, P2 As RefPart
        Public Function ToRect() As Rect
            Dim last As RefPart = If(P2, P1)
            Return New Rect(If(P1.HasRow, P1.Row, 1), If(P1.HasCol, P1.Col, 1), _
                            If(last.HasRow, last.Row, Rect.MaxRow), If(last.HasCol, last.Col, Rect.MaxCol))
        End Function
        Public Sub Shift(ByVal dr As Integer, ByVal dc As Integer, ByVal relativeOnly As Boolean)
            For Each p In {P1, P2}
                If p Is Nothing Then Continue For
                If p.HasRow AndAlso Not (relativeOnly AndAlso p.RowAbs) Then p.Row += dr
                If p.HasCol AndAlso Not (relativeOnly AndAlso p.ColAbs) Then p.Col += dc
            Next
        End Sub
        Public ReadOnly Property Valid() As Boolean
            Get
                For Each p In {P1, P2}
                    If p Is Nothing Then Continue For
                    If p.HasRow AndAlso (p.Row < 1 OrElse p.Row > Rect.MaxRow) Then Return False
                    If p.HasCol AndAlso (p.Col < 1 OrElse p.Col > Rect.MaxCol) Then Return False
                Next
                Return True
            End Get
        End Property
    End Class

    Friend Module Formulas
        Private Const SheetPart As String = "(?:(?<sheet>'(?:[^']|'')+'|[\p{L}_][\w.]*)!)?"
        ''' <summary>
        ''' Column letters are matched only in upper case, so a reference typed as a1 stays plain
        ''' text in this stub, unlike Excel, which reads lowercase references too; the R1C1 pattern
        ''' below likewise needs an upper-case R and C.
        ''' </summary>
        Private ReadOnly a1Rx As New Regex("(?<![\w.$'\]!])" & SheetPart & _
            "(?:(?<p1>\$?[A-Z]{1,3}\$?\d+)(?::(?<p2>\$?[A-Z]{1,3}\$?\d+))?|(?<p1>\$?[A-Z]{1,3}):(?<p2>\$?[A-Z]{1,3})|(?<p1>\$?\d+):(?<p2>\$?\d+))(?![\w(!\[.])")
        Private Const R1C1Part As String = "R(?:\[-?\d+\]|\d+)?C(?:\[-?\d+\]|\d+)?|R(?:\[-?\d+\]|\d+)|C(?:\[-?\d+\]|\d+)"
        Private ReadOnly r1c1Rx As New Regex("(?<![\w.$'\]!])" & SheetPart & _
            "(?<p1>" & R1C1Part & ")(?::(?<p2>" & R1C1Part & "))?(?![\w(!\[.])")
        Private ReadOnly a1PartRx As New Regex("^(?<ca>\$?)(?<col>[A-Z]{1,3})?(?<ra>\$?)(?<row>\d+)?$")
        Private ReadOnly r1c1PartRx As New Regex("^(?:R(?<row>\[-?\d+\]|\d+)?(?=C|$))?(?:C(?<col>\[-?\d+\]|\d+)?)?$")

        Private Function ParsePart(ByVal text As String, ByVal style As XlReferenceStyle, ByVal baseR As Integer, ByVal baseC As Integer) As RefPart
            Dim p As New RefPart
            If style = XlReferenceStyle.xlA1 Then
                Dim m = a1PartRx.Match(text)
                p.HasCol = m.Groups("col").Success : p.HasRow = m.Groups("row").Success
                If p.HasCol Then p.Col = ColumnNumber(m.Groups("col").Value) : p.ColAbs = m.Groups("ca").Value = "$"
                If p.HasRow Then
                    p.Row = CInt(m.Groups("row").Value)
                    p.RowAbs = If(p.HasCol, m.Groups("ra").Value = "$", m.Groups("ca").Value = "$")
                End If
            Else
                p.HasRow = text.StartsWith("R") : p.HasCol = text.Contains("C")
                Dim m = r1c1PartRx.Match(text)
                If p.HasRow Then ReadR1C1(m.Groups("row"), baseR, p.Row, p.RowAbs)
                If p.HasCol Then ReadR1C1(m.Groups("col"), baseC, p.Col, p.ColAbs)
            End If
            Return p
        End Function

        Private Sub ReadR1C1(ByVal g As Group, ByVal base As Integer, ByRef n As Integer, ByRef isAbs As Boolean)
            If Not g.Success Then
                n = base : isAbs = False
            ElseIf g.Value.StartsWith("[") Then
                n = base + CInt(g.Value.Trim("["c, "]"c)) : isAbs = False
            Else
                n = CInt(g.Value) : isAbs = True
            End If
        End Sub

        Private Function FormatPart(ByVal p As RefPart, ByVal style As XlReferenceStyle, ByVal baseR As Integer, ByVal baseC As Integer) As String
            Dim s As String = ""
            If style = XlReferenceStyle.xlA1 Then
                If p.HasCol Then s &= If(p.ColAbs, "$", "") & ColumnLetters(p.Col)
                If p.HasRow Then s &= If(p.RowAbs, "$", "") & p.Row
            Else
                If p.HasRow Then s &= "R" & If(p.RowAbs, CStr(p.Row), If(p.Row = baseR, "", "[" & (p.Row - baseR) & "]"))
                If p.HasCol Then s &= "C" & If(p.ColAbs, CStr(p.Col), If(p.Col = baseC, "", "[" & (p.Col - baseC) & "]"))
            End If
            Return s
        End Function

        Public Function QuoteSheet(ByVal name As String) As String
            If Regex.IsMatch(name, "^[\p{L}_][\w.]*$") AndAlso Not a1PartRx.IsMatch(name.ToUpperInvariant()) Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        Public Function FormatRef(ByVal ref As CellRef, ByVal style As XlReferenceStyle, ByVal baseR As Integer, ByVal baseC As Integer) As String
            If Not ref.Valid Then Return "#REF!"
            Dim prefix As String = If(ref.Sheet Is Nothing, "", If(ref.Sheet = ref.OriginalSheet, ref.SheetText, QuoteSheet(ref.Sheet)) & "!")
            Dim s As String = prefix & FormatPart(ref.P1, style, baseR, baseC)
            If ref.P2 IsNot Nothing Then s &= ":" & FormatPart(ref.P2, style, baseR, baseC)
            Return s
        End Function

        ''' <summary>Rewrites every reference outside "…" literals through map; map returns Nothing
        ''' to keep the text as it was.</summary>
        Public Function MapRefs(ByVal formula As String, ByVal style As XlReferenceStyle, ByVal baseR As Integer, ByVal baseC As Integer, _
                                ByVal map As Func(Of CellRef, String)) As String
            If formula Is Nothing Then Return Nothing
            Dim rx As Regex = If(style = XlReferenceStyle.xlA1, a1Rx, r1c1Rx)
            Dim segments() As String = formula.Split(""""c)
            For i As Integer = 0 To segments.Length - 1 Step 2
                segments(i) = rx.Replace(segments(i), Function(m As Match)
                                                          Dim ref As New CellRef
                                                          If m.Groups("sheet").Success Then
                                                              Dim sh As String = m.Groups("sheet").Value
                                                              If sh.StartsWith("'") Then sh = sh.Substring(1, sh.Length - 2).Replace("''", "'")
                                                              ref.Sheet = sh
                                                              ref.OriginalSheet = sh
                                                              ref.SheetText = m.Groups("sheet").Value
                                                          End If
                                                          ref.P1 = ParsePart(m.Groups("p1").Value, style, baseR, baseC)
                                                          If m.Groups("p2").Success Then ref.P2 = ParsePart(m.Groups("p2").Value, style, baseR, baseC)
                                                          If Not ref.Valid Then Return m.Value
                                                          Dim replaced As String = map(ref)
                                                          Return If(replaced, m.Value)
                                                      End Function)
            Next
            Return String.Join("""", segments)
        End Function

        Public Function ParseRefs(ByVal formula As String, ByVal style As XlReferenceStyle, ByVal baseR As Integer, ByVal baseC As Integer) As List(Of CellRef)
            Dim refs As New List(Of CellRef)
            MapRefs(formula, style, baseR, baseC, Function(r)
                                                      refs.Add(r)
                                                      Return Nothing
                                                  End Function)
            Return refs
        End Function

        ''' <summary>Converts between styles and absolute/relative forms, relative to one cell.</summary>
        Public Function ConvertRefs(ByVal formula As String, ByVal fromStyle As XlReferenceStyle, ByVal toStyle As XlReferenceStyle, _
                                ByVal toAbsolute As Object, ByVal baseR As Integer, ByVal baseC As Integer) As String
            Return MapRefs(formula, fromStyle, baseR, baseC, Function(r)
                                                                 If toAbsolute IsNot Nothing Then
                                                                     Dim kind As Integer = CInt(toAbsolute)
                                                                     For Each p In {r.P1, r.P2}
                                                                         If p Is Nothing Then Continue For
                                                                         p.RowAbs = (kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlAbsRowRelColumn)
                                                                         p.ColAbs = (kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlRelRowAbsColumn)
                                                                     Next
                                                                 End If
                                                                 Return FormatRef(r, toStyle, baseR, baseC)
                                                             End Function)
        End Function

        ''' <summary>Formula text as it reads once copied by (dr, dc): relative parts move.</summary>
        Public Function ShiftRelative(ByVal formula As String, ByVal dr As Integer, ByVal dc As Integer) As String
            If dr = 0 AndAlso dc = 0 Then Return formula
            Return MapRefs(formula, XlReferenceStyle.xlA1, 1, 1, Function(r)
                                                                     r.Shift(dr, dc, True)
                                                                     Return FormatRef(r, XlReferenceStyle.xlA1, 1, 1)
                                                                 End Function)
        End Function

        ''' <summary>The rectangles on sheet ownSheet that a formula names.</summary>
        Public Function SameSheetRects(ByVal formula As String, ByVal ownSheet As String) As List(Of Rect)
            Dim result As New List(Of Rect)
            For Each r In ParseRefs(formula, XlReferenceStyle.xlA1, 1, 1)
                If r.Sheet Is Nothing OrElse String.Equals(r.Sheet, ownSheet, StringComparison.OrdinalIgnoreCase) Then result.Add(r.ToRect())
            Next
            Return result
        End Function
    End Module
End Namespace
