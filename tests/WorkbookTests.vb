Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' The tab's workbook jobs, on the active workbook: mostly the fixture's template; jobs that open
''' workbooks of their own activate the template again when done.
''' </summary>
<Collection("AddIn")>
Partial Public Class WorkbookTests
    Private ReadOnly addIn As AddIn

    Public Sub New(addIn As AddIn)
        Me.addIn = addIn
        addIn.Template.Activate()
    End Sub

    Private Function Cell(wb As Excel.Workbook, sheet As String, address As String) As Object
        Return wb.Sheets(sheet).Range(address).Value
    End Function

    Private Function HasSheet(wb As Excel.Workbook, name As String) As Boolean
        Return wb.Sheets.Cast(Of Excel.Worksheet)().Any(Function(s) s.Name = name)
    End Function

    ''' <summary>Adds a sheet at the end of the template, through Excel's object model: {address, formula} pairs.</summary>
    Private Function AddSheet(name As String, ParamArray cells()() As Object) As Excel.Worksheet
        Dim t = addIn.Template
        Dim ws = t.Sheets.Add(After:=t.Sheets(t.Sheets.Count))
        ws.Name = name
        For Each c In cells
            ws.Range(CStr(c(0))).Formula = c(1)
        Next
        t.Activate()
        Return ws
    End Function

    Private Sub RemoveSheets(ParamArray names() As String)
        For Each n In names
            If HasSheet(addIn.Template, n) Then addIn.Template.Sheets(n).Delete()
        Next
        addIn.Template.Activate()
    End Sub

    ''' <summary>Puts values in the template's tables: S.02.01 C5:D8 1 to 8, S.05.02 DE, EUR and C9:E9.</summary>
    Private Sub FillTemplate()
        addIn.Template.Sheets("S.02.01").Range("C5:D8").Value = New Object(,) {{1, 2}, {3, 4}, {5, 6}, {7, 8}}
        Dim b = addIn.Template.Sheets("S.05.02")
        b.Range("C3:C4").Value = New Object(,) {{"DE"}, {"EUR"}}
        b.Range("C9:E9").Value = New Object(,) {{1200, 300, 0.25}}
    End Sub

    ''' <summary>A range's values, row by row.</summary>
    Private Shared Function Flat(r As Excel.Range) As Object()
        Return CType(r.Value, Object(,)).Cast(Of Object)().ToArray()
    End Function

    Private Function Progresses() As List(Of Progress)
        Return Application.OpenForms.OfType(Of Progress)().ToList()
    End Function

    <Fact>
    Public Sub ClearDataEmptiesTheTaggedTablesAndDeletesCopies()
        Dim t = addIn.Template
        FillTemplate()
        ' A growable table (equal numbers in its Rows and Columns tags) with three rows of values.
        AddSheet("S.06.02", {"C4", "C0040"}, {"D4", "C0050"}, {"F4", "/S.06.02.01 Rows{3}"}, {"G4", "/S.06.02.01 Columns{3}"},
                 {"C5", 1}, {"D5", 2}, {"C6", 3}, {"D6", 4}, {"C7", 5}, {"D7", 6}, {"F8", "//S.06.02.01 Rows{3}"}, {"G8", "//S.06.02.01 Columns{4}"})
        AddSheet("Show", {"F4", "/Show Rows{2}"}, {"G4", "/Show Columns{3}"}, {"C5", 11}, {"F6", "//Show Rows{2}"}, {"G6", "//Show Columns{3}"})
        t.Sheets("S.02.01").Copy(After:=t.Sheets("S.02.01"))
        t.Sheets("Index").Range("D2").Value = "Reported"
        Try
            Dialogs.Answer(Dialogs.Click("Yes"))
            addIn.Ribbon.ClearData.PerformClick()

            Assert.Contains("Are you sure you want to clear all the data from the file?", Dialogs.Said())
            Assert.All(Flat(t.Sheets("S.02.01").Range("C5:D8")), Sub(v) Assert.Null(v))
            Assert.Equal("R0010", Cell(t, "S.02.01", "B5"))
            Assert.Equal("C0010", Cell(t, "S.02.01", "C4"))
            ' The Table block's values (rows 3 and 4 of a sheet used from row 3) and the Rows block.
            Assert.Null(Cell(t, "S.05.02", "C3"))
            Assert.Null(Cell(t, "S.05.02", "C4"))
            Assert.Null(Cell(t, "S.05.02", "C9"))
            Assert.Equal("Country", Cell(t, "S.05.02", "B3"))
            ' The growable table keeps one empty row: its closing tags moved up from row 8 to row 6.
            Assert.Null(Cell(t, "S.06.02", "C5"))
            Assert.Equal("//S.06.02.01 Rows{3}", Cell(t, "S.06.02", "F6"))
            Assert.Null(Cell(t, "S.06.02", "C6"))
            Assert.False(HasSheet(t, "S.02.01 (2)"))
            Assert.Equal(11.0, Cell(t, "Show", "C5"))
            Assert.Equal("5299001234567890ABCD", t.Sheets("General data").Range("PP_Identifier").Value)
            Assert.Equal("Reported", Cell(t, "Index", "D2"))
            Dim shown = Progresses().Last()
            Assert.True(shown.IsHandleCreated)
            Assert.False(shown.Visible)
            Assert.Equal("Clear data from Show", shown.Label1.Text)
        Finally
            RemoveSheets("S.06.02", "Show")
        End Try
    End Sub

    <Fact>
    Public Sub ClearDataAnsweredNoChangesNothing()
        FillTemplate()
        Dim before = Progresses().Count
        Dialogs.Answer(Dialogs.Click("No"))
        addIn.Ribbon.ClearData.PerformClick()
        Assert.Contains("Are you sure you want to clear all the data from the file?", Dialogs.Said())
        Assert.Equal(New Object() {1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0}, Flat(addIn.Template.Sheets("S.02.01").Range("C5:D8")))
        Assert.Equal("DE", Cell(addIn.Template, "S.05.02", "C3"))
        Assert.Equal(before, Progresses().Count)
    End Sub

    <Fact>
    Public Sub ClearDataWorksOnTheActiveWorkbookAndReportsWhatStopsIt()
        FillTemplate()
        Dialogs.Answer(Dialogs.Click("No"))
        addIn.Ribbon.ClearData.PerformClick()
        ' Another template, whose S.05.02 Rows block has a Columns tag without its number, with a
        ' sheet after it, and whose General data sheet was renamed after it was opened.
        Dim name = Path.Combine(addIn.Folder, "Other.xlsx")
        Dim wb = addIn.Open(Templates.Template(name, Sub(x)
                                                         x.Worksheet("S.05.02").Cell("G8").Value = "/S.05.02.01 Columns"
                                                         Templates.Put(Templates.DimensionSheet(x, "S.06.01", "S.06.01.01"), "C9", "5")
                                                     End Sub))
        wb.Sheets("General data").Name = "General"
        Try
            Dialogs.Answer(Dialogs.Click("Yes"), Dialogs.Click("OK"))
            addIn.Ribbon.ClearData.PerformClick()

            Assert.Equal(0, Dialogs.Pending())
            Assert.Equal(Excel.XlCalculation.xlCalculationAutomatic, addIn.App.Calculation)
            Assert.True(addIn.App.ScreenUpdating)
            Assert.All(Flat(wb.Sheets("S.02.01").Range("C5:D8")), Sub(v) Assert.Null(v))
            ' S.05.02 is cleared up to the broken tag and protected again.
            Assert.Null(Cell(wb, "S.05.02", "C3"))
            Assert.Equal(1200.0, Cell(wb, "S.05.02", "C9"))
            Assert.Null(Cell(wb, "S.06.01", "C9"))
            wb.SaveCopyAs(Path.Combine(addIn.Folder, "Other-copy.xlsx"))
            Using saved As New XLWorkbook(Path.Combine(addIn.Folder, "Other-copy.xlsx"))
                Assert.True(saved.Worksheet("S.05.02").IsProtected)
            End Using
            Assert.Equal(New Object() {1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0}, Flat(addIn.Template.Sheets("S.02.01").Range("C5:D8")))
        Finally
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    ''' <summary>
    ''' Presses an Import Excel button, answering Yes to loading, yes or no to clearing the template
    ''' first, and the file dialog with source; then the given answers.
    ''' </summary>
    Private Sub ImportExcel(button As Microsoft.Office.Tools.Ribbon.RibbonButton, clear As Boolean, file As Action(Of Form), ParamArray more() As Action(Of Form))
        Dialogs.Answer({Dialogs.Click("Yes"), Dialogs.Click(If(clear, "Yes", "No")), file}.Concat(more).ToArray())
        button.PerformClick()
        Assert.Equal(0, Dialogs.Pending())
    End Sub

    Private Function Source(name As String, extra As Action(Of XLWorkbook)) As String
        Return Templates.Template(Path.Combine(addIn.Folder, name), extra)
    End Function

    <Fact>
    Public Sub ImportExcelValuesFillsTheTemplate()
        Dim t = addIn.Template
        Dim src = Source("Normal.xlsx",
            Sub(wb)
                wb.Worksheet("General data").Cell("D14").Value = "SOURCE-LEI"
                wb.Worksheet("General data").Cell("D20").Value = "SII 2.8.0"
                wb.Worksheet("S.02.01").Cell("D5").Value = 7
                wb.Worksheet("S.02.01").Cell("C6").FormulaA1 = "1000+1"
                wb.Worksheet("S.05.02").Cell("C3").Value = "FR"
                wb.Worksheet("S.05.02").Cell("C9").Value = 99
            End Sub)
        t.Sheets("Index").Range("D2:D3").Value = New Object(,) {{Nothing}, {Nothing}}

        ImportExcel(addIn.Ribbon.ImportXLSValues, True, Dialogs.ChooseFile(src))

        ' General data names are copied, except PP_Taxonomy.
        Assert.Equal("SOURCE-LEI", t.Sheets("General data").Range("PP_Identifier").Value)
        Assert.Equal("SII 2.4.0", t.Sheets("General data").Range("PP_Taxonomy").Value)
        Assert.Equal(7.0, Cell(t, "S.02.01", "D5"))
        Assert.Equal("1001", t.Sheets("S.02.01").Range("C6").Formula)
        Assert.Equal(251500.5, Cell(t, "S.02.01", "C8"))
        Assert.Equal("FR", Cell(t, "S.05.02", "C3"))
        Assert.Equal(99.0, Cell(t, "S.05.02", "C9"))
        Assert.Equal("pending", Cell(t, "S.05.02", "D10"))
        Assert.Equal(New Object() {"Reported", "Reported"}, Flat(t.Sheets("Index").Range("D2:D3")))
        Assert.False(addIn.App.Workbooks.Cast(Of Excel.Workbook)().Any(Function(b) b.Name = "Normal.xlsx"))
        Assert.Same(t, addIn.App.ActiveWorkbook)
    End Sub

    <Fact>
    Public Sub ImportExcelAddsRowsAndColumnsForRepeatedHeaders()
        Dim t = addIn.Template
        ' A two-by-two table whose column A code, .TT/.TTC and .TL/.TLC names let rows and columns
        ' be added; its closing Columns tag follows its last column through COLUMN().
        Dim grow = AddSheet("S.23.01", {"A4", "S.23.01.01"}, {"C3", "Amount"}, {"D3", "Share"}, {"C4", "C0010"}, {"D4", "C0020"}, {"F4", "/S.23.01.01 Rows{2}"},
                            {"G4", "/S.23.01.01 Columns{3}"}, {"B5", "R0010"}, {"B6", "R0020"}, {"F7", "//S.23.01.01 Rows{2}"}, {"G7", "=""//S.23.01.01 Columns{""&COLUMN(D1)&""}"""})
        grow.Names.Add("S.23.01.01.TT", grow.Range("C3"))
        grow.Names.Add("S.23.01.01.TTC", grow.Range("C4"))
        grow.Names.Add("S.23.01.01.TL", grow.Range("B5"))
        grow.Names.Add("S.23.01.01.TLC", grow.Range("B5"))
        ' The source repeats the first row header three times and the first column header twice;
        ' the headers after them come once.
        Dim src = Source("Repeated.xlsx",
            Sub(wb)
                Dim g = wb.Worksheets.Add("S.23.01")
                g.Cell("C4").Value = "C0010" : g.Cell("D4").Value = "C0010" : g.Cell("E4").Value = "C0020"
                g.Cell("F4").Value = "/S.23.01.01 Rows{2}" : g.Cell("G4").Value = "/S.23.01.01 Columns{3}"
                For r = 5 To 7
                    g.Cell(r, 2).Value = "R0010" : g.Cell(r, 3).Value = r * 10 : g.Cell(r, 4).Value = r * 100 : g.Cell(r, 5).Value = r
                Next
                g.Cell("B8").Value = "R0020" : g.Cell("C8").Value = 80 : g.Cell("E8").Value = 8
                g.Cell("F8").Value = "//S.23.01.01 Rows{2}" : g.Cell("G8").Value = "//S.23.01.01 Columns{5}"
            End Sub)
        Try
            ImportExcel(addIn.Ribbon.ImportXLSValues, True, Dialogs.ChooseFile(src))

            Dim ws = t.Sheets("S.23.01")
            Assert.Equal(New Object() {"R0010", 50.0, 500.0, 5.0, "R0010", 60.0, 600.0, 6.0, "R0010", 70.0, 700.0, 7.0, "R0020", 80.0, Nothing, 8.0}, Flat(ws.Range("B5:E8")))
            Assert.Equal(New Object() {"Amount", "Amount", "Share", "C0010", "C0010", "C0020"}, Flat(ws.Range("C3:E4")))
            Assert.Equal("//S.23.01.01 Columns{5}", ws.Range("H9").Value)
        Finally
            RemoveSheets("S.23.01")
        End Try
    End Sub

    <Fact>
    Public Sub ImportExcelFormulasReadsTheColouredBlocksOfADnbFile()
        Dim t = addIn.Template
        Dim src = Path.Combine(addIn.Folder, "Dnb.xlsx")
        Using wb As New XLWorkbook()
            wb.Worksheets.Add("TOC").Cell("A1").Value = "Contents"
            ' Peach column headers C2:D2 and row headers B3:B6; grey D4 is no fact.
            Dim d = wb.Worksheets.Add("S.02.01.01")
            Dim peach = XLColor.FromArgb(255, 222, 189)
            d.Cell("C2").Value = "C0010" : d.Cell("D2").Value = "C0020"
            d.Range("C2:D2").Style.Fill.BackgroundColor = peach
            Dim rows = {"R0010", "R0040", "R0070", "R0500"}
            For i = 0 To 3
                d.Cell(3 + i, 2).Value = rows(i)
            Next
            d.Range("B3:B6").Style.Fill.BackgroundColor = peach
            d.Cell("C3").Value = 10 : d.Cell("D3").Value = 20
            d.Cell("C4").FormulaA1 = "C3*2"
            d.Cell("D4").Value = 99 : d.Cell("D4").Style.Fill.BackgroundColor = XLColor.FromArgb(128, 128, 128)
            wb.SaveAs(src)
        End Using
        FillTemplate()
        t.Sheets("Index").Range("D2").Value = Nothing

        ImportExcel(addIn.Ribbon.ImportXLSFormulas, True, Dialogs.ChooseFile(src))

        Dim ws = t.Sheets("S.02.01")
        Assert.Equal(New Object() {10.0, 20.0}, Flat(ws.Range("C5:D5")))
        Assert.Equal("=C3*2", ws.Range("C6").Formula)
        Assert.Null(ws.Range("D6").Value)
        Assert.Equal("Reported", Cell(t, "Index", "D2"))
    End Sub

    <Fact>
    Public Sub ImportExcelCancelledChangesNothing()
        FillTemplate()
        Dim books = addIn.App.Workbooks.Count
        ImportExcel(addIn.Ribbon.ImportXLSValues, False, Dialogs.Click("Cancel"))
        Assert.EndsWith("Open", Dialogs.Said())
        Assert.Equal(New Object() {1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0}, Flat(addIn.Template.Sheets("S.02.01").Range("C5:D8")))
        Assert.Equal(books, addIn.App.Workbooks.Count)
    End Sub

    <Fact>
    Public Sub ImportExcelShowsWhyAFileDoesNotOpen()
        FillTemplate()
        Dim broken = Path.Combine(addIn.Folder, "Broken.xlsx")
        File.WriteAllText(broken, "no workbook")
        ImportExcel(addIn.Ribbon.ImportXLSValues, False, Dialogs.ChooseFile(broken), Dialogs.Click("OK"))
        Assert.True(addIn.App.EnableEvents)
        Assert.Equal(New Object() {1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0}, Flat(addIn.Template.Sheets("S.02.01").Range("C5:D8")))
    End Sub

    <Fact>
    Public Sub ImportExcelListsFactsWithoutACellInXbrlErrors()
        Dim src = Source("Unknown.xlsx", Sub(wb) wb.Worksheet("S.02.01").Cell("B7").Value = "R0999")
        ImportExcel(addIn.Ribbon.ImportXLSValues, True, Dialogs.ChooseFile(src), Dialogs.Click("OK"))
        Assert.Contains("Some cells couldn't be found in the Excel template", Dialogs.Said())
        Dim errors = addIn.Template.Sheets("XBRL errors")
        Assert.Equal(New Object() {"S.02.01 {R0999,C0010} value: 250000", "S.02.01 {R0999,C0020} value: 240000"}, Flat(errors.Range("B2:B3")))
        Assert.Null(Cell(addIn.Template, "S.02.01", "C7"))
    End Sub

    ''' <summary>
    ''' A workbook tagged for the XML export and the text import: General data with the PP_ names;
    ''' sheet T1 with two /DATA blocks (row codes in B, column codes 010 and BE020 in C:D), each
    ''' above its /DIM block (properties in C, values in D): CBRK 5 and CUR EUR, then CBRK 5, CUR
    ''' GBP and Nihil true. D5 is filled grey (no value may go there), C6 holds 0, D6 adds up C4:C5.
    ''' It holds an XBRL errors sheet for the lists the jobs save.
    ''' </summary>
    Private Shared Function SchemaA(fileName As String) As String
        Using wb As New XLWorkbook()
            Dim g = wb.Worksheets.Add("General data")
            Dim names = {"PP_FROM", "PP_ID", "PP_TO", "PP_DOMAIN", "PP_EMAIL", "PP_LANG", "PP_ACTION", "PP_CODE", "PP_DATE", "PP_CLOSE"}
            Dim values = {"BANK", "NL0123", "DNB", "FINH", "report@bank.example", "NL", "replace", "T1", "2024-12-31", "true"}
            For i = 0 To names.Length - 1
                g.Cell(i + 2, 4).SetValue(values(i))
                g.NamedRanges.Add(names(i), g.Range(i + 2, 4, i + 2, 4))
            Next
            Dim t = wb.Worksheets.Add("T1")
            t.Cell("A1").Value = "T1 Balance sheet"
            For Each top In {3, 13}
                t.Cell(top, 2).Value = "/DATA {""Rows"":2,""Columns"":""3:4""}"
                t.Cell(top, 3).SetValue("010") : t.Cell(top, 4).SetValue("BE020")
                t.Cell(top + 1, 2).Value = 100 : t.Cell(top + 2, 2).Value = 110 : t.Cell(top + 3, 2).Value = 120
                t.Cell(top + 3, 5).Value = "//DATA"
                t.Cell(top + 5, 2).Value = "/DIM {""Props"":3,""Vals"":4}"
                t.Cell(top + 5, 3).Value = "CBRK" : t.Cell(top + 5, 4).Value = 5
                t.Cell(top + 6, 3).Value = "CUR" : t.Cell(top + 6, 4).Value = If(top = 3, "EUR", "GBP")
                t.Cell(top + 7, 3).Value = "Nihil" : t.Cell(top + 7, 4).Value = top <> 3
                t.Cell(top + 7, 5).Value = "//DIM"
            Next
            t.Cell("C4").Value = 1500.4 : t.Cell("D4").Value = 0.25 : t.Cell("D4").Style.NumberFormat.Format = "0.00%"
            t.Cell("C5").Value = 700 : t.Cell("C6").Value = 0
            t.Cell("D5").Style.Fill.BackgroundColor = XLColor.Gray
            t.Cell("D6").FormulaA1 = "C4+C5"
            Dim e = wb.Worksheets.Add("XBRL errors")
            e.Cell("A1").Value = "Timestamp" : e.Cell("B1").Value = "Validation message"
            wb.SaveAs(fileName)
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' Presses Import data on wb with the lines as the text file, answering the question to clear
    ''' first. Excel keeps the last search's order for a search that leaves it out: a search by
    ''' columns comes first, as a template import leaves it.
    ''' </summary>
    Private Sub ImportData(wb As Excel.Workbook, clear As Boolean, ParamArray lines() As String)
        Dim txt = Path.Combine(addIn.Folder, "data.txt")
        File.WriteAllLines(txt, lines)
        wb.Sheets("T1").UsedRange.Find("T1", LookIn:=Excel.XlFindLookIn.xlValues, LookAt:=Excel.XlLookAt.xlPart, SearchOrder:=Excel.XlSearchOrder.xlByColumns)
        Dialogs.Answer(Dialogs.Click(If(clear, "Yes", "No")), Dialogs.ChooseFile(txt), Dialogs.Click("OK"))
        addIn.Ribbon.TXTImport.PerformClick()
        Assert.Contains("Importing finished.", Dialogs.Said())
        Assert.Equal(0, Dialogs.Pending())
    End Sub

    <Fact>
    Public Sub ImportDataFillsTheBlockOfEachCurrency()
        Dim wb = addIn.Open(SchemaA(Path.Combine(addIn.Folder, "ImportData.xlsx")))
        Try
            ImportData(wb, False, "T1,EUR,,,010,110,42", "T1,USD,BE,,020,100,7")
            Dim t = wb.Sheets("T1")
            Assert.Equal(New Object() {1500.4, 0.25, 42.0, Nothing}, Flat(t.Range("C4:D5")))
            ' USD had no block: the first /DATA block was copied five rows under the used range
            ' (A25:E28, values cleared) and its /DIM block under that (A29:E31).
            Assert.Equal("/DATA {""Rows"":2,""Columns"":""3:4""}", t.Range("B25").Value)
            Assert.Equal(New Object() {Nothing, 7.0, Nothing, Nothing, Nothing, 0.0}, Flat(t.Range("C26:D28")))
            Assert.Equal("=C26+C27", t.Range("D28").Formula)
            Assert.Equal(New Object() {"CBRK", 5.0, "CUR", "USD", "Nihil", False}, Flat(t.Range("C29:D31")))
            Assert.Equal("EUR", t.Range("D9").Value)
        Finally
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    <Fact>
    Public Sub ImportDataClearsFirstWhenAsked()
        Dim wb = addIn.Open(SchemaA(Path.Combine(addIn.Folder, "ClearFirst.xlsx")))
        Try
            Dim t = wb.Sheets("T1")
            ' A value in the second block, which clearing must reach too.
            t.Range("C14").Value = 3
            ImportData(wb, True, "T1,EUR,,,010,100,9")
            Assert.Equal(New Object() {9.0, Nothing, Nothing, Nothing, Nothing, 9.0}, Flat(t.Range("C4:D6")))
            Assert.Null(t.Range("C14").Value)
            Assert.Equal("=C4+C5", t.Range("D6").Formula)
        Finally
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    <Fact>
    Public Sub ImportDataAddsNewCountriesAndListsForbiddenAndMissingCells()
        Dim wb = addIn.Open(SchemaA(Path.Combine(addIn.Folder, "Refused.xlsx")))
        Try
            ImportData(wb, False, "T1,EUR,BE,,020,110,5", "", "T1,EUR,,,010,999,1", "T1,EUR,FR,,030,100,6")
            Dim t = wb.Sheets("T1")
            Assert.Null(t.Range("D5").Value)
            ' A new country's column is added right of the block, and the tag's columns grow by one.
            Assert.Equal(New Object() {"010", "BE020", "FR030", 1500.4, 0.25, 6.0}, Flat(t.Range("C3:E4")))
            Assert.Equal("/DATA {""Rows"":2,""Columns"":""3:5""}", t.Range("B3").Value)
            Assert.Equal(New Object() {"Value 5 not inserted in cell T1!$D$5: cell is forbidden.",
                                        "Could not find cell for dataline with value 1 on row 999 and column 010 in table T1 with currency EUR"}, Flat(wb.Sheets("XBRL errors").Range("B2:B3")))
        Finally
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    <Fact>
    Public Sub ConvertToXmlWritesTheDeclarationReport()
        Dim wb = addIn.Open(SchemaA(Path.Combine(addIn.Folder, "Export.xlsx")))
        Dim xml = Path.Combine(addIn.Folder, "Export.xml")
        Try
            Assert.True(addIn.Ribbon.XMLExport.Visible)
            Dialogs.Answer(Dialogs.ChooseFile(xml))
            addIn.Ribbon.XMLExport.PerformClick()

            Dim ns As XNamespace = "http://www.onegate.eu/2010-01-01"
            Dim doc = XDocument.Load(xml)
            Dim admin = doc.Root.Element(ns + "Administration")
            Assert.Equal("BANK", admin.Element(ns + "From").Attribute("declarerType").Value)
            Assert.Equal("NL0123|DNB|FINH|report@bank.example|NL",
                         String.Join("|", admin.Element(ns + "From").Value, admin.Element(ns + "To").Value, admin.Element(ns + "Domain").Value,
                                     admin.Element(ns + "Response").Element(ns + "Email").Value, admin.Element(ns + "Response").Element(ns + "Language").Value))
            Dim report = doc.Root.Element(ns + "Report")
            Assert.Equal("replace T1 2024-12-31 true", String.Join(" ", report.Attributes().Select(Function(a) a.Value)))
            Dim forms = report.Elements(ns + "Data").ToList()
            Assert.Equal(2, forms.Count)
            Dim describe = Function(e As XElement) String.Join(" ", e.Elements(ns + "Dim").Select(Function(d) d.Attribute("prop").Value & "=" & d.Value))
            Assert.Equal("T1", forms(0).Attribute("form").Value)
            Assert.Null(forms(0).Attribute("action"))
            Assert.Equal("CBRK=5 CUR=EUR", describe(forms(0)))
            Assert.Equal({"COL=010 RUB=100 VALNUM=1500", "CNTRY=BE COL=020 RUB=100 VALDEC=0.25", "COL=010 RUB=110 VALNUM=700", "CNTRY=BE COL=020 RUB=120 VALNUM=2200"},
                         forms(0).Elements(ns + "Item").Select(describe).ToArray())
            Assert.Equal("nihil", forms(1).Attribute("action").Value)
            Assert.Equal("CBRK=5 CUR=GBP", describe(forms(1)))
            Assert.Empty(forms(1).Elements(ns + "Item"))
        Finally
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub
End Class
