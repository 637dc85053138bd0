' Copies filled-in data from a source workbook into a template workbook inside an Excel add-in,
' driven by marker cells on each sheet. Transfer_data scans each visible source sheet for markers
' made of "/" plus the first five characters of the sheet name. A marker's text names a template,
' says whether the block is "Rows" or "Table", and carries column numbers in braces such as {3}.
' Whole row blocks go to Insertrow, while single cells are placed by FindCell or, after a Table
' block has been read, by FindCellTable; both find the matching "/" or "!" marker in the target
' sheet and match row and column labels with Excel's MATCH. Module fields wsn, NewSheetNum,
' NewSheetTemp and ac carry state between these calls within one transfer, and HideTags runs last
' to hide the marker columns in the target.
Option Explicit On

Imports System.IO.Directory
Imports Microsoft.VisualBasic.FileIO
Imports System.IO.Path
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports System.Windows.Forms.MessageBox
Imports System.Windows
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports System.Windows.Documents

Module TransferData
    ''' <summary>
    ''' Sheet copy made by FindCellTable when a table's labels differ from the target. Transfer_data
    ''' resets it to Nothing for each source sheet and after each block that set actie, so each such
    ''' block gets at most one new copy, which its later cells reuse.
    ''' </summary>
    Dim wsn As Excel.Worksheet
    ''' <summary>
    ''' Counts copies made for the current template prefix. FindCellTable builds from it the name of
    ''' the sheet after which the next copy goes, and Transfer_data zeroes it when the prefix held
    ''' in NewSheetTemp changes.
    ''' </summary>
    Dim NewSheetNum As Long
    ''' <summary>
    ''' Template name minus its last three characters, kept across blocks so copies of one template
    ''' family are numbered together.
    ''' </summary>
    Dim NewSheetTemp As String
    ''' <summary>
    ''' Counts AddColumns calls made by FindCell and FindCellTable; reset to zero at the start of
    ''' each document scan.
    ''' </summary>
    Dim ac As Long
    ''' <summary>
    ''' Host Excel application of the add-in; every event, calculation and screen-update switch in
    ''' this module goes through it.
    ''' </summary>
    Public oxlApp As Excel.Application = Globals.ThisAddIn.Application

    ''' <summary>
    ''' Source is wb and destination is wbt; vals True writes each cell's shown value, False its
    ''' formula text. Events and automatic calculation are off for the run and restored at the end.
    ''' Names of sheets that raised errors are gathered in earr for one closing message.
    ''' </summary>
    Public Sub Transfer_data(ByVal wbt As Excel.Workbook, ByVal wb As Excel.Workbook, Optional ByVal vals As Boolean = False)

        Dim sheetnumber As Long
        Dim template, Naam_sheet, vel, cellval As String
        Dim rij, iname As Long
        Dim actie As Excel.Range = Nothing
        ' Holds the label values of a table block or of a .ZHI column. It has 101 slots, so more
        ' entries raise an error handled at fout. An empty first slot marks the buffer as free to
        ' refill.
        Dim tmp(100) As String
        Dim iname1 As Excel.Name
        Dim ws, wso As Excel.Worksheet

        Dim aantalsheets As Long
        Dim progform As New Progress
        Dim Document_col, Document_row, lastrow As Long
        Dim templaterange As String
        Dim temptmp As Long
        Dim kop_start, kop_end As String
        Dim wf, lastcolom As Integer
        Dim pos, kolom As Long
        Dim earr As String = ""

        ' Either workbook may lack the sheet; errors are ignored and ws or wso stays Nothing,
        ' which skips the refresh below.
        On Error Resume Next
            ws = wb.Sheets("General Data")
            wso = wbt.Sheets("General Data")
        On Error GoTo 0

        ' Each workbook name containing "General data" refers to a range on that sheet, and the
        ' text after "!" is its address. For a name like 'General data'!Period, the same address
        ' is copied value for value from source to target; a failing copy is skipped.
        For Each iname1 In wb.Names
            If InStr(1, iname1.Name, "General data") > 0 Then
                On Error Resume Next
                    wso.Range(Split(iname1.Name, "!")(1)).Value = ws.Range(Split(iname1.Name, "!")(1)).Value
                On Error GoTo 0
            End If
        Next
        ' Recalculates the Show sheet with the newly copied general data, then returns to the
        ' general sheet.
        If wso IsNot Nothing Then
            wbt.Sheets("Show").Activate
            wbt.Sheets("Show").Calculate
            wso.Activate()
        End If

        ' Events stay off and calculation stays manual during the copy; they are switched on
        ' briefly around single writes and after each sheet.
        oxlApp.EnableEvents = False
        oxlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual

        aantalsheets = wb.Sheets.Count

        ' The bar advances one step per source sheet, skipped ones included, so it reaches Maximum
        ' when the loop ends.
        progform.Show()
        progform.ProgressBar1.Maximum = wb.Sheets.Count
        For Each ws In wb.Sheets
            On Error GoTo fout
            sheetnumber = sheetnumber + 1
            progform.ProgressBar1.Increment(1)
            ' Only sheets whose name contains a dot update the label text.
            If InStr(ws.Name, ".", CompareMethod.Text) > 0 Then
                progform.Label1.Text = "Load data into " & ws.Name
            End If
            ' Sheets excluded here produce no writes but still get the per-sheet recalculation
            ' below.
            If ws.Name <> "General data" And ws.Name <> "xbrl errors" And ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then

                ' Starting each sheet without a copied sheet means FindCellTable makes a fresh
                ' copy the first time a table differs.
                wsn = Nothing
                ShowColumns(ws)

                ' Document_col is the first column searched. Each pass of the Do loop handles one
                ' column band of blocks and then moves it right.
                Document_col = 1

                ' Loops while a marker still exists at or right of Document_col. The search range
                ' reaches ten rows and ten columns past the used range, so markers near its edge
                ' are found.
                Do While ws.Range(ws.Cells(1, Document_col), ws.Cells(ws.UsedRange.Rows.Count + 10, ws.UsedRange.Columns.Count + 10)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns) IsNot Nothing 'loop trough documents
                    ' Despite its name, lastrow keeps the largest column in which a marker was
                    ' found in this band, and Document_row keeps the row that gave it.
                    lastrow = 0
                    ac = 0
                    ' lc is also moved inside the loop: first to the row of the next marker, then
                    ' to the end row of the block. Each For step therefore resumes just below the
                    ' block just handled.
                    For lc As Integer = 1 To ws.UsedRange.Rows.Count
                        If ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns) IsNot Nothing Then
                            If ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Column > lastrow Then
                                lastrow = ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Column
                                Document_row = lc
                            End If
                            templaterange = ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Value
                            lc = ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Row
                            If InStr(1, templaterange, "Rows") > 0 Then
                                ' Takes the text between the first "/" and " Rows". For a marker
                                ' "/ABCDE001 Rows {2}", template is "ABCDE001", and the brace
                                ' value 2 becomes temptmp, the column holding row labels.
                                template = Split(Split(templaterange, "/")(1), " Rows")(0)
                                If template <> "" Then
                                    ' Dropping the last three characters groups templates by
                                    ' prefix, so "ABCDE001" gives "ABCDE"; a new prefix restarts
                                    ' copy numbering. A template shorter than three characters
                                    ' gives a negative length and an error handled at fout.
                                    If Left(template, Len(template) - 3) <> NewSheetTemp Then
                                        NewSheetNum = 0
                                    End If
                                    NewSheetTemp = Left(template, Len(template) - 3)
                                    temptmp = CInt(Split(Split(templaterange, "{")(1), "}")(0))
                                    ' The cell right of the start marker carries {wf}, the first
                                    ' data column of the block.
                                    kop_start = ws.Range(ws.Cells(lc, Document_col), ws.Cells(lc, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5)).Offset(0, 1).Value
                                    wf = Split(Split(kop_start, "{")(1), "}")(0)
                                    iname = lc
                                    ' Walks down from the start marker to the first row containing
                                    ' "//", the block's closing marker.
                                    Do While ws.Range(ws.Cells(iname, Document_col), ws.Cells(iname, ws.UsedRange.Columns.Count + 4)).Find("//") Is Nothing
                                        iname = iname + 1
                                    Loop
                                    ' The cell right of the closing marker may carry {n} for the
                                    ' last data column; without braces the block is the single
                                    ' column wf.
                                    kop_end = ws.Range(ws.Cells(iname, Document_col), ws.Cells(iname, ws.UsedRange.Columns.Count + 4)).Find("//").Offset(0, 1).Value
                                    If InStr(1, kop_end, "{") = 0 Then
                                        lastcolom = wf
                                    Else
                                        lastcolom = Split(Split(kop_end, "{")(1), "}")(0)
                                    End If

                                    ' When the label column equals the first data column, the
                                    ' block is moved as whole rows rather than cell by cell.
                                    If temptmp = wf Then
                                        ' template_row leaves the closing row out of the copy
                                        ' unless column A of that row holds a non-zero number or
                                        ' non-empty text. Example: a block from row 10 with
                                        ' closing row 20 and A20 empty copies rows 11 to 19.
                                        Dim template_row As Integer = 1
                                        If IsNumeric(ws.Cells(iname, 1).value) Then
                                            If ws.Cells(iname, 1).value <> 0 Then
                                                template_row = 0
                                            End If
                                        Else
                                            If ws.Cells(iname, 1).value <> "" Then
                                                template_row = 0
                                            End If
                                        End If
                                        ' A missing template ends this band's row scan after the
                                        ' message; the Do loop then goes on with the next band.
                                        If Not Insertrow(wbt, ws.Name, template, ws.Range(ws.Cells(lc + 1, 1), ws.Cells(iname - template_row, 1)).EntireRow) = True Then
                                            MsgBox("Template " & template & " not found")
                                            Exit For
                                        End If
                                    Else
                                        ' cX and cY tell whether the source sheet defines
                                        ' template.XAX and template.YAX. They decide whether
                                        ' repeated column headers or repeated row labels become
                                        ' column or row offsets.
                                        Dim cX As Boolean = CheckNameX(template, ws)
                                        Dim cY As Boolean = CheckNameY(template, ws)
                                        ' If template.ZHI does not exist, the assignment is
                                        ' skipped and actie keeps its previous value: either the
                                        ' range set by a preceding Table block or Nothing.
                                        On Error Resume Next
                                        actie = ws.Range(template & ".ZHI").Columns(ws.Range(template & ".ZHI").Columns.Count)
                                        On Error GoTo fout
                                        Dim k, l As Integer
                                        ' Reads the last column of .ZHI into tmp only when no
                                        ' table values are already waiting there.
                                        If actie IsNot Nothing And tmp(0) = "" Then
                                            l = actie.Rows.Count
                                            For k = 1 To l
                                                tmp(k - 1) = actie.Cells(k).value
                                            Next
                                        End If
                                        ' op spans the block from the start row to the closing row
                                        ' and from column wf to lastcolom.
                                        Dim op As Excel.Range = ws.Range(ws.Cells(lc, wf), ws.Cells(iname, lastcolom))
                                        Dim TD_done As Boolean = False
                                        ' When none of .ZHI, .XAX or .YAX applies, a template.TD
                                        ' range found on both the source sheet and the same-named
                                        ' sheet of Clear_Data.twb is copied in one value
                                        ' assignment. The cell loop is then skipped.
                                        If actie Is Nothing And cY = False And cX = False Then
                                            Dim TD_range As Excel.Range = Nothing, TD_range_new As Excel.Range = Nothing
                                            On Error Resume Next
                                            TD_range = ws.Range(template & ".TD")
                                            TD_range_new = Clear_Data.twb.Sheets(TD_range.Parent.name).range(template & ".TD")

                                            On Error GoTo fout
                                            If TD_range IsNot Nothing And TD_range_new IsNot Nothing Then
                                                ' Events are on for this write so the target's sheet
                                                ' handlers react. The target sheet is unprotected
                                                ' for it, shown if it was hidden, and protected
                                                ' again.
                                                oxlApp.EnableEvents = True
                                                TD_range_new.Parent.unprotect
                                                TD_range_new.Value = TD_range.Value
                                                If TD_range_new.Parent.visible = Excel.XlSheetVisibility.xlSheetHidden Then
                                                    TD_range_new.Parent.visible = Excel.XlSheetVisibility.xlSheetVisible
                                                End If
                                                TD_range_new.Parent.protect
                                                oxlApp.EnableEvents = False
                                                TD_done = True
                                            End If
                                        End If
                                        If Not TD_done Then
                                            ' Each cell is addressed by the row label in column
                                            ' temptmp of its row and the column header in row lc
                                            ' of its column. Cells missing either, and empty
                                            ' cells, are skipped.
                                            For Each cl In op
                                                Naam_sheet = ws.Cells(cl.row, temptmp).Value
                                                vel = ws.Cells(lc, cl.Column).value

                                                If Naam_sheet <> "" And vel <> "" Then
                                                    If vals Then
                                                        cellval = cl.value
                                                    Else
                                                        cellval = cl.formula
                                                    End If
                                                    If cl.formula <> "" Then
                                                        ' A pending table range sends the write through
                                                        ' FindCellTable together with the collected labels;
                                                        ' otherwise FindCell is used.
                                                        If actie IsNot Nothing Then
                                                            ' With both axes named, counts how many cells upward
                                                            ' share this row label and how many leftward share
                                                            ' this header; each count less one becomes an
                                                            ' offset. Example: label "A" in rows 10 to 12 and
                                                            ' the cell in row 12 give rij 3, so Ynum 2, placing
                                                            ' it two rows below the target's match for "A".
                                                            If cX = True And cY = True Then
                                                                pos = cl.row
                                                                rij = 0
                                                                Do While ws.Cells(pos, temptmp).Value = Naam_sheet
                                                                    rij = rij + 1
                                                                    pos = pos - 1
                                                                Loop
                                                                pos = cl.Column
                                                                kolom = 0
                                                                Do While ws.Cells(lc, pos).Value = vel
                                                                    kolom = kolom + 1
                                                                    pos = pos - 1
                                                                Loop
                                                                If Not FindCellTable(wbt, ws.Name, template, Naam_sheet, vel, cellval, tmp, actie, kolom - 1, rij - 1) Then

                                                                End If
                                                            Else
                                                                ' Only the row axis is named, so the column offset
                                                                ' is 0.
                                                                If cY = True Then
                                                                    pos = cl.row
                                                                    rij = 0
                                                                    Do While ws.Cells(pos, temptmp).Value = Naam_sheet
                                                                        rij = rij + 1
                                                                        pos = pos - 1
                                                                    Loop

                                                                    If Not FindCellTable(wbt, ws.Name, template, Naam_sheet, vel, cellval, tmp, actie, 0, rij - 1) Then

                                                                    End If
                                                                Else
                                                                    ' Only the column axis is named; repeated headers to
                                                                    ' the left give the column offset.
                                                                    If cX = True Then
                                                                        pos = cl.Column
                                                                        kolom = 0
                                                                        Do While ws.Cells(lc, pos).Value = vel
                                                                            kolom = kolom + 1
                                                                            pos = pos - 1
                                                                        Loop
                                                                        If Not FindCellTable(wbt, ws.Name, template, Naam_sheet, vel, cellval, tmp, actie, kolom - 1, 0) Then

                                                                        End If
                                                                    Else
                                                                        ' No axis is named, so the cell goes straight to the
                                                                        ' matched row and column.
                                                                        If Not FindCellTable(wbt, ws.Name, template, Naam_sheet, vel, cellval, tmp, actie, 0, 0) Then

                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' Same offset counting as above, written through
                                                            ' FindCell because no table range is pending.
                                                            If cX = True And cY = True Then
                                                                pos = cl.row
                                                                rij = 0
                                                                Do While ws.Cells(pos, temptmp).Value = Naam_sheet
                                                                    rij = rij + 1
                                                                    pos = pos - 1
                                                                Loop
                                                                pos = cl.Column
                                                                kolom = 0
                                                                Do While ws.Cells(lc, pos).Value = vel
                                                                    kolom = kolom + 1
                                                                    pos = pos - 1
                                                                Loop
                                                                If Not FindCell(wbt, ws.Name, template, Naam_sheet, vel, cellval, kolom - 1, rij - 1) Then

                                                                End If
                                                            Else
                                                                If cY = True Then
                                                                    pos = cl.row
                                                                    rij = 0
                                                                    Do While ws.Cells(pos, temptmp).Value = Naam_sheet
                                                                        rij = rij + 1
                                                                        pos = pos - 1
                                                                    Loop
                                                                    If Not FindCell(wbt, ws.Name, template, Naam_sheet, vel, cellval, 0, rij - 1) Then

                                                                    End If
                                                                Else
                                                                    If cX = True Then
                                                                        pos = cl.Column
                                                                        kolom = 0
                                                                        Do While ws.Cells(lc, pos).Value = vel
                                                                            kolom = kolom + 1
                                                                            pos = pos - 1
                                                                        Loop
                                                                        If Not FindCell(wbt, ws.Name, template, Naam_sheet, vel, cellval, kolom - 1, 0) Then

                                                                        End If
                                                                    Else
                                                                        If Not FindCell(wbt, ws.Name, template, Naam_sheet, vel, cellval, 0, 0) Then

                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            Next
                                        End If


                                    End If
                                    ' After a block that used a table or .ZHI range, the buffer,
                                    ' the range and the copied sheet are dropped so the next block
                                    ' starts fresh.
                                    If actie IsNot Nothing Then
                                        Array.Clear(tmp, 0, tmp.Length)
                                        actie = Nothing
                                        wsn = Nothing
                                    End If
                                Else
                                    ' A marker without a template name is stepped over by one row.
                                    iname = lc + 1
                                End If

                            ElseIf InStr(1, templaterange, "Table") > 0 Then
                                ' A Table marker only records the table's labels. The following
                                ' Rows block writes them through FindCellTable, because actie
                                ' stays set when no .ZHI name exists.
                                template = Split(Split(templaterange, "/")(1), " Table")(0)
                                If template <> "" Then
                                    ' Tabel_col comes from the braces in the marker; labels are
                                    ' read from the column just right of it.
                                    Dim Tabel_col As Integer = Split(Split(ws.Range(ws.Cells(lc, Document_col), ws.Cells(ws.UsedRange.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Value, "{")(1), "}")(0)
                                    iname = lc
                                    Dim nv As Long = 0
                                    ' Collects labels row by row from the marker row until a row
                                    ' containing "/" followed by the marker's own text, which is
                                    ' its closing marker.
                                    Do While ws.Range(ws.Cells(iname, Document_col), ws.Cells(iname, ws.UsedRange.Columns.Count + 4)).Find("/" & templaterange) Is Nothing
                                        tmp(nv) = ws.Cells(iname, Tabel_col + 1).Value
                                        nv = nv + 1
                                        iname = iname + 1
                                    Loop
                                    actie = ws.Range(ws.Cells(lc, Tabel_col + rij), ws.Cells(iname, Tabel_col + 1))
                                Else
                                    iname = lc + 1
                                End If
                            End If
                            ' Resumes the row scan after the block.
                            lc = iname
                        End If
                    Next
                    ' Moves the band to four columns right of the leftmost marker at or after
                    ' Document_col, searching the full sheet height.
                    Document_col = ws.Range(ws.Cells(1, Document_col), ws.Cells(ws.Rows.Count, ws.UsedRange.Columns.Count + 4)).Find("/" & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues, , Excel.XlSearchOrder.xlByColumns).Column + 4

                Loop

            End If
            ' Events are switched on and a full recalculation runs after each source sheet, so
            ' target formulas catch up before the next sheet starts.
            oxlApp.EnableEvents = True
            oxlApp.Calculate()
            oxlApp.EnableEvents = False
' Reached after an error and also by normal flow at the end of each sheet; an empty
' Err.Description tells the two apart.
fout:
            If Err.Description <> "" Then
                If actie IsNot Nothing Then

                    ' Clears table state so a failed block does not carry its labels into the next
                    ' one.
                    Array.Clear(tmp, 0, tmp.Length)
                    actie = Nothing
                    wsn = Nothing
                End If
                MsgBox(Err.Description)
                Debug.WriteLine("Error with " & template & cellval & Naam_sheet, vel & Err.Description)
                ' The sheet is listed as failed, and Resume Next continues at the statement after
                ' the one that failed.
                earr = earr & ws.Name & vbNewLine
                Err.Clear()
                Resume Next
            End If
        Next
        ' Hides the marker columns in the target once all writes are done.
        HideTags()

        oxlApp.ScreenUpdating = True
        oxlApp.EnableEvents = True
        ' Restores application state and leaves the target on its general sheet.
        oxlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
        wbt.Sheets("General data").Activate

        progform.Close()

        If earr <> "" Then
            MsgBox("The following sheets could not be transferred:" & vbCrLf & vbCrLf & earr)
        End If

    End Sub
    ''' <summary>
    ''' For each sheet of twb, finds the first row holding "/" or "!" plus the first five characters
    ''' of the sheet name. It hides the marker's column and the one after it, unprotecting the sheet
    ''' around that step. Only the first such row per sheet is handled.
    ''' </summary>
    Public Sub HideTags()
        oxlApp.ScreenUpdating = False
        oxlApp.EnableEvents = False
        Dim SH As String
        Dim lastcolom As Long
        Dim ws
        Dim start_row
        For Each ws In twb.Sheets
            For start_row = 1 To ws.UsedRange.Rows.Count
                If ws.Cells(start_row, 1).EntireRow.find("/" & Left(ws.Name, 5)) IsNot Nothing Or ws.Cells(start_row, 1).EntireRow.find("!" & Left(ws.Name, 5)) IsNot Nothing Then
                    If ws.Cells(start_row, 1).EntireRow.find("/" & Left(ws.Name, 5)) IsNot Nothing Then
                        SH = "/"
                    Else
                        SH = "!"
                    End If

                    lastcolom = ws.Cells(start_row, 1).EntireRow.find(SH & Left(ws.Name, 5), , Excel.XlFindLookIn.xlValues).Column
                    ws.Unprotect()
                    ws.Range(ws.Cells(start_row, lastcolom), ws.Cells(start_row, lastcolom + 1)).EntireColumn.Hidden = True
                    ws.Protect()
                    Exit For
                End If
            Next
        Next
        oxlApp.ScreenUpdating = True
        oxlApp.EnableEvents = True
    End Sub

    ''' <summary>
    ''' Writes CellValue into the target cell whose row label matches rownumber and whose column
    ''' header matches columnnumber inside the template's block, shifted by Ynum rows and Xnum
    ''' columns. Returns True after a write. Returns False after a message when a label does not
    ''' match, and False when no sheet holds the template.
    ''' </summary>
    Public Function FindCell(ByVal wb As Excel.Workbook, ByVal sheetName As String, ByVal template As String, ByVal rownumber As String, ByVal columnnumber As String, ByVal CellValue As String, Optional ByVal Xnum As Long = 0, Optional ByVal Ynum As Long = 0) As Boolean
        Dim rij As Long
        Dim cnt As Long
        Dim SH As String
        Dim value As String
        Dim row_name_row As Long
        Dim ws As Excel.Worksheet
        Dim lastrow As Long
        Dim lastcolom As Long
        Dim start_row As Integer
        ' When a sheet named sheetName exists, every pass of this loop works on that sheet, so
        ' only it is searched; otherwise each sheet is searched in turn.
        For Each ws In wb.Sheets
            If Checksheets(wb, sheetName) = True Then
                ws = wb.Sheets(sheetName)
            End If
            ws.Unprotect()
            ShowColumns(ws)
            ws.Protect()
            For start_row = 1 To ws.UsedRange.Rows.Count
                ' A block can start with "/" or "!" before the template name. SH keeps whichever
                ' was found, so the closing marker, SH doubled, is searched for with the same
                ' sign.
                If ws.Cells(start_row, 1).EntireRow.find("/" & template) IsNot Nothing Or ws.Cells(start_row, 1).EntireRow.find("!" & template) IsNot Nothing Then
                    If ws.Cells(start_row, 1).EntireRow.find("/" & template) IsNot Nothing Then
                        SH = "/"
                    Else
                        SH = "!"
                    End If

                    value = ws.Cells(start_row, 1).EntireRow.find(SH & template).Value
                    row_name_row = start_row
                    Do While ws.Cells(row_name_row, 1).EntireRow.find(SH & SH & template) Is Nothing
                        row_name_row = row_name_row + 1
                    Loop


                    ' The number in braces in the start marker is the column of row labels.
                    cnt = CType(Split(Split(value, "{")(1), "}")(0), Integer)
                    On Error Resume Next
                    ' MATCH gives a 1-based position, so a label in the third cell from start_row
                    ' 5 lands on row 7. A failed match raises an error that is skipped, leaving
                    ' rij at 0. The lookup is then retried with the label as a number, since label
                    ' text does not match a numeric cell.
                    rij = start_row + oxlApp.WorksheetFunction.Match(rownumber, ws.Range(ws.Cells(start_row, cnt), ws.Cells(row_name_row, cnt)), 0) - 1
                    If rij = 0 Then

                        rij = start_row + oxlApp.WorksheetFunction.Match(CLng(rownumber), ws.Range(ws.Cells(start_row, cnt), ws.Cells(row_name_row, cnt)), 0) - 1
                    End If
                    If rij <> 0 Then rij = rij + Ynum
                    ' Despite its name, lastrow is the start marker's column; headers are matched
                    ' in the start row between the label column and the marker.
                    lastrow = ws.Cells(start_row, 1).EntireRow.find(SH & template).Column

                    lastcolom = cnt + oxlApp.WorksheetFunction.Match(columnnumber, ws.Range(ws.Cells(start_row, cnt), ws.Cells(start_row, lastrow)), 0) - 1
                    If lastcolom = 0 Then

                        lastcolom = cnt + oxlApp.WorksheetFunction.Match(CLng(columnnumber), ws.Range(ws.Cells(start_row, cnt), ws.Cells(start_row, lastrow)), 0) - 1
                    End If
                    ' Offsets are applied only after a match, so a zero still signals not found.
                    If lastcolom <> 0 Then lastcolom = lastcolom + Xnum
                    ' Errors past the lookups, such as a failed write, reach the caller.
                    On Error GoTo 0

                    If rij = 0 Or lastcolom = 0 Then
                        MsgBox("Regel {r" & rownumber & "}, {c" & columnnumber & "}, Template " & template & "  Not found.")
                        Exit Function

                    End If
                    ' With a column offset, a hidden target column or a blank header at the target
                    ' makes AddColumns run on the cell to its left before writing. The row case
                    ' below does the same with AddRows on the cell above.
                    If Xnum > 0 Then
                        If ws.Cells(rij, lastcolom).EntireColumn.Hidden = True Or ws.Cells(start_row, lastcolom).Value = "" Then
                            AddColumns(ws.Cells(rij, lastcolom - 1), "1")
                            ac = ac + 1
                        End If
                    End If
                    If Ynum > 0 Then
                        If ws.Cells(rij, lastcolom).EntireRow.Hidden = True Or ws.Cells(rij, cnt).Value = "" Then

                            AddRows(ws.Cells(rij - 1, lastcolom), "1")

                        End If
                    End If
                    ws.Unprotect()
                    ' Events are on for the single write so the target's sheet handlers fire;
                    ' protection is lifted only around it.
                    oxlApp.EnableEvents = True
                    ws.Cells(rij, lastcolom).Value = CellValue

                    oxlApp.EnableEvents = False
                    ws.Protect()
                    FindCell = True
                    Exit Function
                End If
            Next
        Next
        FindCell = False

    End Function
    ''' <summary>
    ''' Works like FindCell, but first lines up the target table's labels with tablevalue. If every
    ''' non-empty target label equals the source entry at the same offset, the values go into the
    ''' table's value column. If any differs, the sheet is copied once per block (kept in wsn) and
    ''' the values go into the copy. It then finds the template's Rows block and writes CellValue;
    ''' errors show a message and return False.
    ''' </summary>
    Public Function FindCellTable(ByVal wb As Excel.Workbook, ByVal sheetName As String, ByVal template As String, ByVal rownumber As String, ByVal columnnumber As String, ByVal CellValue As String, ByVal tablevalue() As String, ByVal TableRange As Excel.Range, Optional ByVal Xnum As Long = 0, Optional ByVal Ynum As Long = 0) As Boolean
        Dim aantalsheets As Long
        Dim rij As Long
        Dim kolom As Long
        Dim start_row As Integer
        Dim iname As Long
        Dim cnt As Long
        Dim SH As String
        Dim value As String
        Dim redo As Boolean
        Dim aantal As Long
        Dim ws As Excel.Worksheet
        Dim lastrow, lastcolom As Long
        Dim lc As Integer


        Dim tmp As Long
        On Error GoTo fout
        For Each ws In wb.Sheets
            ' As in FindCell, an existing sheetName pins the search to that sheet.
            If Checksheets(wb, sheetName) = True Then
                ws = wb.Sheets(sheetName)
            End If

            ' Hidden sheets and the general sheet are never targets.
            If ws.Visible = Excel.XlSheetVisibility.xlSheetVisible And ws.Name <> "General data" Then
                ws.Unprotect()
                ShowColumns(ws)
                ws.Protect()
                If ws.UsedRange.Find("/" & template & " Table") IsNot Nothing Or ws.UsedRange.Find("!" & template & " Table") IsNot Nothing Then
                    For start_row = 1 To ws.UsedRange.Rows.Count
                        If ws.Cells(start_row, 1).EntireRow.find("/" & template & " Table") IsNot Nothing Or ws.Cells(start_row, 1).EntireRow.find("!" & template & " Table") IsNot Nothing Then
                            If ws.Cells(start_row, 1).EntireRow.find("/" & template & " Table") IsNot Nothing Then
                                SH = "/"
                            Else
                                SH = "!"
                            End If
                            iname = start_row
                            redo = False

                            ' cnt is the brace value of the table marker, and labels sit in column
                            ' cnt+1. aantal comes from the marker matching the template, any text,
                            ' then " value"; it is the column that receives the values.
                            cnt = CType(Split(Split(ws.Cells(start_row, 1).EntireRow.find(SH & template, , Excel.XlFindLookIn.xlValues).value, "{")(1), "}")(0), Integer)
                            aantal = CType(Split(Split(ws.Cells(start_row, 1).EntireRow.find(SH & template & "* value", , Excel.XlFindLookIn.xlValues).value, "{")(1), "}")(0), Integer)
                            ' Compares target labels with tablevalue row by row, down to the first
                            ' row containing the doubled sign. Index 0 of tablevalue is the marker
                            ' row itself, and only non-empty target labels can cause a mismatch.
                            Do While ws.Cells(iname, 1).EntireRow.find(SH & SH) Is Nothing


                                If tablevalue(iname - start_row) <> ws.Cells(iname, cnt + 1).value And ws.Cells(iname, cnt + 1).value <> "" Then
                                    redo = True
                                End If
                                iname = iname + 1
                            Loop
                            ' Value column of the table from the marker row to the closing row;
                            ' empty source entries leave their cells untouched.
                            TableRange = ws.Range(ws.Cells(start_row, aantal), ws.Cells(iname, aantal))

                            If redo = False Then

                                For tmp = 0 To TableRange.Cells.Count - 1
                                    If tablevalue(tmp) <> "" Then
                                        TableRange.Cells(tmp + 1).Value = tablevalue(tmp)
                                    End If
                                Next
                            Else
                                If redo = True Then
                                    If wsn Is Nothing Then
                                        ' aantalsheets starts at zero on each call, so a copy is
                                        ' made only while NewSheetNum is zero or less; otherwise
                                        ' the search of this sheet stops.
                                        If aantalsheets >= NewSheetNum Then
                                            ' Copies the sheet after the latest copy of its base
                                            ' name. With ws named "Balance" and NewSheetNum 0, the
                                            ' anchor "Balance (1)" reduces to "Balance". Excel
                                            ' names the copy "Balance (2)", which the next lines
                                            ' select with the same pattern.
                                            ws.Copy(, wb.Sheets(Replace(Split(ws.Name, " ")(0) & " (" & NewSheetNum + 1 & ")", " (1)", "")))
                                            NewSheetNum = NewSheetNum + 1
                                            ws = wb.Sheets(Split(ws.Name, " ")(0) & " (" & NewSheetNum + 1 & ")")
                                            wsn = ws
                                            ' The copy is cleared and recalculated before the
                                            ' table values are written into it.
                                            ClearSheet(ws)
                                            ws.Calculate()
                                            TableRange = ws.Range(ws.Cells(start_row, aantal), ws.Cells(iname, aantal))
                                            For tmp = 0 To TableRange.Cells.Count - 1
                                                If tablevalue(tmp) <> "" Then
                                                    TableRange.Cells(tmp + 1).Value = tablevalue(tmp)
                                                End If
                                            Next
                                        Else
                                            aantalsheets = aantalsheets + 1
                                            Exit For
                                        End If

                                    Else

                                        ' Later cells of the same block go to the copy made
                                        ' earlier.
                                        ws = wsn
                                    End If
                                End If

                            End If
                            'Zoek de data
                            For lc = start_row To ws.UsedRange.Rows.Count
                                ' Searches down from the table marker for the template's Rows
                                ' marker. The lookup that follows mirrors FindCell, with lastrow
                                ' holding the label column and lastcolom the marker column.
                                If ws.Cells(lc, 1).EntireRow.find(SH & template & " Row") IsNot Nothing Then
                                    value = ws.Cells(lc, 1).EntireRow.find(SH & template).Value
                                    iname = lc
                                    Do While ws.Cells(iname, 1).EntireRow.find(SH & SH & template) Is Nothing
                                        iname = iname + 1
                                    Loop

                                    lastrow = CType(Split(Split(value, "{")(1), "}")(0), Integer)

                                    On Error Resume Next
                                    rij = lc + oxlApp.WorksheetFunction.Match(rownumber, ws.Range(ws.Cells(lc, lastrow), ws.Cells(iname, lastrow)), 0) - 1
                                    If rij = 0 Then
                                        rij = lc + oxlApp.WorksheetFunction.Match(CLng(rownumber), ws.Range(ws.Cells(lc, lastrow), ws.Cells(iname, lastrow)), 0) - 1
                                    End If
                                    If rij <> 0 Then rij = rij + Ynum
                                    lastcolom = ws.Cells(lc, 1).EntireRow.find(SH & template).column

                                    kolom = lastrow + oxlApp.WorksheetFunction.Match(columnnumber, ws.Range(ws.Cells(lc, lastrow), ws.Cells(lc, lastcolom)), 0) - 1
                                    If kolom = 0 Then

                                        kolom = lastrow + oxlApp.WorksheetFunction.Match(CLng(columnnumber), ws.Range(ws.Cells(lc, lastrow), ws.Cells(lc, lastcolom)), 0) - 1
                                    End If
                                    If kolom <> 0 Then kolom = kolom + Xnum
                                    On Error GoTo fout

                                    ' Here a failed label match returns False without a message.
                                    If rij = 0 Or kolom = 0 Then

                                        Exit Function


                                    End If
                                    If Xnum > 0 Then
                                        ' A column is also added when the header at the shifted
                                        ' position is not columnnumber.
                                        If ws.Cells(rij, kolom).EntireColumn.Hidden = True Or ws.Cells(lc, kolom).Value <> columnnumber Then
                                            AddColumns(ws.Cells(rij, kolom - 1), "1")
                                            ac = ac + 1
                                        End If
                                    End If
                                    If Ynum > 0 Then
                                        If ws.Cells(rij, kolom).EntireRow.Hidden = True Or ws.Cells(rij, lastrow).Value <> rownumber Then

                                            AddRows(ws.Cells(rij - 1, kolom), "1")

                                        End If
                                    End If
                                    ws.Unprotect()
                                    ws.Cells(rij, kolom).Value = CellValue
                                    ' A hidden target sheet is shown once it receives a value.
                                    If ws.Visible = Excel.XlSheetVisibility.xlSheetHidden Then
                                        ws.Visible = Excel.XlSheetVisibility.xlSheetVisible
                                    End If


                                    ws.Protect()
                                    FindCellTable = True
                                    Exit Function
                                End If
                            Next
                        End If
                    Next
                End If

            End If
        Next
        FindCellTable = False
        Exit Function
' Any error in the search or the writes is shown, and the function returns False.
fout:
        MsgBox(Err.Description)
    End Function

    ''' <summary>
    ''' Copies the rows of rij into the template block on the target sheet, just above its closing
    ''' marker. It inserts rows to make room, copies formatting from the row above the closing
    ''' marker, then writes the formulas. Returns True after the first matching block and False if
    ''' no sheet holds the marker.
    ''' </summary>
    Public Function Insertrow(ByVal wb As Excel.Workbook, ByVal sheetName As String, ByVal template As String, ByVal rij As Excel.Range) As Boolean
        Dim lc As Integer
        Dim vel As String
        Dim SH As String
        Dim templaterange As Long
        Dim ws As Excel.Worksheet

        For Each ws In wb.Sheets
            If Checksheets(wb, sheetName) = True Then ws = wb.Sheets(sheetName)
            ws.Unprotect()
            ShowColumns(ws)
            ws.Protect()
            For lc = 1 To ws.UsedRange.Rows.Count
                If ws.Cells(lc, 1).EntireRow.find("/" & template) IsNot Nothing Or ws.Cells(lc, 1).EntireRow.find("!" & template) IsNot Nothing Then
                    If ws.Cells(lc, 1).EntireRow.find("/" & template) IsNot Nothing Then
                        SH = "/"
                    Else
                        SH = "!"
                    End If
                    vel = ws.Cells(lc, 1).EntireRow.find(SH & template).Value
                    ' Formulas are written from column A up to the column left of the marker, so
                    ' the marker column keeps its content.
                    templaterange = ws.Cells(lc, 1).EntireRow.find(SH & template).column - 1
                    Dim iname As Long = lc
                    Do While ws.Cells(iname, 1).EntireRow.find(SH & SH & template) Is Nothing
                        iname = iname + 1
                    Loop
                    ws.Unprotect()
                    ' Inserting n-1 rows at the closing marker makes room for n rows starting at
                    ' the row above it. For 5 source rows and closing row 20, rows 20 to 23 are
                    ' inserted, rows 19 to 23 are filled, and the marker moves to row 24.
                    If rij.Rows.Count > 1 Then ws.Range(ws.Cells(iname, 1), ws.Cells(iname + rij.Rows.Count - 2, 1)).EntireRow.Insert(Excel.XlInsertShiftDirection.xlShiftDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)

                    ' The formats of that first row are pasted over all target rows, and
                    ' CutCopyMode is reset to end copy mode.
                    ws.Rows(iname - 1).Copy
                    ws.Range(ws.Cells(iname - 1, 1), ws.Cells(iname + rij.Rows.Count - 2, 1)).EntireRow.PasteSpecial(Paste:=Excel.XlPasteType.xlPasteFormats, Operation:=Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                    oxlApp.CutCopyMode = False


                    Dim startY As Long = 0
                    ' Formulas are written in chunks of 100 rows, and lastY is the size of the
                    ' final chunk. For 250 rows lastY is 50: the loop writes rows 1-100 and
                    ' 101-200, and startY ends at 200, leaving rows 201-250 for the write below.
                    ' With 100 rows or fewer, startY stays 0 and one write does all.
                    Dim lastY As Long = ((rij.Rows.Count - 1) Mod 100) + 1
                    If rij.Rows.Count > 100 Then
                        For startY = 0 To rij.Rows.Count - lastY - 100 Step 100
                            ws.Range(ws.Cells(iname + startY - 1, 1), ws.Cells(iname + (startY + 100) - 2, templaterange)).Formula = rij.Rows(startY + 1 & ":" & startY + 100).formula
                            GC.Collect()

                        Next
                    End If

                    ws.Range(ws.Cells(iname + startY - 1, 1), ws.Cells(iname + rij.Rows.Count - 2, templaterange)).Formula = rij.Rows(startY + 1 & ":" & rij.Rows.Count).formula
                    GC.Collect()

                    ws.Protect()
                    Return True
                End If
            Next
        Next
        Return False

    End Function

    ''' <summary>
    ''' True when wb has a sheet named exactly naam; callers test this before indexing Sheets by
    ''' name, which raises an error for a missing sheet.
    ''' </summary>
    Public Function Checksheets(ByVal wb As Excel.Workbook, ByVal naam As String) As Boolean
        For Each sh As Excel.Worksheet In wb.Sheets
            If sh.Name = naam Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' True when the name template.XAX resolves on ws. A failing lookup raises an error that is
    ''' ignored, leaving xrange Nothing.
    ''' </summary>
    Public Function CheckNameX(template As String, ws As Excel.Worksheet) As Boolean
        On Error Resume Next
        Dim xrange As Excel.Range = ws.Range(template & ".XAX")
        On Error GoTo 0
        If xrange Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Same test for template.YAX.
    ''' </summary>
    Public Function CheckNameY(template As String, ws As Excel.Worksheet) As Boolean
        On Error Resume Next
        Dim xrange As Excel.Range = ws.Range(template & ".YAX")
        On Error GoTo 0
        If xrange Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

End Module
