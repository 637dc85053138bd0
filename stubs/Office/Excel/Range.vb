' Stand-in for Excel's object model (namespace Microsoft.Office.Interop.Excel): the add-in's calls
' do their work on .xlsx files through ClosedXML. This file: Range and the formatting objects it
' hands out (Interior, Font, Borders, Border, Validation), plus the cell helpers they share.
' A Range wraps a ClosedXML range, which ClosedXML moves when rows or columns are inserted or
' deleted, as Excel moves its ranges.

Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>What Count, Item(n) and For Each step through: cells, rows (.Rows) or columns (.Columns).</summary>
    Friend Enum RangeKind
        ''' <summary>
        ''' A Range keeps its worksheet and a ClosedXML range, and Kind only decides what Count,
        ''' Item(n) and For Each step through, so .Cells, .Rows and .Columns are new Range objects
        ''' over the same cells. Interior, Font, Borders, Border and Validation each hold the Range
        ''' that made them. Readers such as Font.Bold, WrapText and NumberFormat look only at the
        ''' top-left cell, where Excel gives Null once the cells differ. Copy without a destination
        ''' leaves the Range itself in Application.Clipboard, which Insert and PasteSpecial read
        ''' later. The Helpers module turns typed text into cell values and cell values back into
        ''' Excel's types.
        ''' </summary>
        Cells
        Rows
        Columns
    End Enum

    Public Class Range
        Implements IEnumerable(Of Range)

        Friend ReadOnly WS As Worksheet
        Friend ReadOnly R As IXLRange
        Friend ReadOnly Kind As RangeKind

        Friend Sub New(ws As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As RangeKind = RangeKind.Cells)
            Me.WS = ws
            Me.R = ws.XS.Range(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2))
            Me.Kind = kind
        End Sub

        Private Function [As](k As RangeKind) As Range
            Return New Range(WS, R1, C1, R2, C2, k)
        End Function

        Friend ReadOnly Property R1 As Integer
            Get
                Return R.RangeAddress.FirstAddress.RowNumber
            End Get
        End Property

        Friend ReadOnly Property C1 As Integer
            Get
                Return R.RangeAddress.FirstAddress.ColumnNumber
            End Get
        End Property

        Friend ReadOnly Property R2 As Integer
            Get
                Return R.RangeAddress.LastAddress.RowNumber
            End Get
        End Property

        Friend ReadOnly Property C2 As Integer
            Get
                Return R.RangeAddress.LastAddress.ColumnNumber
            End Get
        End Property

        Friend ReadOnly Property NR As Integer
            Get
                Return R2 - R1 + 1
            End Get
        End Property

        Friend ReadOnly Property NC As Integer
            Get
                Return C2 - C1 + 1
            End Get
        End Property

        Private ReadOnly Property FullWidth As Boolean
            Get
                Return C1 = 1 AndAlso C2 = MaxCol
            End Get
        End Property

        Private ReadOnly Property FullHeight As Boolean
            Get
                Return R1 = 1 AndAlso R2 = MaxRow
            End Get
        End Property

        Private Function Cell(row As Integer, col As Integer) As IXLCell
            Return WS.XS.Cell(row, col)
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return WS.WB.App
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return WS
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return WS
            End Get
        End Property

        ''' <summary>Typed Object so that InStr(rng.Formula, rng.Row, ...) binds late, as the add-in needs.</summary>
        Public ReadOnly Property Row As Object
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                Select Case Kind
                    Case RangeKind.Rows : Return NR
                    Case RangeKind.Columns : Return NC
                    Case Else : Return CLng(NR) * NC
                End Select
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return [As](RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return [As](RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return [As](RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(WS, R1, 1, R2, MaxCol, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(WS, 1, C1, MaxRow, C2, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>
        ''' Item(row, column) counts from this range's top-left cell (and may leave the range);
        ''' Item(n) is the n-th row of .Rows, column of .Columns, else cell (row by row);
        ''' Item("1:100") gives those rows of .Rows.
        ''' </summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                If ColumnIndex IsNot Nothing Then
                    Return New Range(WS, R1 + CInt(RowIndex) - 1, C1 + CInt(ColumnIndex) - 1, R1 + CInt(RowIndex) - 1, C1 + CInt(ColumnIndex) - 1)
                End If
                Dim m = Regex.Match(CStr(RowIndex), "^\s*(\d+)\s*:\s*(\d+)\s*$")
                If m.Success Then
                    Return New Range(WS, R1 + CInt(m.Groups(1).Value) - 1, C1, R1 + CInt(m.Groups(2).Value) - 1, C2, RangeKind.Rows)
                End If
                Dim n = CLng(RowIndex) - 1
                Select Case Kind
                    Case RangeKind.Rows : Return New Range(WS, R1 + CInt(n), C1, R1 + CInt(n), C2, RangeKind.Rows)
                    Case RangeKind.Columns : Return New Range(WS, R1, C1 + CInt(n), R2, C1 + CInt(n), RangeKind.Columns)
                    Case Else
                        Dim row = R1 + CInt(n \ NC), col = C1 + CInt(n Mod NC)
                        Return New Range(WS, row, col, row, col)
                End Select
            End Get
        End Property

        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr = If(RowOffset Is Nothing, 0, CInt(RowOffset)), dc = If(ColumnOffset Is Nothing, 0, CInt(ColumnOffset))
                Return New Range(WS, R1 + dr, C1 + dc, R2 + dr, C2 + dc)
            End Get
        End Property

        Public ReadOnly Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Get
                ' A size of 0 gives a last row or column one before the first, which the
                ' constructor's Min/Max turns into two rows or columns (Resize(0) on A5 gives
                ' A4:A5), unlike Excel, which raises an error for a size below 1.
                Dim rs = If(RowSize Is Nothing, NR, CInt(RowSize)), cs = If(ColumnSize Is Nothing, NC, CInt(ColumnSize))
                Return New Range(WS, R1, C1, R1 + rs - 1, C1 + cs - 1)
            End Get
        End Property

        ''' <summary>One cell's value, or a 1-based 2-D array for several cells (Nothing for empty cells).</summary>
        Public Property Value As Object
            Get
                If NR = 1 AndAlso NC = 1 Then
                    Dim c = Peek(WS.XS, R1, C1)
                    Return If(c Is Nothing, Nothing, CellValue(c))
                End If
                Dim top = R1, left = C1
                Dim arr = CType(Array.CreateInstance(GetType(Object), {NR, NC}, {1, 1}), Object(,))
                For Each c In R.CellsUsed()
                    arr(c.Address.RowNumber - top + 1, c.Address.ColumnNumber - left + 1) = CellValue(c)
                Next
                Return arr
            End Get
            Set(value As Object)
                Fill(value, False)
            End Set
        End Property

        ''' <summary>"=..." for a formula, else the constant as text (numbers and dates in US form).</summary>
        Public Property Formula As Object
            Get
                Return Formulas(False)
            End Get
            Set(value As Object)
                Fill(value, True)
            End Set
        End Property

        ''' <summary>As Formula, with numbers in the local form; formula texts are not translated.</summary>
        Public Property FormulaLocal As Object
            Get
                Return Formulas(True)
            End Get
            Set(value As Object)
                Fill(value, False)
            End Set
        End Property

        Private Function Formulas(local As Boolean) As Object
            If NR = 1 AndAlso NC = 1 Then
                Dim c = Peek(WS.XS, R1, C1)
                Return If(c Is Nothing, "", FormulaText(c, local))
            End If
            Dim top = R1, left = C1, rows = NR, cols = NC
            Dim arr = CType(Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1}), Object(,))
            For i = 1 To rows
                For j = 1 To cols
                    arr(i, j) = ""
                Next
            Next
            For Each c In R.CellsUsed()
                arr(c.Address.RowNumber - top + 1, c.Address.ColumnNumber - left + 1) = FormulaText(c, local)
            Next
            Return arr
        End Function

        ''' <summary>
        ''' Writes one value into every cell, or an array (any lower bounds; a 1-D array is one row)
        ''' over the range; only the cells both cover are written. Text is taken as typed: "=..." is
        ''' a formula, numbers, TRUE/FALSE and dates become values.
        ''' </summary>
        Private Sub Fill(value As Object, invariant As Boolean)
            Dim r1 = Me.R1, c1 = Me.C1, nr = Me.NR, nc = Me.NC
            Dim arr = TryCast(value, Array)
            Dim two = arr IsNot Nothing AndAlso arr.Rank = 2
            Dim rows = If(arr Is Nothing OrElse Not two, nr, arr.GetLength(0)), cols = If(arr Is Nothing, nc, arr.GetLength(If(two, 1, 0)))
            ' Only the overlap of range and array is written and the other cells keep their
            ' contents, whereas Excel puts #N/A in cells a too-small array does not reach; a 2x2
            ' array written into A1:C3 leaves C1:C3 and A3:B3 as they were here.
            For i = 0 To Math.Min(nr, rows) - 1
                For j = 0 To Math.Min(nc, cols) - 1
                    Dim v = If(arr Is Nothing, value, If(two, arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j), arr.GetValue(arr.GetLowerBound(0) + j)))
                    ' Blanking a cell that holds nothing is left out, so that it is not created.
                    If (v Is Nothing OrElse TypeOf v Is DBNull OrElse "".Equals(v)) AndAlso Peek(WS.XS, r1 + i, c1 + j) Is Nothing Then Continue For
                    SetCell(Cell(r1 + i, c1 + j), v, invariant)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Read-only here, where Excel also sets NumberFormat; built-in ids not listed below, such
        ''' as the currency and other date formats, come back as General instead of their format
        ''' text.
        ''' </summary>
        Public ReadOnly Property NumberFormat As Object
            Get
                Dim nf = Cell(R1, C1).Style.NumberFormat
                If Not String.IsNullOrEmpty(nf.Format) Then Return nf.Format
                Select Case nf.NumberFormatId
                    Case 1 : Return "0"
                    Case 2 : Return "0.00"
                    Case 3 : Return "#,##0"
                    Case 4 : Return "#,##0.00"
                    Case 9 : Return "0%"
                    Case 10 : Return "0.00%"
                    Case 11 : Return "0.00E+00"
                    Case 14 : Return "m/d/yyyy"
                    Case 20 : Return "h:mm"
                    Case 21 : Return "h:mm:ss"
                    Case 22 : Return "m/d/yyyy h:mm"
                    Case 49 : Return "@"
                    Case Else : Return "General"
                End Select
            End Get
        End Property

        ''' <summary>"$A$1", "$A$1:$B$2", "$2:$4" (whole rows) or "$A:$C" (whole columns).</summary>
        Public ReadOnly Property Address(Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Get
                ' ReferenceStyle is never read, so xlR1C1 still yields the A1 form where Excel
                ' gives an R1C1 address; Excel's RowAbsolute and ColumnAbsolute choices do not
                ' exist here either, so every address is absolute.
                Dim col = Function(c As Integer) "$" & XLHelper.GetColumnLetterFromNumber(c)
                If FullWidth AndAlso Not FullHeight Then Return "$" & R1 & ":$" & R2
                If FullHeight AndAlso Not FullWidth Then Return col(C1) & ":" & col(C2)
                Dim first = col(C1) & "$" & R1
                Return If(NR = 1 AndAlso NC = 1, first, first & ":" & col(C2) & "$" & R2)
            End Get
        End Property

        ''' <summary>
        ''' Excel's Find: * and ? wildcards (~ escapes), LookAt part or whole, LookIn values (hidden
        ''' rows and columns are skipped), formulas or comments; LookIn, LookAt and SearchOrder left
        ''' out keep what the last Find used. Case is ignored. The search starts after After (by
        ''' default the top-left cell, which is then looked at last) and wraps round. Nothing when
        ''' no cell matches.
        ''' </summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing,
                             Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing,
                             Optional SearchDirection As Object = Nothing) As Range
            Dim app = Application
            If LookIn IsNot Nothing Then app.FindLookIn = CInt(LookIn)
            If LookAt IsNot Nothing Then app.FindLookAt = CInt(LookAt)
            If SearchOrder IsNot Nothing Then app.FindOrder = CInt(SearchOrder)
            Dim rx = Wildcard(CStr(What), app.FindLookAt = XlLookAt.xlWhole)
            Dim byCols = app.FindOrder = XlSearchOrder.xlByColumns
            Dim back = SearchDirection IsNot Nothing AndAlso CInt(SearchDirection) = XlSearchDirection.xlPrevious
            Dim r1 = Me.R1, c1 = Me.C1, nr = Me.NR, nc = Me.NC
            Dim total = CLng(nr) * nc
            Dim pos = Function(row As Integer, col As Integer) If(byCols, CLng(col - c1) * nr + (row - r1), CLng(row - r1) * nc + (col - c1))
            Dim start = If(After Is Nothing, 0L, pos(CType(After, Range).R1, CType(After, Range).C1))
            Dim hiddenRows As New Dictionary(Of Integer, Boolean), hiddenCols As New Dictionary(Of Integer, Boolean)
            Dim best As IXLCell = Nothing, bestKey = 0L
            For Each c In R.CellsUsed()
                Dim row = c.Address.RowNumber, col = c.Address.ColumnNumber
                Dim key = If(back, start - pos(row, col) - 1, pos(row, col) - start - 1)
                key = ((key Mod total) + total) Mod total
                If best IsNot Nothing AndAlso key >= bestKey Then Continue For
                Dim txt As String
                Select Case app.FindLookIn
                    Case XlFindLookIn.xlFormulas : txt = FormulaText(c, False)
                    Case XlFindLookIn.xlComments : txt = If(c.HasComment, c.Comment.Text, "")
                    Case Else
                        If Not hiddenRows.ContainsKey(row) Then hiddenRows(row) = WS.XS.Row(row).IsHidden
                        If Not hiddenCols.ContainsKey(col) Then hiddenCols(col) = WS.XS.Column(col).IsHidden
                        If hiddenRows(row) OrElse hiddenCols(col) Then Continue For
                        ' Values are matched as Text renders them in the current culture, not
                        ' through the cell's number format, whereas Excel's xlValues search
                        ' matches the displayed text: a 1.5 shown as 1.50 is not found by "1.50"
                        ' here.
                        txt = Text(CellValue(c))
                End Select
                If txt = "" OrElse Not rx.IsMatch(txt) Then Continue For
                best = c
                bestKey = key
            Next
            If best Is Nothing Then Return Nothing
            Return New Range(WS, best.Address.RowNumber, best.Address.ColumnNumber, best.Address.RowNumber, best.Address.ColumnNumber)
        End Function

        ''' <summary>Replaces What (wildcards and LookAt as in Find) with Replacement in the cells' formulas and texts.</summary>
        Public Function Replace(What As Object, Replacement As Object) As Boolean
            ' Excel's Replace also takes LookAt, SearchOrder and MatchCase; here only the LookAt
            ' left by the last Find counts, and case is always ignored.
            Dim rx = Wildcard(CStr(What), Application.FindLookAt = XlLookAt.xlWhole)
            For Each c In R.CellsUsed().ToList()
                Dim before = FormulaText(c, False)
                Dim after = rx.Replace(before, CStr(Replacement).Replace("$", "$$"))
                If after <> before Then SetCell(c, after, True)
            Next
            Return True
        End Function

        ''' <summary>The cell Ctrl+arrow reaches: the end of a filled block, or the next filled cell, or the sheet's edge.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim row = R1, col = C1
                If Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlDown Then
                    Dim used = New HashSet(Of Integer)(WS.XS.Column(col).CellsUsed().Select(Function(x) x.Address.RowNumber))
                    row = Jump(row, used, If(Direction = XlDirection.xlUp, -1, 1), MaxRow)
                Else
                    Dim used = New HashSet(Of Integer)(WS.XS.Row(row).CellsUsed().Select(Function(x) x.Address.ColumnNumber))
                    col = Jump(col, used, If(Direction = XlDirection.xlToLeft, -1, 1), MaxCol)
                End If
                Return New Range(WS, row, col, row, col)
            End Get
        End Property

        Private Shared Function Jump(i As Integer, used As HashSet(Of Integer), stp As Integer, max As Integer) As Integer
            Dim edge = If(stp < 0, 1, max)
            If i = edge Then Return i
            If used.Contains(i) AndAlso used.Contains(i + stp) Then
                Do While used.Contains(i + stp)
                    i += stp
                Loop
                Return i
            End If
            Dim ahead = used.Where(Function(x) (x - i) * stp > 0).ToList()
            If ahead.Count = 0 Then Return edge
            Return If(stp < 0, ahead.Max(), ahead.Min())
        End Function

        ''' <summary>
        ''' Inserts blank cells here, shifting these down or right (whole rows and columns as such).
        ''' While a copy is pending (Copy() and no CutCopyMode = False since), the copied cells are
        ''' inserted instead, as Excel's "Insert Copied Cells" does.
        ''' </summary>
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            Dim clip = Application.Clipboard
            Dim r1 = Me.R1, c1 = Me.C1, nr = Me.NR, nc = Me.NC
            If clip IsNot Nothing Then
                nr = clip.NR : nc = clip.NC
                If clip.FullWidth Then c1 = 1
                If clip.FullHeight Then r1 = 1
            End If
            Dim down As Boolean
            If c1 = 1 AndAlso nc = MaxCol Then
                WS.XS.Row(r1).InsertRowsAbove(nr)
                down = True
            ElseIf r1 = 1 AndAlso nr = MaxRow Then
                WS.XS.Column(c1).InsertColumnsBefore(nc)
            Else
                down = If(Shift Is Nothing, nc >= nr, CInt(Shift) = XlInsertShiftDirection.xlShiftDown)
                Dim blank = WS.XS.Range(r1, c1, r1 + nr - 1, c1 + nc - 1)
                If down Then blank.InsertRowsAbove(nr) Else blank.InsertColumnsBefore(nc)
            End If
            Dim inserted = New Range(WS, r1, c1, r1 + nr - 1, c1 + nc - 1)
            If clip IsNot Nothing Then
                inserted.PasteFrom(clip, XlPasteType.xlPasteAll)
            ElseIf CopyOrigin IsNot Nothing AndAlso CInt(CopyOrigin) = XlInsertFormatOrigin.xlFormatFromRightOrBelow Then
                inserted.PasteFrom(If(down, inserted.Offset(nr, 0).Resize(1), inserted.Offset(0, nc).Resize(, 1)), XlPasteType.xlPasteFormats)
            End If
        End Sub

        ''' <summary>Deletes whole rows or columns, or these cells shifting the others up or left.</summary>
        Public Sub Delete(Optional Shift As Object = Nothing)
            If FullWidth Then
                WS.XS.Rows(R1, R2).Delete()
            ElseIf FullHeight Then
                WS.XS.Columns(C1, C2).Delete()
            Else
                Dim up = If(Shift Is Nothing, NC >= NR, CInt(Shift) = XlDeleteShiftDirection.xlShiftUp)
                R.Delete(If(up, XLShiftDeletedCells.ShiftCellsUp, XLShiftDeletedCells.ShiftCellsLeft))
            End If
        End Sub

        ''' <summary>Copies to Destination, or (without one) makes this the pending copy for PasteSpecial and Insert.</summary>
        Public Sub Copy(Optional Destination As Object = Nothing)
            If Destination Is Nothing Then
                ' Only a reference to this Range is kept; the system clipboard is not touched,
                ' unlike Excel's Copy.
                Application.Clipboard = Me
            Else
                CType(Destination, Range).PasteFrom(Me, XlPasteType.xlPasteAll)
            End If
        End Sub

        ''' <summary>Pastes the pending copy: all, formats or values; repeated over a target that is a multiple of it.</summary>
        Public Sub PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As Object = Nothing)
            Dim clip = Application.Clipboard
            If clip Is Nothing Then Throw Fail("PasteSpecial method of Range class failed")
            ' Operation is never read, so the paste is always plain, where Excel would combine the
            ' pasted values arithmetically with the target for an operation other than none.
            PasteFrom(clip, Paste)
        End Sub

        Friend Sub PasteFrom(src As Range, kind As XlPasteType)
            Dim sr = src.NR, sc = src.NC
            Dim down = If(NR Mod sr = 0, NR \ sr, 1), across = If(NC Mod sc = 0, NC \ sc, 1)
            For i = 0 To down - 1
                For j = 0 To across - 1
                    PasteBlock(src, R1 + i * sr, C1 + j * sc, kind)
                Next
            Next
        End Sub

        Private Sub PasteBlock(src As Range, top As Integer, left As Integer, kind As XlPasteType)
            Dim dr = top - src.R1, dc = left - src.C1
            Dim target = WS.XS.Range(top, left, Math.Min(MaxRow, top + src.NR - 1), Math.Min(MaxCol, left + src.NC - 1))
            Select Case kind
                Case XlPasteType.xlPasteFormats
                    For Each c In src.R.CellsUsed(XLCellsUsedOptions.All).ToList()
                        WS.XS.Cell(c.Address.RowNumber + dr, c.Address.ColumnNumber + dc).Style = c.Style
                    Next
                    If src.FullWidth Then
                        For i = 0 To src.NR - 1
                            WS.XS.Row(top + i).Height = src.WS.XS.Row(src.R1 + i).Height
                        Next
                    End If
                Case XlPasteType.xlPasteValues
                    Dim values = src.R.CellsUsed().Select(Function(c) Tuple.Create(c.Address.RowNumber + dr, c.Address.ColumnNumber + dc, CellValue(c))).ToList()
                    target.Clear(XLClearOptions.Contents)
                    For Each v In values
                        PutValue(WS.XS.Cell(v.Item1, v.Item2), v.Item3)
                    Next
                Case Else
                    If src.WS.XS IsNot WS.XS OrElse Not target.Intersects(src.R) Then target.Clear()
                    src.R.CopyTo(WS.XS.Cell(top, left))
            End Select
        End Sub

        Public Sub ClearContents()
            R.Clear(XLClearOptions.Contents)
        End Sub

        ''' <summary>Makes this range's sheet active and its first cell the active cell.</summary>
        Public Sub Activate()
            WS.Activate()
            WS.XS.ActiveCell = Cell(R1, C1)
        End Sub

        ''' <summary>Whether the rows (for .Rows, EntireRow, "2:4") or else the columns are hidden.</summary>
        Public Property Hidden As Boolean
            Get
                If UsesRows() Then Return Enumerable.Range(R1, NR).All(Function(i) WS.XS.Row(i).IsHidden)
                Return Enumerable.Range(C1, NC).All(Function(i) WS.XS.Column(i).IsHidden)
            End Get
            Set(value As Boolean)
                ' A range spanning neither whole rows nor whole columns, such as plain A1:B2,
                ' hides or shows its columns here, where Excel refuses to set Hidden on it.
                If UsesRows() Then
                    If value Then WS.XS.Rows(R1, R2).Hide() Else WS.XS.Rows(R1, R2).Unhide()
                Else
                    If value Then WS.XS.Columns(C1, C2).Hide() Else WS.XS.Columns(C1, C2).Unhide()
                End If
            End Set
        End Property

        Private Function UsesRows() As Boolean
            Return Kind = RangeKind.Rows OrElse (Kind = RangeKind.Cells AndAlso FullWidth AndAlso Not FullHeight)
        End Function

        Public ReadOnly Property MergeCells As Boolean
            Get
                ' Decided by the first cell alone, so a range mixing merged and unmerged cells
                ' gives True or False here, where Excel gives Null.
                Return Merged() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property MergeArea As Range
            Get
                Dim m = Merged()
                If m Is Nothing Then Return New Range(WS, R1, C1, R1, C1)
                Dim a = m.RangeAddress
                Return New Range(WS, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
            End Get
        End Property

        ''' <summary>The merged area holding this range's first cell, or Nothing.</summary>
        Private Function Merged() As IXLRange
            Dim row = R1, col = C1
            Return WS.XS.MergedRanges.FirstOrDefault(
                Function(m) m.RangeAddress.FirstAddress.RowNumber <= row AndAlso row <= m.RangeAddress.LastAddress.RowNumber AndAlso
                            m.RangeAddress.FirstAddress.ColumnNumber <= col AndAlso col <= m.RangeAddress.LastAddress.ColumnNumber)
        End Function

        Public Property WrapText As Boolean
            Get
                Return Cell(R1, C1).Style.Alignment.WrapText
            End Get
            Set(value As Boolean)
                R.Style.Alignment.WrapText = value
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public ReadOnly Property Validation As Validation
            Get
                Return New Validation(Me)
            End Get
        End Property

        ''' <summary>Cells row by row; for .Rows the rows, for .Columns the columns.</summary>
        Public Function GetEnumerator() As IEnumerator(Of Range) Implements IEnumerable(Of Range).GetEnumerator
            Return Items().GetEnumerator()
        End Function

        Private Iterator Function Items() As IEnumerable(Of Range)
            Dim r1 = Me.R1, c1 = Me.C1, r2 = Me.R2, c2 = Me.C2
            Select Case Kind
                Case RangeKind.Rows
                    For i = r1 To r2
                        Yield New Range(WS, i, c1, i, c2, RangeKind.Rows)
                    Next
                Case RangeKind.Columns
                    For j = c1 To c2
                        Yield New Range(WS, r1, j, r2, j, RangeKind.Columns)
                    Next
                Case Else
                    For i = r1 To r2
                        For j = c1 To c2
                            Yield New Range(WS, i, j, i, j)
                        Next
                    Next
            End Select
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Interior
        Private ReadOnly Rng As Range

        Friend Sub New(rng As Range)
            Me.Rng = rng
        End Sub

        Private ReadOnly Property Fill As IXLFill
            Get
                Return Rng.WS.XS.Cell(Rng.R1, Rng.C1).Style.Fill
            End Get
        End Property

        ''' <summary>The fill colour as Excel's number (red + green*256 + blue*65536); white when there is no fill.</summary>
        Public ReadOnly Property Color As Double
            Get
                If Fill.PatternType = XLFillPatternValues.None Then Return 16777215
                Return OleColor(Fill.BackgroundColor, Rng.WS.WB.XL)
            End Get
        End Property

        Public ReadOnly Property Pattern As XlPattern
            Get
                Select Case Fill.PatternType
                    Case XLFillPatternValues.None : Return XlPattern.xlPatternNone
                    Case XLFillPatternValues.Solid : Return XlPattern.xlPatternSolid
                    Case XLFillPatternValues.DarkDown : Return XlPattern.xlPatternDown
                    Case XLFillPatternValues.DarkGray : Return XlPattern.xlPatternGray75
                    Case XLFillPatternValues.DarkGrid : Return XlPattern.xlPatternCrissCross
                    Case XLFillPatternValues.DarkHorizontal : Return XlPattern.xlPatternHorizontal
                    Case XLFillPatternValues.DarkTrellis : Return XlPattern.xlPatternSemiGray75
                    Case XLFillPatternValues.DarkUp : Return XlPattern.xlPatternUp
                    Case XLFillPatternValues.DarkVertical : Return XlPattern.xlPatternVertical
                    Case XLFillPatternValues.Gray0625 : Return XlPattern.xlPatternGray8
                    Case XLFillPatternValues.Gray125 : Return XlPattern.xlPatternGray16
                    Case XLFillPatternValues.LightDown : Return XlPattern.xlPatternLightDown
                    Case XLFillPatternValues.LightGray : Return XlPattern.xlPatternGray25
                    Case XLFillPatternValues.LightGrid : Return XlPattern.xlPatternGrid
                    Case XLFillPatternValues.LightHorizontal : Return XlPattern.xlPatternLightHorizontal
                    Case XLFillPatternValues.LightTrellis : Return XlPattern.xlPatternChecker
                    Case XLFillPatternValues.LightUp : Return XlPattern.xlPatternLightUp
                    Case XLFillPatternValues.LightVertical : Return XlPattern.xlPatternLightVertical
                    Case Else : Return XlPattern.xlPatternGray50
                End Select
            End Get
        End Property
    End Class

    Public Class Font
        Private ReadOnly Rng As Range

        Friend Sub New(rng As Range)
            Me.Rng = rng
        End Sub

        Public Property Bold As Boolean
            Get
                Return Rng.WS.XS.Cell(Rng.R1, Rng.C1).Style.Font.Bold
            End Get
            Set(value As Boolean)
                Rng.R.Style.Font.Bold = value
            End Set
        End Property
    End Class

    Public Class Borders
        Private ReadOnly Rng As Range

        Friend Sub New(rng As Range)
            Me.Rng = rng
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(Rng, Index)
            End Get
        End Property
    End Class

    ''' <summary>One edge of a range (or its inside lines, or a diagonal); Weight sets its line.</summary>
    Public Class Border
        Private ReadOnly Rng As Range
        Private ReadOnly Index As XlBordersIndex

        Friend Sub New(rng As Range, index As XlBordersIndex)
            Me.Rng = rng
            Me.Index = index
        End Sub

        ''' <summary>
        ''' Write-only here, where Excel also reads Weight back.
        ''' </summary>
        Public WriteOnly Property Weight As XlBorderWeight
            Set(value As XlBorderWeight)
                Dim s = XLBorderStyleValues.Thin
                If value = XlBorderWeight.xlHairline Then s = XLBorderStyleValues.Hair
                If value = XlBorderWeight.xlMedium Then s = XLBorderStyleValues.Medium
                If value = XlBorderWeight.xlThick Then s = XLBorderStyleValues.Thick
                Dim r = Rng.R
                Select Case Index
                    Case XlBordersIndex.xlEdgeLeft : r.FirstColumn().Style.Border.LeftBorder = s
                    Case XlBordersIndex.xlEdgeTop : r.FirstRow().Style.Border.TopBorder = s
                    Case XlBordersIndex.xlEdgeBottom : r.LastRow().Style.Border.BottomBorder = s
                    Case XlBordersIndex.xlEdgeRight : r.LastColumn().Style.Border.RightBorder = s
                    Case XlBordersIndex.xlInsideHorizontal
                        For Each row In r.Rows().Take(Rng.NR - 1)
                            row.Style.Border.BottomBorder = s
                        Next
                    Case XlBordersIndex.xlInsideVertical
                        For Each col In r.Columns().Take(Rng.NC - 1)
                            col.Style.Border.RightBorder = s
                        Next
                    Case Else
                        r.Style.Border.DiagonalBorder = s
                        If Index = XlBordersIndex.xlDiagonalDown Then r.Style.Border.DiagonalDown = True Else r.Style.Border.DiagonalUp = True
                End Select
            End Set
        End Property
    End Class

    Public Class Validation
        Private ReadOnly Rng As Range

        Friend Sub New(rng As Range)
            Me.Rng = rng
        End Sub

        ''' <summary>The first cell's validation formula or list ("=Dims", "a,b"); a cell without validation throws.</summary>
        Public ReadOnly Property Formula1 As String
            Get
                Dim c = Rng.WS.XS.Cell(Rng.R1, Rng.C1)
                If Not c.HasDataValidation Then Throw Fail("Application-defined or object-defined error")
                Dim v = c.DataValidation.Value
                If v.StartsWith("""") AndAlso v.EndsWith("""") AndAlso v.Length > 1 Then Return v.Substring(1, v.Length - 2)
                Return If(v.StartsWith("="), v, "=" & v)
            End Get
        End Property
    End Class

    ''' <summary>What the classes here share: sheet limits, errors and reading and writing cells.</summary>
    Friend Module Helpers
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxCol As Integer = 16384

        ''' <summary>
        ''' The cell at row, col if it holds anything, else Nothing. Reading through IXLWorksheet.Cell
        ''' would create the cell, which in a formatted row or column counts as used from then on.
        ''' </summary>
        Friend Function Peek(ws As IXLWorksheet, row As Integer, col As Integer) As IXLCell
            Return ws.Range(row, col, row, col).CellsUsed(XLCellsUsedOptions.AllContents).FirstOrDefault()
        End Function

        Friend Function Fail(message As String) As Exception
            Return New System.Runtime.InteropServices.COMException(message)
        End Function

        ''' <summary>
        ''' A cell's value: Nothing when empty, else Double, String, Boolean or Date. Formulas are
        ''' computed; one using COLUMN() or ROW(), which ClosedXML lacks, is computed with those
        ''' replaced by their numbers; failing all that, the result stored in the file.
        ''' </summary>
        Friend Function CellValue(c As IXLCell) As Object
            Dim v As Object
            If c.HasFormula Then
                Dim f = c.FormulaA1
                Try
                    v = If(ColRowRx.IsMatch(f), c.Worksheet.Evaluate(ColumnAndRowAsNumbers(f, c)), c.Value)
                Catch
                    v = c.CachedValue
                End Try
            Else
                v = c.Value
                If TypeOf v Is String AndAlso CStr(v) = "" Then Return Nothing
            End If
            If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).TotalDays
            Return v
        End Function

        Private ReadOnly ColRowRx As New Regex("(?<![\w.$])(COLUMN|ROW)\(\s*(?:(?:'[^']*'|[\w.]+)!)?\$?([A-Za-z]{0,3})\$?(\d*)(?::[^)]*)?\s*\)", RegexOptions.IgnoreCase)

        Private Function ColumnAndRowAsNumbers(formula As String, c As IXLCell) As String
            Return ColRowRx.Replace(formula,
                Function(m)
                    Dim letters = m.Groups(2).Value, digits = m.Groups(3).Value
                    If m.Groups(1).Value.ToUpperInvariant() = "COLUMN" Then
                        Return CStr(If(letters = "", c.Address.ColumnNumber, XLHelper.GetColumnNumberFromLetter(letters.ToUpperInvariant())))
                    End If
                    Return If(digits = "", CStr(c.Address.RowNumber), digits)
                End Function)
        End Function

        ''' <summary>A value as Find sees it on screen.</summary>
        Friend Function Text(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay = TimeSpan.Zero, "d", "g"))
            Return Convert.ToString(v, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>"=formula", or the constant as text: invariant (Formula) or local (FormulaLocal) numbers.</summary>
        Friend Function FormulaText(c As IXLCell, local As Boolean) As String
            If c.HasFormula Then Return "=" & c.FormulaA1
            Dim v = c.Value
            Dim ci = If(local, CultureInfo.CurrentCulture, CultureInfo.InvariantCulture)
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                Return If(local, d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "d", "G"), ci), d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "M/d/yyyy", "M/d/yyyy H:mm:ss"), ci))
            End If
            Return Convert.ToString(v, ci)
        End Function

        Private ReadOnly DateForms As String() = {"M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss"}

        ''' <summary>
        ''' Writes v as Excel takes a typed entry: Nothing clears, "=..." is a formula, "'..." and
        ''' text in a text-formatted cell stay text, numbers (invariant or local form), TRUE/FALSE
        ''' and dates become values; other types are stored as they are.
        ''' </summary>
        Friend Sub SetCell(c As IXLCell, v As Object, invariant As Boolean)
            If Not TypeOf v Is String Then PutValue(c, v) : Return
            Dim s = CStr(v)
            Dim ci = If(invariant, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)
            Dim d As Double, dt As Date
            If s = "" Then
                c.Clear(XLClearOptions.Contents)
            ElseIf s.Length > 1 AndAlso s.StartsWith("=") Then
                c.FormulaA1 = s.Substring(1)
            ElseIf s.StartsWith("'") Then
                c.SetValue(s.Substring(1))
            ElseIf c.Style.NumberFormat.NumberFormatId = 49 OrElse c.Style.NumberFormat.Format = "@" Then
                c.SetValue(s)
            ElseIf Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, ci, d) Then
                c.SetValue(d)
            ElseIf s.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then
                c.SetValue(s.Equals("TRUE", StringComparison.OrdinalIgnoreCase))
            ElseIf Date.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) OrElse
                   (Not invariant AndAlso Date.TryParseExact(s, ci.DateTimeFormat.ShortDatePattern, ci, DateTimeStyles.None, dt)) Then
                PutValue(c, dt)
            Else
                c.SetValue(s)
            End If
        End Sub

        ''' <summary>Stores a value as it is (text stays text).</summary>
        Friend Sub PutValue(c As IXLCell, v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull Then
                c.Clear(XLClearOptions.Contents)
            ElseIf TypeOf v Is String Then
                If CStr(v) = "" Then c.Clear(XLClearOptions.Contents) Else c.SetValue(CStr(v))
            ElseIf TypeOf v Is Boolean Then
                c.SetValue(CBool(v))
            ElseIf TypeOf v Is Date Then
                c.SetValue(CDate(v))
                ' As Excel does, a date written into a General cell gets a date format.
                If c.Style.NumberFormat.NumberFormatId = 0 AndAlso String.IsNullOrEmpty(c.Style.NumberFormat.Format) Then c.Style.NumberFormat.NumberFormatId = 14
            ElseIf TypeOf v Is TimeSpan Then
                c.SetValue(CType(v, TimeSpan))
            ElseIf TypeOf v Is IConvertible AndAlso Not TypeOf v Is Char Then
                c.SetValue(Convert.ToDouble(v, CultureInfo.InvariantCulture))
            Else
                c.SetValue(v.ToString())
            End If
        End Sub

        ''' <summary>Excel's pattern: * any text, ? one character, ~ escapes; whole or part of the text, any case.</summary>
        Friend Function Wildcard(pattern As String, whole As Boolean) As Regex
            Dim sb As New StringBuilder()
            Dim i = 0
            Do While i < pattern.Length
                Dim ch = pattern(i)
                If ch = "~"c AndAlso i + 1 < pattern.Length AndAlso "*?~".IndexOf(pattern(i + 1)) >= 0 Then
                    sb.Append(Regex.Escape(pattern(i + 1).ToString()))
                    i += 2
                    Continue Do
                End If
                sb.Append(If(ch = "*"c, ".*", If(ch = "?"c, ".", Regex.Escape(ch.ToString()))))
                i += 1
            Loop
            Dim body = If(whole, "^" & sb.ToString() & "$", sb.ToString())
            Return New Regex(body, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        End Function

        ''' <summary>A sheet name as a reference writes it: 'General data', Sheet1.</summary>
        Friend Function QuoteSheet(name As String) As String
            If Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_.]*$") Then Return name
            Return "'" & name.Replace("'", "''") & "'"
        End Function

        ''' <summary>"$D$21" or "$C$4:$E$6".</summary>
        Friend Function Fixed(a As IXLRangeAddress) As String
            Dim first = a.FirstAddress.ToStringFixed(), last = a.LastAddress.ToStringFixed()
            Return If(first = last, first, first & ":" & last)
        End Function

        ''' <summary>An XLColor as Excel's colour number, theme colours resolved with their tint.</summary>
        Friend Function OleColor(color As XLColor, wb As XLWorkbook) As Double
            Dim c As System.Drawing.Color
            Select Case color.ColorType
                Case XLColorType.Theme
                    c = Tinted(wb.Theme.ResolveThemeColor(color.ThemeColor).Color, color.ThemeTint)
                Case XLColorType.Indexed
                    c = If(color.Indexed >= 64, System.Drawing.Color.White, color.Color)
                Case Else
                    c = color.Color
            End Select
            Return c.R + c.G * 256.0 + c.B * 65536.0
        End Function

        ''' <summary>Excel's tint: lightness scaled towards black (tint &lt; 0) or white (tint &gt; 0).</summary>
        Private Function Tinted(c As System.Drawing.Color, tint As Double) As System.Drawing.Color
            If tint = 0 Then Return c
            Dim h = c.GetHue() / 360.0, s = CDbl(c.GetSaturation()), l = CDbl(c.GetBrightness())
            l = If(tint < 0, l * (1 + tint), l * (1 - tint) + tint)
            Dim q = If(l < 0.5, l * (1 + s), l + s - l * s), p = 2 * l - q
            Dim channel = Function(t As Double) As Integer
                              t = If(t < 0, t + 1, If(t > 1, t - 1, t))
                              Dim v = If(t < 1 / 6.0, p + (q - p) * 6 * t, If(t < 0.5, q, If(t < 2 / 3.0, p + (q - p) * (2 / 3.0 - t) * 6, p)))
                              Return CInt(Math.Round(Math.Max(0, Math.Min(1, v)) * 255))
                          End Function
            Return System.Drawing.Color.FromArgb(channel(h + 1 / 3.0), channel(h), channel(h - 1 / 3.0))
        End Function
    End Module

End Namespace
