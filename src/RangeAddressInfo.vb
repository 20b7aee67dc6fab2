' Parses an Excel range's R1C1 address into start and end row/column pairs and tests whether cells
' or other ranges fall inside it. Construction or parseRange fills startUnit and endUnit, with 0
' marking a missing row or column as in whole-column or whole-row addresses. prepareRect turns
' these into an inclusive rectangle in startRect/endRect, which isIncludePoint builds on first use
' and the public inclusion tests read.
Imports Microsoft.Office.Interop

Public Class RangeAddressInfo
    ''' <summary>
    ''' One corner: r1 is the row, c1 the column, and 0 means that part was absent from the address.
    ''' </summary>
    Private Class UnitInfo
        Public r1 As Integer = 0
        Public c1 As Integer = 0
    End Class
    Private startUnit As UnitInfo
    Private endUnit As UnitInfo
    ''' <summary>
    ''' Normalized inclusive corners from prepareRect; Nothing until it runs, so the getRect
    ''' accessors need it called first.
    ''' </summary>
    Private startRect As UnitInfo
    Private endRect As UnitInfo

    Public Sub New()
        startUnit = New UnitInfo
        endUnit = New UnitInfo
    End Sub

    ''' <summary>
    ''' With no colon in the address, parseR1C1 leaves endUnit untouched, so the check below gives
    ''' it 0,0, which prepareRect reads as a single cell.
    ''' </summary>
    Public Sub New(ByVal trange As Excel.Range)
        Try
            parseRange(trange)
            If startUnit Is Nothing Then startUnit = New UnitInfo
            If endUnit Is Nothing Then endUnit = New UnitInfo
        Catch ex As Exception
            ' Each method rethrows with its own name appended, so the message builds a trail like
            ' ':parseUnitR1C1:parseR1C1:parseRange:RangeAddressInfo.New'.
            Throw New Exception(ex.Message & ":RangeAddressInfo.New", ex)
        End Try

    End Sub

    Public Function getRs() As Integer
        Return startUnit.r1
    End Function

    Public Function getCs() As Integer
        Return startUnit.c1
    End Function

    Public Function getRe() As Integer
        Return endUnit.r1
    End Function

    Public Function getCe() As Integer
        Return endUnit.c1
    End Function

    Public Function getRectRs() As Integer
        Return startRect.r1
    End Function

    Public Function getRectCs() As Integer
        Return startRect.c1
    End Function

    Public Function getRectRe() As Integer
        Return endRect.r1
    End Function

    Public Function getRectCe() As Integer
        Return endRect.c1
    End Function

    ''' <summary>
    ''' Setters change only the parsed corners; once the rectangle exists, isIncludePoint keeps
    ''' using it until prepareRect is called again.
    ''' </summary>
    Public Sub setRs(ByVal val As Integer)
        startUnit.r1 = val
    End Sub

    Public Sub setCs(ByVal val As Integer)
        startUnit.c1 = val
    End Sub

    Public Sub setRe(ByVal val As Integer)
        endUnit.r1 = val
    End Sub

    Public Sub setCe(ByVal val As Integer)
        endUnit.c1 = val
    End Sub

    ''' <summary>
    ''' A missing row (whole columns) spans rows 1 to Integer.MaxValue, a missing column (whole
    ''' rows) spans columns 1 to Integer.MaxValue, and an absent end corner repeats the start. For
    ''' 'C3:C5', start (0,3) and end (0,5) give rows 1..MaxValue and columns 3..5.
    ''' </summary>
    Public Sub prepareRect()
        Try
            If startRect Is Nothing Then startRect = New UnitInfo
            If endRect Is Nothing Then endRect = New UnitInfo
            If startUnit.r1 > 0 And startUnit.c1 > 0 Then
                startRect.c1 = startUnit.c1
                startRect.r1 = startUnit.r1
                If endUnit.r1 > 0 And endUnit.c1 > 0 Then
                    endRect.c1 = endUnit.c1
                    endRect.r1 = endUnit.r1
                Else
                    endRect.c1 = startUnit.c1
                    endRect.r1 = startUnit.r1
                End If
            ElseIf startUnit.r1 = 0 Then
                startRect.c1 = startUnit.c1
                startRect.r1 = 1
                endRect.r1 = Integer.MaxValue
                If endUnit.c1 > 0 Then
                    endRect.c1 = endUnit.c1
                Else
                    endRect.c1 = startUnit.c1
                End If
            ElseIf startUnit.c1 = 0 Then
                startRect.c1 = 1
                startRect.r1 = startUnit.r1
                endRect.c1 = Integer.MaxValue
                If endUnit.r1 > 0 Then
                    endRect.r1 = endUnit.r1
                Else
                    endRect.r1 = startUnit.r1
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message & ":prepareRect", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same normalization as prepareRect, but written as the parsed corners of a new instance
    ''' through its setters, leaving this object's fields unchanged.
    ''' </summary>
    Private Function makeRectangle() As RangeAddressInfo
        Try
            Dim ret As New RangeAddressInfo
            If startUnit.r1 > 0 And startUnit.c1 > 0 Then
                ret.setCs(startUnit.c1)
                ret.setRs(startUnit.r1)
                If endUnit.r1 > 0 And endUnit.c1 > 0 Then
                    ret.setCe(endUnit.c1)
                    ret.setRe(endUnit.r1)
                Else
                    ret.setCe(startUnit.c1)
                    ret.setRe(startUnit.r1)
                End If
            ElseIf startUnit.r1 = 0 Then
                ret.setCs(startUnit.c1)
                ret.setRs(1)
                ret.setRe(Integer.MaxValue)
                If endUnit.c1 > 0 Then
                    ret.setCe(endUnit.c1)
                Else
                    ret.setCe(startUnit.c1)
                End If
            ElseIf startUnit.c1 = 0 Then
                ret.setCs(1)
                ret.setRs(startUnit.r1)
                ret.setCe(Integer.MaxValue)
                If endUnit.r1 > 0 Then
                    ret.setRe(endUnit.r1)
                Else
                    ret.setRe(startUnit.r1)
                End If
            End If
            Return ret
        Catch ex As Exception
            Throw New Exception(ex.Message & ":makeRectangle", ex)
        End Try
    End Function

    Public Sub parseRange(ByVal trange As Excel.Range)
        Try
            Dim adress As String
            ' Default absolute flags in R1C1 style give forms like 'R2C3:R5C7', 'C3:C5' for whole
            ' columns or 'R2:R5' for whole rows.
            adress = trange.Address(, , Excel.XlReferenceStyle.xlR1C1)
            parseR1C1(adress)

        Catch ex As Exception
            Throw New Exception(ex.Message & ":parseRange", ex)

        End Try
    End Sub

    Private Sub parseR1C1(ByVal r1c1adress As String)
        Try
            Dim adress1 As String = Nothing
            Dim adress2 As String = Nothing
            Dim len, i As Integer
            len = r1c1adress.Length
            i = r1c1adress.IndexOf(":")
            If i >= 0 Then
                adress1 = r1c1adress.Substring(0, i)
                adress2 = r1c1adress.Substring(i + 1, len - i - 1)
            Else
                adress1 = r1c1adress
            End If
            startUnit = parseUnitR1C1(adress1)
            If adress2 IsNot Nothing Then
                endUnit = parseUnitR1C1(adress2)
            End If


        Catch ex As Exception
            Throw New Exception(ex.Message & ":parseR1C1", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the digits after R and after C. For 'R2C3', ir=0 and ic=2, so the row substring is (1,
    ''' 1) = '2' and the column substring is (3, 1) = '3'; the lengths ic-1 and l-1 count from a
    ''' leading letter at index 0. A missing letter leaves that part 0, and non-numeric text makes
    ''' Integer.Parse throw.
    ''' </summary>
    Private Function parseUnitR1C1(ByVal unitStr As String) As UnitInfo
        Try
            Dim ret As New UnitInfo
            Dim l As Integer = unitStr.Length
            Dim sr As String = Nothing
            Dim sc As String = Nothing
            Dim ir As Integer = unitStr.IndexOf("R")
            Dim ic As Integer = unitStr.IndexOf("C")
            If ir >= 0 And ic >= 0 Then
                sr = unitStr.Substring(ir + 1, ic - 1)
                sc = unitStr.Substring(ic + 1, l - ic - 1)
            ElseIf ir >= 0 Then
                sr = unitStr.Substring(ir + 1, l - 1)
            ElseIf ic >= 0 Then
                sc = unitStr.Substring(ic + 1, l - 1)
            End If
            If sr IsNot Nothing Then
                ret.r1 = Integer.Parse(sr)
            End If
            If sc IsNot Nothing Then
                ret.c1 = Integer.Parse(sc)
            End If
            Return ret
        Catch ex As Exception
            Throw New Exception(ex.Message & ":parseUnitR1C1", ex)
        End Try
    End Function

    Private Function isIncludePoint(ByVal pntR As Integer, ByVal pntC As Integer) As Boolean
        Try
            ' The rectangle is built lazily on the first test; both axes use inclusive bounds.
            If startRect Is Nothing Then prepareRect()
            If (pntC < startRect.c1) Or (pntC > endRect.c1) Then
                Return False
            End If
            If (pntR < startRect.r1) Or (pntR > endRect.r1) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message & ":isIncludePoint", ex)
        End Try
    End Function

    ''' <summary>
    ''' Tests only the given range's top-left cell, so a range that merely starts inside counts as
    ''' included.
    ''' </summary>
    Public Function isIncludeSingleRange(ByVal singleRange As Excel.Range) As Boolean
        Try
            Dim trngInfo As New RangeAddressInfo(singleRange)
            Return isIncludePoint(trngInfo.getRs, trngInfo.getCs)
        Catch ex As Exception
            Throw New Exception(ex.Message & ":isIncludeSingleRange", ex)

        End Try
    End Function

    ''' <summary>
    ''' Both rectangles are axis-aligned, so the other range is wholly inside when its two opposite
    ''' corners are. E.g. 'C3:C5' includes 'R2C4:R9C5' because (2,4) and (9,5) both pass.
    ''' </summary>
    Public Function isIncludeRange(ByVal singleRange As Excel.Range) As Boolean
        Try
            Dim trngInfo As New RangeAddressInfo(singleRange)
            trngInfo.prepareRect()
            Dim ret As Boolean = isIncludePoint(trngInfo.getRectRs, trngInfo.getRectCs)
            If Not ret Then Return False
            ret = isIncludePoint(trngInfo.getRectRe, trngInfo.getRectCe)
            Return ret
        Catch ex As Exception
            Throw New Exception(ex.Message & ":isIncludeRange", ex)

        End Try
    End Function

End Class
