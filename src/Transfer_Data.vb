' Reads a workbook chosen by the user into an XBRLData object of tables and facts, then passes it
' to AddDataToFile to fill the template. Import_Excel opens the file and picks one of two readers.
' TransferDNBData finds tables by cell fill colour. TransferDataNormal follows "/name Rows{n}" and
' "/name Table{n}" tag cells and uses GetSourceRange to cut out each table's header, row-label and
' value ranges. ShowColumns unhides columns before those tag searches run. AddColumn and AddRow
' widen or lengthen a protected table range by copying its formats and tags.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel

Module Transfer_Data

    Private wsn As Excel.Worksheet
    Private NewSheetNum As Long
    Private NewSheetTemp As String
    ''' <summary>
    ''' Holds whichever reader's result Import_Excel produced until it is handed to AddDataToFile.
    ''' </summary>
    Private importedData As XBRLData
    ''' <summary>
    ''' wsn, NewSheetNum and ac are only reset in this module: NewSheetNum once per
    ''' TransferDataNormal call, wsn once per sheet read, and ac once per band of tag columns.
    ''' </summary>
    Private ac As Long


    ''' <summary>
    ''' Bound to the add-in's host Excel instance when the module is first used, so opening files
    ''' and switching events or screen updating all act on the same running application.
    ''' </summary>
    Public oxlApp As Excel.Application = Globals.ThisAddIn.Application
#Region "Excel to XBRL File"

    ''' <summary>
    ''' vals True copies each cell's displayed value, False copies its formula text; the flag is
    ''' passed unchanged to whichever reader runs.
    ''' </summary>
    Public Sub Import_Excel(Optional vals As Boolean = False)
        'Purpose: Loads all data to from the user's excel file into the template.
        '   Checks if the user is using a DNB file for upload in which case it calls
        '   the correct function

        On Error GoTo Finally1
        ' Starts as Nothing so the error handler at the end can tell whether a source workbook is
        ' still open and must be closed.
        Dim wb As Excel.Workbook = Nothing

        'Pops up a message to check is the user is sure to continue
        If MsgBox("Are you sure you want to load new data? Imported tables will overwrite prefilled data.", vbYesNo) = vbYes Then
            'Alerts the user if they want to delete all the data on the template to load new data from their file
            If MsgBox("Do you want to clear all data from the template?", vbYesNo) = vbYes Then
                ' The clear runs before the file dialog, so cancelling the dialog afterwards still
                ' leaves the template cleared.
                Clear_Data.Clear_File(False)
            End If

            'Opens a dialog box to accept user files
            Dim fn As String
            ' The dialog result is not read; a cancel leaves FileName empty, which the next test
            ' turns into an early exit.
            Dim OpenFile As New OpenFileDialog
            With OpenFile
                .ShowDialog()
                fn = .FileName.ToString
            End With
            'Defends against null file object if the open file dialog is cancelled
            If fn = "" Then
                Exit Sub
            End If

            ' twb is the template workbook that receives the data, while wb is the user's source
            ' file.
            Dim twb As Excel.Workbook = Clear_Data.twb
            ' Events are off only while the file opens, so event handlers do not fire during the
            ' load; they are switched back on at once.
            oxlApp.EnableEvents = False
            wb = oxlApp.Workbooks.Open(fn)
            oxlApp.EnableEvents = True


            'Check if the workbook is a DNB file
            Dim ws1 As Excel.Worksheet = Nothing
            ' Indexing a missing sheet raises an error; Resume Next lets ws1 stay Nothing instead
            ' of jumping to Finally1, and the handler is restored right after.
            On Error Resume Next
            ws1 = wb.Worksheets("General data")
            On Error GoTo Finally1
            ' A first sheet named "TOC" with no "General data" sheet selects the colour-based
            ' reader, and any other layout goes to the tag-based reader. For example, sheets TOC,
            ' A and B with no General data go to TransferDNBData.
            If wb.Worksheets(1).Name = "TOC" And ws1 Is Nothing Then
                importedData = TransferDNBData(twb, wb, vals)
            Else
                importedData = TransferDataNormal(twb, wb, vals)
            End If
            ' Closing without saving discards what the readers did to the source: unprotected
            ' sheets, moved tags and unhidden columns.
            wb.Close(False)
            wb = Nothing

            'Sets focus on the general data sheet
            twb.Sheets("General data").Activate
            AddDataToFile(importedData, True)

            'Clears the status bar once the data has been transferred
            oxlApp.StatusBar = ""

        End If
Finally1:
        ' An error lands here too: Excel is given back its events and screen, the source workbook
        ' is closed and the error is shown.
        oxlApp.EnableEvents = True
        ' ScreenUpdating must be restored here because TransferDataNormal switches it off and
        ' never switches it back on.
        oxlApp.ScreenUpdating = True
        ' Err.Number is non-zero only when an error jumped to Finally1. On the normal path wb has
        ' already been closed and set to Nothing.
        If Err.Number <> 0 Then
            If wb IsNot Nothing Then wb.Close(False)
            MsgBox(Err.Description)
        End If
    End Sub

    ''' <summary>
    ''' Scans every cell of every sheet for a header corner, where cell (i, j) and the cell one row
    ''' down and one column left both have fill RGB(255, 222, 189). The header row runs right from j
    ''' and the row labels run down column j-1 while that fill continues. Each cell of the block
    ''' except RGB(128, 128, 128) cells becomes a Fact. An error on one sheet is swallowed, so only
    ''' that sheet's unfinished table is lost.
    ''' </summary>
    Public Function TransferDNBData(ByVal wbt As Excel.Workbook, ByVal wb As Excel.Workbook, Optional vals As Boolean = False) As XBRLData
        Try
            Dim xbrlToAdd As New XBRLData()
            Dim tableToAdd As Table
            Dim factToAdd As Fact
            xbrlToAdd.tables = New List(Of Table)
            For Each ws As Object In wb.Sheets
                Try
                    Dim val As Object
                    Dim cols As Long = 0, rows As Long
                    Dim i As Long, j As Long, ssrows As Long, pp As Long, p As Long, l As Long
                    ' These are the last used column and row numbers, not counts, so a used range
                    ' that starts below row 1 or right of column A is still scanned to its end.
                    cols = ws.usedrange.columns(ws.usedrange.columns.count).column
                    rows = ws.usedrange.rows(ws.usedrange.rows.count).row
                    For i = 1 To rows
                        For j = 2 To cols
                            ' j starts at 2 because the row-label column j-1 is read. Example:
                            ' corner at C3 with coloured B4 gives header cells from C3 rightwards
                            ' and labels from B4 downwards.
                            If ws.cells(i, j).interior.color = RGB(255, 222, 189) And ws.cells(i + 1, j - 1).interior.color = RGB(255, 222, 189) Then
                                tableToAdd = New Table With {
                                    .tableName = ws.name,
                                    .items = New List(Of Fact)
                                }
                                ' p ends on the last consecutive coloured header cell to the
                                ' right, and ssrows (next loop) ends on the last consecutive
                                ' coloured label cell below.
                                p = j
                                Do While ws.cells(i, p + 1).interior.color = RGB(255, 222, 189)
                                    p = p + 1
                                Loop
                                ssrows = i + 1
                                Do While ws.cells(ssrows + 1, j - 1).interior.color = RGB(255, 222, 189)
                                    ssrows = ssrows + 1
                                Loop
                                For pp = j To p
                                    For l = i + 1 To ssrows
                                        ' Grey-filled cells are skipped; every other cell in the
                                        ' block, including an empty one, produces a fact.
                                        If Not (ws.cells(l, pp).interior.color = RGB(128, 128, 128)) Then
                                            If vals Then
                                                val = ws.cells(l, pp).value
                                            Else
                                                val = ws.cells(l, pp).formula
                                            End If
                                            factToAdd = New Fact
                                            factToAdd.columnHeader = ws.Cells(i, pp).value
                                            ' Ids are 1-based offsets from the corner. With the
                                            ' corner at C3, cell D5 gets columnId 2 (4-3+1) and
                                            ' rowId 2 (5-3).
                                            factToAdd.columnId = pp - j + 1
                                            factToAdd.value = val
                                            factToAdd.rowId = l - i
                                            factToAdd.rowHeader = ws.cells(l, j - 1).value
                                            tableToAdd.items.Add(factToAdd)
                                        End If

                                    Next
                                Next
                                xbrlToAdd.tables.Add(tableToAdd)
                            End If
                        Next
                    Next

                Catch

                End Try
            Next

            ' An exception outside the per-sheet handler leaves the function without a return
            ' value, so the caller receives Nothing.
            Return xbrlToAdd
        Catch ex As Exception
        End Try

    End Function

#Region "Standard XBRL File"

    ''' <summary>
    ''' Works in stages. It copies General data named ranges into the template, moves tags for older
    ''' SII 2.4.0 files, and unhides columns. It then reads each visible data sheet band by band of
    ''' tag columns, turning Table tags into dimension lists and Rows tags into facts.
    ''' </summary>
    Public Function TransferDataNormal(ByVal wbt As Excel.Workbook, ByVal wb As Excel.Workbook, Optional vals As Boolean = False) As XBRLData
        'Purpose: Transfers data from normal dornelor XBRL reporting files
        Dim TargetRange As Excel.Range = Nothing
        Dim ws As Excel.Worksheet, tws As Excel.Worksheet
        Dim rPattern As String, tag As String
        Dim rn As Excel.Name
        '   the table attributes start here
        Dim tableattstartrow As Long, cdimvalueaxisrow As Long
        Dim dimrow As Integer
        Dim EndRow As Long
        Dim BeginCol As Long, EndCol As Long
        Dim r As Long, c As Long, cellvalue As String
        Dim addfinds As String
        Dim toadd As Fact
        Dim tabletoadd As Table
        Dim sourcerange As TableRange
        Dim datarow As Long
        Dim dimValue As DimensionValue
        Dim dimencol As Long
        Dim tagCell As Excel.Range

        Dim documentcol As Long
        Dim xbrlToAdd As XBRLData
        xbrlToAdd = New XBRLData()
        xbrlToAdd.tables = New List(Of Table)
        NewSheetNum = 0
        oxlApp.ScreenUpdating = False 'SCREEN UPDATES OFF

        ' If either workbook has no such sheet, the error is swallowed and ws or tws stays
        ' Nothing. The later Nothing test then skips the tag migration, and the named-range loop's
        ' own Try absorbs the failures.
        Try
            ws = wb.Sheets("General Data")
            tws = wbt.Sheets("General Data")
        Catch

        End Try

        ' Names that mention "General data" have the form sheet!address. The part after "!" is
        ' resolved on both sheets and the source value is copied into the template. Names whose
        ' template column is hidden, or which contain "PP_Taxonomy", are left untouched.
        For Each rn In wb.Names
            If InStr(1, rn.Name, "General data") > 0 Then
                Try
                    If Not tws.Range(Split(rn.Name, "!")(1)).EntireColumn.Hidden And InStr(rn.Name, "PP_Taxonomy") = 0 Then
                        tws.Range(Split(rn.Name, "!")(1)).Value = ws.Range(Split(rn.Name, "!")(1)).Value
                    End If
                Catch

                End Try
            End If
        Next

        If Not ws Is Nothing Then
            If ws.Range("rVersion").Value < "2.4.0.5" And ws.Range("PP_Taxonomy").Value = "SII 2.4.0" Then
                For Each sheet As Excel.Worksheet In wb.Sheets
                    If sheet.Name <> "General data" And sheet.Name <> "XBRL errors" And sheet.Name <> "Show" And sheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                        sheet.Unprotect()
                        ' For each row, the first "/…{" tag (or "!…{" tag) is moved with its
                        ' right-hand neighbour to the last used column. Example: tag in E and
                        ' neighbour in F, with K the last used column: F's formula goes to K and
                        ' E's to J, and both originals are cleared.
                        For i = 1 To sheet.UsedRange.Cells(sheet.UsedRange.Rows.Count, 1).Row
                            BeginCol = sheet.UsedRange.Cells(1, sheet.UsedRange.Columns.Count).column
                            tagCell = sheet.Range("A" & i).EntireRow.Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns)
                            If tagCell Is Nothing Then
                                tagCell = sheet.Range("A" & i).EntireRow.Find(What:="!*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns)
                            End If
                            If Not tagCell Is Nothing Then
                                If tagCell.Column + 1 < BeginCol Then
                                    sheet.Cells(i, BeginCol).formula = tagCell.Offset(0, 1).Formula
                                    tagCell.Offset(0, 1).ClearContents()
                                    sheet.Cells(i, BeginCol - 1).formula = tagCell.Formula
                                    tagCell.ClearContents()
                                End If
                            End If
                        Next
                        sheet.Protect()
                    End If
                Next
            End If
        End If

        ' Every sheet is unhidden first because Find with LookIn values skips hidden cells, and
        ' tags in hidden columns would otherwise be missed.
        For Each ws In wb.Sheets
            ShowColumns(ws)
        Next
        Try
            'For the value extraction sub ---------------------------------------------------------------
            For Each ws In wb.Sheets
                ' Only visible sheets other than General data, XBRL errors and Show are read for
                ' values.
                If ws.Name <> "General data" And ws.Name <> "XBRL errors" And ws.Name <> "Show" And ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    wsn = Nothing

                    '   process each template item (tables and rows)
                    documentcol = 1

                    'Added for Dimensions
                    Do While ws.Range(ws.Cells(1, documentcol), ws.Cells(Math.Min(ws.UsedRange.Rows.Count + 10, ws.Rows.Count), Math.Min(ws.UsedRange.Columns.Count + 10, ws.Columns.Count))).Find(What:="/*{*}", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns) IsNot Nothing
                        cdimvalueaxisrow = 0
                        ac = 0

                        ' j is reassigned inside the loop to the row of the next tag, or past a
                        ' finished block. Rows between tags are skipped, not visited one by one.
                        For j = 1 To ws.UsedRange.Rows.Count
                            ' The search area runs from row j down and up to four columns past the
                            ' used width. Searching by columns returns the match in the leftmost
                            ' column first, then the topmost within that column.
                            If ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns) IsNot Nothing Then
                                If (ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Column > cdimvalueaxisrow) Then
                                    cdimvalueaxisrow = ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Column
                                    dimencol = j
                                End If
                                tag = ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Value
                                j = ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Row

                                '   process the row or table depending on the command
                                If Left(tag, 2) <> "//" Then
                                    If InStr(1, tag, "Rows") > 0 Then

                                        ' The table name is the text between the first "/" and "
                                        ' Rows". For the tag "/T1 Rows{3}", Split on "/" gives "T1
                                        ' Rows{3}", and Split on " Rows" gives "T1".
                                        rPattern = Split(Split(tag, "/")(1), " Rows")(0)
                                        'INITIALIZE A NEW TABLE
                                        If rPattern <> "" Then
                                            ' A Table tag read just before leaves TargetRange set.
                                            ' In that case its table, with its name and
                                            ' dimensions, is reused and only its item list is
                                            ' replaced.
                                            If TargetRange Is Nothing Then
                                                tabletoadd = New Table
                                                tabletoadd.tableName = rPattern
                                            End If
                                            tabletoadd.items = New List(Of Fact)
                                            EndRow = CInt(Split(Split(tag, "{")(1), "}")(0))
                                            addfinds = ws.Range(ws.Cells(j, documentcol), ws.Cells(j, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(tag).Offset(0, 1).Value
                                            EndCol = CInt(Split(Split(addfinds, "{")(1), "}")(0))
                                            sourcerange = GetSourceRange(tag, j, documentcol, ws)
                                            For r = 1 To sourcerange.valueRange.Rows.Count
                                                For c = 1 To sourcerange.valueRange.Columns.Count
                                                    If vals Then
                                                        cellvalue = sourcerange.valueRange.Cells(r, c).value
                                                    Else
                                                        cellvalue = sourcerange.valueRange.Cells(r, c).formula
                                                    End If
                                                    ' Empty cells give no fact. When row labels exist, a
                                                    ' fact whose label cell is empty is also dropped.
                                                    If cellvalue <> "" Then
                                                        toadd = New Fact With {
                                                            .columnHeader = sourcerange.columnRange.Cells(1, c).value,
                                                            .columnId = c,
                                                            .value = cellvalue,
                                                            .rowId = r
                                                        }

                                                        If Not sourcerange.rowRange Is Nothing Then
                                                            toadd.rowHeader = sourcerange.rowRange.Cells(r, 1).value
                                                            If Not toadd.rowHeader Is Nothing Then
                                                                tabletoadd.items.Add(toadd)
                                                            End If
                                                        Else
                                                            tabletoadd.items.Add(toadd)
                                                        End If

                                                    End If
                                                Next

                                            Next
                                            ' Tables with no facts are not kept. Clearing
                                            ' TargetRange makes the next Rows tag start a new
                                            ' table.
                                            If tabletoadd.items.Count > 0 Then
                                                xbrlToAdd.tables.Add(tabletoadd)
                                            End If
                                            TargetRange = Nothing

                                            ' Offset(1, 0).Row is the first value row plus one. If
                                            ' values start at row 10, j becomes 11 and, after the
                                            ' For increment, the search resumes from row 12.
                                            j = sourcerange.valueRange.Offset(1, 0).Row
                                        Else

                                        End If
                                    ElseIf InStr(1, tag, "Table", CompareMethod.Text) > 0 Then  'PROCESS THE TABLE
                                        ' InStr with CompareMethod.Text matches "Table" in any
                                        ' letter case. The number in braces is a column: for "/T1
                                        ' Table{4}", dimension labels are read from column 4.
                                        rPattern = Split(Split(tag, "/")(1), " Table")(0)

                                        tabletoadd = New Table
                                        tabletoadd.tableName = rPattern
                                        tabletoadd.dimensions = New List(Of DimensionValue)
                                        dimrow = Split(Split(tag, "{")(1), "}")(0)
                                        datarow = j
                                        ' If the cell right of the tag is a "//" closing tag, the
                                        ' table has one dimension. Its value column is the number
                                        ' in that closing tag's braces.
                                        If Left(ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Offset(0, 1).Value, 2) = "//" Then
                                            'Get the data row which is the next in line after the current dimension row
                                            Dim data1row As Long = CLng(Split(Split(ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Offset(0, 1).Value, "{")(1), "}")(0))
                                            dimValue = New DimensionValue With {
                                                .label = ws.Cells(datarow, dimrow).value,
                                                .name = ws.Cells(datarow, dimrow).value,
                                                .value = ws.Cells(datarow, data1row).value
                                            }
                                            tabletoadd.dimensions.Add(dimValue)
                                        Else
                                            ' Otherwise dimensions are read row by row from the
                                            ' tag row down: label from column dimrow and value
                                            ' from the next column. Reading stops at the first row
                                            ' holding "/" plus the tag text before any "@". The
                                            ' tag row itself never matches, since it lacks the
                                            ' extra "/".
                                            Do While ws.Range(ws.Cells(datarow, documentcol), ws.Cells(datarow, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find("/" & Split(tag, "@")(0)) Is Nothing
                                                dimValue = New DimensionValue With {
                                                    .name = ws.Cells(datarow, dimrow).value,
                                                    .label = ws.Cells(datarow, dimrow).value,
                                                    .value = ws.Cells(datarow, dimrow + 1).value
                                                }
                                                tabletoadd.dimensions.Add(dimValue)
                                                datarow = datarow + 1
                                            Loop
                                        End If

                                        ' Setting TargetRange marks that a Table was read, so the
                                        ' following Rows tag adds its facts to this table.
                                        TargetRange = ws.Range(ws.Cells(j, dimrow + tableattstartrow), ws.Cells(datarow, dimrow + 1))
                                        ' j lands one row above the matching "/name Rows…{" tag,
                                        ' so after the For increment the next pass starts on that
                                        ' Rows tag.
                                        j = ws.Range(ws.Cells(j, documentcol), ws.Cells(ws.UsedRange.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(What:="/" & rPattern & " Rows*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Row - 1

                                    Else
                                        'Do Nothing
                                    End If
                                Else

                                End If

                            End If
                        Next
                        ' The search here covers every sheet row from row 1, so documentcol moves
                        ' past the leftmost remaining tag column of the whole band.
                        documentcol = ws.Range(ws.Cells(1, documentcol), ws.Cells(ws.Rows.Count, Math.Min(ws.UsedRange.Columns.Count + 3, ws.Columns.Count))).Find(What:="/*{", LookIn:=Excel.XlFindLookIn.xlValues, SearchOrder:=Excel.XlSearchOrder.xlByColumns).Column + 3
                    Loop

                End If
            Next
        Catch ex As Exception
            ' Frames come innermost first, so the loop keeps the outermost frame that has a line
            ' number. Line numbers appear only when debug symbols are available.
            Dim stackLine As String = ""
            Dim st = New StackTrace(ex, True)
            Dim ss = st.GetFrames()
            For Each frame In ss
                If frame.GetFileLineNumber() > 0 Then
                    stackLine = frame.GetFileLineNumber().ToString()
                End If
            Next

            'Catch, used address instead of worksheet or the worksheet was protected
            MsgBox("Error in " & ws.Name & " " & ex.Source & " " & stackLine & ": " & ex.Message & "." & vbCrLf & "Please contact DorneLor for Support.")
        Finally
            ' Setting the result in Finally means the tables gathered before an error are still
            ' returned to Import_Excel.
            TransferDataNormal = xbrlToAdd
        End Try

    End Function

    ''' <summary>
    ''' Inserts ln whole columns after TargetRange's last column and gives them that column's
    ''' formats. It copies columnRange's first cell into the ln cells to its right. Then it rewrites
    ''' the closing tag, "//… Columns" or endtag, so its braces hold COLUMN() of the new last
    ''' column. Example: TargetRange C5:E9 with ln 2 inserts F:G and points the tag at $G$5.
    ''' </summary>
    Sub AddColumn(TargetRange As Excel.Range, ByVal columnRange As Excel.Range, ln As Long, Optional ByVal endtag As String = "")
        Dim rangelb As Excel.Range

        TargetRange.Parent.unprotect()
        'Copies new column and inserts it as many times as allowed
        TargetRange.Columns(TargetRange.Columns.Count).Resize(1, ln).Offset(0, 1).EntireColumn.Insert(Excel.XlInsertShiftDirection.xlShiftToRight, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
        TargetRange.Columns(TargetRange.Columns.Count).copy()
        TargetRange.Columns(TargetRange.Columns.Count).offset(0, 1).resize(TargetRange.Rows.Count, ln).pastespecial(Excel.XlPasteType.xlPasteFormats)
        columnRange.Cells(1, 1).Copy()
        columnRange.Offset(0, 1).Resize(1, ln).PasteSpecial(Paste:=Excel.XlPasteType.xlPasteAll)
        oxlApp.CutCopyMode = False

        If endtag = "" Then
            rangelb = TargetRange.Parent.usedrange.find("//* Columns", , Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByColumns)
        Else
            rangelb = TargetRange.Parent.usedrange.find(endtag, , Excel.XlFindLookIn.xlValues, Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByColumns)
        End If
        rangelb.Formula = Split(rangelb.Formula, "{")(0) & "{"" & COLUMN(" & TargetRange.Cells(1, TargetRange.Columns.Count).Offset(0, ln).Address & ") & " & ControlChars.Quote & "}" & ControlChars.Quote
        TargetRange.Parent.protect()

    End Sub

    ''' <summary>
    ''' Inserts ln rows above the range's last row, copies the range's second row into them, and
    ''' moves the medium bottom border to the new second-to-last row. Example: for B3:E8 with ln 2,
    ''' rows 8 and 9 are inserted and row 4 (A:E) is pasted into A8:E9. A7's value goes into A8:A9,
    ''' row 7 gets a thin border and row 9 a medium one.
    ''' </summary>
    Sub AddRow(TargetRange As Excel.Range, ln As Long)
        TargetRange.Parent.unprotect()
        ' When the range does not start in column A, the column to its left is treated as the row
        ' label and copied along with the range.
        If TargetRange.Cells(1, 1).Column > 1 Then
            TargetRange.Rows(TargetRange.Rows.Count - 1).offset(0, -1).Resize(1, TargetRange.Columns.Count + 1).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
            TargetRange.Rows(TargetRange.Rows.Count - 1).offset(1, 0).Resize(ln, 1).EntireRow.insert(Excel.XlInsertShiftDirection.xlShiftDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
            TargetRange.Rows(2).offset(0, -1).Resize(1, TargetRange.Columns.Count + 1).copy()
            TargetRange.Rows(TargetRange.Rows.Count - 1 - ln).offset(1, -1).resize(ln, TargetRange.Columns.Count + 1).pastespecial(Excel.XlPasteType.xlPasteAll)
            ' Rows.Count - 1 - ln here is the old second-to-last row, because the range has grown
            ' by ln rows after the insert.
            TargetRange.Cells(TargetRange.Rows.Count - 1 - ln, 1).offset(0, -1).Copy()
            TargetRange.Cells(TargetRange.Rows.Count - 1 - ln, 1).offset(1, -1).resize(ln, 1).pastespecial(Excel.XlPasteType.xlPasteValues)
            TargetRange.Rows(TargetRange.Rows.Count - 1).offset(0, -1).Resize(1, TargetRange.Columns.Count + 1).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
        Else
            TargetRange.Rows(TargetRange.Rows.Count - 1).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
            TargetRange.Rows(TargetRange.Rows.Count - 1).offset(1, 0).resize(ln, 1).entirerow.insert(Excel.XlInsertShiftDirection.xlShiftDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
            TargetRange.Rows(2).copy()
            TargetRange.Rows(TargetRange.Rows.Count - 1 - ln).offset(1, 0).Resize(ln, TargetRange.Columns.Count).PasteSpecial(Excel.XlPasteType.xlPasteAll)
            TargetRange.Rows(TargetRange.Rows.Count - 1).Resize(1, TargetRange.Columns.Count).Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlMedium
        End If
        TargetRange.Parent.protect()
        oxlApp.CutCopyMode = False

    End Sub

    ''' <summary>
    ''' Finds a Rows table's cells from its opening tag on row i, searching from column w. The tag's
    ''' brace number is the label column (dimrow). The brace number in the cell to the tag's right
    ''' is the start column. The closing tag's right-hand cell gives the end column, or the start
    ''' column if it has no braces.
    ''' </summary>
    Public Function GetSourceRange(ByVal tag As String, ByVal i As Long, ByVal w As Long, ByVal ws As Excel.Worksheet) As TableRange

        Dim rangelb As String
        Dim dimrow As Long = CInt(Split(Split(tag, "{")(1), "}")(0))
        rangelb = ws.Range(ws.Cells(i, w), ws.Cells(i, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find(tag).Offset(0, 1).Value
        Dim StartCol As Integer = CInt(Split(Split(rangelb, "{")(1), "}")(0))

        Dim EndCol As Integer
        Dim addfinds As String
        Dim r As Long = i

        'GET END COL
        Do While ws.Range(ws.Cells(r, w), ws.Cells(r, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find("/" & Split(tag, "@")(0)) Is Nothing
            r += 1
        Loop
        addfinds = ws.Range(ws.Cells(r, w), ws.Cells(r, Math.Min(ws.UsedRange.Columns.Count + 4, ws.Columns.Count))).Find("/" & Split(tag, "@")(0)).Offset(0, 1).Value
        If InStr(1, addfinds, "{") = 0 Then
            EndCol = StartCol
        Else
            EndCol = CInt(Split(Split(addfinds, "{")(1), "}")(0))
        End If
        Dim columnRange As Excel.Range = ws.Range(ws.Cells(i, dimrow), ws.Cells(r, EndCol))
        Dim c As Long
        Dim r1 As Long
        Dim result As TableRange
        ' A start column different from the label column means the table has row labels. Otherwise
        ' values start on the row below the tag and rowRange stays Nothing.
        If StartCol <> dimrow Then
            r1 = i
            ' Skips rows until a label that is numeric once "ER", "EC", "R", "C" and "Z" are
            ' removed. For example "R0010" becomes "0010" and qualifies, while an empty label does
            ' not. The walk stops at row r-1 at the latest.
            Do While (CStr(ws.Cells(r1, dimrow).value) = "" Or Not IsNumeric(Replace(Replace(Replace(Replace(Replace(CStr(ws.Cells(r1, dimrow).value), "ER", ""), "EC", ""), "R", ""), "C", ""), "Z", ""))) And r1 <= r - 1
                r1 += 1
            Loop
            result.rowRange = ws.Range(ws.Cells(r1, dimrow), ws.Cells(r, dimrow))
        Else
            r1 = i + 1
            result.rowRange = Nothing
        End If
        c = StartCol

        ' Skips empty header cells from the start column, stopping no later than one column before
        ' the end, so the header and value ranges begin at the first labelled column.
        Do While CStr(ws.Cells(i, c).value) = "" And c < EndCol - 1
            c += 1
        Loop
        result.columnRange = ws.Range(ws.Cells(i, c), ws.Cells(i, EndCol))
        ' valueRange spans from the first data row through the closing-tag row r, and from column
        ' c to the end column.
        result.valueRange = ws.Range(ws.Cells(r1, c), ws.Cells(r, EndCol))
        Return result
    End Function

    ''' <summary>
    ''' Only columns 1 to UsedRange.Columns.Count are checked. Any error jumps to Finally1, so the
    ''' sheet is still protected again.
    ''' </summary>
    Sub ShowColumns(ws As Excel.Worksheet)
        'Purpose: Shows hidden columns for the search to not fail
        On Error GoTo Finally1
        ' General data and Index are left as they are, neither unprotected nor protected again.
        If ws.Name <> "General data" And ws.Name <> "Index" Then
            Dim tcols As Integer
            ws.Unprotect()
            tcols = ws.UsedRange.Columns.Count
            For i = 1 To tcols
                If ws.Columns(i).Hidden = True Then
                    ws.Columns(i).Hidden = False
                End If
            Next
Finally1:
            ws.Protect()
        End If
    End Sub

#End Region

#End Region

End Module
