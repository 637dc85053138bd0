Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

Module Update
    ''' <summary>
    ''' The download site's base address is a setting, so the add-in can be pointed at another site.
    ''' </summary>
    Public DownloadSite As String = GetSetting("PPTools", "ProxySettings", "DownloadSite", "https://www.dornelor.com")
    Public link As String = DownloadSite & "/downloads/dornelorconversiontools/"
    Public AddinName As String = "DorneLor_Conversion_Tools"
    ''' <summary>
    ''' This is read when the module is first used, so Globals.ThisAddIn must already be set by
    ''' then.
    ''' </summary>
    Public oxlApp As Microsoft.Office.Interop.Excel.Application = Globals.ThisAddIn.Application

    Public Sub CheckForAddInUpdates()
        Dim xtentVersion As String
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' The version is built as Major.Minor.Build, for example 1.4.2. It is compared as
            ' plain text with the downloaded file, so any difference, older or newer, is offered
            ' as an update.
            xtentVersion = My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

            Dim url As String = link & "fileversion.txt"
            Dim webClient As New System.Net.WebClient
            Dim result As String = ""
            Dim reader As StreamReader = New StreamReader(webClient.OpenRead(url))
            result = reader.ReadToEnd()
            reader.Close()
            If result <> xtentVersion Then
                Dim responseValue As MsgBoxResult = MsgBox("There is an update available (" & xtentVersion & " -> " & result & ". Do you want to update your Add-In?", vbYesNo)
                If responseValue = vbYes Then
                    ' Any installer left in the temp folder is deleted first, so DownloadFile
                    ' writes a fresh copy under the same name.
                    If File.Exists(Path.GetTempPath & AddinName & ".msi") Then File.Delete(Path.GetTempPath & AddinName & ".msi")
                    webClient.DownloadFile(link & AddinName & ".msi", Path.GetTempPath & AddinName & ".msi")
                    ' The downloaded installer is handed to the shell to run. The running add-in
                    ' is replaced only after Excel restarts, which the next message asks for.
                    Desktop.Open(Path.GetTempPath & AddinName & ".msi")
                    MsgBox("Please restart Excel to complete the update")
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Sub CheckForUpdates()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim updateLink As String = ""
        Dim updateVersion As String = ""
        Dim xltBk As Microsoft.Office.Interop.Excel.Workbook
        Dim Taxonomy As String
        Dim FileVersion As String

        xltBk = oxlApp.ActiveWorkbook

        Try
            ' Both values come from named ranges on the "General data" sheet. A missing sheet or
            ' range throws and is reported by the outer Catch.
            Taxonomy = xltBk.Sheets("General data").range("PP_Taxonomy").value()
            FileVersion = xltBk.Sheets("General data").range("rVersion").value()

            Dim XMLManager As New System.Xml.XmlDocument
            XMLManager.Load(DownloadSite & "/downloads/templates/versionmanager.xml")
            Try
                ' The taxonomy picks the file element whose taxonomy attribute matches. Its text
                ' is the latest version, and its href attribute is the download address.
                updateVersion = XMLManager.SelectSingleNode("//file[@taxonomy='" & Taxonomy & "']").InnerText
                updateLink = XMLManager.SelectSingleNode("//file[@taxonomy='" & Taxonomy & "']").Attributes("href").Value
            Catch ex As Exception
                ' When no element matches, SelectSingleNode returns Nothing and the member access
                ' throws. The empty version then leads to the "no updates" message.
                updateVersion = ""
            End Try

            If updateVersion <> "" Then
                If FileVersion <> updateVersion Then
                    Dim responseValue As MsgBoxResult = MsgBox("There is a new version available:" & vbNewLine & vbNewLine & FileVersion & " -> " & updateVersion & vbNewLine & vbNewLine & "Do you want to update?", vbYesNo, "Template update available")
                    If responseValue = vbYes Then
                        UpdateFiles(updateLink)
                    End If
                Else
                    MsgBox("There are no updates available.")
                End If
            Else
                MsgBox("There are no updates available.")
            End If
        Catch ex As Exception
            ' A failed download or update is shown, and Excel gets back its events and alerts.
            oxlApp.EnableEvents = True
            oxlApp.DisplayAlerts = True
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The active workbook is swapped for a fresh template copy. The download is opened and data is
    ''' moved between the two. The old file is kept beside it with "-old" appended, and the new
    ''' workbook takes the old path.
    ''' </summary>
    Public Sub UpdateFiles(href As String)
        Dim xltBk As Microsoft.Office.Interop.Excel.Workbook
        Dim xltBk2 As Workbook
        Dim oldName As String
        Dim XBRL As API_Functions.XBRLData
        Dim WebClient As New System.Net.WebClient

        xltBk = oxlApp.ActiveWorkbook
        oldName = xltBk.FullName

        WebClient.DownloadFile(href, Path.GetTempPath() & "\DorneLor_TempFile.xlsm")

        ' Events are off while the template opens, so its workbook event code does not run during
        ' the open.
        oxlApp.EnableEvents = False
        xltBk2 = oxlApp.Workbooks.Open(Path.GetTempPath() & "\DorneLor_TempFile.xlsm")
        oxlApp.EnableEvents = True

        ' The returned XBRL data is kept and added to the new workbook only after the
        ' save-and-swap below.
        XBRL = TransferDataNormal(xltBk2, xltBk, False)

        oxlApp.DisplayAlerts = False
        ' Alerts are off, so SaveAs and Close do not prompt. For example, Book.xlsm is saved as
        ' Book.xlsm-old, which frees the original path for the new workbook.
        xltBk.SaveAs(xltBk.FullName & "-old")
        xltBk.Close()
        ' oldName was captured before the rename, because FullName changes after SaveAs.
        xltBk2.SaveAs(oldName)

        xltBk2.Activate()

        ' If a step above throws, CheckForUpdates' Catch turns events and alerts back on instead.
        oxlApp.DisplayAlerts = True

        API_Functions.AddDataToFile(XBRL, True)

        oxlApp.StatusBar = ""
        MsgBox("File has been updated.")
    End Sub

End Module
