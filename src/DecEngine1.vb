' Restores formulas into a sheet being decrypted, from two sources: rows of a save sheet and XML
' formula units. replaceRefFormura walks columns D and E of the save sheet from row 2. It takes a
' cell address from each D formula and writes the E formula there on the target sheet, unless the
' formula holds #REF! or isRequredSetFormula finds that cell in another unprocessed encrypted
' area. replaceInnerFormula writes each sgl:formulaUnit formula, shifting its address and its
' references through offsetFormula when the area has moved. deleteSheetName strips the target
' sheet's name prefix from formulas, and most methods wrap failures with their own name before
' rethrowing.
Option Explicit On
Imports Microsoft.Office.Interop
Imports System.Xml
Imports VB = Microsoft.VisualBasic
Public Class DecEngine1
    ''' <summary>
    ''' D1 is read only as a gate, and an empty D1 means nothing is restored; after that, encAdrStr
    ''' is reused for each row's address taken from the D formula.
    ''' </summary>
    Public Sub replaceRefFormura(ByRef targetSheet As Excel.Worksheet, ByRef saveSheet As Excel.Worksheet, ByRef encAdrColl As VB.Collection)

        Try
            Dim rAddressStr As String
            Dim oRange As Excel.Range
            Dim tFormula As String
            Dim fmAdress As String
            Dim fmRange As Excel.Range
            Dim sFormula As String
            Dim encAdrStr As String
            Dim AddCount As Integer
            Dim targetSheetName As String
            Dim saveSheetName As String

            encAdrStr = saveSheet.Range("D1").Value
            If encAdrStr Is Nothing Then
                Exit Sub
            End If

            If encAdrStr.Length = 0 Then
                Exit Sub
            End If
            ''行ループ開始
            'ある行を更新する処理開始

            AddCount = 2 'encAdr=D1 アドレス行を飛ばす

            targetSheetName = targetSheet.Name
            saveSheetName = saveSheet.Name

            ' The loop ends only when a D cell is empty or an exception leaves the method; each
            ' row from 2 on is one saved cell, with D giving its address formula and E the formula
            ' to restore.
            Do 'exitがあるこのループに入る条件なし

                rAddressStr = "D" & AddCount
                fmAdress = "E" & AddCount
                oRange = saveSheet.Range(rAddressStr)
                fmRange = saveSheet.Range(fmAdress)
                tFormula = oRange.Formula
                sFormula = fmRange.Formula
                If tFormula Is Nothing Then
                    Exit Sub
                End If

                If tFormula.Length = 0 Then
                    Exit Sub
                End If

                ' A row whose E cell is empty has no formula to restore, so it is skipped and the
                ' scan goes on to the next row.
                If sFormula Is Nothing Then
                    AddCount = AddCount + 1
                Else
                    If sFormula.Length = 0 Then
                        AddCount = AddCount + 1
                    Else
                        ' For example, D2 holding =Sheet1!B3 gives B3 as the target address.
                        encAdrStr = extractAddress(tFormula)
                        Dim findp As Integer
                        findp = findStrNoComment(sFormula, "#REF!")
                        ' When #REF! is found, the formula is never written; the message only
                        ' shows it with the sheet name stripped, and this method leaves the target
                        ' cell as it is.
                        If findp <> -1 Then '"#REF!"を見つけた場合
                            sFormula = deleteSheetName(sFormula, targetSheetName)
                            MsgBox(encAdrStr & "に設定された以下の計算式中のセルが削除されているため計算式を復元することができません。数値として復元します" & vbCrLf & sFormula, MsgBoxStyle.Exclamation)
                        Else
                            Dim isProcFormulaRange As Boolean
                            isProcFormulaRange = isRequredSetFormula(targetSheet, encAdrColl, saveSheetName, encAdrStr)
                            If isProcFormulaRange Then '数式を処理する必要があると判定
                                fmRange = targetSheet.Range(encAdrStr)
                                sFormula = deleteSheetName(sFormula, targetSheetName)
                                ' A formula that Excel rejects only produces a message, and the
                                ' loop continues with the next row.
                                Try

                                    fmRange.Formula = sFormula
                                Catch ex As Exception
                                    MsgBox(encAdrStr & "に次の計算式を設定することができませんでした" & vbCrLf & sFormula, MsgBoxStyle.OkOnly)
                                End Try

                            End If
                        End If
                        ' Placed after both branches, so every row with a non-empty E cell
                        ' advances the row counter whether or not its formula was written.
                        AddCount = AddCount + 1
                    End If

                End If

            Loop

        Catch ex As Exception
            Throw New Exception(ex.Message & "(DecEngine1.replaceRefFormura)", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Returns False as soon as isIncludeRange reports true for fmlAdr against any address of an
    ''' EncAddressInfo that is not yet processed and belongs to a sheet other than encSheetname;
    ''' otherwise returns True, including for an empty collection.
    ''' </summary>
    Private Function isRequredSetFormula(ByRef targetSheet As Excel.Worksheet, ByRef encAdrColl As VB.Collection, ByVal encSheetname As String, ByVal fmlAdr As String) As Boolean

        Dim fmlRange As Excel.Range
        fmlRange = targetSheet.Range(fmlAdr)
        Dim eai As EncAddressInfo
        Dim vAdrColl As VB.Collection
        Dim sAdress As String
        Dim rng As Excel.Range
        Dim crFlg As Boolean
        Dim isProcRange As Boolean

        Try
            For Each eai In encAdrColl

                If eai.isProcessed Then
                    Continue For
                End If

                ' String.Compare with two arguments is case-sensitive, so names that differ only
                ' in case count as another sheet.
                If String.Compare(eai.encSheetName, encSheetname) = 0 Then
                    Continue For
                End If


                vAdrColl = eai.addressColl
                If vAdrColl Is Nothing Then
                    Continue For
                End If

                For Each sAdress In vAdrColl
                    rng = targetSheet.Range(sAdress)

                    crFlg = isIncludeRange(rng, fmlRange)
                    If crFlg Then
                        isProcRange = False
                        ' GoTo leaves both loops at once, bypassing Return True so the False
                        ' result is returned at iirend.
                        GoTo iirend
                    End If

                Next

            Next

        Catch ex As Exception
            Throw
        End Try
        Return True

iirend:
        Return isProcRange

    End Function
    Public Sub replaceInnerFormula(ByRef targetSheet As Excel.Worksheet, ByVal orginCell As String, _
                               ByVal targetCell As String, ByRef oFormulaList As Xml.XmlNode, ByRef nsmgr As Xml.XmlNamespaceManager, _
                               ByVal isMsgBox As Boolean)

        Dim count As Integer
        Dim i As Integer
        Dim addStr As String
        Dim fmlStr As String
        Dim addNode As XmlNode
        Dim fmlNode As XmlNode
        Dim fmlRoot As XmlNode
        Dim rowNodes As XmlNodeList
        Dim rangeAdr As Excel.Range
        Dim tateOffset As Integer
        Dim yokoOffset As Integer
        Dim oran As Excel.Range
        Dim tran As Excel.Range

        Try

            If oFormulaList Is Nothing Then
                Exit Sub
            End If
            ' With isMsgBox set, the user is asked first, and any answer other than Yes leaves the
            ' sheet untouched.
            If isMsgBox Then
                Dim msg As String
                Dim style As MsgBoxStyle
                Dim response As MsgBoxResult
                msg = "暗号領域" & "(" & targetCell & ")" & "に計算式が含まれていました。"
                msg += "計算式を復号化しますか？" & vbCrLf
                msg += "ただし、暗号領域と計算対象セルの相対関係が変わっていた場合は正しく再計算が行われません。"
                style = MsgBoxStyle.Question Or MsgBoxStyle.YesNo
                response = MsgBox(msg, style)

                If response <> vbYes Then
                    Exit Sub
                End If

            End If

            tateOffset = 0
            yokoOffset = 0
            oran = Nothing
            tran = Nothing
            ' The shift is the difference of the getRs and getCs values of target and origin, used
            ' as Range.Offset row and column arguments. For example, differences of 3 and 2 move a
            ' unit saved at C3 to E6. If either cell is Nothing, both offsets stay 0 and formulas
            ' go to their saved addresses unchanged.
            If orginCell IsNot Nothing And targetCell IsNot Nothing Then
                oran = targetSheet.Range(orginCell)
                tran = targetSheet.Range(targetCell)
                Dim oris As RangeAddressInfo
                Dim tris As RangeAddressInfo
                oris = New RangeAddressInfo(oran)
                tris = New RangeAddressInfo(tran)
                tateOffset = tris.getRs() - oris.getRs()
                yokoOffset = tris.getCs() - oris.getCs()

            End If
            ' Each unit needs sgl:address and sgl:formula children resolved through nsmgr; if
            ' either is missing, InnerText throws and the Catch wraps the error.
            rowNodes = oFormulaList.SelectNodes("sgl:formulaUnit", nsmgr)
            If rowNodes Is Nothing Then
                Exit Sub
            End If
            count = rowNodes.Count
            If count = 0 Then
                Exit Sub
            End If
            For i = 0 To count - 1
                fmlRoot = rowNodes.Item(i)
                'fmlRootの子ノード中で名前がaddressとformulaであるノードを取得
                addNode = fmlRoot.SelectSingleNode("sgl:address", nsmgr)
                fmlNode = fmlRoot.SelectSingleNode("sgl:formula", nsmgr)
                addStr = addNode.InnerText
                fmlStr = fmlNode.InnerText
                ' The address and the formula are shifted together, so references inside a formula
                ' move by the same distance as the cell holding it.
                If tateOffset <> 0 Or yokoOffset <> 0 Then
                    rangeAdr = targetSheet.Range(addStr).Offset(tateOffset, yokoOffset)
                    fmlStr = offsetFormula(fmlStr, oran, tran)
                Else
                    rangeAdr = targetSheet.Range(addStr)
                End If
                rangeAdr.Formula = fmlStr
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message & "(DecEngine1.replaceInnerFormula)", ex)
        End Try


    End Sub
    ''' <summary>
    ''' Shifts references by a round trip through R1C1. The first call expresses each reference
    ''' relative to orgRange, held in orgFmlA1 as R1C1 text, and the second turns those offsets back
    ''' into A1 measured from trgRange. For example, =A1 with origin B2 becomes =R[-1]C[-1], then
    ''' =C4 from D5. Both calls ask for xlRelative, so absolute references become relative and move
    ''' too.
    ''' </summary>
    Private Function offsetFormula(ByVal formula As String, ByVal orgRange As Excel.Range, ByVal trgRange As Excel.Range) As String

        Dim orgFmlA1 As String
        Dim xlApp As Excel.Application

        Try
            xlApp = Globals.ThisAddIn.Application
            orgFmlA1 = xlApp.ConvertFormula(formula, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceType.xlRelative, orgRange)
            offsetFormula = xlApp.ConvertFormula(orgFmlA1, Excel.XlReferenceStyle.xlR1C1, Excel.XlReferenceStyle.xlA1, Excel.XlReferenceType.xlRelative, trgRange)
        Catch ex As Exception
            Throw New Exception(ex.Message & "(DecEngine1.offsetFormula)", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns the text after the first '!', or after the first '=' when there is no '!', or an
    ''' empty string when there is neither; =Sheet1!B3 and =B3 both give B3.
    ''' </summary>
    Private Function extractAddress(ByVal formulaStr As String) As String
        Dim i As Integer
        Try

            i = formulaStr.IndexOf("!")
            If i < 0 Then
                i = formulaStr.IndexOf("=")
                If i < 0 Then
                    extractAddress = ""
                    Exit Function
                Else
                    extractAddress = formulaStr.Substring(i + 1)
                End If
            Else
                extractAddress = formulaStr.Substring(i + 1)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message & "(DecEngine1.extractAddress)", ex)
        End Try
        Exit Function
    End Function
    ''' <summary>
    ''' Removes the unquoted and then the quoted sheet prefix through replaceStrNoComment; for sheet
    ''' Sheet1, =Sheet1!A1+'Sheet1'!B2 becomes =A1+B2. The unquoted pass leaves the quoted form
    ''' alone because the closing quote sits before '!'.
    ''' </summary>
    Private Function deleteSheetName(ByVal formulaStr As String, ByVal sheetname As String) As String
        Try

            Dim relestr As String
            Dim strbuf As String
            Dim tstr As String

            relestr = sheetname & "!"
            strbuf = replaceStrNoComment(formulaStr, relestr, "")
            tstr = "'" & sheetname & "'!"
            deleteSheetName = replaceStrNoComment(strbuf, tstr, "")


        Catch ex As Exception
            Throw New Exception(ex.Message & "(DecEngine1.deleteSheetName)", ex)
        End Try

    End Function


End Class
