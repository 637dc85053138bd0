' Places a list of facts, each with row and column headers, ids and a text value, into an Excel
' table described by a TableRange, and builds an XPath namespace manager from an XML document.
' AddFactstoTable first grows the table so that headers carrying several ids get extra rows or
' columns. It then reads the header cells back into arrays, maps every fact to a row and column
' index, and writes all values in one block. Its TableRange argument is resized in place, so
' callers see the enlarged rowRange, columnRange and valueRange. Facts that cannot be placed are
' appended as text to referenceList.
Imports System.Xml
Imports Newtonsoft.JSON
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Windows.Forms

Partial Module API_Functions

    ''' <summary>
    ''' rowRange may be Nothing, and then a fact's rowId is used directly as its 1-based row;
    ''' columnRange is always read, so it must be set.
    ''' </summary>
    Public Sub AddFactstoTable(fact As List(Of Fact), tableRange As TableRange)
        Dim rowNames() As String, columnNames() As String, tableData(,) As Object
        Dim rowCount As Long = 0, columnCount As Long = 0, row_i As Long, column_i As Long, columnsToAdd As Long
        Dim newRows As Boolean = False, newColumns As Boolean = False

        For Each fact_i In fact.GroupBy(Function(lam) lam.rowHeader).Select(Function(lam) lam.First).ToList 'Bepalen overeenkomstige (niet-lege) rijen
            Dim factList = fact.FindAll(Function(item) item.rowHeader = fact_i.rowHeader) 'Extra tabelrijen op rijen met meerdere waarden voor eenzelfde rijheader; max(aantal dubbele rijen voor eenzelfde headeritem (te vinden via rowId))
            ' Distinct rowIds minus one is the number of extra rows a header needs; for example,
            ' header "A" with rowIds 3, 4 and 5 needs 2.
            rowCount = Math.Max(rowCount, factList.GroupBy(Function(lam) lam.rowId).Count() - 1)
            If rowCount > 0 And tableRange.rowRange IsNot Nothing Then 'Aanpassen van het aantal rijen om uniforme blokken te bewaren
                ' Rows already labelled with the header count against the need: with 2 needed and
                ' "A" present once in rowRange, 2 - 1 + 1 = 2 rows are added. rowCount carries
                ' over to the next header through Math.Max.
                rowCount = rowCount - tableRange.valueRange.Application.WorksheetFunction.CountIf(tableRange.rowRange, fact_i.rowHeader) + 1 'rowCount > 0 zorgt ervoor dat de rijheader nog niet voorkomt in de tabel
                newRows = True
            End If
        Next

        If rowCount > 0 Then
            ' Without a header column, blank rows go under the table and take the first row's
            ' formats; the sheet is unprotected only for this step.
            If tableRange.rowRange Is Nothing Then
                tableRange.valueRange.Parent.unprotect
                tableRange.valueRange.Rows(tableRange.valueRange.Rows.Count).offset(1, 0).resize(rowCount, 1).entireRow.insert(Excel.XlInsertShiftDirection.xlShiftDown)
                tableRange.valueRange.Rows(1).copy
                tableRange.valueRange.Rows(tableRange.valueRange.Rows.Count).offset(1, 0).resize(rowCount, tableRange.valueRange.Columns.Count).pastespecial(Excel.XlPasteType.xlPasteFormats)
                tableRange.valueRange.Application.CutCopyMode = False
                tableRange.valueRange = tableRange.valueRange.Resize(tableRange.valueRange.Rows.Count + rowCount, tableRange.valueRange.Columns.Count)
                tableRange.valueRange.Parent.protect
            Else
                ' With a header column, AddRows inserts at the table's top-left cell, and both
                ' ranges grow by the same count so they stay aligned.
                AddRows(tableRange.valueRange.Cells(1, 1), rowCount)
                tableRange.rowRange = tableRange.rowRange.resize(tableRange.rowRange.Rows.Count + rowCount, 1)
                tableRange.valueRange = tableRange.valueRange.resize(tableRange.valueRange.Rows.Count + rowCount, tableRange.valueRange.Columns.Count)
            End If
        End If

        Dim columnHeaderFacts = fact.GroupBy(Function(lam) lam.columnHeader).Select(Function(lam) lam.First).ToList
        For Each fact_i In columnHeaderFacts
            Dim factList = fact.FindAll(Function(item) item.columnHeader = fact_i.columnHeader) 'Extra tabelkolommen op kolommen met meerdere waarden voor eenzelfde kolomheader; max(aantal dubbele kolommen voor eenzelfde headeritem (te vinden via columnId))
            ' This loop only decides whether any columns are added and sets newColumns; the
            ' per-header counts come from the next loop.
            columnCount = Math.Max(columnCount, factList.GroupBy(Function(lam) lam.columnId).Count() - 1)
            If columnCount > 0 Then 'Aanpassen van het aantal kolommen om uniforme blokken te behouden.
                columnCount = columnCount - tableRange.valueRange.Application.WorksheetFunction.CountIf(tableRange.columnRange, fact_i.columnHeader) + 1
                newColumns = True
            End If
        Next

        If columnCount > 0 Then
            For Each fact_i In columnHeaderFacts
                Dim factList = fact.FindAll(Function(item) item.columnHeader = fact_i.columnHeader)
                columnsToAdd = factList.GroupBy(Function(lam) lam.columnId).Count() - 1
                ' A header with a single columnId needs no column; AddColumns would insert two.
                If columnsToAdd = 0 Then Continue For

                If GlobalVariables.FileKind = "SII" Then
                    ' Match gives the 1-based position of the header in columnRange, which is used
                    ' as the column of valueRange where new columns go. For "SII" files AddColumns
                    ' receives only the top cell; otherwise Transfer_Data.AddColumn gets the full
                    ' value column and the header cell.
                    AddColumns(tableRange.valueRange(1, tableRange.columnRange.Parent.Application.WorksheetFunction.Match(fact_i.columnHeader, tableRange.columnRange, 0)), columnsToAdd)
                Else
                    Transfer_Data.AddColumn(tableRange.valueRange(1, tableRange.columnRange.Parent.Application.WorksheetFunction.Match(fact_i.columnHeader, tableRange.columnRange, 0)).resize(tableRange.valueRange.Rows.Count, 1), tableRange.columnRange(1, tableRange.columnRange.Parent.Application.WorksheetFunction.Match(fact_i.columnHeader, tableRange.columnRange, 0)), columnsToAdd, "")
                End If

                ' Resizing after each insert keeps later Match lookups inside the grown header
                ' row.
                tableRange.columnRange = tableRange.columnRange.resize(1, tableRange.columnRange.Columns.Count + columnsToAdd)
                tableRange.valueRange = tableRange.valueRange.resize(tableRange.valueRange.Rows.Count, tableRange.valueRange.Columns.Count + columnsToAdd)
            Next
        End If

        If tableRange.rowRange IsNot Nothing Then
            ' Header texts are cached as 0-based arrays so fact placement uses Array.FindIndex
            ' instead of worksheet calls; empty cells become "" so comparisons never meet Nothing.
            ReDim rowNames(tableRange.rowRange.Rows.Count - 1)
            For i As Integer = 0 To tableRange.rowRange.Rows.Count - 1
                rowNames(i) = tableRange.rowRange.Cells(i + 1, 1).value
                If rowNames(i) Is Nothing Then rowNames(i) = ""
            Next
        End If

        ReDim columnNames(tableRange.columnRange.Columns.Count - 1)
        For i As Integer = 0 To tableRange.columnRange.Columns.Count - 1
            columnNames(i) = tableRange.columnRange.Cells(1, i + 1).value
            If columnNames(i) Is Nothing Then columnNames(i) = ""
        Next

        ReDim tableData(tableRange.valueRange.Rows.Count - 1, tableRange.valueRange.Columns.Count - 1)

        For Each item In fact
            row_i = -1
            column_i = -1

            If tableRange.rowRange Is Nothing Then
                row_i = item.rowId - 1
            ElseIf newRows Then
                If fact.FindAll(Function(lam) lam.rowHeader = item.rowHeader).GroupBy(Function(lam) lam.rowId).Count > 1 Then
                    ' A header spread over several rowIds fills consecutive rows from its first
                    ' match: a header at index 4 with rowIds 7 and 8 puts rowId 8 at 4 + (8 - 7) =
                    ' 5.
                    row_i = (Array.FindIndex(rowNames, Function(lam) lam = item.rowHeader)) + (item.rowId - fact.FindAll(Function(lam) lam.rowHeader = item.rowHeader).Min(Function(lam) lam.rowId))
                Else
                    row_i = Array.FindIndex(rowNames, Function(lam) lam = item.rowHeader)
                End If
            Else
                row_i = Array.FindIndex(rowNames, Function(lam) lam = item.rowHeader)
            End If

            If newColumns Then
                If fact.FindAll(Function(lam) lam.columnHeader = item.columnHeader).GroupBy(Function(lam) lam.columnId).Count > 1 Then
                    column_i = (Array.FindIndex(columnNames, Function(lam) lam = item.columnHeader)) + (item.columnId - fact.FindAll(Function(lam) lam.columnHeader = item.columnHeader).Min(Function(lam) lam.columnId))
                Else
                    column_i = Array.FindIndex(columnNames, Function(lam) lam = item.columnHeader)
                End If
            Else
                column_i = Array.FindIndex(columnNames, Function(lam) lam = item.columnHeader)
            End If

            ' A single-column table takes every fact whose column header is not found.
            If column_i = -1 And columnNames.Count = 1 Then column_i = 0

            ' Facts that cannot be placed are logged with the sheet name, headers and value, and
            ' their cell stays unset.
            If column_i < 0 Or row_i < 0 Or column_i > UBound(tableData, 2) Or row_i > UBound(tableData, 1) Then
                referenceList.Append(tableRange.valueRange.Parent.name & " {" & item.rowHeader & "," & item.columnHeader & "} value: " & item.value & vbCrLf)
            ElseIf IsNumeric(item.value) And UBound(Split(item.value, ".")) <= 1 Then
                tableData(row_i, column_i) = CDbl(Replace(item.value, ".", decimalSeparator))
            ElseIf IsDate(item.value) Then
                tableData(row_i, column_i) = CDate(item.value)
            Else
                tableData(row_i, column_i) = item.value
            End If
        Next

        tableRange.valueRange.Parent.unprotect
        ' The whole valueRange is replaced by tableData in one assignment, so cells that no fact
        ' maps to receive an unset element.
        tableRange.valueRange.value = tableData
        tableRange.valueRange.Parent.protect
    End Sub
    ''' <summary>
    ''' Walks every element and its attributes and registers each prefix the first time it is seen,
    ''' so XPath queries can use the document's own prefixes.
    ''' </summary>
    Public Function GetNSString(xmldoc As XmlDocument) As Xml.XmlNamespaceManager
        Dim nameSpaceString As String

        GetNSString = New Xml.XmlNamespaceManager(xmldoc.NameTable)

        'Filling dol codes can have a namespaceprefix with different url's. This function makes that the url's are well combined 
        nameSpaceString = ""
        For Each xNod As XmlNode In xmldoc.SelectNodes("//*")
            ' nameSpaceString only records which prefixes are registered; once a prefix is
            ' present, a later node with the same prefix and a different URI is skipped, so the
            ' first URI is kept.
            If nameSpaceString.IndexOf("xmlns:" & xNod.Prefix & "=") = -1 Then
                nameSpaceString = nameSpaceString & " xmlns:" & xNod.Prefix & "='" & xNod.NamespaceURI & "'"
                GetNSString.AddNamespace(xNod.Prefix, xNod.NamespaceURI)
            End If
            For Each xAtt As XmlAttribute In xNod.Attributes
                ' Attribute prefixes xml and xmlns and unprefixed attributes are skipped; element
                ' prefixes, including the empty one, are not filtered.
                If nameSpaceString.IndexOf("xmlns:" & xAtt.Prefix & "=") = -1 And xAtt.Prefix <> "xml" And xAtt.Prefix <> "xmlns" And xAtt.Prefix <> "" Then
                    nameSpaceString = nameSpaceString & " xmlns:" & xAtt.Prefix & "='" & xAtt.NamespaceURI & "'"
                    GetNSString.AddNamespace(xAtt.Prefix, xAtt.NamespaceURI)
                End If
            Next
        Next

    End Function
End Module
