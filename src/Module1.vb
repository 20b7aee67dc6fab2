' Shared helpers for Excel automation code: one reads an install directory from the current user's
' registry, and the rest search or edit formula text and compare ranges. makeCommentIndexs finds
' double-quoted spans as start and end index pairs. replaceStrNoComment and findStrNoComment walk
' those spans in ascending order and act only on the gaps between them, so quoted literals stay
' untouched. isIncludeRange tests whether one Excel range lies wholly inside another.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Module Module1
    '
    Public viewerApp As Excel.Application
    Public viewerUseName As String = "B-PriberexB-Cellcrypt"
    Public schemaVersion As String = "1.0"
    '
    Function getSeagull_home() As String
        ' Reads SEAGULL_HOME under HKCU\Software\B-Priberex; an empty string means the key itself
        ' is absent, and the launcher classes treat a zero length as not installed.
        Dim rk As RegistryKey
        rk = Microsoft.Win32.Registry.CurrentUser _
            .OpenSubKey("Software\B-Priberex")
        If rk Is Nothing Then
            Return ""
        End If
        Dim sh As String
        sh = CStr(rk.GetValue("SEAGULL_HOME"))
        rk.Close()
        Return sh
    End Function

    ''' <summary>
    ''' Replaces each sheetnameFrom outside double-quoted spans with the quoted target name and
    ''' copies quoted spans verbatim; for example fmlStr a"a"a, from a, to B yields 'B'"a"'B'.
    ''' </summary>
    Public Function replaceStrNoComment(ByVal fmlStr As String, ByVal sheetnameFrom As String, _
                                        ByVal sheetnameTo As String) As String
        Try
            Dim preString, targetString As String
            Dim pos, pos0, pos1, pos2 As Integer
            Dim optPos As Integer
            Dim newStr As String
            'コメントの開始位置と終了位置を取得
            Dim optStr As String
            ' An empty target name deletes matches rather than inserting an empty pair of single
            ' quotes.
            If sheetnameTo.Length > 0 Then
                optStr = "'" + sheetnameTo + "'"
            Else
                optStr = ""
            End If
            Dim coll As Collection
            coll = makeCommentIndexs(fmlStr)
            ' With no complete quoted span, the whole string is replaced in one call.
            If (coll.Count = 0) Then
                Return fmlStr.Replace(sheetnameFrom, optStr) ' 2008/12/21
            End If
            'コメント部分を除いて置き換え
            optPos = 0
            newStr = ""
            Dim obj As ValvoRa.StartEndIndex
            For Each obj In coll
                pos1 = obj.start_index
                pos2 = obj.end_index
                ' pos0 is the length of the unquoted gap from the end of the previous span to this
                ' span's start; spans come in ascending order, so it is not negative.
                pos0 = pos1 - optPos
                preString = fmlStr.Substring(optPos, pos0)
                newStr = newStr + preString.Replace(sheetnameFrom, optStr) '2008/12/21
                ' Span length counts both quote characters, so start 1 and end 3 give 3.
                pos = pos2 - pos1 + 1
                targetString = fmlStr.Substring(pos1, pos)
                newStr = newStr + targetString
                ' The next gap begins just past the closing quote.
                optPos = pos2 + 1
            Next obj
            ' Text after the last closing quote is still replaced.
            If (optPos < fmlStr.Length) Then
                preString = fmlStr.Substring(optPos)
                newStr = newStr + preString.Replace(sheetnameFrom, optStr) ' 2008/12/21
            End If
            Return newStr

        Catch ex As Exception
            ' Failures are rethrown with a location tag on the message, and the original is kept
            ' as the inner exception.
            Throw New Exception(ex.Message & ":EncEngine2.replaceSheetName", ex)
        End Try
    End Function
    ''' <summary>
    ''' Pairs double quotes left to right, first with second, third with fourth, and returns each
    ''' pair as a StartEndIndex in ascending order; an unpartnered final quote is ignored, so
    ''' ab"cd"e"f yields only the span (2,5).
    ''' </summary>
    Public Function makeCommentIndexs(ByVal targetStr As String) As Collection
        Dim coll As New Collection
        Dim inp As Integer = 0
        Dim st_pos As Integer
        Dim ed_pos As Integer
        Do
            st_pos = targetStr.IndexOf(""""c, inp)

            If (st_pos < 0) Then
                Return coll
            End If

            ' A quote in the last position has no partner, so scanning stops.
            If (st_pos = targetStr.Length - 1) Then
                Return coll
            End If
            ed_pos = targetStr.IndexOf(""""c, st_pos + 1)
            If (ed_pos < 0) Then
                Return coll
            End If
            Dim obj As New ValvoRa.StartEndIndex
            obj.start_index = st_pos
            obj.end_index = ed_pos
            coll.Add(obj)
            inp = ed_pos + 1
            ' Stops once the closing quote ends the string, since nothing remains to scan.
            If (inp >= targetStr.Length) Then
                Return coll
            End If
        Loop
    End Function
    ''' <summary>
    ''' Returns the index in fmlStr of the first findStr match lying wholly in one unquoted gap, or
    ''' -1; for fmlStr "x"x and findStr x, the gap before the span is empty, and the tail match at
    ''' gap offset 0 becomes 3.
    ''' </summary>
    Public Function findStrNoComment(ByVal fmlStr As String, ByVal findStr As String) As Integer
        Try
            Dim pos0, pos1, pos2 As Integer
            Dim optPos As Integer
            Dim preString, targetString As String
            'コメントの開始位置と終了位置を取得
            Dim coll As Collection
            coll = makeCommentIndexs(fmlStr)
            If (coll.Count = 0) Then
                pos1 = fmlStr.IndexOf(findStr)
                Return pos1
            End If
            'コメント部分を除いて検索
            optPos = 0
            targetString = ""
            Dim offset As ValvoRa.StartEndIndex
            For Each offset In coll
                pos1 = offset.start_index
                pos2 = offset.end_index
                pos0 = pos1 - optPos
                preString = fmlStr.Substring(optPos, pos0)
                ' Each gap is searched on its own, so a match that would cross a quote is not
                ' found.
                pos1 = preString.IndexOf(findStr)
                If (pos1 <> -1) Then
                    ' Converts the gap-relative index back to an index into fmlStr.
                    Return optPos + pos1
                End If
                optPos = pos2 + 1
            Next offset
            If (optPos < fmlStr.Length) Then
                preString = fmlStr.Substring(optPos)
                pos0 = preString.IndexOf(findStr)
                If (pos0 <> -1) Then pos0 = optPos + pos0
                Return pos0
            End If
            ' Reached when the last span ends the string and no earlier gap held a match.
            Return -1
        Catch ex As Exception
            Throw New Exception(ex.Message & ":Module1.findStrNoComment", ex)
        End Try
    End Function
    '2008/12/21
    Public Function isIncludeRange(ByRef selrange As Excel.Range, ByRef tarrange As Excel.Range) As Boolean
        ' True only when the ranges overlap and their intersection has the same relative A1
        ' address as tarrange; selrange A1:C3 with tarrange B2:D4 intersects to B2:C3, so the
        ' result is False.
        Try
            Dim app As Excel.Application = selrange.Application
            Dim intersection As Excel.Range
            intersection = app.Intersect(selrange, tarrange)
            If (intersection Is Nothing) Then
                Return False
            End If
            Dim tarAddress, interAddress As String
            tarAddress = tarrange.Address(False, False, Excel.XlReferenceStyle.xlA1)
            interAddress = intersection.Address(False, False, Excel.XlReferenceStyle.xlA1)
            Return tarAddress.Equals(interAddress)
        Catch ex As Exception
            Throw New Exception(ex.Message & ":Module1.isIncludeRange", ex)
        End Try
    End Function

End Module
