Imports Microsoft.Office.Interop.Excel

Public Class ThisAddIn

    ''' <summary>
    ''' The HttpClient of the signed-in API connection; the Login form sets it, logout clears it.
    ''' </summary>
    Public Property APIClient As System.Net.Http.HttpClient

    Private Sub ThisAddIn_Startup() Handles MyBase.Startup
        Update.CheckForAddInUpdates()
    End Sub

    ''' <summary>
    ''' The tab is shown only for templates, which hold a "General data" sheet; FileKind is the
    ''' first word of its PP_Taxonomy ("SII 2.4.0" gives "SII").
    ''' </summary>
    Private Sub Application_WorkbookActivate(ByVal Wb As Workbook) Handles Application.WorkbookActivate
        Dim ribbon As Tools = Globals.Ribbons.Tools
        Dim generalData As Worksheet = Nothing
        Try
            generalData = Wb.Sheets("General data")
        Catch
        End Try

        GlobalVariables.FileKind = ""
        ribbon.XMLExport.Visible = False
        ribbon.DorneLor.Visible = generalData IsNot Nothing
        If generalData IsNot Nothing Then
            Try
                GlobalVariables.FileKind = Split(Trim(CStr(generalData.Range("PP_Taxonomy").Value)), " ")(0)
            Catch
            End Try
            For Each ws As Worksheet In Wb.Worksheets
                If ws.Visible = XlSheetVisibility.xlSheetVisible AndAlso Custom_Conversions.IfTagged(ws) Then ribbon.XMLExport.Visible = True
            Next
        End If
        ribbon.AppLabel.Label = "Version: " & My.Application.Info.Version.ToString(3)
    End Sub

End Class
