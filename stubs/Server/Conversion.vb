' Stand-in for the vendor's XBRL API conversion (/api/conversion/convert): reads a tagged template
' workbook with ClosedXML and writes an XBRL 2.1 instance from its General data names and tables.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports ClosedXML.Excel

Module Conversion
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Function Run(xlsx As Byte()) As Outcome
        Try
            Return Xbrl.ForInstance(ToInstance(xlsx), False)
        Catch ex As Exception
            Dim failed = Xbrl.ForInstance("", False)
            failed.Errors = "The workbook could not be converted: " & ex.Message.Replace(vbCr, " ").Replace(vbLf, " ") & vbCrLf
            Return failed
        End Try
    End Function

    Public Function ToInstance(xlsx As Byte()) As String
        Using wb As New XLWorkbook(New MemoryStream(xlsx))
            Dim identifier = Txt(Named(wb, "PP_Identifier"))
            Dim currency = Txt(Named(wb, "PP_Currency"))
            Dim taxonomy = Txt(Named(wb, "PP_Taxonomy"))
            Dim moduleName = Txt(Named(wb, "PP_Module"))
            Dim period = DateText(Value(Named(wb, "PP_Period_end_date")))
            ' PP_Module holds a display name from the Modules range; its code sits one column right.
            Dim code = moduleName
            Dim modules = NamedRange(wb, "Modules")
            If modules IsNot Nothing Then
                For Each c In modules.Cells()
                    If Txt(c) = moduleName AndAlso Txt(c.CellRight()) <> "" Then code = Txt(c.CellRight()) : Exit For
                Next
            End If
            Dim href = "http://xbrl.example.com/taxonomy/" & taxonomy.Trim().ToLowerInvariant().Replace(" ", "/") &
                       "/mod/" & code.Trim().ToLowerInvariant().Replace(" ", "_") & ".xsd"

            Dim root As New XElement(X + "xbrl",
                New XAttribute(XNamespace.Xmlns + "xbrli", X), New XAttribute(XNamespace.Xmlns + "link", L),
                New XAttribute(XNamespace.Xmlns + "xlink", XL), New XAttribute(XNamespace.Xmlns + "xbrldi", DI),
                New XAttribute(XNamespace.Xmlns + "iso4217", "http://www.xbrl.org/2003/iso4217"),
                New XAttribute(XNamespace.Xmlns + "find", FI), New XAttribute(XNamespace.Xmlns + "tab", T),
                New XElement(L + "schemaRef", New XAttribute(XL + "type", "simple"), New XAttribute(XL + "href", href)))
            Dim contexts As New Dictionary(Of String, String)
            Dim newContext = Function(members As List(Of XElement)) As String
                                 Dim key = String.Join("|", members.Select(Function(m) m.ToString()))
                                 If contexts.ContainsKey(key) Then Return contexts(key)
                                 Dim id = "c" & contexts.Count
                                 contexts(key) = id
                                 root.Add(New XElement(X + "context", New XAttribute("id", id),
                                     New XElement(X + "entity", New XElement(X + "identifier", New XAttribute("scheme", "http://standards.iso.org/iso/17442"), identifier)),
                                     New XElement(X + "period", If(period = "", Nothing, New XElement(X + "instant", period))),
                                     If(members.Count = 0, Nothing, New XElement(X + "scenario", members))))
                                 Return id
                             End Function
            Dim baseContext = newContext(New List(Of XElement))
            root.Add(New XElement(X + "unit", New XAttribute("id", "u" & currency), New XElement(X + "measure", "iso4217:" & currency)),
                     New XElement(X + "unit", New XAttribute("id", "pure"), New XElement(X + "measure", "xbrli:pure")))
            Dim indicators As New XElement(FI + "fIndicators")
            root.Add(indicators)

            For Each ws In wb.Worksheets
                For Each table In FindTables(ws)
                    Dim existing = indicators.Elements().FirstOrDefault(Function(i) i.Value = table.Name)
                    If existing Is Nothing Then
                        existing = New XElement(FI + "filingIndicator", New XAttribute("contextRef", baseContext), New XAttribute(FI + "filed", "false"), table.Name)
                        indicators.Add(existing)
                    End If
                    For Each cell In table.Cells
                        Dim members As New List(Of XElement) From {
                            Member("Table", XmlConvert.EncodeLocalName(table.Name)), Member("Row", cell.Row), Member("Column", cell.Column)}
                        For Each d In table.Dims
                            members.Add(New XElement(DI + "typedMember", New XAttribute("dimension", "tab:" & XmlConvert.EncodeLocalName(d.Key)), New XElement(T + "value", d.Value)))
                        Next
                        Dim fact As New XElement(T + cell.Column, New XAttribute("contextRef", newContext(members)))
                        Dim v = Value(cell.Cell)
                        If TypeOf v Is Double Then
                            Dim pure = cell.Cell.Style.NumberFormat.Format.Contains("%") OrElse cell.Cell.Style.NumberFormat.NumberFormatId = 9 OrElse cell.Cell.Style.NumberFormat.NumberFormatId = 10
                            fact.Add(New XAttribute("unitRef", If(pure, "pure", "u" & currency)), New XAttribute("decimals", If(pure, "4", "2")), CDbl(v).ToString("R", Inv))
                        ElseIf TypeOf v Is DateTime Then
                            fact.Add(CDate(v).ToString("yyyy-MM-dd"))
                        ElseIf TypeOf v Is Boolean Then
                            fact.Add(If(CBool(v), "true", "false"))
                        Else
                            fact.Add(Convert.ToString(v, Inv))
                        End If
                        root.Add(fact)
                        existing.SetAttributeValue(FI + "filed", Nothing)
                    Next
                Next
            Next

            ' Contexts were appended as they arose; XBRL wants them (and the units) before the facts.
            Dim ordered = root.Elements().OrderBy(Function(e) If(e.Name = L + "schemaRef", 0, If(e.Name = X + "context", 1, If(e.Name = X + "unit", 2, 3)))).ToList()
            root.ReplaceNodes(ordered)
            Using ms As New MemoryStream
                Using w = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
                    root.Save(w)
                End Using
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Using
    End Function

    Private Function Member(dimension As String, value As String) As XElement
        Return New XElement(DI + "explicitMember", New XAttribute("dimension", "tab:" & dimension), "tab:" & value)
    End Function

    Private Class TableCell
        Public Row, Column As String ' XML-encoded header codes, or "_n" for position n without a code
        Public Cell As IXLCell
    End Class

    Private Class Table
        Public Name As String
        Public Dims As New List(Of KeyValuePair(Of String, String))
        Public Cells As New List(Of TableCell)
    End Class

    ' The add-in's markers: "/Name Rows{c}" on the column-code row (c: the row-code column) with the
    ' first value column "{v}" in the cell right of it, "//Name Columns{e}" on the last row (e: the
    ' last value column); an optional block "/Name Table label{l}" .. "//Name Table value{v}" (or
    ' "/Name Table{l}" .. "//Name Table{v}") lists dimension labels in column l, values in column v.
    ' "!" may stand for "/".
    Private Function FindTables(ws As IXLWorksheet) As List(Of Table)
        Dim tables As New List(Of Table)
        Dim tags = ws.CellsUsed().Select(Function(c) New With {.Cell = c, .Text = Txt(c)}).Where(Function(t) t.Text.Length > 2 AndAlso (t.Text(0) = "/"c OrElse t.Text(0) = "!"c) AndAlso t.Text.Contains("{")).ToList()
        For Each open In tags.Where(Function(t) t.Text(1) <> t.Text(0) AndAlso t.Text.Contains(" Rows"))
            Dim d = open.Text(0)
            Dim name = open.Text.Substring(1, open.Text.IndexOf(" Rows") - 1)
            Dim close = tags.FirstOrDefault(Function(t) t.Text.StartsWith(d & d & name) AndAlso t.Text.Contains(" Columns") AndAlso t.Cell.Address.RowNumber >= open.Cell.Address.RowNumber)
            If close Is Nothing Then Continue For
            Dim table As New Table With {.Name = name}
            Dim row = open.Cell.Address.RowNumber
            Dim codeCol = Brace(open.Text), firstCol = Brace(Txt(open.Cell.CellRight())), lastCol = Brace(close.Text)
            Dim lastRow = If(Txt(ws.Cell(close.Cell.Address.RowNumber, codeCol)) = "", close.Cell.Address.RowNumber - 1, close.Cell.Address.RowNumber)
            Dim hasCodes = codeCol <> firstCol
            Dim firstRow = row + 1
            If hasCodes Then
                firstRow = row
                Do While (Txt(ws.Cell(firstRow, codeCol)) = "" OrElse Not IsCode(Txt(ws.Cell(firstRow, codeCol)))) AndAlso firstRow <= lastRow - 1
                    firstRow += 1
                Loop
            End If
            Do While Txt(ws.Cell(row, firstCol)) = "" AndAlso firstCol < lastCol - 1
                firstCol += 1
            Loop

            Dim labelTag = tags.Where(Function(t) t.Text.StartsWith(d & name) AndAlso t.Text.Contains(" Table") AndAlso Not t.Text.Contains(" Table value")).
                OrderBy(Function(t) If(t.Text.Contains(" Table label"), 0, 1)).FirstOrDefault()
            Dim valueTag = tags.Where(Function(t) t.Text.StartsWith(d & d & name) AndAlso t.Text.Contains(" Table") AndAlso Not t.Text.Contains(" Table label")).
                OrderBy(Function(t) If(t.Text.Contains(" Table value"), 0, 1)).FirstOrDefault()
            If labelTag IsNot Nothing AndAlso valueTag IsNot Nothing Then
                For r = labelTag.Cell.Address.RowNumber To valueTag.Cell.Address.RowNumber
                    If Txt(ws.Cell(r, Brace(labelTag.Text))) <> "" Then
                        table.Dims.Add(New KeyValuePair(Of String, String)(Txt(ws.Cell(r, Brace(labelTag.Text))), Txt(ws.Cell(r, Brace(valueTag.Text)))))
                    End If
                Next
            End If

            For r = firstRow To lastRow
                Dim rowCode = If(hasCodes, Txt(ws.Cell(r, codeCol)), "")
                If hasCodes AndAlso rowCode = "" Then Continue For
                For c = firstCol To lastCol
                    Dim v = Value(ws.Cell(r, c))
                    If v Is Nothing OrElse Convert.ToString(v, Inv) = "" Then Continue For
                    Dim colCode = Txt(ws.Cell(row, c))
                    table.Cells.Add(New TableCell With {.Cell = ws.Cell(r, c),
                        .Row = If(rowCode = "", "_" & (r - firstRow + 1), XmlConvert.EncodeLocalName(rowCode)),
                        .Column = If(colCode = "", "_" & (c - firstCol + 1), XmlConvert.EncodeLocalName(colCode))})
                Next
            Next
            tables.Add(table)
        Next
        Return tables
    End Function

    ' A row code such as R0010 is numeric once its letters ER, EC, R, C, Z, X, Y are removed.
    Private Function IsCode(s As String) As Boolean
        For Each letters In {"ER", "EC", "R", "C", "Z", "X", "Y"}
            s = s.Replace(letters, "")
        Next
        Return Double.TryParse(s, NumberStyles.Any, Inv, Nothing)
    End Function

    Private Function Brace(s As String) As Integer
        Return Integer.Parse(s.Split("{"c)(1).Split("}"c)(0).Trim(), Inv)
    End Function

    Private Function NamedRange(wb As XLWorkbook, name As String) As IXLRange
        Dim found = wb.NamedRanges.FirstOrDefault(Function(n) n.Name = name)
        If found Is Nothing Then found = wb.Worksheets.SelectMany(Function(s) s.NamedRanges).FirstOrDefault(Function(n) n.Name = name)
        Return found?.Ranges.FirstOrDefault()
    End Function

    Private Function Named(wb As XLWorkbook, name As String) As IXLCell
        Return NamedRange(wb, name)?.FirstCell()
    End Function

    ' A cell's value: the cached result for a formula (as saved by Excel), else the stored value.
    Private Function Value(c As IXLCell) As Object
        If c Is Nothing Then Return Nothing
        If c.HasFormula AndAlso c.CachedValue IsNot Nothing Then Return c.CachedValue
        Try
            Return c.Value
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Txt(c As IXLCell) As String
        Return Convert.ToString(Value(c), Inv).Trim()
    End Function

    Private Function DateText(v As Object) As String
        Dim d As DateTime
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd")
        If TypeOf v Is Double Then Return DateTime.FromOADate(CDbl(v)).ToString("yyyy-MM-dd")
        If DateTime.TryParse(Convert.ToString(v, Inv), Inv, DateTimeStyles.None, d) Then Return d.ToString("yyyy-MM-dd")
        Return Convert.ToString(v, Inv).Trim()
    End Function
End Module
