Imports System.Windows.Forms
Imports Xunit

''' <summary>The jobs of the ribbon's Tools group that do something.</summary>
<Collection("AddIn")>
Public Class ToolsTests
    Private ReadOnly addIn As AddIn

    Public Sub New(addIn As AddIn)
        Me.addIn = addIn
        ' Each test in this class begins with the shared template as the active workbook.
        addIn.Template.Activate()
    End Sub

    <Fact>
    Public Sub AboutShowsTheAddInsVersion()
        Dim version As String = Nothing
        ' The watcher thread runs this step on the dialog's own thread through BeginInvoke once
        ' the About form opens from the click below; it reads the Version label before pressing
        ' OK.
        Dialogs.Answer(Sub(f)
                           version = Dialogs.Find(Of Label)(f, Function(l) l.Text.StartsWith("Version")).Text
                           Dialogs.Click("OK")(f)
                       End Sub)
        addIn.Ribbon.btnAbout.PerformClick()
        Assert.Equal("About", Dialogs.Said())
        Assert.Equal("Version 1.0.0", version)
    End Sub

    <Fact>
    Public Sub SettingsSetTheConnectionUrl()
        Dialogs.Answer(Sub(f)
                           ' The trailing slash lets the assertion tell the saved link apart from
                           ' the fixture's Url, which it is reset to afterwards.
                           Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "ConnectionURL").Text = addIn.Url & "/"
                           Dialogs.Click("Edit settings")(f)
                       End Sub)
        addIn.Ribbon.btnFormSettings.PerformClick()
        ' Finally restores both the stored setting and XBRL_link so later tests in the shared
        ' collection still reach the fixture's server.
        Try
            Assert.Equal(addIn.Url & "/", API_Functions.XBRL_link)
        Finally
            SaveSetting("PPTools", "ProxySettings", "ConnectionURL", addIn.Url)
            API_Functions.XBRL_link = addIn.Url
        End Try
    End Sub

    <Fact>
    Public Sub LoginStoresTheAccountOnOKAndLogoutEndsTheConnection()
        ' Clearing the client first lets the Cancel half show that cancelling creates none.
        Globals.ThisAddIn.APIClient = Nothing
        addIn.Ribbon.btnAPILogin.PerformClick()
        ' Login is driven directly rather than through Dialogs; Single fails if no Login form or
        ' more than one is open.
        Dim login = Application.OpenForms.OfType(Of Login)().Single()
        login.UsernameBox.Text = "someone"
        login.CancelLoginButton.PerformClick()
        Assert.Empty(Application.OpenForms.OfType(Of Login)())
        ' After Cancel the stored username is still the fixture's AddIn.User, so the typed name
        ' was discarded.
        Assert.Equal(AddIn.User, GetSetting("PPTools", "Creds", "Username"))
        Assert.Null(Globals.ThisAddIn.APIClient)

        addIn.Ribbon.btnAPILogin.PerformClick()
        login = Application.OpenForms.OfType(Of Login)().Single()
        login.UsernameBox.Text = "someone"
        login.PasswordBox.Text = "secret"
        login.OKButton.PerformClick()
        Assert.NotNull(Globals.ThisAddIn.APIClient)
        Assert.Equal("someone", GetSetting("PPTools", "Creds", "Username"))
        addIn.SignIn()

        ' The Yes answer is queued before the click, so the watcher has it ready for the logout
        ' confirmation.
        Dialogs.Answer(Dialogs.Click("Yes"))
        addIn.Ribbon.btnAPILogout.PerformClick()
        Assert.Null(Globals.ThisAddIn.APIClient)
        Assert.Contains("destroy your existing connection", Dialogs.Said())
    End Sub
End Class
