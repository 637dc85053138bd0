Imports System.IO
Imports System.Net.Http
Imports Microsoft.Office.Interop

Partial Module API_Functions

    ''' <summary>
    ''' The twin of ConvertToXBRLCSV that saves the converted XBRL instance itself: .xbrl, or .xml
    ''' after the B2P1/B2P2 post-processing, with the HTML report beside it.
    ''' </summary>
    Public Sub Convert()
        Dim ExcelApp As Excel.Application = Globals.ThisAddIn.Application
        Dim workbook = ExcelApp.ActiveWorkbook
        ' The workbook is copied to the temp folder under its own name. That copy is what gets
        ' uploaded, and the Finally block deletes it.
        Dim XBRLExcelfile As String = Environ("temp") & "\" & workbook.Name
        Dim saveFile As String

        Try
            ' As in ConvertToXBRLCSV: a template without the PP names gets them on D20 and D22.
            Dim LabelSheet As Excel.Worksheet = workbook.Sheets("General data")
            ' Reading a missing name throws, and the Catch then adds both names; a missing
            ' "General data" sheet throws earlier and leaves the procedure.
            Try
                Dim LabelRange As Excel.Range = LabelSheet.Names("PP_Taxonomy")
            Catch
                LabelSheet.Names.Add("PP_Taxonomy", LabelSheet.Range("D20"))
                LabelSheet.Names.Add("PP_Module", LabelSheet.Range("D22"))
            End Try

            ' SaveCopyAs captures unsaved edits without changing the open workbook's path.
            workbook.SaveCopyAs(XBRLExcelfile)
            Dim multiContent = New MultipartFormDataContent
            Dim FileToConvert() As Byte = File.ReadAllBytes(XBRLExcelfile)
            multiContent.Add(New ByteArrayContent(FileToConvert, 0, FileToConvert.Length), "xlsx", Path.GetFileName(XBRLExcelfile))
            ' The POST response body is the conversion id, and every later request path is built
            ' from it.
            Dim conversionId As String = ApiConnection(XBRL_link, "/api/conversion/convert", "POST", multiContent, "").Content.ReadAsStringAsync.Result
            ' Exit Sub still runs the Finally block, so the copy, status bar and token are
            ' cleared.
            If Status_loop(XBRL_link, "/api/conversion/" & conversionId & "/status", "Waiting for XBRL conversion", "Your XBRL Conversion timed out.", ExcelApp, "") = "timedout" Then Exit Sub
            Dim Errortext As String = ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/errors?plaintext=true", "GET", Nothing, "").Content.ReadAsStringAsync.Result
            If Errortext <> "" Then
                SaveErrors(workbook, Errortext)
                ' The errors are already stored by SaveErrors; answering No ends before anything
                ' is saved or shown.
                If MsgBox(Left(Replace(Errortext, vbCrLf, vbCrLf & vbCrLf), 1000) & "Do you want to continue?", vbYesNo, "XBRL validation report - critical errors") <> vbYes Then Exit Sub
            End If

            ' Replace works on the whole path, so "C:\R\Q1.xlsx" gives "C:\R\Q1.xbrl".
            Dim ReportFileName As String = Replace(Replace(workbook.Path & "\" & workbook.Name, ".xlsx", ".xbrl"), ".xlsm", ".xbrl")
            Dim SaveForm As New SaveTypeForm
            SaveForm.ShowDialog()
            If SaveType = "Cancel" Then
                saveFile = Path.GetTempPath() & Path.GetFileName(Replace(ReportFileName, ".xbrl", ".html"))
            ElseIf SaveType = "ShowOnly" Then
                ' ShowOnly writes nothing at this path; only the .htm report beside it is written.
                saveFile = ReportFileName
            Else
                saveFile = ReportFileName
                If SaveType = "SaveAs" Then
                    Do
                        saveFile = ExcelApp.GetSaveAsFilename(ReportFileName, "XBRL files (*.xbrl),*.xbrl", , "Save XBRL file")
                        If Not File.Exists(saveFile) OrElse MsgBox("A file already exists with this name. Do you want to overwrite it?", vbYesNo) = vbYes Then Exit Do
                    Loop
                    If saveFile = "False" Then Exit Sub
                End If

                ExcelApp.StatusBar = "Saving file..."
                Dim XBRLBytes() As Byte = ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/xbrl", "GET", Nothing, "").Content.ReadAsByteArrayAsync.Result
                ' A non-empty useWorkflow setting uploads the bytes instead of writing them;
                ' upload errors are shown, and the report is still written afterwards.
                If GetSetting("PPTools", "ProxySettings", "useWorkflow", "") <> "" Then
                    Try
                        ' Errortext = "" passes True only when the conversion reported no errors.
                        UploadFileToPortal(GetSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", ""), XBRLBytes, Path.GetFileName(ReportFileName), Errortext = "", ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/report", "GET", Nothing, "").Content.ReadAsStringAsync.Result)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                Else
                    SaveSetting("PPTagger", "Creds", "CurrentFileName", saveFile)
                    Dim XBRLTextFile As String = System.Text.Encoding.UTF8.GetString(XBRLBytes)
                    ' The module checks come first, so the SII repair runs only when the module is
                    ' neither B2P2 nor B2P1.
                    If workbook.Worksheets("General data").range("PP_Module").value = "B2P2" Then
                        XBRLTextFile = AddSchemasAndPostParserToB2P2(XBRLTextFile, workbook)
                        saveFile = Replace(saveFile, ".xbrl", ".xml")
                    ElseIf workbook.Worksheets("General data").range("PP_Module").value = "B2P1" Then
                        XBRLTextFile = AddSchemasAndPostParserToB2P1(XBRLTextFile, workbook)
                        saveFile = Replace(saveFile, ".xbrl", ".xml")
                    ElseIf workbook.Worksheets("General data").range("PP_Taxonomy").value.ToString.StartsWith("SII") Then
                        XBRLTextFile = RepairSII280(XBRLTextFile)
                    End If
                    ' Any existing file is overwritten, since the overwrite was already confirmed
                    ' for SaveAs.
                    File.WriteAllText(saveFile, XBRLTextFile)
                End If
            End If

            Dim htmlReport As String = ApiConnection(XBRL_link, "/api/conversion/" & conversionId & "/report", "GET", Nothing, "").Content.ReadAsStringAsync.Result
            Dim htmlFile As String = Replace(Replace(saveFile, ".xbrl", ".htm"), ".xml", ".htm")
            File.WriteAllText(htmlFile, ChangeHTMLString(htmlReport, Errortext))
            Desktop.Open(htmlFile)
        Finally
            ' Dir returns "" for a missing file, so the copy is deleted only if it exists.
            If Dir(XBRLExcelfile) <> "" Then Kill(XBRLExcelfile)
            ExcelApp.StatusBar = ""
            token = ""
        End Try
    End Sub
End Module
