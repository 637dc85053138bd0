' Excel add-in routines that work on the active workbook through one shared Application reference.
' AddChangeLogSheet makes sure a protected "Changelog" sheet with a bold header row exists, adding
' it after the last sheet when missing. AddRows and AddColumns insert a number of rows or columns
' after a cell (the active cell by default) and copy that cell's row or column formats into them.
' They then collect tag strings from the sheet and copy values into the new cells wherever the
' source cell lies in named ranges built from those tags. Both unprotect the sheet before editing
' and protect it again on success or error.
Option Explicit On
Imports Microsoft.Office.Interop.Excel

Module ChangeWorkbook
	Public oxlApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application
	''' <summary>
	''' Set when the module loads, then read again by AddChangeLogSheet so it refers to the workbook
	''' active at call time.
	''' </summary>
	Dim twb As Workbook = oxlApp.ActiveWorkbook

	Public Sub AddChangeLogSheet()
		twb = oxlApp.ActiveWorkbook
		Dim clh As Worksheet
		Try
			' Looking up a missing sheet by name throws, and the handler jumps to creation; if the
			' sheet exists the sub exits without changing it.
			clh = twb.Sheets("Changelog")
		Catch
			GoTo CreateSheet
		End Try
		Exit Sub
CreateSheet:
		Try
			Dim oldSheet As Worksheet
			oldSheet = twb.Sheets(twb.Sheets.Count)
			Dim oldSheetVisible As Boolean
			' Only xlSheetHidden counts as hidden here, so a very hidden last sheet is left
			' visible afterwards.
			If oldSheet.Visible = XlSheetVisibility.xlSheetHidden Then
				oldSheetVisible = False
			Else
				oldSheetVisible = True
			End If
			oldSheet.Visible = XlSheetVisibility.xlSheetVisible
			twb.Sheets.Add(After:=oldSheet)
			Dim newSheet As Worksheet
			' The added sheet is taken by position, directly after oldSheet.
			newSheet = twb.Sheets(oldSheet.Index + 1)
			newSheet.Name = "Changelog"

			' With events off, writing the header raises no change events; Finally turns them back
			' on even if a step fails.
			oxlApp.EnableEvents = False
			newSheet.Range("A1:D1").Value = {"Time", "Username", "Range", "Values"}
			newSheet.Range("A1:D1").Font.Bold = True
			newSheet.Protect()
			If oldSheetVisible = False Then
				oldSheet.Visible = XlSheetVisibility.xlSheetHidden
			End If
		Catch ex As Exception
			MsgBox(ex.Message)
		Finally
			oxlApp.EnableEvents = True
		End Try
	End Sub

	''' <summary>
	''' Ln is the count as text; an empty value prompts the user, and a non-numeric answer ends the
	''' sub.
	''' </summary>
	Sub AddRows(Optional ByVal cl As Range = Nothing, Optional ByVal Ln As String = "")
		On Error GoTo ErrorHandler
		'Variables
		Dim Lc, Lr, Ck, Cp, Cs As Long
		Dim wsl As Worksheet
		' Holds up to 101 tags; the loop at 95 stops at the first empty entry.
		Dim TagArray(100) As String
		Dim x As Long
		If cl Is Nothing Then cl = oxlApp.ActiveCell
1:
		wsl = cl.Parent
		Lc = cl.Column
		Cs = cl.Row
2:
		If Ln = "" Then
			Ln = InputBox("How many lines need to be inserted?", "Insert Lines", 1)
			If IsNumeric(Ln) = False Then
				MsgBox("Fill in a number.")
				Exit Sub
			End If
		End If
3:
		Lr = Cs
		' Walks up column A to the nearest row whose text starts with the sheet name, stopping at
		' row 1. For a sheet "Data" with the cell on row 12 and A9 holding "Data_T1", Lr becomes
		' 9.
		Do Until Left(wsl.Cells(Lr, 1).Value, Len(wsl.Name)) = wsl.Name Or Lr <= 1
			Lr = Lr - 1
		Loop
4:
		Do Until Left(wsl.Cells(Lr, Lc).Value, Len(wsl.Name)) = wsl.Name Or Lc <= 1
			Lc = Lc - 1
		Loop
		Cp = wsl.Cells(Lr, wsl.Columns.Count).End(XlDirection.xlToLeft).column
		' Every cell in that row up to the last filled column Cp is checked, and each one starting
		' with the sheet name is stored. After the loop Lc is Cp+1.
		For Lc = 1 To Cp
			If Left(wsl.Cells(Lr, Lc).Value, Len(wsl.Name)) = wsl.Name Then
				TagArray(x) = wsl.Cells(Lr, Lc).Value
				x = x + 1
			End If
		Next

		'UPDATE TAGS BELOW (Rage end)
5:
		wsl.Unprotect()

		' Ln is converted to a number here. With cl on row 5 and Ln "3", rows 6 to 8 are inserted
		' and get row 5's formats.
		wsl.Range(wsl.Cells(cl.Row + 1, 1), wsl.Cells(cl.Row + Ln, 1)).EntireRow.Insert(XlInsertShiftDirection.xlShiftDown, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
		cl.EntireRow.Copy()
		wsl.Range(wsl.Cells(cl.Row + 1, 1), wsl.Cells(cl.Row + Ln, 1)).EntireRow.PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone)
		oxlApp.CutCopyMode = False

		x = 0
		Do Until TagArray(x) = ""
6:
			For Lr = 1 To CInt(Ln)
				' Lc still holds Cp+1 from the loop at 78, so columns 1 to Cp+1 are checked.
				For Ck = 1 To Lc
					If Not oxlApp.Intersect(wsl.Cells(Cs, Ck), wsl.Range(TagArray(x) & ".TL")) Is Nothing Or Not oxlApp.Intersect(wsl.Cells(Cs, Ck), wsl.Range(TagArray(x) & ".TLC")) Is Nothing Then
						wsl.Cells(Cs + Lr, Ck).Value = wsl.Cells(Cs, Ck).Value
					End If
				Next
			Next
			x = x + 1
		Loop

		' A failure to activate the cell is ignored.
		On Error Resume Next
		cl.Activate()
		On Error GoTo ErrorHandler
		wsl.Protect()
		Exit Sub
ErrorHandler:
		' Err.Erl gives the last numeric label passed, such as 5 or 82.
		MsgBox("Error on line " & Err.Erl & ": " & Err.Description)
		If wsl IsNot Nothing Then wsl.Protect()
	End Sub

	Sub AddColumns(Optional ByVal cl As Range = Nothing, Optional ByVal Ln As String = "")
		On Error GoTo ErrorHandler
		'Variables
		Dim Ck_end, Cc_0_col, Cc_begin_row, Cc_0_row, Cc_end, Cc_begin_all As Long
		Dim ws As Worksheet
		Dim TagArray(100) As String
		Dim h As Long
		Dim n As Name

		If cl Is Nothing Then cl = oxlApp.ActiveCell
1:
		ws = cl.Parent
		Cc_begin_all = cl.Column
		Cc_begin_row = cl.Row
2:
		If Ln = "" Then
			Ln = InputBox("How many lines need to be inserted?", "Insert Lines", 1)
			If IsNumeric(Ln) = False Then
				MsgBox("Fill in a number.")
				Exit Sub
			End If
		End If
3:
		'one for all
		Cc_0_row = Cc_begin_row
		' The tag prefix is the part of the sheet name before its first space.
		Do Until Left(ws.Cells(Cc_0_row, 1).Value, Len(Split(ws.Name, " ")(0))) = Split(ws.Name, " ")(0) Or Cc_0_row <= 1
			Cc_0_row = Cc_0_row - 1
		Loop
		Cc_0_col = Cc_begin_all
		Do Until Left(ws.Cells(Cc_0_row, Cc_0_col).Value, Len(Split(ws.Name, " ")(0))) = Split(ws.Name, " ")(0) Or Cc_0_col <= 1
			Cc_0_col = Cc_0_col - 1
		Loop
		h = 0
4:
		For Cc_0_row = 1 To ws.Cells(ws.Rows.Count, Cc_0_col).End(XlDirection.xlUp).Row
			If Left(ws.Cells(Cc_0_row, Cc_0_col).Value, Len(Split(ws.Name, " ")(0))) = Split(ws.Name, " ")(0) And Split(ws.Name, " ")(0) <> ws.Cells(Cc_0_row, Cc_0_col).Value Then
				TagArray(h) = ws.Cells(Cc_0_row, Cc_0_col).Value
				h = h + 1
			End If
		Next

		'UPDATE TAGS BELOW (Rage end)
5:
		ws.Unprotect()    'unprotect the sheet to insert and copy

		ws.Range(ws.Cells(1, Cc_begin_all + 1), ws.Cells(1, Cc_begin_all + Ln)).EntireColumn.Insert(XlInsertShiftDirection.xlShiftToRight, XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
		ws.Cells(1, Cc_begin_all).EntireColumn.Copy()
		ws.Range(ws.Cells(1, Cc_begin_all + 1), ws.Cells(1, Cc_begin_all + Ln)).EntireColumn.PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone)
6:
		oxlApp.CutCopyMode = False
		h = 0

		Dim fix_ref As Range
7:
		Do Until TagArray(h) = ""
81:
			fix_ref = ws.UsedRange.Find("//" & TagArray(h) & " Columns{", LookIn:=XlFindLookIn.xlValues, LookAt:=XlLookAt.xlPart, SearchDirection:=XlSearchDirection.xlNext)
			If fix_ref Is Nothing Then fix_ref = ws.UsedRange.Find("!!" & TagArray(h) & " Columns{", LookIn:=XlFindLookIn.xlValues, LookAt:=XlLookAt.xlPart, SearchDirection:=XlSearchDirection.xlNext)
82:
			' Replaces the source column's row-1 address with the address of the last inserted
			' column. With column 3 and Ln 2, "C1" becomes "E1".
			fix_ref.FormulaLocal = Replace(fix_ref.FormulaLocal, Replace(ws.Cells(1, Cc_begin_all).Address, "$", ""), Replace(ws.Cells(1, Cc_begin_all + CInt(Ln)).Address, "$", ""))
			For Each n In ws.Parent.names
				' Only sheet-scoped names of the form "X!tag.TTC", where X is the tag minus its
				' last three characters, are changed. Each is widened by Ln columns.
				If n.Name = Left(TagArray(h), Len(TagArray(h)) - 3) & "!" & TagArray(h) & ".TTC" And n.Parent.name = ws.Name Then
					n.RefersTo = ws.Range(TagArray(h) & ".TTC").Resize(ws.Range(TagArray(h) & ".TTC").Rows.Count, ws.Range(TagArray(h) & ".TTC").Columns.Count + CInt(Ln))
				ElseIf n.Name = Left(TagArray(h), Len(TagArray(h)) - 3) & "!" & TagArray(h) & ".TT" And n.Parent.name = ws.Name Then
					n.RefersTo = ws.Range(TagArray(h) & ".TT").Resize(ws.Range(TagArray(h) & ".TT").Rows.Count, ws.Range(TagArray(h) & ".TT").Columns.Count + CInt(Ln))
				ElseIf n.Name = Left(TagArray(h), Len(TagArray(h)) - 3) & "!" & TagArray(h) & ".TD" And n.Parent.name = ws.Name Then
					n.RefersTo = ws.Range(TagArray(h) & ".TD").Resize(ws.Range(TagArray(h) & ".TD").Rows.Count, ws.Range(TagArray(h) & ".TD").Columns.Count + CInt(Ln))
				End If
			Next
10:
			For Ck_end = 1 To CInt(Ln)
				For Cc_end = 1 To Cc_0_row
					If Not oxlApp.Intersect(ws.Cells(Cc_end, Cc_begin_all), ws.Range(TagArray(h) & ".TT")) Is Nothing Or Not oxlApp.Intersect(ws.Cells(Cc_end, Cc_begin_all), ws.Range(TagArray(h) & ".TTC")) Is Nothing Then
11:
						ws.Cells(Cc_end, Cc_begin_all + Ck_end).Value = ws.Cells(Cc_end, Cc_begin_all).Value
					End If
				Next
			Next
			h = h + 1
		Loop
12:
		Array.Clear(TagArray, 0, TagArray.Length)
		ws.Calculate()
		ws.Protect()    'protect again the sheet
		oxlApp.CutCopyMode = False

		Exit Sub
ErrorHandler:
		MsgBox("Error on line " & Err.Erl & ": " & Err.Description)
		If ws IsNot Nothing Then ws.Protect()
	End Sub

End Module
