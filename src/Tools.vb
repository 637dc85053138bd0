' Ribbon click handlers for an Excel add-in: each one collects what it needs from the user and
' passes it to module methods that do the real work. That input may be a chosen file, a yes/no
' answer, a toggle state or an administrator check. The two conversion buttons start their work on
' a background Task and return at once. The other handlers run on the UI thread. The handlers
' share no fields, so any click order works; the only common context is the active workbook
' reached through Globals.ThisAddIn.
Imports System.Net.Http
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports SymeVik.Transfer_Data
Imports System.Threading.Tasks
Imports System.Security.Principal
Imports Newtonsoft.Json.Linq
Imports System.Security

Public Class Tools

    Private Sub ClearData_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ClearData.Click
        Clear_Data.Clear_File(True)
    End Sub

    Private Sub LoadXLSTemplate_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs)

    End Sub

    Private Sub LoadXBRLFile_Click(ByVal sender As Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles LoadXBRLFile.Click
        ' Any error in the steps below jumps to L0, which shows it and ends the import.
        On Error GoTo L0

1:      Dim FDialog As New OpenFileDialog
        ' ShowDialog's result is ignored; a cancelled dialog leaves FileName empty, and the empty
        ' check that follows ends the handler before anything is imported.
        With FDialog
            .Title = "Open the XBRL file"
            .Filter = "XBRL files (*.xbrl;*.xml)|*.xbrl;*.xml"
            .ShowDialog()
        End With

2:      Dim XBRL = FDialog.FileName

3:      FDialog = Nothing
4:      If XBRL = "" Then Exit Sub

5:      API_Functions.AddGeneralDataInfo(XBRL)

6:      API_Functions.RenderJson(XBRL)

' Execution reaches L0 on success as well, where Err.Number is 0, so the message box appears only
' when a numbered step failed.
L0:
        If Err.Number <> 0 Then MsgBox(Err.Description)

    End Sub

    Private Sub CheckForUpdates_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles CheckForUpdates.Click
        Update.CheckForUpdates()
    End Sub

    Private Sub XBRLConversion_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles XBRLConversion.Click
        ' The Task is started and not kept or awaited, so Convert runs on a thread-pool thread
        ' while the ribbon stays responsive.
        Dim Convert As New Task(AddressOf API_Functions.Convert)
        Convert.Start()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs)

    End Sub

    Private Sub ProxySettings_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ProxySettings.Click
        ' Any error while creating or showing the form jumps to the empty L0 label, so the handler
        ' ends without a message.
        On Error GoTo L0
        Dim frm As New ProxySettings
        frm.Show()

L0:
    End Sub

    Private Sub AuditXBRL_Click(ByVal sender As Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles AuditXBRL.Click
        ' This uses the same file prompt as LoadXBRLFile, and an empty FileName from a cancel
        ' stops the handler below.
        Dim FDialog As New OpenFileDialog
        With FDialog
            .Title = "Open the XBRL file"
            .Filter = "XBRL files (*.xbrl;*.xml)|*.xbrl;*.xml"
            .ShowDialog()
        End With

        Dim XBRL = FDialog.FileName
        FDialog = Nothing

        If XBRL = "" Then
            Exit Sub
        End If

        ' Validation is optional, but Render at the end runs for every chosen file whether the
        ' answer is Yes or No.
        If MsgBox("Do you want to validate the XBRL file?", vbYesNo, "Validate XBRL") = vbYes Then

            Dim xlApp = Globals.ThisAddIn.Application()

            Dim wsheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            ' The Worksheets lookup by name throws when the active workbook has no sheet called
            ' DNB. The catch then leaves wsheet as Nothing, so Validate receives False and no
            ' sheet; with a DNB sheet it receives True and that sheet.
            Try
                wsheet = xlApp.ActiveWorkbook.Worksheets("DNB")
            Catch ex As Exception

            End Try

            If wsheet Is Nothing = False Then
                API_Functions.Validate(XBRL, True, xlApp.ActiveWorkbook.Worksheets("DNB"))
            Else

                API_Functions.Validate(XBRL, False, Nothing)
            End If
        End If

        API_Functions.Render(XBRL)

    End Sub

    ''' <summary>
    ''' The values button passes True; the formulas button's handler passes False.
    ''' </summary>
    Private Sub ImportXLSValues_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ImportXLSValues.Click
        Import_Excel(True)

    End Sub

    Private Sub ImportXLSFormulas_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ImportXLSFormulas.Click
        Import_Excel(False)
    End Sub

    Private Sub ChangelogButton_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ChangelogButton.Click
        ' Switching the changelog requires the current Windows user to be in the built-in
        ' Administrators role.
        Dim currentidentity As WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(currentidentity)
        Dim isAdmin As Boolean = principal.IsInRole(WindowsBuiltInRole.Administrator)
        If isAdmin Then 'if it is running as Admin

            ' Checked already holds the state after the user's toggle. Checking adds the changelog
            ' sheet and relabels the button, while unchecking only restores the activate label.
            If ChangelogButton.Checked = False Then
                ChangelogButton.Checked = False
                ChangelogButton.Label = "Activate changelog"

            Else
                If ChangelogButton.Checked = True Then
                    ChangeWorkbook.AddChangeLogSheet()
                    ChangelogButton.Label = "Deactivate changelog"
                End If
            End If

        Else
            ' A non-administrator's toggle is reversed: a new check is cleared, and an uncheck is
            ' set back on, after explaining why.
            If ChangelogButton.Checked = True Then
                MsgBox("Run Excel as Administrator to switch on the changelog.")
                ChangelogButton.Checked = False
            Else
                MsgBox("Run Excel as Administrator to switch off the changelog.")
                ChangelogButton.Checked = True
            End If

        End If
    End Sub

    Private Sub Manual_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Manual.Click


        ' SecurityProtocol is a process-wide ServicePointManager setting, so it also applies to
        ' later connections made elsewhere in the add-in.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim url As String = "https://www.vendor.example/downloads/manuals/Conversion%20Tools%20Manual.pdf"

        Desktop.Open(url)


    End Sub

    Private Sub XMLExport_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles XMLExport.Click
        Custom_Conversions.CreateSchemaA()
    End Sub

    Private Sub TXTImport_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles TXTImport.Click
        ' A Yes answer passes True to ImportSchemaAData and a No passes False, so the import runs
        ' either way.
        If MsgBox("Do you want to clear previously filled in data?", vbYesNo) = vbYes Then
            Custom_Conversions.ImportSchemaAData(True)
        Else
            Custom_Conversions.ImportSchemaAData(False)
        End If


    End Sub

    Private Sub XbrlCSVConvert_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles XbrlCSVConvert.Click
        ' ConvertToXBRLCSV is started on a background Task in the same way as Convert, and the
        ' handler returns without waiting for it.
        Dim ConvertCSV As New Task(AddressOf API_Functions.ConvertToXBRLCSV)
        ConvertCSV.Start()
    End Sub


End Class
