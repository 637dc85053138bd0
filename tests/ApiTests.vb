Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Ribbon
Imports Xunit

''' <summary>
''' The tab's jobs that use the XBRL API (the stand-in server): Convert to XBRL and to XBRL-CSV,
''' Audit XBRL file, Import XBRL file, the sign-in they ask for and the workflow upload.
''' </summary>
<Collection("AddIn")>
Public Class ApiTests
    Private Const Lei = "5299001234567890ABCD"
    Private ReadOnly addIn As AddIn
    Private ReadOnly t As Excel.Workbook

    Public Sub New(addIn As AddIn)
        Me.addIn = addIn
        t = addIn.Template
        t.Activate()
    End Sub

    ''' <summary>
    ''' Gives the template's tables the values Templates.Template wrote (other tests change them)
    ''' and shows their tag columns again: an import hides them (HideTags) and shows again only as
    ''' many columns as the used range, which here starts in column B, is wide (ShowColumns).
    ''' </summary>
    Private Sub Fill()
        t.Sheets("S.02.01").Range("F:G").EntireColumn.Hidden = False
        t.Sheets("S.05.02").Range("F:G").EntireColumn.Hidden = False
        ' Nothing leaves a cell empty; read row by row, C5:D8 gives the non-empty values 0,
        ' 1500.5, 250000, 240000 and 251500.5, the first five facts the XBRL conversion test
        ' expects, in that order.
        t.Sheets("S.02.01").Range("C5:D8").Value = New Object(,) {{0, Nothing}, {1500.5, Nothing}, {250000, 240000}, {251500.5, Nothing}}
        t.Sheets("S.05.02").Range("C3:C4").Value = New Object(,) {{"DE"}, {"EUR"}}
        ' Row by row, C9:E11 adds 1200, 300, 0.25, 800, pending and 2000, so the two tables give
        ' eleven facts; pending stays text and 0.25 is the only value in column E.
        t.Sheets("S.05.02").Range("C9:E11").Value = New Object(,) {{1200, 300, 0.25}, {800, "pending", Nothing}, {2000, Nothing, Nothing}}
    End Sub

    ''' <summary>The cells' values, row by row.</summary>
    Private Function Cells(sheetName As String, address As String) As Object()
        ' The cast expects Value to be a two-dimensional array, so address must span more than one
        ' cell; enumerating that array flattens it row by row, e.g. C5:D8 gives C5, D5, C6, D6,
        ' C7, D7, C8, D8.
        Return CType(t.Sheets(sheetName).Range(address).Value, Object(,)).Cast(Of Object)().ToArray()
    End Function

    ''' <summary>
    ''' An import writes the instance's entity, period, currency and module into General data; this
    ''' puts back what the conversion tests expect (Lei, 2024-12-31, EUR). #12/31/2024# is a
    ''' month/day/year date literal.
    ''' </summary>
    Private Sub RestoreGeneralData()
        Dim g = Sheet("General data")
        g.Range("PP_Identifier").Value = Lei
        g.Range("PP_Period_end_date").Value = #12/31/2024#
        g.Range("PP_Currency").Value = "EUR"
        g.Range("PP_Module").Value = "Quarterly Solo"
    End Sub

    Private Function Sheet(name As String) As Excel.Worksheet
        ' Gives Nothing when the template has no sheet of that name, which TakeErrors uses to
        ' return no lines when nothing was logged.
        Return t.Worksheets.FirstOrDefault(Function(s) s.Name = name)
    End Function

    ''' <summary>The messages in the XBRL errors sheet, newest first; the sheet is removed.</summary>
    Private Function TakeErrors() As String()
        Dim ws = Sheet("XBRL errors")
        If ws Is Nothing Then Return {}
        ' End(xlUp) from the sheet's last row finds the lowest filled cell of column B, and rows
        ' are read from 2. With column B empty the search stops at row 1, so last - 1 is 0 and the
        ' result is empty; a blank cell inside the range comes back as Nothing, which the tests
        ' expect between the lines of two runs.
        Dim last = CInt(ws.Cells(ws.Rows.Count, 2).End(Excel.XlDirection.xlUp).Row)
        Dim rows = Enumerable.Range(2, last - 1).Select(Function(r) CStr(ws.Cells(r, 2).Value)).ToArray()
        ' Deleting the sheet means the next call sees only lines written after this one; the
        ' template is activated again because the deletion can leave another sheet active.
        ws.Delete()
        t.Activate()
        Return rows
    End Function

    ''' <summary>
    ''' Presses a control whose job runs on a thread-pool task and waits for its end: the queued
    ''' dialogs answered, the file it writes last there, the status bar cleared by its Finally.
    ''' </summary>
    Private Sub RunTask(control As RibbonButton, Optional lastFile As String = Nothing)
        ' The marker makes the wait start from a non-empty status bar: the loop can end only once
        ' the job's Finally has cleared it, so a status bar that was already empty cannot end the
        ' wait early.
        addIn.App.StatusBar = "pressed"
        control.PerformClick()
        Dim limit = Now.AddSeconds(60)
        ' All three must hold together: no queued dialog answer is left, the status bar is empty
        ' and, if given, lastFile exists; callers delete lastFile first so an earlier test's copy
        ' cannot satisfy the wait.
        Do Until Dialogs.Pending() = 0 AndAlso CStr(addIn.App.StatusBar) = "" AndAlso (lastFile Is Nothing OrElse File.Exists(lastFile))
            ' After 60 seconds the dialogs said so far become the exception message, showing where
            ' the job stopped.
            If Now > limit Then Throw New TimeoutException(Dialogs.Said())
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Whether the desktop's opener (run without waiting) was handed the file.</summary>
    Private Function Opened(fileName As String) As Boolean
        ' The opener runs without waiting, so its log can lag behind the job and is polled for up
        ' to 10 seconds; the match is a plain substring test on the whole log, so any logged path
        ' containing fileName counts.
        Dim limit = Now.AddSeconds(10)
        Do Until addIn.Opened().Contains(fileName)
            If Now > limit Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes an instance in the stand-in's shape (module ARS, USD): one context per fact naming its
    ''' table, row and column, then any typed members ("Country=DE"); facts are tab:&lt;column&gt;.
    ''' </summary>
    Private Function Instance(name As String, entity As String, period As String, ParamArray facts As String()()) As String
        ' The markup is built by concatenation with nothing escaped, so tables, codes, values and
        ' typed members must not contain characters such as < or &. The unit is always USD and the
        ' schemaRef always names ars.xsd, which the import test reads back as USD and Annual Solo.
        Dim x As New Text.StringBuilder("<xbrli:xbrl xmlns:xbrli=""http://www.xbrl.org/2003/instance"" xmlns:link=""http://www.xbrl.org/2003/linkbase"" xmlns:xlink=""http://www.w3.org/1999/xlink"" xmlns:xbrldi=""http://xbrl.org/2006/xbrldi"" xmlns:tab=""http://xbrl.example.com/stub/table"">" &
            "<link:schemaRef xlink:type=""simple"" xlink:href=""http://xbrl.example.com/taxonomy/sii/2.4.0/mod/ars.xsd""/><xbrli:unit id=""u""><xbrli:measure>iso4217:USD</xbrli:measure></xbrli:unit>")
        ' Fact i gets context c{i}, so contexts follow the order of the facts: with Valid, c0
        ' holds 100, c1 250 and c2 350, the ids the DNB check formulas name.
        For i = 0 To facts.Length - 1
            Dim f = facts(i)
            x.Append($"<xbrli:context id=""c{i}""><xbrli:entity><xbrli:identifier scheme=""http://standards.iso.org/iso/17442"">{entity}</xbrli:identifier></xbrli:entity><xbrli:period><xbrli:instant>{period}</xbrli:instant></xbrli:period><xbrli:scenario>")
            x.Append($"<xbrldi:explicitMember dimension=""tab:Table"">tab:{f(0)}</xbrldi:explicitMember><xbrldi:explicitMember dimension=""tab:Row"">tab:{f(1)}</xbrldi:explicitMember><xbrldi:explicitMember dimension=""tab:Column"">tab:{f(2)}</xbrldi:explicitMember>")
            For Each d In f.Skip(4)
                ' Each extra entry is split at "=": "Country=DE" gives a typed member tab:Country
                ' with value DE; from "A=B=C" only B would be kept.
                x.Append($"<xbrldi:typedMember dimension=""tab:{d.Split("="c)(0)}""><tab:value>{d.Split("="c)(1)}</tab:value></xbrldi:typedMember>")
            Next
            ' f(2) names both the Column member and the fact element, so a fact's concept is
            ' tab:<column>; every fact gets unitRef and decimals, so each fact counts as numeric
            ' unless a test strips them.
            x.Append($"</xbrli:scenario></xbrli:context><tab:{f(2)} contextRef=""c{i}"" unitRef=""u"" decimals=""2"">{f(3)}</tab:{f(2)}>")
        Next
        Dim fileName = Path.Combine(addIn.Folder, name)
        File.WriteAllText(fileName, x.Append("</xbrli:xbrl>").ToString())
        Return fileName
    End Function

    ''' <summary>
    ''' The values add up: 100 + 250 = 350, so the DNB sum check over c0, c1 and c2 holds, while the
    ''' order check (250 &lt; 100) fails.
    ''' </summary>
    Private Shared ReadOnly Valid As String()() = {
        New String() {"S.02.01.01", "R0010", "C0010", "100"}, New String() {"S.02.01.01", "R0040", "C0010", "250"},
        New String() {"S.02.01.01", "R0500", "C0010", "350"}}

    ''' <summary>
    ''' Answering Save writes Template.xbrl beside the template; the report Template.htm is awaited
    ''' as the job's last file, so it is deleted first to keep an earlier run's copy from ending the
    ''' wait.
    ''' </summary>
    <Fact>
    Public Sub ConvertToXbrlSavesTheInstanceAndItsReport()
        Fill()
        Dim xbrl = Path.Combine(addIn.Folder, "Template.xbrl"), html = Path.Combine(addIn.Folder, "Template.htm")
        File.Delete(html)
        Dialogs.Answer(Dialogs.Click("Save"))
        RunTask(addIn.Ribbon.XBRLConversion, html)

        Assert.Equal("Save XBRL File", Dialogs.Said())
        Dim doc = XDocument.Load(xbrl)
        Dim x As XNamespace = "http://www.xbrl.org/2003/instance"
        Assert.EndsWith("/sii/2.4.0/mod/qrs.xsd", doc.Root.Elements().First().Attribute(XName.Get("href", "http://www.w3.org/1999/xlink")).Value)
        Assert.All(doc.Descendants(x + "identifier"), Sub(i) Assert.Equal(Lei, i.Value))
        Dim facts = doc.Root.Elements().Where(Function(e) e.Attribute("contextRef") IsNot Nothing).ToList()
        Assert.Equal({"0", "1500.5", "250000", "240000", "251500.5", "1200", "300", "0.25", "800", "pending", "2000"}, facts.Select(Function(f) f.Value))
        ' Index 7 is 0.25, after the five S.02.01 values and 1200 and 300; it is expected as
        ' column C0030 with unit pure, not a currency.
        Dim pct = facts(7)
        Assert.Equal({"C0030", "pure"}, {pct.Name.LocalName, pct.Attribute("unitRef").Value})
        Assert.Contains(">1500.5</span>", File.ReadAllText(html))
        Assert.True(Opened(html))
    End Sub

    ''' <summary>
    ''' Goes through the other answers to the save question: Save As writes to the chosen file with
    ''' a report named after it, Show writes only the report, and Cancel writes the report to the
    ''' temp folder as Template.html and opens it.
    ''' </summary>
    <Fact>
    Public Sub ConvertToXbrlSaveAsShowAndCancelWriteWhatTheyOffer()
        Fill()
        Dim chosen = Path.Combine(addIn.Folder, "Chosen.xbrl"), xbrl = Path.Combine(addIn.Folder, "Template.xbrl")
        Dialogs.Answer(Dialogs.Click("Save As"), Dialogs.ChooseFile(chosen))
        RunTask(addIn.Ribbon.XBRLConversion, Path.Combine(addIn.Folder, "Chosen.htm"))
        Assert.Contains(">1500.5<", File.ReadAllText(chosen))

        ' Both files are removed so that, after Show, a missing xbrl means nothing was saved and
        ' the wait is for a newly written report.
        File.Delete(xbrl)
        File.Delete(Path.Combine(addIn.Folder, "Template.htm"))
        Dialogs.Answer(Dialogs.Click("Show"))
        RunTask(addIn.Ribbon.XBRLConversion, Path.Combine(addIn.Folder, "Template.htm"))
        Assert.False(File.Exists(xbrl))

        Dim temp = Path.Combine(Path.GetTempPath(), "Template.html")
        File.Delete(temp)
        Dialogs.Answer(Dialogs.Click("Cancel"))
        RunTask(addIn.Ribbon.XBRLConversion, temp)
        Assert.False(File.Exists(xbrl))
        Assert.Contains(">250000</span>", File.ReadAllText(temp))
        Assert.True(Opened(temp))
    End Sub

    <Fact>
    Public Sub ConvertToXbrlStopsWhenTheUserDeclinesTheErrorList()
        Fill()
        ' Removes any errors sheet left by an earlier test, so the lines checked at the end come
        ' from this conversion alone.
        TakeErrors()
        Dim g = Sheet("General data")
        Dim xbrl = Path.Combine(addIn.Folder, "Template.xbrl")
        File.Delete(xbrl)
        ' A blank identifier leaves every context of the converted instance without one; the
        ' Finally restores Lei even if the wait times out.
        g.Range("PP_Identifier").Value = ""
        Try
            Dialogs.Answer(Dialogs.Click("No"))
            RunTask(addIn.Ribbon.XBRLConversion)
        Finally
            g.Range("PP_Identifier").Value = Lei
        End Try

        Assert.StartsWith("XBRL validation report - critical errors: Context 'c0' has no entity identifier.", Dialogs.Said())
        Assert.EndsWith("Do you want to continue?", Dialogs.Said())
        ' Twelve contexts, c0 to c11, each logged once and in context order.
        Assert.Equal(Enumerable.Range(0, 12).Select(Function(i) $"Context 'c{i}' has no entity identifier."), TakeErrors())
        ' Answering No stops the job: no save question follows and no xbrl is written.
        Assert.False(File.Exists(xbrl))
    End Sub

    <Fact>
    Public Sub ConvertToXbrlCsvPackagesTheTables()
        Fill()
        ' With Save, XbrlCSVConvert writes Template.zip beside the template and then Template.htm,
        ' the file awaited.
        Dim zip = Path.Combine(addIn.Folder, "Template.zip")
        File.Delete(Path.Combine(addIn.Folder, "Template.htm"))
        Dialogs.Answer(Dialogs.Click("Save"))
        RunTask(addIn.Ribbon.XbrlCSVConvert, Path.Combine(addIn.Folder, "Template.htm"))

        Using archive = ZipFile.OpenRead(zip)
            Dim text = Function(n As String) New StreamReader(archive.GetEntry("Template/" & n).Open()).ReadToEnd()
            ' Every entry sits under the folder Template/, whose nine characters Substring(9)
            ' strips; the list is compared in order: package metadata, report.json, parameters,
            ' filing indicators, then one csv per table.
            Assert.Equal({"META-INF/reportPackage.json", "reports/report.json", "reports/parameters.csv", "reports/FilingIndicators.csv", "reports/s.02.01.01.csv", "reports/s.05.02.01.csv"},
                         archive.Entries.Select(Function(e) e.FullName.Substring(9)))
            Assert.Contains("""https://xbrl.org/report-package/2023""", text("META-INF/reportPackage.json"))
            Assert.Contains("""extends"": [ ""http://xbrl.example.com/taxonomy/sii/2.4.0/mod/qrs.json"" ]", text("reports/report.json"))
            ' parameters.csv is expected without a final line break, unlike the other csv files,
            ' which end in CRLF.
            Assert.Equal("name,value" & vbCrLf & "entityID,17442:" & Lei & vbCrLf & "refPeriod,2024-12-31" & vbCrLf & "baseCurrency,iso4217:EUR" & vbCrLf &
                         "decimalsInteger,4" & vbCrLf & "decimalsMonetary,2", text("reports/parameters.csv"))
            Assert.Equal("templateID,reported" & vbCrLf & "S.02.01.01,true" & vbCrLf & "S.05.02.01,true" & vbCrLf, text("reports/FilingIndicators.csv"))
            ' One line per template row with every cell quoted; an empty cell becomes "" and
            ' pending keeps its text.
            Assert.Equal("""cC0010"",""cC0020""" & vbCrLf & """0"",""""" & vbCrLf & """1500.5"",""""" & vbCrLf & """250000"",""240000""" & vbCrLf & """251500.5"",""""" & vbCrLf,
                         text("reports/s.02.01.01.csv"))
            Assert.Equal("""cC0010"",""cC0020"",""cC0030""" & vbCrLf & """1200"",""300"",""0.25""" & vbCrLf & """800"",""pending"",""""" & vbCrLf & """2000"","""",""""" & vbCrLf,
                         text("reports/s.05.02.01.csv"))
        End Using

        ' Save As cancelled writes nothing: no package, no report.
        File.Delete("False")
        ' A cancelled save-as dialog in Excel returns False instead of a path; the file named
        ' False in the working folder, deleted before and checked after, catches that value being
        ' used as a file name.
        Dialogs.Answer(Dialogs.Click("Save As"), Dialogs.Click("Cancel"))
        RunTask(addIn.Ribbon.XbrlCSVConvert)
        ' Both save questions are asked: the XBRL one is answered Save As, the XBRL-CSV one is
        ' cancelled.
        Assert.Equal("Save XBRL File" & vbLf & "Save XBRL-CSV file", Dialogs.Said())
        Assert.False(File.Exists("False"))
    End Sub

    <Fact>
    Public Sub AuditValidatesAndWritesTheReport()
        TakeErrors()
        Dim xbrl = Instance("Valid.xbrl", Lei, "2024-12-31", Valid)
        File.Delete(xbrl & ".html")
        Dialogs.Answer(Dialogs.ChooseFile(xbrl), Dialogs.Click("Yes"), Dialogs.Click("OK"))
        ' No RunTask: the audit's results are asserted right after PerformClick, so it is expected
        ' to finish within the click; the three answers pick the file, confirm validation and
        ' close the result message.
        addIn.Ribbon.AuditXBRL.PerformClick()

        Assert.Equal({"Open the XBRL file", "Validate XBRL: Do you want to validate the XBRL file?", "DorneLor Conversion Tools: XBRL File is valid."}, Dialogs.Said().Split(ChrW(10)))
        ' A valid file still logs one line in the errors sheet.
        Assert.Equal({"XBRL file is valid."}, TakeErrors())
        ' The rendered report is saved as the instance's path plus .html and handed to the opener.
        Assert.Contains("<h2>S.02.01.01</h2>", File.ReadAllText(xbrl & ".html"))
        Assert.Contains(">250</span>", File.ReadAllText(xbrl & ".html"))
        Assert.True(Opened(xbrl & ".html"))
    End Sub

    <Fact>
    Public Sub AuditLogsTheErrorsOfAnInvalidFileAndStillRendersIt()
        TakeErrors()
        ' abc in a fact that carries a unit fails the number check.
        Dim xbrl = Instance("Invalid.xbrl", Lei, "2024-12-31", New String() {"S.02.01.01", "R0010", "C0010", "abc"})
        File.Delete(xbrl & ".html")
        ' Two OKs: one closes the validation errors message, one the rendering errors message.
        Dialogs.Answer(Dialogs.ChooseFile(xbrl), Dialogs.Click("Yes"), Dialogs.Click("OK"), Dialogs.Click("OK"))
        addIn.Ribbon.AuditXBRL.PerformClick()

        Assert.Contains("Errors found during validation. Check the sheet 'XBRL errors'", Dialogs.Said())
        Assert.EndsWith("Errors found during rendering. Check the sheet 'XBRL errors'", Dialogs.Said())
        ' The parts between "|||" (the fact's name and context) are left out of the sheet.
        Dim line = "Value 'abc' of numeric fact tab:C0010 is not a number.@contextRef"
        ' Validation and rendering each log the line, newest first, with a blank row between the
        ' two runs.
        Assert.Equal({line, Nothing, line}, TakeErrors())
        Assert.Contains(">abc</span>", File.ReadAllText(xbrl & ".html"))
    End Sub

    <Fact>
    Public Sub AuditWithADnbSheetLogsTheChecksThatFail()
        TakeErrors()
        ' Each DNB row holds a check's name, table, formula and description, and a failed check is
        ' logged as "name: description"; the sheet goes last so the template's sheets keep their
        ' positions, and the Finally deletes it so later audits run without checks.
        Dim dnb = t.Sheets.Add(After:=t.Sheets(t.Sheets.Count))
        dnb.Name = "DNB"
        Dim check = Sub(row As Integer, name As String, table As String, formula As String)
                        dnb.Range("A" & row & ":D" & row).Value = New Object(,) {{name, table, formula, "row " & row}}
                    End Sub
        ' With Valid, c0 + c1 = c2 is 100 + 250 = 350, which holds, so sum is not logged; order
        ' asks 250 < 100 and is.
        check(2, "sum", "S.02.01.01", "{tab:C0010,c0,}+{tab:C0010,c1,}={tab:C0010,c2,}")
        check(3, "order", "S.02.01.01", "{tab:C0010,c1,}<{tab:C0010,c0,}")
        ' A token whose dimension no fact has falls back to concept and context; no fact at all reads 0.
        check(4, "dimension", "S.02.01.01", "{tab:C0010,c1,other}>250")
        ' c0 has no C0020 fact, so the token reads 0 and 0 > 0 fails; the dimension row above
        ' falls back to c1's 250, and 250 > 250 fails too.
        check(5, "missing", "S.02.01.01", "{tab:C0020,c0,}>0")
        ' 1=2 is false, yet this row is expected not to be logged; its table S.06.02.01 has no
        ' fact in the instance.
        check(6, "other table", "S.06.02.01", "1=2")
        ' A text fact makes the formula an error, which fails the check.
        check(7, "text", "S.02.01.01", "{tab:C0020,c3,}>0")
        t.Activate()
        ' The appended fact is the fourth, so its context is c3, the one the text check names.
        Dim xbrl = Instance("Checked.xbrl", Lei, "2024-12-31", Valid.Append(New String() {"S.02.01.01", "R0070", "C0020", "none"}).ToArray())
        ' Without unitRef and decimals, none becomes a text fact, which the number check skips, so
        ' the file is still reported valid.
        File.WriteAllText(xbrl, File.ReadAllText(xbrl).Replace(" unitRef=""u"" decimals=""2"">none", ">none"))
        Try
            Dialogs.Answer(Dialogs.ChooseFile(xbrl), Dialogs.Click("Yes"), Dialogs.Click("OK"))
            addIn.Ribbon.AuditXBRL.PerformClick()
        Finally
            dnb.Delete()
            t.Activate()
        End Try

        Assert.EndsWith("XBRL File is valid.", Dialogs.Said())
        ' Failed checks are listed in the DNB sheet's row order, then a blank row and the
        ' validation line.
        Assert.Equal({"order: row 3", "dimension: row 4", "missing: row 5", "text: row 7", Nothing, "XBRL file is valid."}, TakeErrors())
    End Sub

    <Fact>
    Public Sub ImportFillsGeneralDataAndTheTemplatesTables()
        Fill()
        Dim g = Sheet("General data")
        ' Cleared so that the two Reported values asserted below can only come from the import.
        t.Sheets("Index").Range("D2:D3").Value = New Object(,) {{Nothing}, {Nothing}}
        ' Entity, period and one fact per table differ from the template's, so each changed cell
        ' shows where the import wrote.
        Dim xbrl = Instance("Import.xbrl", "724500ABCDEF12345678", "2025-03-31",
                            New String() {"S.02.01.01", "R0040", "C0010", "77.5"}, New String() {"S.02.01.01", "R0070", "C0020", "5"},
                            New String() {"S.05.02.01", "R0020", "C0020", "301", "Country=DE", "Currency=EUR"})
        Try
            Dialogs.Answer(Dialogs.ChooseFile(xbrl))
            addIn.Ribbon.LoadXBRLFile.PerformClick()

            Assert.Equal("Open the XBRL file", Dialogs.Said())
            ' USD and Annual Solo follow from the unit and schemaRef that Instance always writes.
            Assert.Equal({"724500ABCDEF12345678", #3/31/2025#, "USD", "Annual Solo"},
                         {g.Range("D14").Value, g.Range("D16").Value, g.Range("D18").Value, g.Range("D22").Value})
            ' A table is written whole: its cells without a fact are emptied.
            Assert.Equal({Nothing, Nothing, 77.5, Nothing, Nothing, 5.0, Nothing, Nothing}, Cells("S.02.01", "C5:D8"))
            ' Index 4 of C9:E11, row by row, is D10: R0020 and C0020 of S.05.02.01, whose Country
            ' and Currency match the sheet's DE and EUR. In S.02.01, R0040/C0010 lands in C6 and
            ' R0070/C0020 in D7; numbers come back as Double.
            Assert.Equal({Nothing, Nothing, Nothing, Nothing, 301.0, Nothing, Nothing, Nothing, Nothing}, Cells("S.05.02", "C9:E11"))
            Assert.Equal({"Reported", "Reported"}, Cells("Index", "D2:D3"))
        Finally
            ' The import overwrote General data and both tables, so both are put back for later
            ' tests.
            RestoreGeneralData()
            Fill()
        End Try
    End Sub

    <Fact>
    Public Sub ImportStopsAtATableTheTemplateLacks()
        Fill()
        ' The facts come in the order S.02.01.01, S.99.01.01, S.05.02.01: the first is written (C5
        ' becomes 5), the unknown table stops the import with a message, and S.05.02 keeps Fill's
        ' 1200.
        Dim xbrl = Instance("Unknown.xbrl", Lei, "2024-12-31", New String() {"S.02.01.01", "R0010", "C0010", "5"},
                            New String() {"S.99.01.01", "R0010", "C0010", "6"}, New String() {"S.05.02.01", "R0010", "C0010", "7", "Country=DE", "Currency=EUR"})
        Try
            Dialogs.Answer(Dialogs.ChooseFile(xbrl), Dialogs.Click("OK"))
            addIn.Ribbon.LoadXBRLFile.PerformClick()

            Assert.EndsWith("Could not find S.99.01.01 in this file. Please contact DorneLor for support.", Dialogs.Said())
            Assert.Equal(5.0, t.Sheets("S.02.01").Range("C5").Value)
            Assert.Equal(1200.0, t.Sheets("S.05.02").Range("C9").Value)
        Finally
            RestoreGeneralData()
            Fill()
        End Try
    End Sub

    <Fact>
    Public Sub SignInAsksForTheAccountWhenNoneIsStored()
        Fill()
        SaveSetting("PPTools", "Creds", "Username", "")
        SaveSetting("PPTools", "Creds", "Password", "")
        Try
            ' With no stored account the Login form is shown; the answer fills its boxes and
            ' presses OK, then Show ends the conversion without saving an xbrl.
            Dialogs.Answer(Sub(f)
                               Dim login = CType(f, Login)
                               login.UsernameBox.Text = AddIn.User
                               login.PasswordBox.Text = AddIn.Password
                               login.OKButton.PerformClick()
                           End Sub, Dialogs.Click("Show"))
            File.Delete(Path.Combine(addIn.Folder, "Template.htm"))
            RunTask(addIn.Ribbon.XBRLConversion, Path.Combine(addIn.Folder, "Template.htm"))

            Assert.Equal("Login" & vbLf & "Save XBRL File", Dialogs.Said())
            ' The account typed into the form is what gets stored.
            Assert.Equal({AddIn.User, AddIn.Password}, {GetSetting("PPTools", "Creds", "Username"), GetSetting("PPTools", "Creds", "Password")})
        Finally
            ' Puts the fixture's account back for later tests.
            addIn.SignIn()
        End Try
    End Sub

    <Fact>
    Public Sub ARefusedPasswordClearsTheStoredAccount()
        ' Only the password is wrong, yet after the refused sign-in both stored settings are
        ' expected to be empty, the user name too.
        SaveSetting("PPTools", "Creds", "Password", "wrong")
        Try
            Dialogs.Answer(Dialogs.Click("OK"))
            RunTask(addIn.Ribbon.XBRLConversion)

            Assert.Equal("Username/password error: Username or password not accepted", Dialogs.Said())
            Assert.Equal({"", ""}, {GetSetting("PPTools", "Creds", "Username"), GetSetting("PPTools", "Creds", "Password")})
        Finally
            addIn.SignIn()
        End Try
    End Sub

    <Fact>
    Public Sub WorkflowUploadStoresInstanceAndReportAndListsTheStatus()
        Fill()
        Dim portal = Directory.CreateDirectory(Path.Combine(addIn.Folder, "portal")).FullName
        ' GetSetting's third argument is its default, so an unset value reads as "" and is written
        ' back as "".
        Dim was = {GetSetting("PPTools", "ProxySettings", "useWorkflow", ""), GetSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", "")}
        SaveSetting("PPTools", "ProxySettings", "useWorkflow", "1")
        SaveSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", portal)
        Dim folder = Path.Combine(portal, "XBRL", Lei & ".QRS.2024-12-31")
        Try
            For upload = 1 To 2
                Dialogs.Answer(Dialogs.Click("Save"))
                RunTask(addIn.Ribbon.XBRLConversion, Path.Combine(addIn.Folder, "Template.htm"))
                ' One xbrl after the first upload and two after the second: an upload adds a file
                ' under a new id instead of replacing the earlier one.
                Assert.Equal(upload, Directory.GetFiles(folder).Count(Function(f) f.EndsWith(".xbrl")))
            Next
        Finally
            SaveSetting("PPTools", "ProxySettings", "useWorkflow", was(0))
            SaveSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", was(1))
        End Try

        ' Sorted so the ids can be compared with the status entries whatever order the folder and
        ' the status file list them in.
        Dim ids = Directory.GetFiles(folder).Where(Function(f) f.EndsWith(".xbrl")).Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(i) i).ToList()
        Assert.All(ids, Sub(id) Assert.Contains(">1500.5</span>", File.ReadAllText(Path.Combine(folder, id & ".xbrl.html"))))
        Assert.Contains(">1500.5<", File.ReadAllText(Path.Combine(folder, ids(0) & ".xbrl")))
        ' The status file, named like its folder, holds one status element per upload; element
        ' names and values are checked as written.
        Dim statuses = XDocument.Load(Path.Combine(folder, Lei & ".QRS.2024-12-31.xml")).Root.Elements("status").ToList()
        Assert.Equal(ids, statuses.Select(Function(s) s.Element("xbrlid").Value).OrderBy(Function(i) i))
        Assert.All(statuses, Sub(s) Assert.Equal({"timestamp", "omschrijving", "gebruiker", "xbrlid"}, s.Elements().Select(Function(e) e.Name.LocalName)))
        Assert.All(statuses, Sub(s) Assert.Equal("Geupload - Valide", s.Element("omschrijving").Value))
        Assert.All(statuses, Sub(s) Assert.Equal(Environment.GetEnvironmentVariable("USERNAME"), s.Element("gebruiker").Value))
        ' Minute precision drops the seconds, so the stored time is never later than Now; the ten
        ' minutes allow for a slow run.
        Assert.All(statuses, Sub(s) Assert.InRange(Date.ParseExact(s.Element("timestamp").Value, "yyyy-MM-dd HH:mm", Nothing), Now.AddMinutes(-10), Now))
    End Sub
    ''' <summary>Imports xbrl into wb, which is activated first, and closes wb after check.</summary>
    Private Sub ImportInto(wb As Excel.Workbook, xbrl As String, check As Action, ParamArray more() As Action(Of Form))
        ' The file choice is answered first, then any extra answers in order; the Finally closes
        ' wb without saving and reactivates the template, so a failed check does not leave the
        ' extra workbook active.
        Try
            wb.Activate()
            Dialogs.Answer({Dialogs.ChooseFile(xbrl)}.Concat(more).ToArray())
            addIn.Ribbon.LoadXBRLFile.PerformClick()
            check()
        Finally
            wb.Close(False)
            t.Activate()
        End Try
    End Sub

    <Fact>
    Public Sub ImportGoesIntoTheActiveWorkbookAndSearchesAllItsSheets()
        ' A DNB template, whose tags stay in sight after an import; placing its Table block keeps
        ' that sheet, to be looked at first by the next search.
        Dim first = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "First.xlsx"), Sub(x) x.Worksheet("General data").Cell("D20").SetValue("DNB 1.0")))
        ' The answer is queued before the click because the import ends within it.
        Dialogs.Answer(Dialogs.ChooseFile(Instance("First.xbrl", Lei, "2024-12-31", New String() {"S.05.02.01", "R0010", "C0010", "1300", "Country=DE", "Currency=EUR"})))
        addIn.Ribbon.LoadXBRLFile.PerformClick()
        ' Another template, whose first sheet is S.02.01.
        Dim wb = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "Second.xlsx"), Sub(x) x.Worksheet("S.02.01").Position = 1))
        ' The S.05.02.01 fact comes first, so the next search starts with the sheet kept from
        ' First; the import must still write into wb, the active workbook, and leave First's 1300.
        Dim second = Instance("Second.xbrl", Lei, "2024-12-31", New String() {"S.05.02.01", "R0010", "C0010", "1400", "Country=DE", "Currency=EUR"},
                              New String() {"S.02.01.01", "R0010", "C0010", "9"})
        ImportInto(wb, second, Sub()
                                   Assert.Equal("Open the XBRL file", Dialogs.Said())
                                   Assert.Equal(New Object() {1400.0, 9.0}, New Object() {wb.Sheets("S.05.02").Range("C9").Value, wb.Sheets("S.02.01").Range("C5").Value})
                                   Assert.Equal(1300.0, first.Sheets("S.05.02").Range("C9").Value)
                               End Sub)
        first.Close(False)
    End Sub

    <Fact>
    Public Sub ImportPlacesDimensionsOnlyInATableBlock()
        ' S.08.01.01 holds DE and EUR; Other is no label of its block. S.07.01 and S.09.01.01 have
        ' no Table block.
        Dim wb = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "Dims.xlsx"),
                            Sub(x)
                                Templates.Put(Templates.DimensionSheet(x, "S.08.01.01", "S.08.01.01", "Country", "Currency"), "C3", "DE", "C4", "EUR")
                                Templates.DimensionSheet(x, "S.07.01", "S.07.01.01")
                                Templates.DimensionSheet(x, "S.09.01.01", "S.09.01.01")
                            End Sub))
        ' The S.08.01.01 fact matches the block's DE and EUR and goes to C9 (R0010, C0010); the
        ' S.07.01.01 fact stops the import with a message.
        Dim xbrl = Instance("Dims.xbrl", Lei, "2024-12-31", New String() {"S.08.01.01", "R0010", "C0010", "42", "Country=DE", "Currency=EUR", "Other=DE"},
                            New String() {"S.07.01.01", "R0010", "C0010", "7", "Country=DE"})
        Dim notFound = "Open the XBRL file" & vbLf & "DorneLor Conversion Tools: Could not find {0} in this file. Please contact DorneLor for support."
        ImportInto(wb, xbrl, Sub()
                                 Assert.Equal(String.Format(notFound, "S.07.01.01"), Dialogs.Said())
                                 ' No value differs from the block's, so no copy of the sheet is made.
                                 Assert.Equal(42.0, wb.Sheets("S.08.01.01").Range("C9").Value)
                                 Assert.Equal(7, wb.Sheets.Count)

                                 ' A second import inside the check, while wb is still open; its
                                 ' OK closes the message for S.09.01.01, while the OK passed to
                                 ' ImportInto closed the one for S.07.01.01.
                                 Dialogs.Answer(Dialogs.ChooseFile(Instance("Dims2.xbrl", Lei, "2024-12-31", New String() {"S.09.01.01", "R0010", "C0010", "9", "Country=DE"})), Dialogs.Click("OK"))
                                 addIn.Ribbon.LoadXBRLFile.PerformClick()
                                 Assert.Equal(String.Format(notFound, "S.09.01.01"), Dialogs.Said())
                             End Sub, Dialogs.Click("OK"))
    End Sub

    <Fact>
    Public Sub ImportOfACrdivFileWritesHierarchyLevelsAndCopiesSheetsOnAConflict()
        ' Table names ending in .1 or .3 give level 1 or 3 of the list named Levels, which the
        ' blocks' first value cell offers; C.01 and C.03 already hold another level. C.02 is the
        ' first sheet.
        Dim wb = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "Crdiv.xlsx"),
                            Sub(x)
                                x.Worksheet("General data").Cell("D20").SetValue("CRDIV 3.0")
                                Templates.Put(x.Worksheets.Add("Hierarchies"), "A1", "L1", "A2", "L2", "A3", "L3")
                                x.NamedRanges.Add("Levels", x.Worksheet("Hierarchies").Range("A1:A3"))
                                For Each s In {"C.01", "C.02", "C.03"}
                                    ' C.01's table is named C.01, the others C.02.01 and C.03.01;
                                    ' each block labels Level in C3 and Country in C4.
                                    Dim ws = Templates.DimensionSheet(x, s, If(s = "C.01", s, s & ".01"), "Level", "Country")
                                    ws.Cell("C3").SetDataValidation().List("Levels")
                                Next
                                x.Worksheet("C.01").Cell("C3").SetValue("L2")
                                x.Worksheet("C.03").Cell("C3").SetValue("L3")
                                x.Worksheet("C.02").Position = 1
                            End Sub))
        Dim xbrl = Instance("Crdiv.xbrl", Lei, "2024-12-31", New String() {"C.01.3", "R0010", "C0010", "1", "Country=DE"},
                            New String() {"C.02.01.3", "R0010", "C0010", "2", "Country=DE"}, New String() {"C.03.01.1", "R0010", "C0010", "3", "Country=DE"})
        ImportInto(wb, xbrl, Sub()
                                 Assert.Equal("Open the XBRL file", Dialogs.Said())
                                 ' The level, the country and the fact's cell C9 of one sheet.
                                 Dim block = Function(s As String) CType(wb.Sheets(s).Range("C3:C4").Value, Object(,)).Cast(Of Object)().Concat({wb.Sheets(s).Range("C9").Value})
                                 Assert.Equal(New Object() {"L2", Nothing, Nothing}, block("C.01"))
                                 ' C.01 already held L2, so the fact goes to a copy named C.01 (2)
                                 ' with L1, DE and 1, while C.01 is left as it was.
                                 Assert.Equal(New Object() {"L1", "DE", 1.0}, block("C.01 (2)"))
                                 ' C.02 held no level, so it is filled in place with L3, DE and 2.
                                 Assert.Equal(New Object() {"L3", "DE", 2.0}, block("C.02"))
                                 Assert.Equal(New Object() {"L3", Nothing, Nothing}, block("C.03"))
                                 ' C.03 held L3 while its fact asks for L1, so a copy C.03 (2)
                                 ' receives it.
                                 Assert.Equal(New Object() {"L1", "DE", 3.0}, block("C.03 (2)"))
                             End Sub)
    End Sub
End Class
