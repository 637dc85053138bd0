' Stand-in for the vendor's XBRL API processing: the few instance checks behind /errors, and the
' reports behind /report (an XHTML page, or with ?json=true the tables the add-in fills).
Imports System.Globalization
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Xml
Imports System.Xml.Linq

Public Class Outcome
    Public Instance As String
    Public Errors As String
    Public Report As String
End Class

Module Xbrl
    Public ReadOnly X As XNamespace = "http://www.xbrl.org/2003/instance"
    Public ReadOnly L As XNamespace = "http://www.xbrl.org/2003/linkbase"
    Public ReadOnly XL As XNamespace = "http://www.w3.org/1999/xlink"
    Public ReadOnly DI As XNamespace = "http://xbrl.org/2006/xbrldi"
    Public ReadOnly FI As XNamespace = "http://www.eurofiling.info/xbrl/ext/filing-indicators"
    ' The stand-in's own convention: explicit members Table, Row and Column name a fact's cell, and
    ' typed members in this namespace carry the table's Table-block dimensions.
    Public ReadOnly T As XNamespace = "http://xbrl.example.com/stub/table"
    Private ReadOnly H As XNamespace = "http://www.w3.org/1999/xhtml"

    Public Function ForInstance(instance As String, json As Boolean) As Outcome
        Dim doc As XDocument = Nothing
        Dim errors As New List(Of String)
        Try
            doc = XDocument.Parse(instance)
            Check(doc, errors)
        Catch ex As XmlException
            errors.Add("The instance is not well-formed XML: " & ex.Message.Replace(vbCr, " ").Replace(vbLf, " "))
        End Try
        ' Every line ends in CRLF: the add-in's error sheet drops whatever follows the last break.
        Return New Outcome With {.Instance = instance, .Errors = String.Concat(errors.Select(Function(e) e & vbCrLf)),
                                 .Report = If(json, JsonReport(doc), XhtmlReport(doc))}
    End Function

    Private Sub Check(doc As XDocument, errors As List(Of String))
        If Not doc.Descendants(L + "schemaRef").Any() Then errors.Add("The instance has no link:schemaRef.")
        Dim contexts = doc.Descendants(X + "context").ToList()
        If contexts.Count = 0 Then errors.Add("The instance has no context, so no entity identifier or period.")
        For Each c In contexts
            If Not c.Descendants(X + "identifier").Any(Function(i) i.Value.Trim() <> "") Then errors.Add("Context '" & Id(c) & "' has no entity identifier.")
            If Not c.Elements(X + "period").Elements().Any() Then errors.Add("Context '" & Id(c) & "' has no period.")
        Next
        Dim contextIds = contexts.Select(Function(c) Id(c)).ToList()
        Dim unitIds = doc.Descendants(X + "unit").Select(Function(u) Id(u)).ToList()
        For Each f In Facts(doc)
            Dim ctx = CStr(f.Attribute("contextRef"))
            Dim unit = CStr(f.Attribute("unitRef"))
            Dim tail = "|||name:'" & QName(f) & "' contextRef:'" & ctx & "'|||@contextRef"
            If Not contextIds.Contains(ctx) Then errors.Add("Fact " & QName(f) & " refers to context '" & ctx & "', which does not exist." & tail)
            If unit Is Nothing Then Continue For
            If Not unitIds.Contains(unit) Then errors.Add("Fact " & QName(f) & " refers to unit '" & unit & "', which does not exist." & tail)
            If CStr(f.Attribute(XNamespace.Get("http://www.w3.org/2001/XMLSchema-instance") + "nil")) <> "true" AndAlso
               Not Decimal.TryParse(f.Value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, Nothing) Then
                errors.Add("Value '" & f.Value & "' of numeric fact " & QName(f) & " is not a number." & tail)
            End If
        Next
    End Sub

    Private Function Facts(doc As XDocument) As IEnumerable(Of XElement)
        Return doc.Descendants().Where(Function(e) e.Attribute("contextRef") IsNot Nothing)
    End Function

    Private Function Id(e As XElement) As String
        Return CStr(e.Attribute("id"))
    End Function

    Private Function QName(e As XElement) As String
        Dim p = e.GetPrefixOfNamespace(e.Name.Namespace)
        Return If(String.IsNullOrEmpty(p), "", p & ":") & e.Name.LocalName
    End Function

    Private Function Resolve(e As XElement, qname As String) As XName
        Dim i = qname.IndexOf(":"c)
        Dim ns = If(i < 0, e.GetDefaultNamespace(), e.GetNamespaceOfPrefix(qname.Substring(0, i)))
        Return If(ns, XNamespace.None) + qname.Substring(i + 1)
    End Function

    ' One rendered table: its name, its Table-block dimensions and its cells.
    Private Class Tbl
        Public Name, Key As String
        Public Dims As List(Of Dictionary(Of String, Object))
        Public Items As New List(Of Dictionary(Of String, Object))
        Public Rows As New List(Of String), Cols As New List(Of String)
    End Class

    ' Groups the facts into tables: own instances by their Table/Row/Column members, others as one
    ' table named after the schemaRef with a row per context and a column per concept.
    Private Function Tables(doc As XDocument) As List(Of Tbl)
        Dim result As New List(Of Tbl)
        If doc Is Nothing Then Return result
        Dim href = CStr(doc.Descendants(L + "schemaRef").FirstOrDefault()?.Attribute(XL + "href"))
        Dim contexts = doc.Descendants(X + "context").GroupBy(Function(c) Id(c)).ToDictionary(Function(g) g.Key, Function(g) g.First())
        For Each f In Facts(doc).Where(Function(e) e.Name.Namespace <> FI)
            Dim ctxId = CStr(f.Attribute("contextRef"))
            Dim members As New Dictionary(Of String, String)
            Dim dims As New List(Of Dictionary(Of String, Object))
            Dim other As New List(Of String)
            Dim ctx As XElement = Nothing
            If contexts.TryGetValue(ctxId, ctx) Then
                For Each m In ctx.Descendants().Where(Function(e) e.Name = DI + "explicitMember" OrElse e.Name = DI + "typedMember")
                    Dim dimension = Resolve(m, CStr(m.Attribute("dimension")))
                    Dim value = If(m.Name = DI + "explicitMember", Resolve(m, m.Value.Trim()).LocalName, m.Value)
                    If dimension.Namespace = T AndAlso m.Name = DI + "explicitMember" Then
                        members(dimension.LocalName) = value
                    ElseIf dimension.Namespace = T Then
                        Dim label = XmlConvert.DecodeName(dimension.LocalName)
                        dims.Add(New Dictionary(Of String, Object) From {{"name", label}, {"label", label}, {"value", value}})
                    Else
                        other.Add(dimension.LocalName & "=" & value)
                    End If
                Next
            End If
            Dim name = If(members.ContainsKey("Table"), XmlConvert.DecodeName(members("Table")), If(href Is Nothing, "instance", Path.GetFileNameWithoutExtension(href)))
            Dim key = name & vbLf & String.Join(vbLf, dims.Select(Function(d) d("label") & "=" & d("value")))
            Dim tb = result.FirstOrDefault(Function(x) x.Key = key)
            If tb Is Nothing Then
                tb = New Tbl With {.Name = name, .Key = key, .Dims = If(dims.Count > 0, dims, Nothing)}
                result.Add(tb)
            End If
            Dim row = Header(If(members.ContainsKey("Row"), members("Row"), ctxId), tb.Rows)
            Dim col = Header(If(members.ContainsKey("Column"), members("Column"), f.Name.LocalName), tb.Cols)
            tb.Items.Add(New Dictionary(Of String, Object) From {
                {"rowHeader", row.Item1}, {"rowId", row.Item2}, {"columnHeader", col.Item1}, {"columnId", col.Item2},
                {"value", f.Value}, {"concept", QName(f)}, {"context", ctxId}, {"dimensionname", String.Join(",", other)}})
        Next
        Return result
    End Function

    ' A member "_n" stands for a cell without a header code at position n; any other member is the
    ' (XML-encoded) code, numbered by first appearance.
    Private Function Header(member As String, seen As List(Of String)) As Tuple(Of String, Long)
        Dim n As Long
        If member.StartsWith("_") AndAlso Long.TryParse(member.Substring(1), n) Then Return Tuple.Create("", n)
        If Not seen.Contains(member) Then seen.Add(member)
        Return Tuple.Create(XmlConvert.DecodeName(member), CLng(seen.IndexOf(member) + 1))
    End Function

    Private Function JsonReport(doc As XDocument) As String
        Dim data As New Dictionary(Of String, Object)
        Dim tabs = Tables(doc)
        data("entryPoint") = If(doc Is Nothing, Nothing, CStr(doc.Descendants(L + "schemaRef").FirstOrDefault()?.Attribute(XL + "href")))
        data("tables") = tabs.Select(Function(tb) New Dictionary(Of String, Object) From {{"tableName", tb.Name}, {"dimensions", tb.Dims}, {"items", tb.Items}}).ToList()
        If doc IsNot Nothing Then
            data("entityId") = doc.Descendants(X + "identifier").FirstOrDefault()?.Value
            data("refPeriod") = doc.Descendants(X + "instant").FirstOrDefault()?.Value
            data("baseCurrency") = doc.Descendants(X + "measure").FirstOrDefault(Function(m) m.Value.StartsWith("iso4217:"))?.Value
            data("filingIndicators") = doc.Descendants(FI + "filingIndicator").Select(Function(i) New Dictionary(Of String, Object) From {
                {"templateId", i.Value}, {"reported", If(CStr(i.Attribute(FI + "filed")) = "false", "false", "true")}}).ToList()
        End If
        Return New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}.Serialize(data)
    End Function

    ' One grid per table; each fact sits in a td with a class, inside a span whose title is
    ' "name CRLF context CRLF" so the add-in can find it by name and context id.
    Private Function XhtmlReport(doc As XDocument) As String
        Dim body As New XElement(H + "body")
        If doc IsNot Nothing Then
            body.Add(New XElement(H + "p", "Entry point: " & CStr(doc.Descendants(L + "schemaRef").FirstOrDefault()?.Attribute(XL + "href"))),
                     New XElement(H + "p", "Entity: " & doc.Descendants(X + "identifier").FirstOrDefault()?.Value &
                                           ", period: " & doc.Descendants(X + "instant").FirstOrDefault()?.Value))
        End If
        For Each tb In Tables(doc)
            body.Add(New XElement(H + "h2", tb.Name))
            If tb.Dims IsNot Nothing Then body.Add(New XElement(H + "p", String.Join("; ", tb.Dims.Select(Function(d) d("label") & ": " & d("value")))))
            Dim rows = tb.Items.Select(Function(i) Tuple.Create(CStr(i("rowHeader")), CLng(i("rowId")))).Distinct().ToList()
            Dim cols = tb.Items.Select(Function(i) Tuple.Create(CStr(i("columnHeader")), CLng(i("columnId")))).Distinct().ToList()
            Dim grid As New XElement(H + "table", New XAttribute("class", "grid"),
                                     New XElement(H + "tr", New XElement(H + "th", ""), cols.Select(Function(c) New XElement(H + "th", c.Item1))))
            For Each r In rows
                Dim tr As New XElement(H + "tr", New XElement(H + "th", r.Item1))
                For Each c In cols
                    Dim item = tb.Items.FirstOrDefault(Function(i) CStr(i("rowHeader")) = r.Item1 AndAlso CLng(i("rowId")) = r.Item2 AndAlso
                                                                   CStr(i("columnHeader")) = c.Item1 AndAlso CLng(i("columnId")) = c.Item2)
                    If item Is Nothing Then
                        tr.Add(New XElement(H + "td", New XAttribute("class", "empty"), ""))
                    Else
                        tr.Add(New XElement(H + "td", New XAttribute("class", "fact"),
                                            New XElement(H + "span", New XAttribute("title", item("concept") & vbCrLf & item("context") & vbCrLf), item("value"))))
                    End If
                Next
                grid.Add(tr)
            Next
            body.Add(grid)
        Next
        Dim html As New XElement(H + "html", New XElement(H + "head", New XElement(H + "title", "XBRL report"),
            New XElement(H + "style", "td,th{border:1px solid #999;padding:2px 6px} .enumerror{background:#f88}")), body)
        Return html.ToString()
    End Function
End Module
