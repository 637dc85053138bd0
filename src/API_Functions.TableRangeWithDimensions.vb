' Finds the worksheet that holds a named table, writes the requested dimension values into that
' table's dimension block, and returns the table's value range from GetValueRange. Sheets are
' examined in workbook order. A sheet qualifies either because its name equals the table name and
' it has generic marker cells, or because it holds marker cells that carry the table name. Marker
' cells start with "/" or "!", doubled for the Columns and value markers, and the label and value
' markers hold column numbers in braces that bound the dimension block. If that block already
' holds different values, the sheet is copied and cleared and the copy is filled instead, unless
' CheckForTables returns True, in which case the sheet is passed over. The module-level CurrentWS
' both seeds the first pass and records the sheet being filled, while FileKind and the Hierarchies
' sheet of Clear_Data.twb decide how "s" dimensions are written.
Imports System.Collections.Generic
Imports Microsoft.Office.Interop.Excel
Imports System.Net.Http

Partial Module API_Functions

    ''' <summary>
    ''' Returns Nothing when no sheet qualifies. Passing xls = True turns off the CRDIV hierarchy
    ''' handling, so every dimension is located by name or label in the block's first column. An
    ''' empty dimensionValues writes nothing and still returns the value range of the first
    ''' qualifying sheet.
    ''' </summary>
    Public Function GetTableRangeWithDimensions(tablename As String, wb As Workbook,
                    dimensionValues As List(Of DimensionValue), Optional xls As Boolean = False) As TableRange
        ' The numeric labels 1 to 10 exist for Err.Erl in error_handler, which reports the last
        ' label passed, so a failure inside a loop is reported under the label that precedes it.
        On Error GoTo error_handler
1:
        Dim ws As Worksheet
        Dim startrow As Range
        Dim startcolumn As Range
        Dim rCell As Range
        Dim sRow As Long
        Dim eRow As Long
        Dim sCol As Long
        Dim eCol As Long
        Dim delim As String
        Dim labelrange As Range
        Dim valuesrange As Range
        Dim rangeexists As Boolean
        Dim altdelim As String
        Dim dimcol As Long

        For Each sheet As Worksheet In wb.Sheets
            ws = sheet
            ' A CurrentWS set before the call replaces the loop's sheet on the first pass. It is
            ' reset at skiptonext, which then examines the loop's sheet, so later passes use their
            ' own sheet.
            If CurrentWS IsNot Nothing Then
                ws = CurrentWS
            End If
2:
            ' On this path the sheet is found by its name, so the marker cells need not contain
            ' the table name.
            If ws.Name = tablename Then
                If ws.UsedRange.Find("/*Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart) IsNot Nothing Then
                    delim = "/"
                Else
                    delim = "!"
                End If
                startrow = ws.UsedRange.Find(delim & "*Rows", , , XlLookAt.xlPart)
                startcolumn = ws.UsedRange.Find(delim & delim & "*Columns", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                labelrange = ws.UsedRange.Find(delim & tablename & "* Table label", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                valuesrange = ws.UsedRange.Find(delim & delim & tablename & "* Table value", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                ' Generic "Table" markers are used when the name-specific label or value marker is
                ' absent.
                If labelrange Is Nothing Then
                    labelrange = ws.UsedRange.Find(delim & "*Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                End If
                If valuesrange Is Nothing Then
                    valuesrange = ws.UsedRange.Find(delim & delim & "*Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                End If
                ' The Rows and Columns markers and the label and value markers are required.
                ' Without any of them, this sheet is skipped.
                If startrow Is Nothing = True Or startcolumn Is Nothing = True Or labelrange Is Nothing Or valuesrange Is Nothing Then
                    GoTo skiptonext
                End If
                If labelrange IsNot Nothing Then
                    sRow = labelrange.Row
                    eRow = valuesrange.Row
                    ' The marker text carries a column number in braces. For example, "/T1 Table
                    ' label{3}" gives sCol 3 and "//T1 Table value{5}" gives eCol 5. With the
                    ' markers on rows 10 and 14, rCell spans rows 10 to 14 and columns 3 to 5. The
                    ' first column holds dimension names or labels, and the last column holds
                    ' their values. A marker without a "{" makes Split(...)(1) fail, which goes to
                    ' error_handler.
                    sCol = Split(Split(labelrange.Value, "{")(1), "}")(0)
                    eCol = Split(Split(valuesrange.Value, "{")(1), "}")(0)
                    rCell = ws.Range(ws.Cells(sRow, sCol), ws.Cells(eRow, eCol)) ' range for other dimensions
                End If
                ' rangeexists becomes True when any dimension's target cell in the block's last
                ' column already holds a non-empty value that differs from the requested one,
                ' meaning the sheet is filled for another combination.
                rangeexists = False
                For Each Dimvalue As DimensionValue In dimensionValues
                    ' For CRDIV "s" dimensions, the requested value comes from the Hierarchies
                    ' sheet of Clear_Data.twb. The range used is the target cell's validation
                    ' formula with its first character dropped, such as a leading "=". This check
                    ' compares against the first cell of that range.
                    If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                        dimcol = Mid(Dimvalue.name, 2)
                        'If the range for element/dimension is NOT the same
                        If (CStr(rCell.Cells(1, rCell.Columns.Count).value) <> "") And
                            (rCell.Cells(1, rCell.Columns.Count).value <>
                             Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                 .Cells(1, 1).Value) Then

                            rangeexists = True

                        End If
                    Else
                        dimcol = 0
                        On Error Resume Next
                        ' Match returns a 1-based position within the block's first column, which
                        ' lines up with the row index used in rCell.Cells. On Resume Next, a
                        ' failed Match leaves dimcol at 0, so row 1 is used.
                        dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                        If dimcol = 0 Then
                            dimcol = 1
                        End If
                        On Error GoTo error_handler
                        If (CStr(rCell.Cells(dimcol, rCell.Columns.Count).value) <> "") And
                           (rCell.Cells(dimcol, rCell.Columns.Count).value <>
                            Dimvalue.value) Then

                            rangeexists = True

                        End If
                    End If

                Next
4:
                ' A sheet that already holds other values is not overwritten. CheckForTables
                ' returning True skips it; otherwise the work moves to a copy.
                If rangeexists = True Then
                    If CheckForTables(ws, tablename) Then
                        GoTo skiptonext
                    End If
                    ' The copy replaces ws and is recorded in CurrentWS. rCell is rebuilt at the
                    ' same addresses, because the old rCell still points at the original sheet.
                    ws = CopySheet(ws)
                    CurrentWS = ws
                    rCell = ws.Range(ws.Cells(sRow, sCol), ws.Cells(eRow, eCol))
                    ' ClearSheet runs on the copy before the dimension writes below.
                    Clear_Data.ClearSheet(ws)
                    For Each Dimvalue As DimensionValue In dimensionValues

                        If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                            ' The sheet is unprotected for each write and protected again
                            ' afterwards, because a protected sheet rejects the assignment.
                            rCell.Parent.unprotect
                            rCell.Cells(1, rCell.Columns.Count).value =
                                Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                    .Cells(1, 1).Value
                            rCell.Parent.protect

                        Else
                            rCell.Parent.unprotect
                            dimcol = 0
                            On Error Resume Next
                            ' Unlike the check loop above, which matches by label only, the fill
                            ' loop tries the dimension's name first, then its label, and falls
                            ' back to row 1 when neither is found.
                            dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.name, rCell.Columns(1), 0)
                            If dimcol = 0 Then
                                dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                            End If
                            If dimcol = 0 Then
                                dimcol = 1
                            End If
                            On Error GoTo error_handler
                            rCell.Cells(dimcol, rCell.Columns.Count).value = Dimvalue.value
                            rCell.Parent.protect
                        End If
                    Next
5:
                Else
                    ' The block is empty or already matches, so values are written into this sheet
                    ' without copying it.
                    For Each Dimvalue As DimensionValue In dimensionValues
                        If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                            rCell.Parent.unprotect
                            rCell.Cells(1, rCell.Columns.Count).value =
                                Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                    .Cells(1, 1).Value
                            rCell.Parent.protect
                        Else
                            rCell.Parent.unprotect
                            dimcol = 0
                            On Error Resume Next
                            dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.name, rCell.Columns(1), 0)
                            If dimcol = 0 Then
                                dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                            End If
                            If dimcol = 0 Then
                                dimcol = 1
                            End If
                            On Error GoTo error_handler
                            rCell.Cells(dimcol, rCell.Columns.Count).value = Dimvalue.value
                            rCell.Parent.protect
                        End If
                    Next

                End If


                ' The return comes before skiptonext, so CurrentWS keeps whatever it held,
                ' including a copy made above.
                Return GetValueRange(startrow, startcolumn, ws)
6:
            Else

                'If sheet does not identically match name, attempt to search for the table start
                If ws.UsedRange.Find("/" & tablename & "* Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart) IsNot Nothing = True Or
                    ws.UsedRange.Find("!" & tablename & "* Rows", , , XlLookAt.xlPart) IsNot Nothing = True Then

                    ' CurrentWS is set as soon as a name-specific Rows marker is found. If a later
                    ' check skips this sheet, skiptonext clears it again.
                    CurrentWS = ws
                    If ws.UsedRange.Find("/" & tablename & "* Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart) IsNot Nothing = True Then
                        delim = "/"
                    Else
                        delim = "!"
                    End If
                    ' On this path the markers must carry the table name. For example, with
                    ' tablename "T1" they are "/T1 Rows" and "//T1 Columns", or "!T1 Rows" and
                    ' "!!T1 Columns".
                    startrow = ws.UsedRange.Find(delim & tablename & "* Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    startcolumn = ws.UsedRange.Find(delim & delim & tablename & "* Columns", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    labelrange = ws.UsedRange.Find(delim & tablename & "* Table label", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    valuesrange = ws.UsedRange.Find(delim & delim & tablename & "* Table value", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    If startrow Is Nothing = True Or startcolumn Is Nothing = True Then
                        GoTo skiptonext
                    End If

                    If labelrange Is Nothing Then
                        labelrange = ws.UsedRange.Find(delim & tablename & "* Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    End If
                    If valuesrange Is Nothing Then
                        valuesrange = ws.UsedRange.Find(delim & delim & tablename & "* Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    End If
                    ' As a last resort the table markers are searched with the other delimiter, so
                    ' a sheet whose Rows marker uses "/" can still have "!" table markers.
                    If delim = "/" Then altdelim = "!" Else altdelim = "/"
                    If labelrange Is Nothing Then
                        labelrange = ws.UsedRange.Find(altdelim & tablename & "* Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    End If
                    If valuesrange Is Nothing Then
                        valuesrange = ws.UsedRange.Find(altdelim & altdelim & tablename & "* Table", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                    End If
                    ' The block bounds come from both markers, so the sheet is skipped unless both
                    ' were found.
                    If labelrange Is Nothing Or valuesrange Is Nothing Then GoTo skiptonext
                    If labelrange IsNot Nothing Then
                        sRow = labelrange.Row
                        eRow = valuesrange.Row
                        sCol = Split(Split(labelrange.Value, "{")(1), "}")(0)
                        eCol = Split(Split(valuesrange.Value, "{")(1), "}")(0)
                        rCell = ws.Range(ws.Cells(sRow, sCol), ws.Cells(eRow, eCol)) ' range for other dimensions
                    End If

                    rangeexists = False
                    For Each Dimvalue As DimensionValue In dimensionValues
                        If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                            ' The text after "s" is converted to a row index. For example, "s3"
                            ' gives dimcol 3, and the third cell of the hierarchy range is
                            ' compared. A non-numeric suffix raises an error that goes to
                            ' error_handler.
                            dimcol = Mid(Dimvalue.name, 2)
                            'If the range for element/dimension is NOT the same
                            If (CStr(rCell.Cells(1, rCell.Columns.Count).value) <> "") And
                                (rCell.Cells(1, rCell.Columns.Count).value <>
                                 Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                     .Cells(dimcol, 1).Value) Then

                                rangeexists = True

                            End If
                        Else
                            dimcol = 0
                            On Error Resume Next
                            dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.name, rCell.Columns(1), 0)
                            If dimcol = 0 Then
                                dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                            End If
                            If dimcol = 0 Then
                                dimcol = 1
                            End If
                            On Error GoTo error_handler
                            If (CStr(rCell.Cells(dimcol, rCell.Columns.Count).value) <> "") And
                               (rCell.Cells(dimcol, rCell.Columns.Count).value <>
                                Dimvalue.value) Then

                                rangeexists = True

                            End If
                        End If
                    Next
8:
                    If rangeexists = True Then
                        If CheckForTables(ws, tablename) Then
                            GoTo skiptonext
                        End If
                        ' Same copy-and-redirect step as on the name-matched path, including
                        ' rebuilding rCell on the copy.
                        ws = CopySheet(ws)
                        CurrentWS = ws
                        rCell = ws.Range(ws.Cells(sRow, sCol), ws.Cells(eRow, eCol))

                        Clear_Data.ClearSheet(ws)
                        ' The markers are searched again on the copy so that GetValueRange
                        ' receives ranges on the copy. If the Rows marker is missing under the
                        ' current delimiter, both searches are repeated with the other delimiter.
                        startrow = ws.UsedRange.Find(delim & tablename & "* Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                        startcolumn = ws.UsedRange.Find(delim & delim & tablename & "* Columns", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                        If startrow Is Nothing Then
                            If delim = "/" Then delim = "!" Else delim = "/"
                            startrow = ws.UsedRange.Find(delim & tablename & "* Rows", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                            startcolumn = ws.UsedRange.Find(delim & delim & tablename & "* Columns", , XlFindLookIn.xlValues, XlLookAt.xlPart)
                        End If
9:

                        For Each Dimvalue As DimensionValue In dimensionValues
                            If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                                ' On this path the value written comes from the dimcol-th cell of
                                ' the hierarchy range. For example, "s2" writes the second cell's
                                ' value into row 1 of the block's last column.
                                dimcol = Mid(Dimvalue.name, 2)
                                rCell.Parent.Unprotect
                                rCell.Cells(1, rCell.Columns.Count).value =
                                    Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                        .Cells(dimcol, 1).Value
                                rCell.Parent.protect
                            Else
                                dimcol = 0
                                On Error Resume Next
                                dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.name, rCell.Columns(1), 0)
                                If dimcol = 0 Then
                                    dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                                End If
                                If dimcol = 0 Then
                                    dimcol = 1
                                End If
                                On Error GoTo error_handler
                                rCell.Parent.Unprotect
                                rCell.Cells(dimcol, rCell.Columns.Count).value = Dimvalue.value
                                rCell.Parent.protect
                            End If
                        Next
10:

                    Else
                        ' No conflicting values were found, so this sheet is filled in place.
                        For Each Dimvalue As DimensionValue In dimensionValues
                            If FileKind = "CRDIV" And Left(Dimvalue.name, 1) = "s" And xls = False Then
                                dimcol = Mid(Dimvalue.name, 2)
                                rCell.Parent.unprotect
                                rCell.Cells(1, rCell.Columns.Count).value =
                                    Clear_Data.twb.Sheets("Hierarchies").Range(Mid(rCell.Cells(1, rCell.Columns.Count).validation.formula1, 2)) _
                                        .Cells(dimcol, 1).Value
                                rCell.Parent.protect
                            Else
                                dimcol = 0
                                On Error Resume Next
                                dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.name, rCell.Columns(1), 0)
                                If dimcol = 0 Then
                                    dimcol = ws.Application.WorksheetFunction.Match(Dimvalue.label, rCell.Columns(1), 0)
                                End If
                                If dimcol = 0 Then
                                    dimcol = 1
                                End If
                                On Error GoTo error_handler
                                rCell.Parent.unprotect
                                rCell.Cells(dimcol, rCell.Columns.Count).value = Dimvalue.value
                                rCell.Parent.protect
                            End If
                        Next

                    End If


                    ' As on the other path, CurrentWS still names the sheet that was filled when
                    ' this returns.
                    Return GetValueRange(startrow, startcolumn, ws)
                End If
            End If

' Reached whenever a sheet is passed over. Clearing CurrentWS keeps the next examination from
' redirecting to it.
skiptonext:
            CurrentWS = Nothing
            ' When ws was CurrentWS or a copy rather than the loop's own sheet, control jumps back
            ' to label 2 to examine the loop's sheet without advancing For Each. Otherwise the
            ' loop moves to the next sheet.
            If ws IsNot sheet Then ws = sheet : GoTo 2
        Next
        ' No sheet in the workbook had the required markers.
        Return Nothing
error_handler:
        ' The message shows the last numeric label passed and the error text. No Return follows,
        ' so the function ends with its default return value.
        MsgBox("Error in " & Err.Erl & ": " & Err.Description & "." & vbCrLf & "Please contact DorneLor for Support.")
    End Function


End Module
