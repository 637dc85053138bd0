' Converts the active Excel workbook into an XBRL-CSV package through a remote conversion service,
' then writes an HTML validation report with the errors highlighted. ConvertToXBRLCSV first makes
' sure the taxonomy and module named ranges exist. It then uploads a temporary copy of the
' workbook, polls the conversion status, fetches any plain-text errors and lets the user decide
' whether to go on. Depending on the SaveType set by SaveTypeForm, it either sends the XBRL result
' to a workflow portal or builds an XBRLData object from the instance and writes a CSV archive.
' Finally ChangeHTMLString marks the report's erroneous spans and prepends a linked error panel
' before the report is opened.
Imports Microsoft.Office.Interop
Imports System.Windows
Imports System.Windows.Controls
Imports System.ServiceModel
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Office.Interop.Excel
Imports System.Net.Http
Imports System.Text.RegularExpressions

Partial Module API_Functions

    ''' <summary>
    ''' The conversionId returned by the first service call ties every later request together. The
    ''' Sub exits early on a timed-out status or a cancelled Save As, and the Finally block still
    ''' runs on those exits.
    ''' </summary>
    Public Sub ConvertToXBRLCSV()
        Dim ExcelApp As Excel.Application = Globals.ThisAddIn.Application
        Dim workbook = ExcelApp.ActiveWorkbook
        Dim ExportToCSV As Boolean = True
        Dim conversionId As String
        Dim resultCollection As String
        Dim Errortext As String
        ' The copy keeps the workbook's own file name inside the temp folder, so that name is what
        ' the upload sends.
        Dim XBRLExcelfile As String = Environ("temp") & "\" & workbook.Name
        Dim ReportFileName As String
        Dim saveFile As String

        Try
            Try
                Dim LabelSheet As Excel.Worksheet
                LabelSheet = workbook.Sheets("General data")
                Dim LabelRange As Excel.Range
                If Not LabelSheet Is Nothing Then
                    ' Reading a missing sheet-level name throws, so the Catch below acts as the
                    ' "name not found" branch.
                    LabelRange = LabelSheet.Names("PP_Taxonomy")
                End If 'Try downloading named range "PP_Taxonomy" but this raises an exception if it is not available
            Catch
                'Make sure the PP ranges exist
                Dim LabelSheet As Excel.Worksheet
                LabelSheet = workbook.Sheets("General data")
                If Not LabelSheet Is Nothing Then
                    ' PP_Taxonomy is put on D20 and PP_Module on D22; later code reads both names
                    ' to pick the post-processing step.
                    LabelSheet.Names.Add("PP_Taxonomy", LabelSheet.Range("D20"))
                    LabelSheet.Names.Add("PP_Module", LabelSheet.Range("D22"))
                End If
            End Try
            'save a copy of the file first

            workbook.SaveCopyAs(XBRLExcelfile)

            'Do the API stuff
            Dim multiContent = New MultipartFormDataContent
            ' The saved copy is read from disk, so the open workbook itself is never read as a
            ' file.
            Dim FileToConvert() As Byte = File.ReadAllBytes(XBRLExcelfile)
            multiContent.Add(New ByteArrayContent(FileToConvert, 0, FileToConvert.Length), "xlsx", System.IO.Path.GetFileName(XBRLExcelfile))
            ' The raw response body of the convert call is used as the conversion id in every
            ' later URL.
            conversionId = ApiConnection(XBRL_link, "/api/conversion/convert", "POST", multiContent, "").Content.ReadAsStringAsync.Result
            ' Status_loop's result matters only when it is "timedout", which ends the conversion.
            resultCollection = Status_loop(XBRL_link, "/api/conversion/" & conversionId & "/status", "Waiting for XBRL conversion", "Your XBRL Conversion timed out.", ExcelApp, "")
            If resultCollection = "timedout" Then Exit Sub
            Errortext = ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/errors?plaintext=true", "GET", Nothing, "").Content.ReadAsStringAsync.Result
            ' Empty error text means a clean conversion. Any other text is stored in the workbook
            ' by SaveErrors and shown with line breaks doubled, cut to 1000 characters, and the
            ' user can still choose to export.
            If Errortext <> "" Then
                ExportToCSV = False
                SaveErrors(workbook, Errortext)
                If MsgBox(Left(Replace(Errortext, vbCrLf, vbCrLf & vbCrLf), 1000) & "Do you want to continue?", vbYesNo, "XBRL validation report - critical errors") = vbYes Then
                    ExportToCSV = True
                End If
            End If

            If ExportToCSV Then

                Dim SaveForm As New SaveTypeForm

                ' For example, C:\Reports\Fund.xlsm becomes C:\Reports\Fund.zip, which is the
                ' default Save As name and the base for the report path.
                ReportFileName = Replace(Replace(Globals.ThisAddIn.Application.ActiveWorkbook.Path & "\" & Globals.ThisAddIn.Application.ActiveWorkbook.Name, ".xlsx", ".zip"), ".xlsm", ".zip")
                SaveForm.ShowDialog()
                ' "Cancel" skips the export and writes only the report, as Fund.html in the temp
                ' folder. "ShowOnly" also skips the export but puts the report beside the workbook
                ' as Fund.htm.
                If SaveType = "Cancel" Then
                    saveFile = System.IO.Path.GetTempPath() & System.IO.Path.GetFileName(Replace(ReportFileName, ".zip", ".html"))
                ElseIf SaveType = "ShowOnly" Then
                    saveFile = ReportFileName
                Else
                    If SaveType = "SaveAs" Then
                        ' The dialog repeats until the user picks a free name, confirms an
                        ' overwrite or cancels.
                        Do
                            ' GetSaveAsFilename returns the Boolean False on cancel, which becomes
                            ' the string "False" here; File.Exists is then false, the loop exits,
                            ' and the check after it ends the conversion.
                            saveFile = ExcelApp.GetSaveAsFilename(ReportFileName, "Zip files (*.zip),*.zip", , "Save XBRL-CSV file")
                            If IO.File.Exists(saveFile) Then
                                If MsgBox("A file already exists with this name. Do you want to overwrite it?", vbYesNo) = vbYes Then
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                        If saveFile = "False" Then Exit Sub
                    Else
                        ' Any other SaveType writes the package straight to the default zip beside
                        ' the workbook, without asking.
                        saveFile = ReportFileName
                    End If

                    ExcelApp.StatusBar = "Saving file..."

                    If saveFile <> "False" Then
                        ' A non-empty useWorkflow setting sends the XBRL bytes and the HTML report
                        ' to the configured portal instead of writing a local file. It also passes
                        ' Errortext = "" as a Boolean. A failure only shows its message, and the
                        ' report is still written afterwards.
                        If GetSetting("PPTools", "ProxySettings", "useWorkflow", "") <> "" Then
                            Try
                                UploadFileToPortal(GetSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", ""), ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/xbrl", "GET", Nothing, "").Content.ReadAsByteArrayAsync.Result, Replace(Replace(Globals.ThisAddIn.Application.ActiveWorkbook.Name, ".xlsx", ".zip"), ".xlsm", ".zip"), Errortext = "", ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/report", "GET", Nothing, "").Content.ReadAsStringAsync.Result)
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                        Else
                            SaveSetting("PPTagger", "Creds", "CurrentFileName", saveFile)
                            Dim XBRLTextFile As String = System.Text.Encoding.UTF8.GetString(ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/xbrl", "GET", Nothing, "").Content.ReadAsByteArrayAsync.Result)
                            ' B2P2 and B2P1 modules get their own schema additions and a .xbrl to
                            ' .xml extension swap. Otherwise, a taxonomy starting with SII is
                            ' passed through RepairSII280.
                            If workbook.Worksheets("General data").range("PP_Module").value = "B2P2" Then
                                XBRLTextFile = AddSchemasAndPostParserToB2P2(XBRLTextFile, workbook)
                                saveFile = Replace(saveFile, ".xbrl", ".xml")
                            ElseIf workbook.Worksheets("General data").range("PP_Module").value = "B2P1" Then
                                XBRLTextFile = AddSchemasAndPostParserToB2P1(XBRLTextFile, workbook)
                                saveFile = Replace(saveFile, ".xbrl", ".xml")
                            ElseIf workbook.Worksheets("General data").range("PP_Taxonomy").value.ToString.StartsWith("SII") Then
                                XBRLTextFile = RepairSII280(XBRLTextFile)
                            End If

                            Dim JSONFile As XBRLData = RenderJsonFromString(XBRLTextFile)
                            ' This check only warns, so processing continues with the incomplete
                            ' object.
                            If JSONFile.entryPoint Is Nothing Then MsgBox("Conversion failed. Please contact DorneLor for support.")

                            ' The same text is parsed again as XML so that entity, units, period
                            ' and filing indicators can be read straight from the instance.
                            Dim xmlDoc = XDocument.Parse(XBRLTextFile)

                            Dim EntityIdentifier As XElement = xmlDoc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "identifier")
                            Dim units = xmlDoc.Descendants().Where(Function(x) x.Name.LocalName = "unit")
                            If units.Any Then
                                ' The unit whose first child is xbrli:pure counts as the integer
                                ' unit, and the first unit whose first child contains iso4217
                                ' counts as the monetary unit. Facts point to these unit ids
                                ' through unitRef.
                                Dim pureUnit = units.FirstOrDefault(Function(x) x.Descendants.First?.Value = "xbrli:pure")?.Attribute("id")?.Value
                                Dim monetaryUnit = units.FirstOrDefault(Function(x) x.Descendants.First?.Value.Contains("iso4217"))?.Attribute("id")?.Value
                                ' For example, a unit with id="EUR" and measure iso4217:EUR gives
                                ' a baseCurrency of "iso4217:EUR".
                                JSONFile.baseCurrency = units.FirstOrDefault(Function(x) x.Attribute("id")?.Value = monetaryUnit).Descendants.FirstOrDefault(Function(x) x.Value?.Contains("iso4217") AndAlso x.Name.LocalName = "measure")?.Value
                                ' Only the first fact using each unit supplies the decimals value.
                                JSONFile.decimalsInteger = xmlDoc.Descendants().FirstOrDefault(Function(x) x.Attribute("unitRef")?.Value = pureUnit)?.Attribute("decimals")?.Value
                                JSONFile.decimalsMonetary = xmlDoc.Descendants().FirstOrDefault(Function(x) x.Attribute("unitRef")?.Value = monetaryUnit)?.Attribute("decimals")?.Value
                            End If
                            ' When there are no units or no matching facts, both decimals fields
                            ' fall back to "0".
                            If String.IsNullOrEmpty(JSONFile.decimalsInteger) Then JSONFile.decimalsInteger = "0"
                            If String.IsNullOrEmpty(JSONFile.decimalsMonetary) Then JSONFile.decimalsMonetary = "0"
                            ' Path.GetFileName keeps the text after the last slash of the scheme,
                            ' so a scheme ending in /lei with identifier X1 gives "lei:X1". With
                            ' no identifier element the result is just ":".
                            JSONFile.entityId = IO.Path.GetFileName(EntityIdentifier?.Attribute("scheme")?.Value) & ":" & EntityIdentifier?.Value
                            ' The first instant element in the document becomes the reference
                            ' period.
                            JSONFile.refPeriod = xmlDoc.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "instant")?.Value
                            JSONFile.filingIndicators = New List(Of FilingIndicator)
                            Dim filers = xmlDoc.Descendants().Where(Function(x) x.Name.LocalName = "filingIndicator")
                            For Each filer As XElement In filers
                                Dim FilingIndicator As FilingIndicator = Nothing
                                ' The filed attribute lives in the filing-indicators namespace.
                                ' Only an explicit "false" marks a template as not reported; a
                                ' missing attribute counts as reported.
                                Dim filingNamespace As XNamespace = "http://www.eurofiling.info/xbrl/ext/filing-indicators"
                                FilingIndicator.templateId = filer.Value
                                If filer.Attribute(filingNamespace + "filed")?.Value = "false" Then
                                    FilingIndicator.reported = "false"
                                Else
                                    FilingIndicator.reported = "true"
                                End If
                                JSONFile.filingIndicators.Add(FilingIndicator)
                            Next
                            ' CreateXBRLCSVFromJson returns the package bytes, and WriteAllBytes
                            ' overwrites any existing file at that path.
                            Dim fileArray = CreateXBRLCSVFromJson(JSONFile, saveFile)
                            File.WriteAllBytes(saveFile, fileArray)
                        End If
                    End If
                End If

                ' The report is fetched on every export path, including Cancel, ShowOnly and the
                ' workflow upload.
                Dim htmlReport As String = ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/report", "GET", Nothing, "").Content.ReadAsStringAsync.Result

                htmlReport = ChangeHTMLString(htmlReport, Errortext)
                ' The report path swaps .zip or .xml for .htm, so Fund.zip becomes Fund.htm, and
                ' that file is then opened.
                System.IO.File.WriteAllText(Replace(Replace(saveFile, ".zip", ".htm"), ".xml", ".htm"), htmlReport)
                Desktop.Open(Replace(Replace(saveFile, ".zip", ".htm"), ".xml", ".htm"))
            End If
        Finally
            ' Dir returns "" when the temp copy was never saved, so Kill only runs on an existing
            ' file.
            If Dir(XBRLExcelfile) <> "" Then
                Kill(XBRLExcelfile)
            End If
            ' This runs on every exit, including errors, so the copy is removed and the status
            ' bar and token are always cleared.
            Globals.ThisAddIn.Application.StatusBar = ""
            token = ""
        End Try
    End Sub
    ''' <summary>
    ''' Loads the report as XML and finds spans for each recognised error line by matching text
    ''' patterns against their title attribute. Each matching span gets " enumerror" added to its
    ''' parent's class, the error appended to its title and an id "errN", where N is the error
    ''' line's index. A table of every error line is then built, with links for the lines that were
    ''' marked.
    ''' </summary>
    Public Function ChangeHTMLString(htmlstring As String, errorstring As String) As String
        Dim newHtml As Xml.XmlDocument
        newHtml = New Xml.XmlDocument
        Dim ErrorSB As New Text.StringBuilder

        ' y is the zero-based index of the error line. It forms the anchor id and is counted again
        ' in the panel loop, so both loops must split the text the same way.
        Dim y As Long = 0
        Dim LineNumberlist As New List(Of Long)
        Try
            newHtml.LoadXml(htmlstring)
            For Each errorline As String In Split(errorstring, vbCrLf)
                Try
                    ' For the sample line shown after the loop, the title is ef-x:X135 and the
                    ' text is 3000. Spans whose title contains ef-x:X135 and whose text is exactly
                    ' 3000 are flagged.
                    If errorline.Contains("is not allowed for element") Or errorline.Contains("is not in the domain of enumeration values") Then
                        Dim spantitle As String = Regex.Match(errorline, "<(.*?)>").Groups(1).Value
                        Dim spantext As String = Regex.Match(errorline, "'(.*?)'").Groups(1).Value
                        ' The extracted values go into the XPath as they are. An apostrophe in
                        ' them makes the query invalid, and the per-line Catch then leaves that
                        ' line unmarked.
                        For Each errorspan As Xml.XmlElement In newHtml.SelectNodes("//*[local-name()='span' and contains(@title,'" & spantitle & "') and text()='" & spantext & "']")
                            errorspan.ParentNode.Attributes("class").Value = errorspan.ParentNode.Attributes("class").Value & " enumerror"
                            errorspan.Attributes("title").Value = errorspan.Attributes("title").Value & vbCrLf & "ERROR: " & errorline
                            errorspan.SetAttribute("id", "err" & y)
                            LineNumberlist.Add(y)
                        Next
                    ElseIf errorline.Contains("contains invalid hypercubes in all base sets.") Then
                        Dim spantitle As String = Regex.Match(errorline, "primary item <(.*?)>").Groups(1).Value
                        Dim spanContext As String = Regex.Match(errorline, "context id=""(.*?)""").Groups(1).Value
                        ' The context id must be followed by a line break in the title, so c1 does
                        ' not match inside c10.
                        For Each errorspan As Xml.XmlElement In newHtml.SelectNodes("//*[local-name()='span' and contains(@title,'" & spantitle & "') and contains(@title,'" & spanContext & vbCrLf & "')]")
                            errorspan.ParentNode.Attributes("class").Value = errorspan.ParentNode.Attributes("class").Value & " enumerror"
                            errorspan.Attributes("title").Value = errorspan.Attributes("title").Value & vbCrLf & "ERROR: " & errorline
                            errorspan.SetAttribute("id", "err" & y)
                            LineNumberlist.Add(y)
                        Next
                    ElseIf errorline.Contains("@contextRef") Then
                        ' Assertion lines are split on |||. Element 0 is the message, the last
                        ' element is left out, and each middle segment names one fact. For
                        ' example, "msg|||name:'a' contextRef:'c1'|||tail" has UBound 2, so only
                        ' segment 1 is searched.
                        For i As Integer = 1 To UBound(Split(errorline, "|||")) - 1
                            Dim segment As String = Split(errorline, "|||")(i)
                            Dim Name As String = Regex.Match(segment, "name:'(.*?)'").Groups(1).Value
                            Dim contextRef As String = Regex.Match(segment, "contextRef:'(.*?)'").Groups(1).Value
                            For Each errorspan As Xml.XmlElement In newHtml.SelectNodes("//*[local-name()='span' and contains(@title,'" & Name & "') and contains(@title,'" & contextRef & vbCrLf & "')]")
                                errorspan.ParentNode.Attributes("class").Value = errorspan.ParentNode.Attributes("class").Value & " enumerror"
                                errorspan.Attributes("title").Value = errorspan.Attributes("title").Value & vbCrLf & "Assertion: " & Split(errorline, "|||")(0)
                                errorspan.SetAttribute("id", "err" & y)
                            Next
                        Next
                        ' The index is recorded even when no span matched, so the panel may link
                        ' to an anchor that does not exist.
                        LineNumberlist.Add(y)
                    End If
                Catch
                End Try
                ' y advances for every line, including unrecognised or failed ones, which keeps it
                ' in step with the panel loop.
                y = y + 1
            Next 'validation error: Text in file is not allowed for element: '3000'. The element is denoted by the tag: <ef-x:X135>.

            If errorstring <> "" Then
                Dim errorPanel As Xml.XmlElement = newHtml.CreateElement("div")
                errorPanel.SetAttribute("class", "errorpanel")
                errorPanel.AppendChild(newHtml.CreateElement("table"))
                y = 0
                For Each Errorline In Split(errorstring.ToString, vbCrLf)
                    ' Assertion lines show only their message plus the last segment in the panel;
                    ' the fact segments are dropped.
                    If Errorline.Contains("|||") Then Errorline = Split(Errorline, "|||")(0) & Split(Errorline, "|||")(UBound(Split(Errorline, "|||")))
                    Try
                        If LineNumberlist.Contains(y) Then
                            ' The new tr/td/a chain is appended to the table, and the next lines
                            ' reach the new anchor through three LastChild steps.
                            errorPanel.FirstChild.AppendChild(newHtml.CreateElement("tr")).AppendChild(newHtml.CreateElement("td")).AppendChild(newHtml.CreateElement("a"))
                            Dim ErrorElement As Xml.XmlElement
                            ErrorElement = errorPanel.FirstChild.LastChild.LastChild.LastChild
                            ErrorElement.InnerText = Errorline
                            ErrorElement.SetAttribute("href", "#err" & y)
                        Else
                            errorPanel.FirstChild.AppendChild(newHtml.CreateElement("tr")).AppendChild(newHtml.CreateElement("td")).InnerText = Errorline
                        End If
                    Catch
                    End Try
                    y = y + 1
                Next
                ' The panel becomes the first child of body, so it shows above the report.
                newHtml.SelectSingleNode("//*[local-name()='body']").InsertBefore(errorPanel, newHtml.SelectSingleNode("//*[local-name()='body']").ChildNodes(0))
            End If
            ChangeHTMLString = newHtml.OuterXml
        Catch ex As Exception
            ' Any failure to load or restructure the report returns it unchanged and unmarked.
            ChangeHTMLString = htmlstring
        End Try
    End Function
End Module
