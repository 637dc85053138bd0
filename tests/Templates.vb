Imports ClosedXML.Excel

''' <summary>
''' Builds the workbooks the tests open: a minimal tagged template as the add-in reads one (General
''' data with its PP_ names, an Index sheet, a plain table and one with a Table dimension block).
''' </summary>
Public Module Templates

    Public Function Template(fileName As String, Optional extra As Action(Of XLWorkbook) = Nothing) As String
        Using wb As New XLWorkbook()
            Dim g = wb.Worksheets.Add("General data")
            Dim put = Sub(r As Integer, name As String, v As Object)
                          If TypeOf v Is String Then g.Cell(r, 4).SetValue(Of String)(CStr(v)) Else g.Cell(r, 4).Value = v
                          g.NamedRanges.Add(name, g.Range(r, 4, r, 4))
                      End Sub
            put(14, "PP_Identifier", "5299001234567890ABCD")
            put(16, "PP_Period_end_date", New DateTime(2024, 12, 31))
            put(18, "PP_Currency", "EUR")
            put(20, "PP_Taxonomy", "SII 2.4.0")
            put(22, "PP_Module", "Quarterly Solo")
            ' As in the example template, the version is kept in a hidden column.
            g.Cell("H24").SetValue("1.0")
            g.NamedRanges.Add("rVersion", g.Range("H24"))
            g.Column("H").Hide()
            g.Cell("F14").Value = "Annual Solo" : g.Cell("G14").Value = "ARS"
            g.Cell("F15").Value = "Quarterly Solo" : g.Cell("G15").Value = "QRS"
            g.NamedRanges.Add("Modules", g.Range("F14:F15"))

            Dim ix = wb.Worksheets.Add("Index")
            ix.Cell("B1").Value = "Sheet" : ix.Cell("D1").Value = "Status"
            ix.Cell("B2").Value = "S.02.01" : ix.Cell("B3").Value = "S.05.02"

            ' Plain table: column codes on the Rows marker row, row codes in B, values C5:D8.
            Dim a = wb.Worksheets.Add("S.02.01")
            a.Cell("C4").Value = "C0010" : a.Cell("D4").Value = "C0020"
            a.Cell("F4").Value = "/S.02.01.01 Rows{2}" : a.Cell("G4").Value = "/S.02.01.01 Columns{3}"
            Dim rowsA = {"R0010", "R0040", "R0070", "R0500"}
            For i = 0 To 3
                a.Cell(5 + i, 2).Value = rowsA(i)
            Next
            a.Cell("F8").Value = "//S.02.01.01 Rows{2}" : a.Cell("G8").Value = "//S.02.01.01 Columns{4}"
            a.Cell("C5").Value = 0 : a.Cell("C6").Value = 1500.5 : a.Cell("C7").Value = 250000 : a.Cell("D7").Value = 240000 : a.Cell("C8").Value = 251500.5

            ' Table block B3:C4 (labels, values) closed on row 5, then codes and values C9:E11.
            Dim b = wb.Worksheets.Add("S.05.02")
            b.Cell("B3").Value = "Country" : b.Cell("C3").Value = "DE"
            b.Cell("B4").Value = "Currency" : b.Cell("C4").Value = "EUR"
            b.Cell("F3").Value = "/S.05.02.01 Table label{2}" : b.Cell("G3").Value = "/S.05.02.01 Table value{3}"
            b.Cell("F5").Value = "//S.05.02.01 Table label{2}" : b.Cell("G5").Value = "//S.05.02.01 Table value{3}"
            b.Cell("C8").Value = "C0010" : b.Cell("D8").Value = "C0020" : b.Cell("E8").Value = "C0030"
            b.Cell("F8").Value = "/S.05.02.01 Rows{2}" : b.Cell("G8").Value = "/S.05.02.01 Columns{3}"
            Dim rowsB = {"R0010", "R0020", "R0100"}
            For i = 0 To 2
                b.Cell(9 + i, 2).Value = rowsB(i)
            Next
            b.Cell("F11").Value = "//S.05.02.01 Rows{2}" : b.Cell("G11").Value = "//S.05.02.01 Columns{5}"
            b.Cell("C9").Value = 1200 : b.Cell("D9").Value = 300 : b.Cell("E9").Value = 0.25
            b.Cell("E9").Style.NumberFormat.Format = "0.00%"
            b.Cell("C10").Value = 800 : b.Cell("D10").Value = "pending" : b.Cell("C11").Value = 2000

            If extra IsNot Nothing Then extra(wb)
            wb.SaveAs(fileName)
        End Using
        Return fileName
    End Function

    ''' <summary>Writes texts into a sheet: address, text, address, text, ...</summary>
    Public Sub Put(ws As IXLWorksheet, ParamArray cells() As String)
        For i = 0 To cells.Length - 1 Step 2
            ws.Cell(cells(i)).SetValue(cells(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' Adds a sheet with table's Table block when labels are given (labels from B3 down, values in
    ''' C, closed on row 5) and its Rows block: column code C0010 in C8, row code R0010 in B9.
    ''' </summary>
    Public Function DimensionSheet(wb As XLWorkbook, sheet As String, table As String, ParamArray labels() As String) As IXLWorksheet
        Dim ws = wb.Worksheets.Add(sheet)
        For i = 0 To labels.Length - 1
            ws.Cell(3 + i, 2).SetValue(labels(i))
        Next
        If labels.Length > 0 Then Put(ws, "F3", "/" & table & " Table label{2}", "G3", "/" & table & " Table value{3}", "F5", "//" & table & " Table label{2}", "G5", "//" & table & " Table value{3}")
        Put(ws, "C8", "C0010", "F8", "/" & table & " Rows{2}", "G8", "/" & table & " Columns{3}", "B9", "R0010", "F9", "//" & table & " Rows{2}", "G9", "//" & table & " Columns{3}")
        Return ws
    End Function

    ''' <summary>A workbook that is not a template: one sheet, no General data.</summary>
    Public Function Plain(fileName As String) As String
        Using wb As New XLWorkbook()
            wb.Worksheets.Add("Sheet1").Cell("A1").Value = "notes"
            wb.SaveAs(fileName)
        End Using
        Return fileName
    End Function
End Module
