' Handles the Tools ribbon group's buttons, each opening a form or dialog or clearing the add-in's
' shared API client. Dialogs opened with ShowDialog block the ribbon until closed, while forms
' opened with Show stay modeless.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports System.Windows.Forms

Partial Public Class Tools

    Private Sub BtnAbout_Click(sender As Object, e As RibbonControlEventArgs) Handles btnAbout.Click
        AboutDialog.ShowDialog()
    End Sub

    Private Sub btnFileReportTool_Click(sender As Object, e As RibbonControlEventArgs) Handles btnFileReportTool.Click
        ' Recalculates the active sheet first, so its formula values are current when the report
        ' form opens.
        Globals.ThisAddIn.Application.ActiveSheet.Calculate()
        Forms.UnmappedFileReportDialog.Show()
    End Sub

    Private Sub BtnForeignImport_Click(sender As Object, e As RibbonControlEventArgs) Handles btnForeignImport.Click
        Form_ForeignImport.Show()
    End Sub

    Private Sub BtnFormSettings_Click(sender As Object, e As RibbonControlEventArgs) Handles btnFormSettings.Click
        My.Forms.ProxySettings.ShowDialog()
    End Sub

    Private Sub btnFormulaGenerator_Click(sender As Object, e As RibbonControlEventArgs) Handles btnFormulaGenerator.Click
        Floating_DistributionTable.Show()
    End Sub

    Private Sub btnHistoryInventory_Click(sender As Object, e As RibbonControlEventArgs) Handles btnHistoryInventory.Click
        HistoricalInventoryDialog.Show()
    End Sub

    Private Sub btnAPILogin_Click(sender As Object, e As RibbonControlEventArgs) Handles btnAPILogin.Click
        ' Allow the user to override an existing connection with this action
        If Globals.ThisAddIn.APIClient Is Nothing OrElse
           MessageBox.Show("An existing connection is already in progress. Are you sure you would like to RESET your current connection?", "Create New Connection", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' OrElse short-circuits, so the prompt appears only when a client already exists;
            ' choosing No leaves that client in place and opens nothing.
            Login.Show()
        End If
    End Sub

    Private Sub btnAPILogout_Click(sender As Object, e As RibbonControlEventArgs) Handles btnAPILogout.Click
        If Globals.ThisAddIn.APIClient Is Nothing OrElse
           MessageBox.Show("Are you sure you would like to destroy your existing connection?", "Create New Connection", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' Logout only drops the shared reference; with no client, the prompt is skipped and
            ' Nothing is assigned again.
            Globals.ThisAddIn.APIClient = Nothing
        End If
    End Sub
End Class
