' Excel interop helpers that copy a worksheet next to itself and locate table areas from marker
' cells holding numbers in braces. CopySheet switches events and automatic calculation on while
' copying, and its Finally block always leaves them off and manual. GetValueRange reads column
' numbers from the marker cells to build the row, column and value ranges. CheckForTables scans
' later worksheets for a "/name ... Rows" marker.
Imports Excel = Microsoft.Office.Interop.Excel
Imports MSXML2
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core

Partial Module API_Functions

#Region "Excel Functions: Ranges & Tables"
    'This function copies the source sheet
    Public Function CopySheet(ByVal ws As Excel.Worksheet) As Excel.Worksheet
        Dim destWs As Excel.Worksheet
        Dim srcWb As Excel.Workbook
        Dim srcApp As Excel.Application
        Dim overWrite As Boolean

        srcWb = ws.Parent
        srcApp = srcWb.Application
        Try
            srcApp.EnableEvents = True
            srcApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            ws.Visible = Excel.XlSheetVisibility.xlSheetVisible
            ' For the last sheet, Math.Min points back at ws itself, which was just made visible,
            ' so overWrite is True and no neighbour is toggled.
            If srcWb.Sheets(Math.Min(srcWb.Sheets.Count, ws.Index + 1)).visible = Excel.XlSheetVisibility.xlSheetVisible Then
                overWrite = True
            Else
                overWrite = False
            End If
            If Not overWrite And ws.Index + 1 <= srcWb.Sheets.Count Then srcWb.Sheets(ws.Index + 1).visible = Excel.XlSheetVisibility.xlSheetVisible
            ' The copy lands directly after ws at Index+1, which pushes the temporarily unhidden
            ' neighbour to Index+2, where it is hidden again.
            ws.Copy(After:=ws)
            destWs = srcWb.Sheets(ws.Index + 1)
            If Not overWrite And ws.Index + 2 <= srcWb.Sheets.Count Then srcWb.Sheets(ws.Index + 2).visible = Excel.XlSheetVisibility.xlSheetHidden

            Return destWs
        Finally
            srcApp.EnableEvents = False
            srcApp.Calculation = Excel.XlCalculation.xlCalculationManual
        End Try
    End Function
    'Get the value, row and column ranges dynamically based on the top corner and the row & column declarations
    Function GetValueRange(r As Excel.Range, re As Excel.Range, ws As Excel.Worksheet) As TableRange
        GetValueRange = New TableRange
        Dim row As Long = r.Row
        Dim titlerow As Long
        ' Takes the text between the first "{" and the next "}", so "X{3}" gives column 3; a value
        ' with no "{" throws an index error.
        Dim col As Long = Split(Split(r.Value, "{")(1), "}")(0)
        ' If the end marker's row is empty in this column, the table ends one row higher.
        If ws.Cells(re.Row, col).value Is Nothing Then
            titlerow = re.Row - 1
        Else
            titlerow = re.Row
        End If
        Dim colend As Long = Split(Split(r.Offset(0, 1).Value, "{")(1), "}")(0)
        Dim rowend As Long = Split(Split(re.Value, "{")(1), "}")(0)
        Dim v As Long
        If col <> colend Then
            v = row
            ' Skips rows that are empty or not numeric once ER, EC, R, C, Z, X and Y are removed
            ' ("R12" becomes "12" and stops the loop), but never goes past titlerow.
            Do While (CStr(ws.Cells(v, col).value) = "" Or Not IsNumeric(Replace(Replace(Replace(Replace(Replace(Replace(Replace(ws.Cells(v, col).value, "ER", ""), "EC", ""), "R", ""), "C", ""), "Z", ""), "X", ""), "Y", ""))) And v <= titlerow - 1
                v = v + 1
            Loop
            GetValueRange.rowRange = ws.Range(ws.Cells(v, col), ws.Cells(titlerow, col))
        Else
            ' With no separate row-header column, values start on the row below r.
            v = row + 1
            GetValueRange.rowRange = Nothing
        End If
        Dim z As Long = colend
        ' Skips empty header cells in row r, stopping at rowend-1 at most.
        Do While CStr(ws.Cells(row, z).value) = "" And z < rowend - 1
            z = z + 1
        Loop
        GetValueRange.columnRange = ws.Range(ws.Cells(row, z), ws.Cells(row, rowend))
        GetValueRange.valueRange = ws.Range(ws.Cells(v, z), ws.Cells(titlerow, rowend))
        Return GetValueRange
    End Function
    'Checks if a worksheet after the given one in the workbook has a table with a certain name
    Function CheckForTables(ws As Excel.Worksheet, tablename As String) As Boolean
        For i As Long = ws.Index + 1 To ws.Parent.worksheets.count
            ' The "*" wildcard allows any text between the table name and " Rows".
            If ws.Parent.worksheets(i).usedrange.find("/" & tablename & "* Rows") IsNot Nothing Then
                Return True
            End If
        Next
        Return False
    End Function
#End Region
End Module
