' Stand-in for Excel's object model (namespace Microsoft.Office.Interop.Excel): the add-in's calls
' do their work on .xlsx files through ClosedXML. This file: Workbook, Sheets, Worksheet, Names and
' Name. Sheet and name look-ups ignore case; sheet wrappers are made on demand over ClosedXML's
' worksheets, so they hold no state of their own.

Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports X = DocumentFormat.OpenXml.Spreadsheet

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly XL As XLWorkbook
        Private _fullName As String

        Friend Sub New(app As Application, fullName As String)
            Me.App = app
            _fullName = fullName
            ' Loaded from a stream that stays open: ClosedXML reads its source again on every save.
            XL = New XLWorkbook(New MemoryStream(File.ReadAllBytes(fullName)))
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _fullName
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(_fullName)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return System.IO.Path.GetDirectoryName(_fullName)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me, Nothing)
            End Get
        End Property

        Friend ReadOnly Property ActiveSheet As Worksheet
            Get
                Dim s = If(XL.Worksheets.FirstOrDefault(Function(w) w.TabActive),
                           XL.Worksheets.FirstOrDefault(Function(w) w.Visibility = XLWorksheetVisibility.Visible))
                Return If(s Is Nothing, Nothing, New Worksheet(Me, s))
            End Get
        End Property

        Public Sub Activate()
            App.Activate(Me, True)
        End Sub

        Public Sub Save()
            WriteTo(_fullName)
        End Sub

        Public Sub SaveAs(Filename As Object)
            Dim full = System.IO.Path.GetFullPath(CStr(Filename))
            WriteTo(full)
            _fullName = full
        End Sub

        Public Sub SaveCopyAs(Filename As Object)
            WriteTo(System.IO.Path.GetFullPath(CStr(Filename)))
        End Sub

        ''' <summary>Closes without saving unless SaveChanges is True; another open workbook becomes active.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            App.Closed(Me)
            XL.Dispose()
        End Sub

        ''' <summary>
        ''' Writes the workbook with its formula results, always through a stream: ClosedXML accepts
        ''' only the .xlsx/.xlsm extensions as file names, and a file it saved to becomes its source,
        ''' which a copy (SaveCopyAs) must not.
        ''' </summary>
        Private Sub WriteTo(file As String)
            ' The stream stays open: ClosedXML reads what it last wrote again on the next save.
            Dim ms As New MemoryStream()
            For Each evaluate In {True, False}
                Try
                    Dim options As New SaveOptions With {.EvaluateFormulasBeforeSaving = evaluate}
                    XL.SaveAs(ms, options)
                    Exit For
                Catch When evaluate
                    ms = New MemoryStream()
                End Try
            Next
            System.IO.File.WriteAllBytes(file, WithResults(ms.ToArray()))
        End Sub

        ''' <summary>
        ''' Adds the results of the formulas ClosedXML could not compute (those using COLUMN() or
        ''' ROW()), computed as Range.Value does, so that the file carries every formula's result.
        ''' </summary>
        Private Function WithResults(bytes As Byte()) As Byte()
            Using pkg As New MemoryStream()
                pkg.Write(bytes, 0, bytes.Length)
                pkg.Position = 0
                Using doc = SpreadsheetDocument.Open(pkg, True)
                    Dim part = doc.WorkbookPart
                    For Each sh In part.Workbook.Sheets.Elements(Of X.Sheet)()
                        Dim xs = FindSheet(sh.Name.Value)
                        Dim sheetPart = TryCast(part.GetPartById(sh.Id.Value), WorksheetPart)
                        If xs Is Nothing OrElse sheetPart Is Nothing Then Continue For
                        Dim changed = False
                        For Each c In sheetPart.Worksheet.Descendants(Of X.Cell)().Where(Function(e) e.CellFormula IsNot Nothing AndAlso e.CellValue Is Nothing).ToList()
                            Dim v = CellValue(xs.Cell(c.CellReference.Value))
                            If TypeOf v Is String Then
                                c.DataType = X.CellValues.String
                                c.CellValue = New X.CellValue(CStr(v))
                            ElseIf TypeOf v Is Boolean Then
                                c.DataType = X.CellValues.Boolean
                                c.CellValue = New X.CellValue(If(CBool(v), "1", "0"))
                            ElseIf TypeOf v Is Date Then
                                c.CellValue = New X.CellValue(CDate(v).ToOADate().ToString("R", Globalization.CultureInfo.InvariantCulture))
                            ElseIf TypeOf v Is Double Then
                                c.CellValue = New X.CellValue(CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture))
                            Else
                                Continue For
                            End If
                            changed = True
                        Next
                        If changed Then sheetPart.Worksheet.Save()
                    Next
                End Using
                Return pkg.ToArray()
            End Using
        End Function

        Friend Function FindSheet(name As String) As IXLWorksheet
            Return XL.Worksheets.FirstOrDefault(Function(w) String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>The sheets of a workbook, by name (any case) or 1-based position.</summary>
    Public Class Sheets
        Implements IEnumerable(Of Worksheet)

        Private ReadOnly WB As Workbook

        Friend Sub New(wb As Workbook)
            Me.WB = wb
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Dim s As IXLWorksheet
                If TypeOf Index Is String Then
                    s = WB.FindSheet(CStr(Index))
                Else
                    Dim i = CInt(Index)
                    s = If(i >= 1 AndAlso i <= Count, WB.XL.Worksheets.First(Function(w) w.Position = i), Nothing)
                End If
                If s Is Nothing Then Throw Fail("Subscript out of range")
                Return New Worksheet(WB, s)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return WB.XL.Worksheets.Count
            End Get
        End Property

        ''' <summary>Adds a sheet "SheetN" before Before, after After, or before the active sheet; it becomes active.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            Dim pos As Integer
            If Before IsNot Nothing Then
                pos = CType(Before, Worksheet).Index
            ElseIf After IsNot Nothing Then
                pos = CType(After, Worksheet).Index + 1
            Else
                pos = If(WB.ActiveSheet?.Index, 1)
            End If
            Dim n = Count + 1
            Do While WB.FindSheet("Sheet" & n) IsNot Nothing
                n += 1
            Loop
            Dim ws As New Worksheet(WB, WB.XL.Worksheets.Add("Sheet" & n, pos))
            ws.MakeActiveSheet()
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
            ' A snapshot, so a loop may delete or add sheets.
            Return WB.XL.Worksheets.OrderBy(Function(w) w.Position).Select(Function(w) New Worksheet(WB, w)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly WB As Workbook
        Friend ReadOnly XS As IXLWorksheet

        Friend Sub New(wb As Workbook, xs As IXLWorksheet)
            Me.WB = wb
            Me.XS = xs
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return WB.App
            End Get
        End Property

        Public ReadOnly Property Parent As Workbook
            Get
                Return WB
            End Get
        End Property

        Public Property Name As String
            Get
                Return XS.Name
            End Get
            Set(value As String)
                XS.Name = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return XS.Position
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Select Case XS.Visibility
                    Case XLWorksheetVisibility.Hidden : Return XlSheetVisibility.xlSheetHidden
                    Case XLWorksheetVisibility.VeryHidden : Return XlSheetVisibility.xlSheetVeryHidden
                    Case Else : Return XlSheetVisibility.xlSheetVisible
                End Select
            End Get
            Set(value As XlSheetVisibility)
                Select Case value
                    Case XlSheetVisibility.xlSheetHidden : XS.Visibility = XLWorksheetVisibility.Hidden
                    Case XlSheetVisibility.xlSheetVeryHidden : XS.Visibility = XLWorksheetVisibility.VeryHidden
                    Case Else : XS.Visibility = XLWorksheetVisibility.Visible
                End Select
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxCol)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxCol, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxCol, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>From the first to the last cell that holds content or formatting (A1 on an empty sheet).</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim u = XS.RangeUsed(XLCellsUsedOptions.AllContents Or XLCellsUsedOptions.NormalFormats Or XLCellsUsedOptions.MergedRanges)
                If u Is Nothing Then Return New Range(Me, 1, 1, 1, 1)
                Dim a = u.RangeAddress
                Return New Range(Me, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)
            End Get
        End Property

        ''' <summary>
        ''' Range("B2"), Range("A1:D1"), Range("2:4"), Range("A:C"), Range("Sheet!A1"), Range(name) or
        ''' Range(cell1, cell2). A name is this sheet's own, else the workbook's; one that is missing
        ''' or points at another sheet throws.
        ''' </summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Resolve(CStr(Cell1)))
                If Cell2 Is Nothing Then Return a
                Dim b = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Resolve(CStr(Cell2)))
                Return New Range(Me, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(WB, Me)
            End Get
        End Property

        Public Sub Protect()
            If Not XS.IsProtected Then XS.Protect()
        End Sub

        Public Sub Unprotect()
            If XS.IsProtected Then XS.Unprotect()
        End Sub

        ''' <summary>
        ''' Copies the sheet before Before or after After as "Name (2)" (or the next free number); the
        ''' workbook's names that point at this sheet become names of the copy, as in Excel.
        ''' </summary>
        Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Dim pos = If(Before IsNot Nothing, CType(Before, Worksheet).Index,
                         If(After IsNot Nothing, CType(After, Worksheet).Index + 1, WB.XL.Worksheets.Count + 1))
            Dim stem = Regex.Replace(Name, " \(\d+\)$", "")
            Dim n = 2, newName As String
            Do
                Dim suffix = " (" & n & ")"
                newName = If(stem.Length + suffix.Length > 31, stem.Substring(0, 31 - suffix.Length), stem) & suffix
                If WB.FindSheet(newName) Is Nothing Then Exit Do
                n += 1
            Loop
            Dim copy = XS.CopyTo(newName, pos)
            For Each nr In WB.XL.NamedRanges.ToList()
                Dim areas = nr.Ranges.ToList()
                If areas.Count > 0 AndAlso areas.All(Function(x) x.Worksheet Is XS) AndAlso Not copy.NamedRanges.Contains(nr.Name) Then
                    copy.NamedRanges.Add(nr.Name, String.Join(",", areas.Select(Function(x) QuoteSheet(newName) & "!" & Fixed(x.RangeAddress))))
                End If
            Next
            Call New Worksheet(WB, copy).MakeActiveSheet()
        End Sub

        Public Sub Delete()
            XS.Delete()
        End Sub

        ''' <summary>Makes this the active sheet of its workbook and that workbook the active one.</summary>
        Public Sub Activate()
            MakeActiveSheet()
            WB.App.Activate(WB)
        End Sub

        ''' <summary>Makes this the active sheet of its workbook (a new or copied sheet is), leaving the active workbook as it is.</summary>
        Friend Sub MakeActiveSheet()
            For Each s In WB.XL.Worksheets
                s.TabActive = s Is XS
                s.TabSelected = s Is XS
            Next
        End Sub

        Public Sub Calculate()
            Try
                XS.RecalculateAllFormulas()
            Catch
                ' A formula ClosedXML cannot compute is computed when read (see Range.Value).
            End Try
        End Sub

        Private Shared ReadOnly RefRx As New Regex(
            "^(?:(?<sh>'(?:[^']|'')+'|[^'!:]+)!)?(?<a>\$?[A-Za-z]{1,3}\$?[0-9]+|\$?[0-9]+|\$?[A-Za-z]{1,3})(?::(?<b>\$?[A-Za-z]{1,3}\$?[0-9]+|\$?[0-9]+|\$?[A-Za-z]{1,3}))?$")

        ''' <summary>An address or a name, as Range(text) reads it.</summary>
        Friend Function Resolve(text As String) As Range
            text = text.Trim()
            Dim m = RefRx.Match(text)
            ' A lone row number or column letters ("PP") is no address: such text is a name.
            If m.Success AndAlso (m.Groups("b").Success OrElse Regex.IsMatch(m.Groups("a").Value, "^\$?[A-Za-z]+\$?[0-9]+$")) Then
                Dim ws = Me
                If m.Groups("sh").Success Then
                    Dim sh = m.Groups("sh").Value
                    If sh.StartsWith("'") Then sh = sh.Substring(1, sh.Length - 2).Replace("''", "'")
                    Dim found = WB.FindSheet(sh)
                    If found Is Nothing Then Throw Fail("Method 'Range' of object '_Worksheet' failed")
                    ws = New Worksheet(WB, found)
                End If
                Dim a = Part(m.Groups("a").Value)
                Dim b = If(m.Groups("b").Success, Part(m.Groups("b").Value), a)
                Return New Range(ws, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
            End If
            Dim nr = If(FindName(XS.NamedRanges, text), FindName(WB.XL.NamedRanges, text))
            Dim area = nr?.Ranges.FirstOrDefault()
            If area Is Nothing OrElse area.Worksheet IsNot XS Then Throw Fail("Method 'Range' of object '_Worksheet' failed")
            Dim ad = area.RangeAddress
            Return New Range(Me, ad.FirstAddress.RowNumber, ad.FirstAddress.ColumnNumber, ad.LastAddress.RowNumber, ad.LastAddress.ColumnNumber)
        End Function

        ''' <summary>{first row, first column, last row, last column} of "$B$3", "3" (a row) or "B" (a column).</summary>
        Private Shared Function Part(p As String) As Integer()
            p = p.Replace("$", "")
            Dim letters = Regex.Match(p, "^[A-Za-z]*").Value, digits = p.Substring(letters.Length)
            Dim c = If(letters = "", 0, XLHelper.GetColumnNumberFromLetter(letters.ToUpperInvariant()))
            Dim r = If(digits = "", 0, CInt(digits))
            Return {If(r = 0, 1, r), If(c = 0, 1, c), If(r = 0, MaxRow, r), If(c = 0, MaxCol, c)}
        End Function

        Friend Shared Function FindName(names As IXLNamedRanges, name As String) As IXLNamedRange
            Return names.FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>
    ''' A workbook's names (its own and every sheet's) or one sheet's names. Item(name) on a sheet
    ''' finds the sheet's own name, else the workbook's; a missing name throws.
    ''' </summary>
    Public Class Names
        Implements IEnumerable(Of Name)

        Private ReadOnly WB As Workbook
        Private ReadOnly WS As Worksheet

        Friend Sub New(wb As Workbook, ws As Worksheet)
            Me.WB = wb
            Me.WS = ws
        End Sub

        Private Function All() As List(Of Name)
            Dim list As New List(Of Name)
            If WS Is Nothing Then
                list.AddRange(WB.XL.NamedRanges.Select(Function(n) New Name(WB, n, Nothing)))
                For Each s In WB.XL.Worksheets.OrderBy(Function(w) w.Position)
                    list.AddRange(s.NamedRanges.Select(Function(n) New Name(WB, n, s)))
                Next
            Else
                list.AddRange(WS.XS.NamedRanges.Select(Function(n) New Name(WB, n, WS.XS)))
            End If
            Return list
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Name
            Get
                Dim key = CStr(Index)
                Dim hit = All().FirstOrDefault(Function(n) If(WS Is Nothing, SameName(n.Name, key), SameName(n.NR.Name, key)))
                If hit Is Nothing AndAlso WS IsNot Nothing Then
                    Dim g = Worksheet.FindName(WB.XL.NamedRanges, key)
                    If g IsNot Nothing Then hit = New Name(WB, g, Nothing)
                End If
                If hit Is Nothing Then Throw Fail("The item with the specified name wasn't found.")
                Return hit
            End Get
        End Property

        ''' <summary>
        ''' Adds (or replaces) a name referring to a Range or to a reference text "=Sheet!$A$1". On a
        ''' sheet, or given as "Sheet!name", the name belongs to that sheet.
        ''' </summary>
        Public Function Add(Name As Object, RefersTo As Object) As Name
            Dim nm = CStr(Name)
            Dim owner = WS?.XS
            If owner Is Nothing AndAlso nm.Contains("!") Then
                owner = WB.FindSheet(nm.Substring(0, nm.LastIndexOf("!"c)).Trim("'"c))
                nm = nm.Substring(nm.LastIndexOf("!"c) + 1)
            End If
            Dim coll = If(owner Is Nothing, WB.XL.NamedRanges, owner.NamedRanges)
            Dim old = Worksheet.FindName(coll, nm)
            If old IsNot Nothing Then coll.Delete(old.Name)
            Dim nr = If(TypeOf RefersTo Is Range, coll.Add(nm, CType(RefersTo, Range).R), coll.Add(nm, CStr(RefersTo).TrimStart("="c)))
            Return New Name(WB, nr, owner)
        End Function

        Private Shared Function SameName(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(a.Replace("'", ""), b.Replace("'", ""), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Name) Implements IEnumerable(Of Name).GetEnumerator
            Return All().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A defined name. Name reads "Sheet!name" for a sheet's own name ('quoted' when the sheet name
    ''' needs it, as Excel writes it); Parent is that Worksheet, or the Workbook. A Name converts to
    ''' the Range it refers to.
    ''' </summary>
    Public Class Name
        Private ReadOnly WB As Workbook
        Friend ReadOnly NR As IXLNamedRange
        Private ReadOnly Owner As IXLWorksheet

        Friend Sub New(wb As Workbook, nr As IXLNamedRange, owner As IXLWorksheet)
            Me.WB = wb
            Me.NR = nr
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(Owner Is Nothing, NR.Name, QuoteSheet(Owner.Name) & "!" & NR.Name)
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return If(Owner Is Nothing, CObj(WB), New Worksheet(WB, Owner))
            End Get
        End Property

        ''' <summary>Reads "=Sheet!$A$1:$B$2"; takes a Range or such a text.</summary>
        Public Property RefersTo As Object
            Get
                Dim areas = NR.Ranges.ToList()
                If areas.Count = 0 Then Return "=" & NR.RefersTo
                Return "=" & String.Join(",", areas.Select(Function(x) QuoteSheet(x.Worksheet.Name) & "!" & Fixed(x.RangeAddress)))
            End Get
            Set(value As Object)
                If TypeOf value Is Range Then NR.SetRefersTo(CType(value, Range).R) Else NR.SetRefersTo(CStr(value).TrimStart("="c))
            End Set
        End Property

        Friend ReadOnly Property RefersToRange As Range
            Get
                Dim area = NR.Ranges.FirstOrDefault()
                If area Is Nothing Then Throw Fail("The name does not refer to a range.")
                Dim ad = area.RangeAddress
                Return New Range(New Worksheet(WB, area.Worksheet), ad.FirstAddress.RowNumber, ad.FirstAddress.ColumnNumber, ad.LastAddress.RowNumber, ad.LastAddress.ColumnNumber)
            End Get
        End Property

        Public Shared Narrowing Operator CType(n As Name) As Range
            Return n.RefersToRange
        End Operator
    End Class

End Namespace
