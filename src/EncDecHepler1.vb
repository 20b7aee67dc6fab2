' Appends a new worksheet at the end of the active workbook through Excel interop and returns it.
Imports Microsoft.Office.Interop.Excel
Public Class EncDecHepler1

    Function addWorksheet() As Worksheet
        'Function to add a worksheet.

        Dim alreadyAddedWorkSheet As Worksheet
        Dim addedWorkSheetName As String
        Dim targetSheet As Worksheet

        Dim numberOfSheets As Integer

        With Globals.ThisAddIn.Application.ActiveWorkbook
            With .Worksheets
                ' Count is taken before Add, so numberOfSheets + 1 is the last index afterwards; 3
                ' sheets gives index 4.
                numberOfSheets = .Count
                alreadyAddedWorkSheet = .Item(numberOfSheets)
                .Add()
                targetSheet = .Item(numberOfSheets + 1)
                addedWorkSheetName = targetSheet.Name

                Dim wsNew As Worksheet
                wsNew = Globals.ThisAddIn.Application.ActiveWorkbook.ActiveSheet
                ' Add inserts the new sheet before the active one and activates it, so this move
                ' puts the new sheet last.
                wsNew.Move(After:=.Item(numberOfSheets + 1))

                addWorksheet = wsNew
            End With
        End With

    End Function


End Class
