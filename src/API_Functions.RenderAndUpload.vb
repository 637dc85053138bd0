' Sends XBRL instance documents to a remote render service and files uploaded instances in a
' folder tree under a portal path. For an upload, the instance bytes are parsed as XML and a
' folder name is built from the entity identifier, the schema name and the period instant. The
' instance and its HTML rendering are saved there, and a timestamped entry is added to that
' folder's XML status list. The render methods post the instance as a multipart "xbrl" part, read
' the render id, poll its status, copy any plaintext errors into the workbook, and then fetch the
' report as HTML or as JSON deserialized into XBRLData. CreateXBRLCSVFromJson packs an XBRLData
' into a zipped xBRL-CSV report package in memory, and AddGeneralDataInfo copies instance details
' into named ranges of the "General Data" sheet.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports System.Xml
Imports Microsoft.Office.Interop

Partial Module API_Functions


    ''' <summary>
    ''' Stores one uploaded instance under
    ''' href\XBRL\&lt;identifier&gt;.&lt;REPORT&gt;.&lt;instant&gt;\ together with its HTML, and
    ''' logs the upload in that folder's status file. For example, identifier "ID1" with schemaRef
    ''' ".../rep.xsd" gives a folder named "ID1.REP." followed by the instant text.
    ''' </summary>
    Public Sub UploadFileToPortal(href As String, filearray As Byte(), filename As String, valid As Boolean, htmlfile As String)

        Dim xdoc As New XmlDocument
        Dim fs = New System.IO.MemoryStream(filearray)
        Dim file = New System.IO.StreamReader(fs)
        Dim content = file.ReadToEnd
        xdoc.LoadXml(content)

        Dim nsm As XmlNamespaceManager = GetNSString(xdoc)

        Dim entity As String = xdoc.SelectSingleNode("//xbrli:identifier", nsm).InnerText
        ' Only the text before the first dot of the schema file name is used, so "rep.v2.xsd" also
        ' yields "REP".
        Dim report = Split(Path.GetFileName(xdoc.SelectSingleNode("//link:schemaRef", nsm).Attributes("xlink:href").InnerText), ".")(0).ToUpper
        Dim refperiod = xdoc.SelectSingleNode("//xbrli:instant", nsm).InnerText

        Dim reportfolder As String = entity & "." & report & "." & refperiod
        ' Rejects names that contain characters not allowed in a file name, and names made only of
        ' dots; for example, three empty parts give "..", which trims to an empty string.
        If reportfolder.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse reportfolder.Trim("."c) = "" Then
            Throw New InvalidDataException("The report identifier, name or period cannot be used as a folder name: " & reportfolder)
        End If

        Dim xbrlfolderinfo As New DirectoryInfo(href & "/XBRL/")

        ' The report folder is created only when it is missing, so later uploads of the same
        ' report reuse it.
        If Not New DirectoryInfo(href & "\XBRL\" & entity & "." & report & "." & refperiod).Exists Then
            xbrlfolderinfo.CreateSubdirectory(entity & "." & report & "." & refperiod)
        End If

        ' From here on the paths point into the report folder itself.
        xbrlfolderinfo = New DirectoryInfo(href & "\XBRL\" & entity & "." & report & "." & refperiod & "\")

        ' A new GUID per upload keeps repeated uploads of the same report from overwriting each
        ' other, and it links each status entry to its files.
        Dim xbrlid = System.Guid.NewGuid.ToString
        xdoc.Save(href & "\XBRL\" & entity & "." & report & "." & refperiod & "\" & xbrlid & ".xbrl")
        ' Append mode on a new GUID-based name simply creates the file, which holds the rendered
        ' HTML passed in by the caller.
        Dim objwriter As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(href & "\XBRL\" & entity & "." & report & "." & refperiod & "\" & xbrlid & ".xbrl.html", True)
        objwriter.WriteLine(htmlfile)
        objwriter.Close()

        Dim statusdescription As String
        If valid Then
            statusdescription = "Geupload - Valide"
        Else
            statusdescription = "Geupload - Niet valide"
        End If

        Dim date_time As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm")
        Dim username = Environ("username")

        ' Used only when no status file exists yet; its children are in the same order that
        ' CreateStatusNode produces.
        Dim statuslijstcontent = "<statuslijst><status>" _
                                     & "<timestamp>" & date_time & "</timestamp>" _
                                     & "<omschrijving>" & statusdescription & "</omschrijving>" _
                                     & "<gebruiker>" & username & "</gebruiker>" _
                                     & "<xbrlid>" & xbrlid & "</xbrlid>" _
                                     & "</status></statuslijst>"

        Dim xmlstatusfile As String = href & "\XBRL\" & entity & "." & report & "." & refperiod & "\" & entity & "." & report & "." & refperiod & ".xml"
        If System.IO.File.Exists(xmlstatusfile) Then

            ' xdoc is reused here, and loading replaces the instance content, so the instance has
            ' to be saved before this step.
            xdoc.Load(xmlstatusfile)
            Dim statuscon As XmlNode = CreateStatusNode(statusdescription, xdoc, xbrlid)
            xdoc.DocumentElement.AppendChild(statuscon)
            xdoc.Save(xmlstatusfile)

        Else
            System.IO.File.WriteAllText(xmlstatusfile, statuslijstcontent)
        End If

    End Sub

    ''' <summary>
    ''' Builds a status element with timestamp, description, Windows user name and upload id, in the
    ''' same child order as the initial status list. The element is created by xmldoc, so it belongs
    ''' to that document; the caller appends it.
    ''' </summary>
    Function CreateStatusNode(status As String, xmldoc As XmlDocument, xbrlid As String) As XmlNode

        Dim date_time As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm")
        Dim username = Environ("username")

        Dim elStatus As XmlElement = xmldoc.CreateElement("status")
        Dim elTimestamp As XmlElement = xmldoc.CreateElement("timestamp")
        Dim elUsername As XmlElement = xmldoc.CreateElement("gebruiker")
        Dim elOmschrijving As XmlElement = xmldoc.CreateElement("omschrijving")
        Dim elXbrlid As XmlElement = xmldoc.CreateElement("xbrlid")

        elTimestamp.InnerText = date_time
        elUsername.InnerText = username
        elOmschrijving.InnerText = status
        elXbrlid.InnerText = xbrlid

        elStatus.AppendChild(elTimestamp)
        elStatus.AppendChild(elOmschrijving)
        elStatus.AppendChild(elUsername)
        elStatus.AppendChild(elXbrlid)

        Return elStatus

    End Function

 
    ''' <summary>
    ''' Renders the instance file through the service as HTML, saves the result beside the input,
    ''' for example "a.xbrl" to "a.xbrl.html", and opens it. Exceptions are not caught here, so they
    ''' reach the caller after the Finally block runs.
    ''' </summary>
    Public Sub Render(filename As String)

        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook

        Try
            Dim xbrlcontent = My.Computer.FileSystem.ReadAllText(filename)

            Dim content = New System.Net.Http.MultipartFormDataContent()
            content.Add(New System.Net.Http.StringContent(xbrlcontent), "xbrl", Path.GetFileName(filename))

            Dim connection = ApiConnection(XBRL_link, "/api/render", "POST", content, "")
            ' The render id is taken from the raw response text, between `renderId":"` and the
            ' next quote; a response of {"renderId":"abc"} gives "abc". If the marker is missing,
            ' indexing the split result throws.
            Dim id = Split(Split(connection.Content.ReadAsStringAsync().Result, "renderId"":""")(1), """")(0)

            Dim status = Status_loop(XBRL_link, "/api/render/" & id & "/status", "Waiting for XBRL rendering", "Your XBRL Rendering timed out.", app, "")
            ' A timeout ends the render without fetching errors or the report.
            If status = "timedout" Then
                Return
            End If

            'Now it is processed. Retrieving error messages
            Dim connection3 = ApiConnection(XBRL_link, "/api/render/" & id & "/errors?plaintext=true", "GET", Nothing, "")
            Dim errormessage = connection3.Content.ReadAsStringAsync().Result

            ' Errors are recorded and reported, but the report is still fetched and opened.
            If Not errormessage = "" Then
                'There are errors in the rendering
                SaveErrors(wb, errormessage)
                MsgBox("Errors found during rendering. Check the sheet 'XBRL errors'", vbCritical, "Errors Found!")
            End If

            'Save HTML version and open in browser
            Dim connection2 = ApiConnection(XBRL_link, "/api/render/" & id & "/report", "GET", Nothing, "")
            Dim htmlversion = connection2.Content.ReadAsStringAsync().Result
            ' A late-bound ADODB text stream writes the HTML as UTF-8; SaveToFile option 2
            ' overwrites an existing file.
            Dim stream2 = CreateObject("ADODB.Stream")
            With stream2
                .Type = 2 'Text Data
                .Charset = "UTF-8"
                .Open
                .writetext(htmlversion)
                .SaveToFile(filename & ".html", 2) 'Overwrite existing files
            End With
            Desktop.Open(filename & ".html")

        Finally
            ' This runs on success, on the timeout return and on an exception alike, so the status
            ' bar and token are always cleared.
            app.StatusBar = ""
            token = ""
        End Try

    End Sub

    ''' <summary>
    ''' Reads identifier, period end, currency and, for SII or DNB files, the module from an
    ''' instance file, and writes them into the protected "General Data" sheet.
    ''' </summary>
    Public Sub AddGeneralDataInfo(filename As String)

        Dim xbrlfile = My.Computer.FileSystem.OpenTextFileReader(filename)
        Dim xbrlString As String = xbrlfile.ReadToEnd()
        xbrlfile.Close()
        Dim byteArray() As Byte = New UTF8Encoding().GetBytes(xbrlString)
        Dim xbrlByteStream As Stream = New MemoryStream(byteArray)
        Dim xbrldoc As New XmlDocument
        xbrldoc.Load(xbrlByteStream)


        Dim xbrlcurrency = "EUR"
        Dim module_ As String = ""

        Dim nsm As XmlNamespaceManager = GetNSString(xbrldoc)
        ' When the instance namespace is the default one it has no prefix, so the xbrli prefix is
        ' added here so the //xbrli: queries below still match.
        If nsm.DefaultNamespace = "http://www.xbrl.org/2003/instance" Then
            nsm.AddNamespace("xbrli", "http://www.xbrl.org/2003/instance")
        End If

        Dim xbrlentity As String = xbrldoc.SelectSingleNode("//xbrli:identifier", nsm).InnerText
        Dim xbrlPeriod As String = xbrldoc.SelectSingleNode("//xbrli:instant", nsm).InnerText

        Dim idCurrency As String
        Dim currency As String = "EUR"

        ' Every measure is checked and the last one containing "iso4217:" wins; "iso4217:USD"
        ' gives "USD", and if there is none the currency stays "EUR". Reading the parent's id
        ' throws if that element has no id attribute.
        Dim measure As XmlNodeList = xbrldoc.SelectNodes("//xbrli:measure", nsm)
        For Each measure_element As XmlElement In measure
            If InStr(1, measure_element.InnerText, "iso4217:") > 0 Then
                idCurrency = measure_element.ParentNode.Attributes("id").Value
                currency = Split(measure_element.InnerText, "iso4217:")(1)
            End If
        Next

        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook
        Dim fGeneralData As Excel.Worksheet = wb.Sheets.Item("General Data")

        If GlobalVariables.FileKind = "SII" Or GlobalVariables.FileKind = "DNB" Then
            ' The uppercased schema file name is matched exactly against the column one to the
            ' right of "Modules", and the value at the same position in "Modules" replaces it.
            ' WorksheetFunction.Match raises an error when no row matches.
            module_ = UCase(Path.GetFileNameWithoutExtension(xbrldoc.SelectSingleNode("//link:schemaRef", nsm).Attributes("xlink:href").Value))
            Dim row_ As Long
            row_ = app.WorksheetFunction.Match(module_, fGeneralData.Range("Modules").Offset(0, 1), 0)
            module_ = fGeneralData.Range("Modules").Cells(row_).value
        End If


        fGeneralData.Unprotect()
        fGeneralData.Range("PP_Identifier").Value = xbrlentity
        ' CDate stores a date value in the cell rather than the instant text.
        fGeneralData.Range("PP_Period_end_date").Value = CDate(xbrlPeriod)
        fGeneralData.Range("PP_Currency").Value = currency
        ' The module is written only when one was looked up, so other file kinds keep the value
        ' already in the sheet.
        If Not module_ = "" Then
            fGeneralData.Range("PP_Module").Value = module_
        End If

        fGeneralData.Protect

    End Sub

    ''' <summary>
    ''' Same request sequence as Render, but the report is requested as JSON and merged into the
    ''' workbook through AddDataToFile. Any exception is shown in a message box instead of reaching
    ''' the caller.
    ''' </summary>
    Public Sub RenderJson(filename As String)

        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook

        Try
            Dim xbrlcontent = My.Computer.FileSystem.ReadAllText(filename)

            Dim content = New System.Net.Http.MultipartFormDataContent()
            content.Add(New System.Net.Http.StringContent(xbrlcontent), "xbrl", Path.GetFileName(filename))

            Dim connection = ApiConnection(XBRL_link, "/api/render?json=true", "POST", content, "")
            Dim id = Split(Split(connection.Content.ReadAsStringAsync().Result, "renderId"":""")(1), """")(0)

            Dim status = Status_loop(XBRL_link, "/api/render/" & id & "/status", "Waiting for XBRL rendering", "Your XBRL Rendering timed out.", app, "")
            If status = "timedout" Then
                Return
            End If

            'Now it is processed. Retrieving error messages
            Dim connection2 = ApiConnection(XBRL_link, "/api/render/" & id & "/errors?plaintext=true", "GET", Nothing, "")
            Dim errormessage = connection2.Content.ReadAsStringAsync().Result

            If Not errormessage = "" Then
                'There are errors in the rendering
                SaveErrors(wb, errormessage)
                MsgBox("Errors found during rendering. Check the sheet 'XBRL errors'", vbCritical, "Errors Found!")
            End If

            Dim connection3 = ApiConnection(XBRL_link, "/api/render/" & id & "/report", "GET", Nothing, "")
            Dim jsonversion = connection3.Content.ReadAsStringAsync().Result
            AddDataToFile(JsonConvert.DeserializeObject(Of XBRLData)(jsonversion), False)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            app.StatusBar = ""
            token = ""
        End Try

    End Sub


    ''' <summary>
    ''' Builds an xBRL-CSV report package as a zip in memory and returns its bytes. The archive is
    ''' opened with leaveOpen True and disposed before ToArray is called, because the zip directory
    ''' is only written on dispose and the memory stream must still be usable afterwards.
    ''' </summary>
    Public Function CreateXBRLCSVFromJson(xbrlData As XBRLData, filename As String) As Byte()

        ' Only the base name is used as the package's top folder; "C:\x\rep.xbrl" puts every entry
        ' under "rep/".
        filename = Path.GetFileNameWithoutExtension(filename)

        Using memoryStream As New MemoryStream()
            Using zipArchive As New Compression.ZipArchive(memoryStream, Compression.ZipArchiveMode.Create, True)
                ' Create files in zip
                Dim infoEntry As Compression.ZipArchiveEntry = zipArchive.CreateEntry(filename & "/META-INF/reportPackage.json")
                Using writer As New StreamWriter(infoEntry.Open())
                    Dim data = "{ ""documentInfo"": { ""documentType"": ""https://xbrl.org/report-package/2023"" } }"
                    writer.Write(data)
                End Using

                Dim reportEntry As Compression.ZipArchiveEntry = zipArchive.CreateEntry(filename & "/reports/report.json")
                Using writer As New StreamWriter(reportEntry.Open())
                    ' The report extends the taxonomy entry point with .xsd replaced by .json, so
                    ' ".../mod.xsd" becomes ".../mod.json".
                    Dim data = "{ ""documentInfo"": { ""documentType"": ""https://xbrl.org/2021/xbrl-csv"", ""extends"": [ """ & xbrlData.entryPoint.Replace(".xsd", ".json") & """ ] } }"
                    writer.Write(data)
                End Using

                Dim parameterEntry As Compression.ZipArchiveEntry = zipArchive.CreateEntry(filename & "/reports/parameters.csv")
                Using writer As New StreamWriter(parameterEntry.Open())
                    Dim data = "name,value" & vbCrLf &
                               $"entityID,{xbrlData.entityId}" & vbCrLf &
                               $"refPeriod,{xbrlData.refPeriod}" & vbCrLf &
                               $"baseCurrency,{xbrlData.baseCurrency}" & vbCrLf &
                               $"decimalsInteger,{xbrlData.decimalsInteger}" & vbCrLf &
                               $"decimalsMonetary,{xbrlData.decimalsMonetary}"
                    writer.Write(data)
                End Using

                ' One line is written per filing indicator, after a header row.
                Dim filingIndicatorEntry As Compression.ZipArchiveEntry = zipArchive.CreateEntry(filename & "/reports/FilingIndicators.csv")
                Dim sb As New StringBuilder
                sb.Append("templateID,reported" & vbCrLf)
                For Each filingIndicator In xbrlData.filingIndicators
                    sb.Append(filingIndicator.templateId & "," & filingIndicator.reported & vbCrLf)
                Next
                Using writer As New StreamWriter(filingIndicatorEntry.Open())
                    writer.Write(sb.ToString())
                End Using

                ' Create a file for each table (*.csv)
                For Each table As Table In xbrlData.tables
                    ' The table name, lowercased and with spaces replaced by underscores, is used
                    ' as the file name; "Table A 1" becomes "table_a_1.csv".
                    Dim tableEntry As Compression.ZipArchiveEntry = zipArchive.CreateEntry($"{filename}/reports/{table.tableName.ToLower.Replace(" ", "_")}.csv")
                    Dim sbTable As New StringBuilder
                    ' In VB each Order By is a separate stable sort, so the facts end up sorted by
                    ' rowId and, within a row, by columnHeader.
                    Dim lstFacts = From x In table.items
                                   Order By x.columnHeader
                                   Order By x.rowId

                    ' Column headers are "c" plus the header text, quoted, for example "c010".
                    ' Distinct keeps the first occurrence, so columns appear in the order of the
                    ' first row that uses them.
                    Dim ids = (From x In lstFacts
                               Select """c" & x.columnHeader & """").Distinct()
                    sbTable.Append(String.Join(",", ids) & vbCrLf)

                    ' Each row group writes one cell per header column, in header order. A column
                    ' with no fact gets "", and when several facts share a column the first one is
                    ' used.
                    For Each fact In lstFacts.GroupBy(Function(x) x.rowId)
                        For Each element In ids
                            Dim v As String
                            If fact.Any(Function(n) """c" & n.columnHeader & """" = element) Then
                                v = """" & fact.First(Function(n) """c" & n.columnHeader & """" = element).value & """"
                            Else
                                v = """"""
                            End If
                            sbTable.Append(v & ",")
                        Next
                        ' Drops the trailing comma of the row and ends the line.
                        sbTable.Remove(sbTable.Length - 1, 1).Append(vbCrLf)
                    Next

                    Using writer As New StreamWriter(tableEntry.Open())
                        writer.Write(sbTable.ToString())
                    End Using
                Next
            End Using

            Return memoryStream.ToArray()
        End Using

    End Function

    ''' <summary>
    ''' Renders an instance given as text, uploaded under the fixed name "xbrlfile.xbrl", and
    ''' returns the JSON report as XBRLData. It returns Nothing on a timeout or after showing an
    ''' exception's message.
    ''' </summary>
    Public Function RenderJsonFromString(xbrlString As String) As XBRLData

        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook

        Try
            Dim content = New System.Net.Http.MultipartFormDataContent()
            content.Add(New System.Net.Http.StringContent(xbrlString), "xbrl", "xbrlfile.xbrl")

            Dim connection = ApiConnection(XBRL_link, "/api/render?json=true", "POST", content, "")
            Dim id = Split(Split(connection.Content.ReadAsStringAsync().Result, "renderId"":""")(1), """")(0)

            Dim status = Status_loop(XBRL_link, "/api/render/" & id & "/status", "Waiting for XBRL rendering", "Your XBRL Rendering timed out.", app, "")
            If status = "timedout" Then
                Return Nothing
            End If

            'Now it is processed. Retrieving error messages
            Dim connection2 = ApiConnection(XBRL_link, "/api/render/" & id & "/errors?plaintext=true", "GET", Nothing, "")
            Dim errormessage = connection2.Content.ReadAsStringAsync().Result

            If Not errormessage = "" Then
                'There are errors in the rendering
                SaveErrors(wb, errormessage)
                MsgBox("Errors found during rendering. Check the sheet 'XBRL errors'", vbCritical, "Errors Found!")
            End If

            Dim connection3 = ApiConnection(XBRL_link, "/api/render/" & id & "/report", "GET", Nothing, "")
            Dim jsonversion = connection3.Content.ReadAsStringAsync().Result
            Return JsonConvert.DeserializeObject(Of XBRLData)(jsonversion)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            app.StatusBar = ""
            token = ""
        End Try

        ' Reached only when the Catch block has handled an exception.
        Return Nothing

    End Function

    ''' <summary>
    ''' Renders an instance file and returns the JSON report without writing it to the workbook. The
    ''' file is read before the Try block, so a read failure reaches the caller rather than a
    ''' message box.
    ''' </summary>
    Public Function RenderJsonPure(filename As String) As XBRLData

        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = app.ActiveWorkbook

        Dim xbrlcontent = My.Computer.FileSystem.ReadAllText(filename)

        Dim content = New System.Net.Http.MultipartFormDataContent()
        content.Add(New System.Net.Http.StringContent(xbrlcontent), "xbrl", Path.GetFileName(filename))

        Try
            Dim connection = ApiConnection(XBRL_link, "/api/render?json=true", "POST", content, "")
            Dim id = Split(Split(connection.Content.ReadAsStringAsync().Result, "renderId"":""")(1), """")(0)

            Dim status = Status_loop(XBRL_link, "/api/render/" & id & "/status", "Waiting for XBRL rendering", "Your XBRL Rendering timed out.", app, "")
            If status = "timedout" Then
                Return Nothing
            End If

            'Now it is processed. Retrieving error messages
            Dim connection2 = ApiConnection(XBRL_link, "/api/render/" & id & "/errors?plaintext=true", "GET", Nothing, "")
            Dim errormessage = connection2.Content.ReadAsStringAsync().Result

            If Not errormessage = "" Then
                'There are errors in the rendering
                SaveErrors(wb, errormessage)
                MsgBox("Errors found during rendering. Check the sheet 'XBRL errors'", vbCritical, "Errors Found!")
            End If

            Dim connection3 = ApiConnection(XBRL_link, "/api/render/" & id & "/report", "GET", Nothing, "")
            Dim jsonversion = connection3.Content.ReadAsStringAsync().Result
            Dim newT = JsonConvert.DeserializeObject(Of XBRLData)(jsonversion)


            ' The status bar and token are cleared here on success and again in the Catch block,
            ' since this method has no Finally.
            app.StatusBar = ""
            token = ""
            Return newT
        Catch ex As Exception
            MsgBox(ex.Message)
            app.StatusBar = ""
            token = ""
            Return Nothing
        End Try

    End Function

End Module
