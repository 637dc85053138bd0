Partial Class Tools
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.DorneLor = Me.Factory.CreateRibbonTab()
        Me.General = Me.Factory.CreateRibbonGroup()
        Me.XBRLConversion = Me.Factory.CreateRibbonButton()
        Me.XbrlCSVConvert = Me.Factory.CreateRibbonButton()
        Me.AuditXBRL = Me.Factory.CreateRibbonButton()
        Me.XMLExport = Me.Factory.CreateRibbonButton()
        Me.Solvency = Me.Factory.CreateRibbonGroup()
        Me.LoadXLSTemplate = Me.Factory.CreateRibbonMenu()
        Me.ImportXLSValues = Me.Factory.CreateRibbonButton()
        Me.ImportXLSFormulas = Me.Factory.CreateRibbonButton()
        Me.LoadXBRLFile = Me.Factory.CreateRibbonButton()
        Me.TXTImport = Me.Factory.CreateRibbonButton()
        Me.Edit = Me.Factory.CreateRibbonGroup()
        Me.ClearData = Me.Factory.CreateRibbonButton()
        Me.Settings = Me.Factory.CreateRibbonGroup()
        Me.ProxySettings = Me.Factory.CreateRibbonButton()
        Me.CheckForUpdates = Me.Factory.CreateRibbonButton()
        Me.ChangelogButton = Me.Factory.CreateRibbonToggleButton()
        Me.Manual = Me.Factory.CreateRibbonButton()
        Me.versionlabel = Me.Factory.CreateRibbonGroup()
        Me.AppLabel = Me.Factory.CreateRibbonLabel()
        Me.ToolsGroup = Me.Factory.CreateRibbonGroup()
        Me.btnAbout = Me.Factory.CreateRibbonButton()
        Me.btnFileReportTool = Me.Factory.CreateRibbonButton()
        Me.btnForeignImport = Me.Factory.CreateRibbonButton()
        Me.btnFormSettings = Me.Factory.CreateRibbonButton()
        Me.btnFormulaGenerator = Me.Factory.CreateRibbonButton()
        Me.btnHistoryInventory = Me.Factory.CreateRibbonButton()
        Me.btnAPILogin = Me.Factory.CreateRibbonButton()
        Me.btnAPILogout = Me.Factory.CreateRibbonButton()
        Me.DorneLor.SuspendLayout()
        Me.General.SuspendLayout()
        Me.Solvency.SuspendLayout()
        Me.Edit.SuspendLayout()
        Me.Settings.SuspendLayout()
        Me.versionlabel.SuspendLayout()
        Me.ToolsGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'DorneLor
        '
        Me.DorneLor.Groups.Add(Me.General)
        Me.DorneLor.Groups.Add(Me.Solvency)
        Me.DorneLor.Groups.Add(Me.Edit)
        Me.DorneLor.Groups.Add(Me.Settings)
        Me.DorneLor.Groups.Add(Me.ToolsGroup)
        Me.DorneLor.Groups.Add(Me.versionlabel)
        Me.DorneLor.Label = "DorneLor Conversion Tools"
        Me.DorneLor.Name = "DorneLor"
        Me.DorneLor.Visible = False
        '
        'General
        '
        Me.General.Items.Add(Me.XBRLConversion)
        Me.General.Items.Add(Me.XbrlCSVConvert)
        Me.General.Items.Add(Me.AuditXBRL)
        Me.General.Items.Add(Me.XMLExport)
        Me.General.Label = "Conversion"
        Me.General.Name = "General"
        '
        'XBRLConversion
        '
        Me.XBRLConversion.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.XBRLConversion.Label = "Convert to XBRL"
        Me.XBRLConversion.Name = "XBRLConversion"
        Me.XBRLConversion.OfficeImageId = "ExportXmlFile"
        Me.XBRLConversion.ShowImage = True
        '
        'XbrlCSVConvert
        '
        Me.XbrlCSVConvert.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.XbrlCSVConvert.Label = "Convert to XBRL-CSV"
        Me.XbrlCSVConvert.Name = "XbrlCSVConvert"
        Me.XbrlCSVConvert.OfficeImageId = "ExportSavedExports"
        Me.XbrlCSVConvert.ShowImage = True
        '
        'AuditXBRL
        '
        Me.AuditXBRL.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.AuditXBRL.Label = "Audit XBRL file"
        Me.AuditXBRL.Name = "AuditXBRL"
        Me.AuditXBRL.OfficeImageId = "SignatureShow"
        Me.AuditXBRL.ShowImage = True
        '
        'XMLExport
        '
        Me.XMLExport.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.XMLExport.Label = "Convert to XML"
        Me.XMLExport.Name = "XMLExport"
        Me.XMLExport.OfficeImageId = "XmlExport"
        Me.XMLExport.ShowImage = True
        Me.XMLExport.Visible = False
        '
        'Solvency
        '
        Me.Solvency.Items.Add(Me.LoadXLSTemplate)
        Me.Solvency.Items.Add(Me.LoadXBRLFile)
        Me.Solvency.Items.Add(Me.TXTImport)
        Me.Solvency.Label = "Data"
        Me.Solvency.Name = "Solvency"
        '
        'LoadXLSTemplate
        '
        Me.LoadXLSTemplate.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.LoadXLSTemplate.Items.Add(Me.ImportXLSValues)
        Me.LoadXLSTemplate.Items.Add(Me.ImportXLSFormulas)
        Me.LoadXLSTemplate.ItemSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.LoadXLSTemplate.Label = "Import Excel Template"
        Me.LoadXLSTemplate.Name = "LoadXLSTemplate"
        Me.LoadXLSTemplate.OfficeImageId = "ImportExcel"
        Me.LoadXLSTemplate.ShowImage = True
        '
        'ImportXLSValues
        '
        Me.ImportXLSValues.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImportXLSValues.Description = "Imports only the calculated values from the source, instead of importing the ent" &
    "ire formulas."
        Me.ImportXLSValues.Label = "Import values"
        Me.ImportXLSValues.Name = "ImportXLSValues"
        Me.ImportXLSValues.OfficeImageId = "ConstrainNumeric"
        Me.ImportXLSValues.ShowImage = True
        '
        'ImportXLSFormulas
        '
        Me.ImportXLSFormulas.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ImportXLSFormulas.Description = "Imports the formulas from the source, instead of only the calculated values."
        Me.ImportXLSFormulas.Label = "Import formulas"
        Me.ImportXLSFormulas.Name = "ImportXLSFormulas"
        Me.ImportXLSFormulas.OfficeImageId = "TableFormulaDialog"
        Me.ImportXLSFormulas.ShowImage = True
        '
        'LoadXBRLFile
        '
        Me.LoadXBRLFile.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.LoadXBRLFile.Label = "Import XBRL File"
        Me.LoadXBRLFile.Name = "LoadXBRLFile"
        Me.LoadXBRLFile.OfficeImageId = "ImportXmlFile"
        Me.LoadXBRLFile.ScreenTip = "Imports XBRL file into the template."
        Me.LoadXBRLFile.ShowImage = True
        Me.LoadXBRLFile.SuperTip = "Capable of importing XBRL files created by other tools than DorneLor. Make sure " &
    "that the Excel file is capable of showing the used XBRL taxonomy."
        '
        'TXTImport
        '
        Me.TXTImport.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.TXTImport.Label = "Import data"
        Me.TXTImport.Name = "TXTImport"
        Me.TXTImport.OfficeImageId = "ImportTextFile"
        Me.TXTImport.ShowImage = True
        '
        'Edit
        '
        Me.Edit.Items.Add(Me.ClearData)
        Me.Edit.Label = "Edit"
        Me.Edit.Name = "Edit"
        '
        'ClearData
        '
        Me.ClearData.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ClearData.Label = "Clear data"
        Me.ClearData.Name = "ClearData"
        Me.ClearData.OfficeImageId = "ReviewRejectChange"
        Me.ClearData.ScreenTip = "Clears all data from the Excel file."
        Me.ClearData.ShowImage = True
        '
        'Settings
        '
        Me.Settings.Items.Add(Me.ProxySettings)
        Me.Settings.Items.Add(Me.CheckForUpdates)
        Me.Settings.Items.Add(Me.ChangelogButton)
        Me.Settings.Items.Add(Me.Manual)
        Me.Settings.Label = "Settings"
        Me.Settings.Name = "Settings"
        '
        'ProxySettings
        '
        Me.ProxySettings.Label = "Proxy Settings"
        Me.ProxySettings.Name = "ProxySettings"
        Me.ProxySettings.OfficeImageId = "ServerConnection"
        Me.ProxySettings.ShowImage = True
        '
        'CheckForUpdates
        '
        Me.CheckForUpdates.Label = "Check for updates"
        Me.CheckForUpdates.Name = "CheckForUpdates"
        Me.CheckForUpdates.OfficeImageId = "RecurrenceEdit"
        Me.CheckForUpdates.ShowImage = True
        '
        'ChangelogButton
        '
        Me.ChangelogButton.Label = "Activate Changelog"
        Me.ChangelogButton.Name = "ChangelogButton"
        Me.ChangelogButton.OfficeImageId = "ReviewTrackChanges"
        Me.ChangelogButton.ShowImage = True
        '
        'Manual
        '
        Me.Manual.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Manual.Label = "Download Manual"
        Me.Manual.Name = "Manual"
        Me.Manual.OfficeImageId = "Help"
        Me.Manual.ShowImage = True
        '
        'ToolsGroup
        '
        Me.ToolsGroup.Items.Add(Me.btnAbout)
        Me.ToolsGroup.Items.Add(Me.btnFileReportTool)
        Me.ToolsGroup.Items.Add(Me.btnForeignImport)
        Me.ToolsGroup.Items.Add(Me.btnFormSettings)
        Me.ToolsGroup.Items.Add(Me.btnFormulaGenerator)
        Me.ToolsGroup.Items.Add(Me.btnHistoryInventory)
        Me.ToolsGroup.Items.Add(Me.btnAPILogin)
        Me.ToolsGroup.Items.Add(Me.btnAPILogout)
        Me.ToolsGroup.Label = "Tools"
        Me.ToolsGroup.Name = "ToolsGroup"
        '
        'btnAbout
        '
        Me.btnAbout.Label = "About"
        Me.btnAbout.Name = "btnAbout"
        Me.btnAbout.OfficeImageId = "Info"
        Me.btnAbout.ShowImage = True
        '
        'btnFileReportTool
        '
        Me.btnFileReportTool.Label = "File Report Tool"
        Me.btnFileReportTool.Name = "btnFileReportTool"
        Me.btnFileReportTool.OfficeImageId = "FileDocumentInspect"
        Me.btnFileReportTool.ShowImage = True
        '
        'btnForeignImport
        '
        Me.btnForeignImport.Label = "Foreign Import"
        Me.btnForeignImport.Name = "btnForeignImport"
        Me.btnForeignImport.OfficeImageId = "ImportTextFile"
        Me.btnForeignImport.ShowImage = True
        '
        'btnFormSettings
        '
        Me.btnFormSettings.Label = "Settings"
        Me.btnFormSettings.Name = "btnFormSettings"
        Me.btnFormSettings.OfficeImageId = "ControlProperties"
        Me.btnFormSettings.ShowImage = True
        '
        'btnFormulaGenerator
        '
        Me.btnFormulaGenerator.Label = "Formula Generator"
        Me.btnFormulaGenerator.Name = "btnFormulaGenerator"
        Me.btnFormulaGenerator.OfficeImageId = "FunctionWizard"
        Me.btnFormulaGenerator.ShowImage = True
        '
        'btnHistoryInventory
        '
        Me.btnHistoryInventory.Label = "History Inventory"
        Me.btnHistoryInventory.Name = "btnHistoryInventory"
        Me.btnHistoryInventory.OfficeImageId = "ReviewShowMarkup"
        Me.btnHistoryInventory.ShowImage = True
        '
        'btnAPILogin
        '
        Me.btnAPILogin.Label = "API Login"
        Me.btnAPILogin.Name = "btnAPILogin"
        Me.btnAPILogin.OfficeImageId = "SignatureShow"
        Me.btnAPILogin.ShowImage = True
        '
        'btnAPILogout
        '
        Me.btnAPILogout.Label = "API Logout"
        Me.btnAPILogout.Name = "btnAPILogout"
        Me.btnAPILogout.OfficeImageId = "SignatureShow"
        Me.btnAPILogout.ShowImage = True
        '
        'versionlabel
        '
        Me.versionlabel.Items.Add(Me.AppLabel)
        Me.versionlabel.Name = "versionlabel"
        '
        'AppLabel
        '
        Me.AppLabel.Label = "Version: "
        Me.AppLabel.Name = "AppLabel"
        '
        'Tools
        '
        Me.Name = "Tools"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.DorneLor)
        Me.DorneLor.ResumeLayout(False)
        Me.DorneLor.PerformLayout()
        Me.General.ResumeLayout(False)
        Me.General.PerformLayout()
        Me.Solvency.ResumeLayout(False)
        Me.Solvency.PerformLayout()
        Me.Edit.ResumeLayout(False)
        Me.Edit.PerformLayout()
        Me.Settings.ResumeLayout(False)
        Me.Settings.PerformLayout()
        Me.ToolsGroup.ResumeLayout(False)
        Me.ToolsGroup.PerformLayout()
        Me.versionlabel.ResumeLayout(False)
        Me.versionlabel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DorneLor As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents General As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents XBRLConversion As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Solvency As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ClearData As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents LoadXBRLFile As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents CheckForUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents AuditXBRL As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Settings As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ProxySettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Edit As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents LoadXLSTemplate As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents ImportXLSValues As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ImportXLSFormulas As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ChangelogButton As Microsoft.Office.Tools.Ribbon.RibbonToggleButton
    Friend WithEvents Manual As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents versionlabel As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents AppLabel As Microsoft.Office.Tools.Ribbon.RibbonLabel
    Friend WithEvents XMLExport As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents TXTImport As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents XbrlCSVConvert As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ToolsGroup As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFileReportTool As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnForeignImport As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFormSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFormulaGenerator As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnHistoryInventory As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAPILogin As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAPILogout As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
