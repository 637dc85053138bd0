Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' Loads the add-in once, as the host does (the Office stand-in application, ThisAddIn's start-up,
''' its ribbon, the template activated), beside the local stand-in server on loopback. The tests
''' share it: the add-in's modules keep the application and the first workbook they were used on.
''' </summary>
Public Class AddIn
    Implements IDisposable

    Public Const User As String = "tester"
    Public Const Password As String = "s3cret"
    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "symevik-" & Guid.NewGuid.ToString("N"))).FullName
    Public ReadOnly Site As String = Directory.CreateDirectory(Path.Combine(Folder, "site")).FullName
    Public ReadOnly Url As String
    Public ReadOnly App As New Excel.Application()
    Public ReadOnly Template As Excel.Workbook
    Private ReadOnly server As Process

    Public Sub New()
        ' Environ("temp") as Windows sets it.
        Environment.SetEnvironmentVariable("temp", Directory.CreateDirectory(Path.Combine(Folder, "temp")).FullName)
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Url = "http://127.0.0.1:" & port
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Server.exe")
        server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" --port {port} --user {User} --password {Password} --site ""{Site}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
        SaveSetting("PPTools", "ProxySettings", "ConnectionURL", Url)
        SaveSetting("PPTools", "ProxySettings", "DownloadSite", Url)
        SignIn()
        Template = App.Workbooks.Open(Templates.Template(Path.Combine(Folder, "Template.xlsx")))
        Microsoft.Office.Tools.AddInBase.Load(GetType(ThisAddIn).Assembly, App)
        Template.Activate()
    End Sub

    Public ReadOnly Property Ribbon As Tools
        Get
            Return Globals.Ribbons.Tools
        End Get
    End Property

    ''' <summary>Stores the stand-in server's account, as the Login form does.</summary>
    Public Sub SignIn()
        SaveSetting("PPTools", "Creds", "Username", User)
        SaveSetting("PPTools", "Creds", "Password", Password)
    End Sub

    ''' <summary>Opens a workbook and activates it, as File > Open in the host does.</summary>
    Public Function Open(fileName As String) As Excel.Workbook
        Dim wb = App.Workbooks.Open(fileName)
        wb.Activate()
        Return wb
    End Function

    ''' <summary>The files the desktop's opener was asked to open (tests/run puts it on the PATH).</summary>
    Public Function Opened() As String
        Dim log = Environment.GetEnvironmentVariable("OPENER_LOG")
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

<CollectionDefinition("AddIn")>
Public Class AddInCollection
    Implements ICollectionFixture(Of AddIn)
End Class
