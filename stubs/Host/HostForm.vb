' Stand-in for Excel's window: opens a workbook, loads the add-in the way Excel does, and shows
' the add-in's visible ribbon tabs as plain buttons, the workbook's name and the status bar text.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

Public Class HostForm
    Inherits Form

    Public Const AddInFileName As String = "DorneLor Conversion Tools.dll"

    Private ReadOnly _app As Excel.Application
    Private ReadOnly _addIn As AddInBase
    Private ReadOnly _tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 170}
    Private ReadOnly _workbook As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly _status As New ToolStripStatusLabel()
    Private ReadOnly _timer As New Timer With {.Interval = 250}
    Private _shown As String

    ''' <summary>
    ''' What the window does before it shows, in Excel's order: loads the add-in from the host's
    ''' folder, then opens the workbook (if a path is given) and activates it, so the add-in sees
    ''' WorkbookActivate. Usable without the window.
    ''' </summary>
    Public Shared Function LoadAddIn(app As Excel.Application, Optional workbookPath As String = Nothing) As AddInBase
        Dim folder = Path.GetDirectoryName(GetType(HostForm).Assembly.Location)
        Dim addIn = AddInBase.Load(Assembly.LoadFrom(Path.Combine(folder, AddInFileName)), app)
        If workbookPath IsNot Nothing Then app.Workbooks.Open(Path.GetFullPath(workbookPath)).Activate()
        Return addIn
    End Function

    <STAThread>
    Public Shared Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim app As New Excel.Application()
        Dim addIn = LoadAddIn(app, args.FirstOrDefault())
        Application.Run(New HostForm(app, addIn))
    End Sub

    Public Sub New(app As Excel.Application, addIn As AddInBase)
        _app = app
        _addIn = addIn
        Size = New Size(1250, 500)
        Dim file As New ToolStripMenuItem("File")
        file.DropDownItems.Add("Open...", Nothing, AddressOf OpenWorkbook)
        file.DropDownItems.Add("Save", Nothing, Sub() _app.ActiveWorkbook?.Save())
        Dim menu As New MenuStrip()
        menu.Items.Add(file)
        Dim status As New StatusStrip()
        status.Items.Add(_status)
        Controls.Add(_workbook)
        Controls.Add(_tabs)
        Controls.Add(menu)
        Controls.Add(status)
        MainMenuStrip = menu
        AddHandler _timer.Tick, Sub() RefreshView()
        AddHandler FormClosed, Sub() _addIn.Unload()
        RefreshView()
        _timer.Start()
    End Sub

    Private Sub OpenWorkbook()
        Using dialog As New OpenFileDialog With {.Filter = "Excel workbooks (*.xlsx;*.xlsm)|*.xlsx;*.xlsm|All files (*.*)|*.*"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then _app.Workbooks.Open(dialog.FileName).Activate()
        End Using
    End Sub

    ''' <summary>Re-reads the workbook name, the status bar and the ribbon; rebuilds the ribbon when it changed.</summary>
    Private Sub RefreshView()
        Dim name = _app.ActiveWorkbook?.Name
        Text = If(name Is Nothing, "Host", name & " - Host")
        _workbook.Text = If(name, "(no workbook)")
        Dim statusBar = _app.StatusBar
        _status.Text = If(TypeOf statusBar Is String, CStr(statusBar), "Ready")
        Dim tabs = _addIn.Ribbons.SelectMany(Function(r) r.Tabs).ToList()
        Dim shown = String.Join("|", tabs.Select(AddressOf Describe))
        If shown = _shown Then Return
        _shown = shown
        _tabs.Select() ' Mono fails when a page it removes holds the focus.
        For Each page In _tabs.TabPages.Cast(Of TabPage)().ToList()
            page.Dispose()
        Next
        For Each ribbonTab In tabs.Where(Function(t) t.Visible)
            Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = False}
            For Each group In ribbonTab.Groups.Where(Function(g) g.Visible)
                ' Three controls to a column, as on a ribbon.
                Dim box As New GroupBox With {.Text = group.Label, .Height = 120}
                Dim x = 6, y = 18, columnWidth = 0
                For Each item In group.Items.Where(Function(i) i.Visible)
                    If y > 18 + 2 * 30 Then x += columnWidth + 6 : y = 18 : columnWidth = 0
                    Dim control = MakeControl(item)
                    control.Location = New Point(x, y)
                    box.Controls.Add(control)
                    columnWidth = Math.Max(columnWidth, control.Width)
                    y += 30
                Next
                box.Width = x + columnWidth + 6
                groups.Controls.Add(box)
            Next
            Dim page As New TabPage(ribbonTab.Label)
            page.Controls.Add(groups)
            _tabs.TabPages.Add(page)
        Next
    End Sub

    ''' <summary>Everything the window shows of a ribbon component, to tell when it changed.</summary>
    Private Shared Function Describe(c As RibbonComponent) As String
        Dim children As IEnumerable(Of RibbonComponent) = {}
        If TypeOf c Is RibbonTab Then children = DirectCast(c, RibbonTab).Groups
        If TypeOf c Is RibbonGroup Then children = DirectCast(c, RibbonGroup).Items
        If TypeOf c Is RibbonMenu Then children = DirectCast(c, RibbonMenu).Items
        Return $"{c.Visible}{c.Label}{TryCast(c, RibbonToggleButton)?.Checked}({String.Join(",", children.Select(AddressOf Describe))})"
    End Function

    ''' <summary>A button presses the ribbon control; a toggle is a check button; a menu drops down its items.</summary>
    Private Shared Function MakeControl(item As RibbonControl) As Control
        If TypeOf item Is RibbonButton Then
            Dim button As New Button With {.Text = item.Label, .AutoSize = True}
            AddHandler button.Click, Sub() DirectCast(item, RibbonButton).PerformClick()
            Return button
        ElseIf TypeOf item Is RibbonToggleButton Then
            Dim toggle = DirectCast(item, RibbonToggleButton)
            Dim box As New CheckBox With {.Text = item.Label, .AutoSize = True, .Appearance = Appearance.Button,
                                          .AutoCheck = False, .Checked = toggle.Checked}
            AddHandler box.Click, Sub() toggle.PerformClick()
            Return box
        ElseIf TypeOf item Is RibbonMenu Then
            Dim dropDown As New ContextMenuStrip()
            For Each entry In DirectCast(item, RibbonMenu).Items.OfType(Of RibbonButton)().Where(Function(i) i.Visible)
                dropDown.Items.Add(entry.Label, Nothing, Sub() entry.PerformClick())
            Next
            Dim button As New Button With {.Text = item.Label & " ▾", .AutoSize = True}
            AddHandler button.Click, Sub() dropDown.Show(button, 0, button.Height)
            Return button
        End If
        Return New Label With {.Text = item.Label, .AutoSize = True}
    End Function

End Class
