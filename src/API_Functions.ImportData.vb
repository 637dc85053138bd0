' Imports parsed XBRL tables into the active workbook and checks extra validation formulas against
' the imported facts. AddDataToFile switches off screen updating, events and automatic
' calculation, then for CRDIV files turns a short last dot-segment of a table name into a
' dimension. It then locates each table's value range through marker cells and writes its facts,
' and marks the sheet "Reported" on an Index sheet. GetTableRange does the marker search and
' shares CurrentWS with other code, while referenceList collects missing cells and is saved
' through SaveErrors when the import finishes. CheckExtraErrors swaps {concept,context,dimension}
' placeholders for fact values and has Excel evaluate the result.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Newtonsoft.Json
Imports SymeVik.GlobalFunctions
Imports System.Text

Partial Module API_Functions
    ''' <summary>
    ''' Checks each validation row (from row 2: A and D give the name, B the table, C the formula)
    ''' and appends the name of every formula that does not evaluate to True; any row that throws
    ''' is skipped.
    ''' </summary>
    Public Sub CheckExtraErrors(xbrlData As XBRLData, ws As Worksheet)

        Dim errors As New System.Text.StringBuilder
        Dim str As String
        Dim formelName As String
        Dim tableName As String
        Dim start As Long
        Dim factstr As List(Of String)
        Dim formelstr As List(Of String)
        Dim formel As String
        Dim tbl As Table
        Dim vl As Object

        ' Rows run from 2 to the last filled cell in column A.
        For i As Long = 2 To ws.Cells(ws.Rows.Count, 1).End(XlDirection.xlUp).Row
            Try

                formel = ws.Cells(i, 3).value
                formelName = ws.Cells(i, 1).value & ": " & ws.Cells(i, 4).value
                tableName = ws.Cells(i, 2).value
                ' A formula for a table missing from the data is skipped, so it is never reported
                ' as failing.
                If xbrlData.tables.FindAll(Function(x) x.tableName = tableName).Count = 0 Then Continue For
                factstr = New List(Of String)
                formelstr = New List(Of String)

                ' factCount is moved to the closing brace inside the loop, so the next step
                ' resumes after the placeholder. A placeholder with fewer than three comma parts
                ' makes Split's index throw, and the outer Catch then drops the whole row.
                For factCount = 1 To Len(formel)
                    If Mid(formel, factCount, 1) = "{" Then
                        start = factCount
                        Do Until factCount > Len(formel) OrElse Mid(formel, factCount, 1) = "}"
                            factCount += 1
                        Loop
                        str = Mid(formel, start, factCount - start + 1)
                        formelstr.Add(str)
                        Dim form As String = Mid(Split(str, ",")(0), 2)
                        Dim ctx As String = Split(str, ",")(1)
                        ' Example: for "{a,c1,d1}" this gives form "a" (Mid drops the "{"), ctx
                        ' "c1" and dim1 "d1" (Left drops the "}").
                        Dim dim1 As String = Left(Split(str, ",")(2), Len(Split(str, ",")(2)) - 1)

                        If xbrlData.tables.FindAll(Function(x) x.tableName = tableName).Count > 0 Then
                            tbl = xbrlData.tables.Find(Function(x) x.tableName = tableName)
                            Try
                                ' First throws on no match (Find would give an empty Fact, as Fact
                                ' is a Structure), so the lookup falls back to concept and context
                                ' alone, then to 0.
                                vl = tbl.items.First(Function(x) x.concept = form AndAlso x.context = ctx AndAlso x.dimensionname = dim1).value
                            Catch
                                Try
                                    vl = tbl.items.First(Function(x) x.concept = form AndAlso x.context = ctx).value
                                Catch
                                    vl = 0
                                End Try
                            End Try
                        Else
                            vl = 0
                        End If
                        ' factstr holds strings, so the fallback 0 goes into the formula as "0".
                        factstr.Add(vl)

                        str = ""
                    End If
                Next
                ' formelstr(j) and factstr(j) were added together, so the indexes match. Replace
                ' changes every occurrence, so a repeated placeholder gets the same value each
                ' time.
                For j = 0 To factstr.Count - 1
                    formel = formel.Replace(formelstr(j), factstr(j))
                Next
                ' Only a Boolean True passes. An Excel error value, a number or a text result is
                ' recorded as a failure.
                If Not Equals(ws.Application.Evaluate(formel), True) Then errors.Append(formelName & vbNewLine)

            Catch
            End Try
        Next
        ' ws.Parent is the workbook. The text may be empty when every formula passed.
        SaveErrors(ws.Parent, errors.ToString)

    End Sub


    Public Sub AddDataToFile(xbrlData As XBRLData, Optional xls As Boolean = False)

        Dim app As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Workbook = app.ActiveWorkbook
        Dim wsO As Worksheet
        Dim tblRng As TableRange
        Dim factCount As Long
        Dim tbl As Table
        Dim totFact As Long = 0
        Dim Total As Long
        Dim iReset As Integer
        Try
            ' iReset only records which stage the import has reached.
            iReset = 1
            ' These settings speed up bulk cell writes. Finally restores them even if the import
            ' fails.
            app.ScreenUpdating = False
            app.EnableEvents = False
            app.Calculation = XlCalculation.xlCalculationManual
            referenceList = New StringBuilder
            ' A sheet kept from an earlier import, maybe of another workbook, is not looked at first.
            CurrentWS = Nothing
            iReset = 2
            For Each ws As Worksheet In wb.Sheets
                ShowColumns(ws)
            Next
            Total = xbrlData.tables.Count
            iReset = 3
            ' Example: "C.01.00.a" splits into four parts, and the last part "a" is shorter than
            ' three characters. It becomes dimension "sa" and the table is renamed "C.01.00". Any
            ' last segment under three characters is treated this way, and xls imports skip this
            ' step.
            If GlobalVariables.FileKind = "CRDIV" And Not xls Then
                For count As Long = 0 To xbrlData.tables.Count - 1
                    tbl = xbrlData.tables(count)
                    If GlobalVariables.FileKind = "CRDIV" Then
                        If UBound(Split(tbl.tableName, ".")) >= 2 Then
                            If Len(Split(tbl.tableName, ".")(UBound(Split(tbl.tableName, ".")))) < 3 Then
                                If tbl.dimensions Is Nothing Then tbl.dimensions = New List(Of DimensionValue)
                                tbl.dimensions.Add(New DimensionValue With {.name = "s" & Split(tbl.tableName, ".")(UBound(Split(tbl.tableName, ".")))})
                                Dim sb As New StringBuilder
                                For j As Integer = 0 To UBound(Split(tbl.tableName, ".")) - 1
                                    sb.Append(Split(tbl.tableName, ".")(j) & ".")
                                Next
                                tbl.tableName = sb.Remove(sb.Length - 1, 1).ToString
                                ' The modified copy is stored back into the list, which matters if
                                ' Table is a value type.
                                xbrlData.tables(count) = tbl
                            End If
                        End If
                    End If
                Next
            End If
            iReset = 4
            For factCount = 0 To xbrlData.tables.Count - 1
                tbl = xbrlData.tables(factCount)
                totFact += 1
                ' Example: the 3rd of 12 tables shows 25%.
                app.StatusBar = "Import data... Importing " & tbl.tableName & "(" & CInt(totFact / Total * 100) & "%)"
                iReset = 41
                ' Tables without dimensions are found by name alone. The others also match on
                ' their dimensions and the xls flag.
                If tbl.dimensions Is Nothing Then
                    tblRng = GetTableRange(tbl.tableName, wb)
                    If tblRng.valueRange Is Nothing Then
                        MsgBox("Could not find " & tbl.tableName & " in this file. Please contact DorneLor for support.")
                        ' Exit For ends the whole import at the first missing table. Tables
                        ' already written stay in the workbook.
                        Exit For
                    End If
                    ' The target sheet is unhidden so the imported values can be seen.
                    tblRng.valueRange.Parent.visible = XlSheetVisibility.xlSheetVisible
                    AddFactstoTable(tbl.items, tblRng)
                    iReset = 42
                Else
                    tblRng = GetTableRangeWithDimensions(tbl.tableName, wb, tbl.dimensions, xls)
                    If tblRng.valueRange Is Nothing Then
                        MsgBox("Could not find " & tbl.tableName & " in this file. Please contact DorneLor for support.")
                        Exit For
                    End If
                    tblRng.valueRange.Parent.visible = XlSheetVisibility.xlSheetVisible
                    AddFactstoTable(tbl.items, tblRng)
                End If

                Try
                    ' Worksheets("Index") throws when the sheet is absent, and the empty Catch
                    ' ignores that. A sheet name not found in Index column B is ignored the same
                    ' way. On a match, column D of that row is set.
                    If Not wb.Worksheets("Index") Is Nothing Then
                        wsO = wb.Worksheets("Index")
                        Dim indRow = app.WorksheetFunction.Match(tblRng.valueRange.Worksheet.Name, wsO.Range(wsO.Cells(1, 2), wsO.Cells(wsO.Rows.Count, 2).End(XlDirection.xlUp)), 0)
                        wsO.Cells(indRow, 4).Value = "Reported"
                    End If
                Catch
                End Try

            Next
        Catch ex As Exception
            Dim line As String = ""
            ' The loop keeps the last frame in the trace that carries a line number.
            Dim st = New StackTrace(ex, True)
            Dim sf = st.GetFrames()
            For Each frame In sf
                If (frame.GetFileLineNumber() > 0) Then
                    line = frame.GetFileLineNumber().ToString()
                End If
            Next
            MsgBox("Error in " & ex.Source & " " & line & ": " & ex.Message & "." & vbNewLine & "Please contact DorneLor for Support.")
        Finally
            ' Any entries appended to referenceList during the import are saved and reported,
            ' including after an error.
            If referenceList.ToString <> "" Then
                SaveErrors(wb, referenceList.ToString)
                MsgBox("Some cells couldn't be found in the Excel template. Please check 'XBRL Errors' for more information.")
            End If
            ' Tags are hidden only for SII files.
            If GlobalVariables.FileKind = "SII" Then HideTags()
            app.EnableEvents = True
            app.Calculation = XlCalculation.xlCalculationAutomatic
            app.ScreenUpdating = True
        End Try
    End Sub

    ''' <summary>
    ''' Counts the distinct cell values in r after converting them to strings. All empty cells count
    ''' as a single value.
    ''' </summary>
    Function UniqueValues(r As Microsoft.Office.Interop.Excel.Range) As Integer

        Dim s As New List(Of String)
        For Each c In r.Cells
            s.Add(c.value)
        Next

        UniqueValues = s.Distinct.Count

    End Function

    ''' <summary>
    ''' A sheet named like the table is searched for generic "Rows"/"Columns" marker cells. Any
    ''' other sheet is searched for markers that carry the table name. GetValueRange then builds the
    ''' range from the two markers.
    ''' </summary>
    Function GetTableRange(tableName As String, wb As Workbook) As TableRange
        Dim Ws As Worksheet
        Dim headerStart As Microsoft.Office.Interop.Excel.Range
        Dim headerEnd As Microsoft.Office.Interop.Excel.Range
        Dim str As String
        ' Any error jumps to getout and returns Nothing, which callers treat as "table not found".
        On Error GoTo getout
allSheets:
        For Each Ws In wb.Sheets
            ' While CurrentWS is set, that sheet is examined instead of the enumerated one; it is
            ' cleared whenever a sheet yields no range, and the search then starts again from the
            ' first sheet, which it took the place of.
            If Not CurrentWS Is Nothing Then Ws = CurrentWS
            If Ws.Name = tableName Then
                If Not Ws.UsedRange.Find("/*Rows") Is Nothing Then
                    str = "/"
                Else
                    str = "!"
                End If
                headerStart = Ws.UsedRange.Find(str & "*Rows")
                headerEnd = Ws.UsedRange.Find(str & str & "*Columns")
                ' A sheet with only one of the two markers counts as a miss.
                If headerStart Is Nothing Or headerEnd Is Nothing Then GoTo lastWS
                Return GetValueRange(headerStart, headerEnd, Ws)
            Else
                ' Example: for table "S.02.01" the search looks for "/S.02.01* Rows" or "!S.02.01*
                ' Rows", then "//S.02.01* Columns" or "!!S.02.01* Columns".
                If Ws.UsedRange.Find("/" & tableName & "* Rows") IsNot Nothing Or Ws.UsedRange.Find("!" & tableName & "* Rows") IsNot Nothing Then
                    If Not Ws.UsedRange.Find("/" & tableName & "* Rows") Is Nothing Then
                        str = "/"
                    Else
                        str = "!"
                    End If
                    headerStart = Ws.UsedRange.Find(str & tableName & "* Rows")
                    headerEnd = Ws.UsedRange.Find(str & str & tableName & "* Columns")
                    If headerStart Is Nothing Or headerEnd Is Nothing Then GoTo lastWS
                    Return GetValueRange(headerStart, headerEnd, Ws)
                End If
            End If
lastWS:
            If CurrentWS IsNot Nothing Then CurrentWS = Nothing : GoTo allSheets
            CurrentWS = Nothing
        Next
' Reached after every sheet misses, or from On Error.
getout:
        Return Nothing
    End Function

End Module
