' Clears entered data from the active Excel workbook while keeping its template layout. Clear_File
' walks the sheets and skips four fixed names. It deletes sheets whose names contain " (" and
' passes any sheet holding a "//" or "!!" value to ClearSheet. ClearSheet reads column numbers
' written in braces inside those marker cells to decide which block to clear, shrink or leave
' merged. Clear_File switches off screen updating and automatic calculation for the run and turns
' them back on at the end or in its error handler.
Imports Excel = Microsoft.Office.Interop.Excel

Module Clear_Data
    ''' <summary>
    ''' oxlApp is read once, when the module is first used; twb is the workbook active at each call.
    ''' </summary>
    Public oxlApp As Excel.Application = Globals.ThisAddIn.Application
    Public ReadOnly Property twb As Excel.Workbook
        Get
            Return oxlApp.ActiveWorkbook
        End Get
    End Property

    ''' <summary>
    ''' When msg is True the user must confirm with Yes first; when False the workbook is cleared
    ''' without asking.
    ''' </summary>
    Public Sub Clear_File(Optional msg As Boolean = False)
        Dim counter As Long
        On Error GoTo err_

        Dim sheetcount As Long
        Dim PB As New Progress
        Dim r As Excel.Range
        Dim hit As Boolean
        hit = False
        If msg = True Then
            If MsgBox("Are you sure you want to clear all the data from the file?",
                         vbYesNo) = vbYes Then
                hit = True
            End If
        Else
            hit = True
        End If
        If hit = True Then
            oxlApp.ScreenUpdating = False
            oxlApp.DisplayAlerts = False
            oxlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual

            sheetcount = twb.Sheets.Count
            ' Maximum comes from the count taken before the loop, and the bar advances once per
            ' sheet, including sheets that are skipped or deleted.
            PB.ProgressBar1.Maximum = sheetcount
            PB.Show()

            For Each s In twb.Sheets
                counter = counter + 1
                PB.ProgressBar1.Increment(1)
                PB.Label1.Text = "Clear data from " & s.Name

                ' Names are lowercased before comparing, so these four sheets are kept whatever
                ' their capitalisation.
                If LCase(s.Name) <> "general data" And LCase(s.Name) <> "xbrl errors" And LCase(s.name) <> "show" And LCase(s.name) <> "index" Then
                    If GlobalVariables.FileKind = "SII" Then
                        ShowColumns(s)
                    End If
                    If InStr(1, s.Name, " (") > 0 Then
                        oxlApp.DisplayAlerts = False
                        s.Delete()
                        oxlApp.DisplayAlerts = True
                    Else
                        r = Nothing
                        ' Resume Next lets a failing Find leave r as Nothing, so the sheet is
                        ' simply not cleared instead of jumping to err_.
                        On Error Resume Next
                        r = s.UsedRange.Find("//", , Excel.XlFindLookIn.xlValues)
                        If r Is Nothing Then
                            r = s.UsedRange.Find("!!", , Excel.XlFindLookIn.xlValues)
                        End If
                        On Error GoTo err_
                        If Not r Is Nothing Then
                            ClearSheet(s)
                            ' Switching ScreenUpdating on and off again repaints the screen after
                            ' each cleared sheet.
                            oxlApp.ScreenUpdating = True
                            oxlApp.ScreenUpdating = False
                        End If
                    End If
                End If
            Next
            ' Needs a sheet named "General data"; without one the call fails and control goes to
            ' err_.
            twb.Sheets("General data").Activate
            PB.Hide()
            oxlApp.ScreenUpdating = True
            oxlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic

        End If
        Exit Sub
' Error path: restores tags for SII files, hides the progress form, shows the error text, then
' resets screen updating and automatic calculation.
err_:
        If GlobalVariables.FileKind = "SII" Then
            HideTags()
        End If
        PB.Hide()
        MsgBox(Err.Description)
        Err.Clear()
        oxlApp.ScreenUpdating = True
        oxlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
    End Sub

    ''' <summary>
    ''' Unprotects the sheet, finds each used column that holds a "//" or "!!" marker and walks its
    ''' rows, clearing or shrinking the blocks the markers describe, then protects the sheet again.
    ''' </summary>
    Public Function ClearSheet(ws As Excel.Worksheet)
        On Error GoTo err_

        Dim mergearea As Boolean
        Dim templel_1, templel_2, T, templc_1 As Long
        Dim r, tempr_1, r_merge As Excel.Range
        mergearea = False

        ws.Unprotect()

        ws.UsedRange.Columns.Hidden = False

        ' The column count is read once, so the bound does not change while the loop runs.
        For tel = 1 To ws.UsedRange.Columns.Count
            r = Nothing
            On Error Resume Next
            r = ws.UsedRange.Columns(tel).Find("//", , Excel.XlFindLookIn.xlValues)
            If r Is Nothing Then
                r = ws.UsedRange.Columns(tel).Find("!!", , Excel.XlFindLookIn.xlValues)
            End If
            On Error GoTo err_
            If Not r Is Nothing Then
                For rangecounter = 1 To ws.UsedRange.Rows.Count
                    tempr_1 = ws.UsedRange.Cells(rangecounter, tel)

                    If (Left(tempr_1.Value, 1) = "/" Or Left(tempr_1.Value, 1) = "!") And InStr(1, tempr_1.Value, "Columns") > 0 Then
                        ' The number between the first "{" and "}" is a column index, e.g.
                        ' "//Columns {3}" gives 3; a cell without "{" raises an error, which ends
                        ' the scan at err_.
                        templel_1 = CInt(Split(Split(tempr_1.Value, "{")(1), "}")(0))
                        templel_2 = CInt(Split(Split(tempr_1.Offset(0, -1).Value, "{")(1), "}")(0))
                        ' Same number in the cell to the left: e.g. both {3}, next marker 5 rows
                        ' down with {7} (T = 5) gives rows +1..+4 over columns 3..7; rows +2..+4
                        ' are deleted and row +1 is cleared, leaving one empty row.
                        If templel_1 = templel_2 Then
                            T = 1
                            ' T counts rows down to the next cell starting with "//" or "!!"; that
                            ' cell's braces give the last column.
                            Do While Left(tempr_1.Offset(T, 0).Value, 2) <> "//" And Left(tempr_1.Offset(T, 0).Value, 2) <> "!!"
                                T = T + 1
                            Loop
                            templc_1 = CInt(Split(Split(tempr_1.Offset(T, 0).Value, "{")(1), "}")(0))
                            On Error Resume Next
                            r = ws.Range(ws.Cells(tempr_1.Row + 1, templel_1), ws.Cells(tempr_1.Offset(T, 0).Row - 1, templc_1))
                            On Error GoTo err_
                            If Not r Is Nothing Then
                                If r.Rows.Count > 1 Then
                                    r.Resize(r.Rows.Count - 1, r.Columns.Count).Offset(1, 0).EntireRow.Delete(Microsoft.Office.Interop.Excel.XlDeleteShiftDirection.xlShiftUp)
                                End If

                                r.Rows(1).clearcontents()

                            End If
                            rangecounter = rangecounter + 2
                        Else
                            ' When the numbers differ, the block runs from the row below through
                            ' the end-marker row itself, and its rows are kept rather than
                            ' deleted.
                            T = 1
                            Do While Left(tempr_1.Offset(T, 0).Value, 2) <> "//" And Left(tempr_1.Offset(T, 0).Value, 2) <> "!!"
                                T = T + 1
                            Loop
                            templc_1 = CInt(Split(Split(tempr_1.Offset(T, 0).Value, "{")(1), "}")(0))
                            r = ws.Range(ws.Cells(tempr_1.Row + 1, templel_1), ws.Cells(tempr_1.Offset(T, 0).Row, templc_1))
                            For Each r_merge In r.Cells
                                If r_merge.MergeCells Then
                                    mergearea = True
                                    Exit For
                                End If
                            Next
                            ' If any cell in the block is merged, only the unmerged cells are
                            ' cleared, so merged cells keep their content.
                            If mergearea Then
                                For Each r_merge In r.Cells
                                    If Not r_merge.MergeCells Then
                                        r_merge.ClearContents
                                    End If
                                Next
                            Else
                                r.clearcontents()
                            End If
                            ' Adding T moves past the block so its cells are not read again as
                            ' markers.
                            rangecounter = rangecounter + T
                        End If
                    ElseIf (Left(tempr_1.Value, 1) = "/" Or Left(tempr_1.Value, 1) = "!") And InStr(1, tempr_1.Value, "table value", CompareMethod.Text) > 0 Then
                        ' Matched case-insensitively; clears the column given in braces from the
                        ' marker row down to the next marker row inclusive.
                        templel_1 = CInt(Split(Split(tempr_1.Value, "{")(1), "}")(0))
                        T = 1
                        Do While Left(tempr_1.Offset(T, 0).Value, 2) <> "//" And Left(tempr_1.Offset(T, 0).Value, 2) <> "!!"
                            T = T + 1
                        Loop
                        r = ws.Range(ws.Cells(tempr_1.Row, templel_1), ws.Cells(tempr_1.Row + T, templel_1))
                        r.ClearContents()
                        rangecounter = rangecounter + T
                    ElseIf (Left(tempr_1.Value, 2) = "//" Or Left(tempr_1.Value, 2) = "!!") And InStr(1, tempr_1.Value, "table {", CompareMethod.Text) > 0 Then
                        ' For a "table {n}" marker, clears the whole merged area around column n
                        ' on the same row.
                        templel_1 = CInt(Split(Split(tempr_1.Value, "{")(1), "}")(0))
                        r = ws.Cells(tempr_1.Row, templel_1)
                        r.MergeArea.ClearContents()
                    End If
                Next
            End If
        Next

' Reached both when the loops finish and on any error, so the sheet is protected again either way.
err_:
        ws.Protect()

    End Function

End Module
