Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports ClosedXML.Excel
Imports Xunit

''' <summary>The tab's other jobs: the changelog, template and add-in updates, the manual, proxy settings.</summary>
Partial Public Class WorkbookTests

    <Fact>
    Public Sub ChangelogSheetIsAddedOnceAndTheLabelFlips()
        ' A fresh template under its own name, so the added sheet never touches the fixture's
        ' template.
        Dim wb = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "Changelog.xlsx")))
        Dim button = addIn.Ribbon.ChangelogButton
        Try
            ' The first click appends the sheet as the last one and flips the label.
            button.PerformClick()
            Assert.Equal("Deactivate changelog", button.Label)
            Dim count = wb.Sheets.Count
            Dim log = wb.Sheets(count)
            Assert.Equal("Changelog", log.Name)
            Assert.Equal(New Object() {"Time", "Username", "Range", "Values"}, Flat(log.Range("A1:D1")))
            Assert.True(log.Range("A1").Font.Bold)

            ' Deactivating keeps the sheet, and reactivating reuses it, so the sheet count is the
            ' same as after the first click.
            button.PerformClick()
            Assert.Equal("Activate changelog", button.Label)
            Assert.True(HasSheet(wb, "Changelog"))
            button.PerformClick()
            Assert.Equal("Deactivate changelog", button.Label)
            Assert.Equal(count, wb.Sheets.Count)

            ' SaveCopyAs writes a file without renaming wb, so ClosedXML can read the saved
            ' protection flag from it.
            Dim copy = Path.Combine(addIn.Folder, "Changelog-copy.xlsx")
            wb.SaveCopyAs(copy)
            Using saved As New XLWorkbook(copy)
                Assert.True(saved.Worksheet("Changelog").IsProtected)
            End Using
        Finally
            ' The changelog is switched off if it is still on, so its state does not carry into
            ' other tests; the workbook closes unsaved.
            If button.Checked Then button.PerformClick()
            wb.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    ''' <summary>Puts versionmanager.xml on the download site, naming Template-1.1.xlsx beside it for SII 2.4.0.</summary>
    Private Function VersionManager(version As String) As String
        ' The manifest's single entry names taxonomy SII 2.4.0, matching PP_Taxonomy in
        ' Templates.Template, carries the given version as its text, and links to
        ' Template-1.1.xlsx on the fixture's site.
        Dim dir = Directory.CreateDirectory(Path.Combine(addIn.Site, "templates")).FullName
        Dim file = Path.Combine(dir, "versionmanager.xml")
        IO.File.WriteAllText(file, "<files><file taxonomy=""SII 2.4.0"" href=""" & addIn.Url & "/downloads/templates/Template-1.1.xlsx"">" & version & "</file></files>")
        ' The newer template differs from the base one only by H24 set to 1.1 and an extra Index
        ' row S.06.02 in B4.
        Templates.Template(Path.Combine(dir, "Template-1.1.xlsx"), Sub(wb)
                                                                       wb.Worksheet("General data").Cell("H24").SetValue("1.1")
                                                                       wb.Worksheet("Index").Cell("B4").Value = "S.06.02"
                                                                   End Sub)
        Return file
    End Function

    <Fact>
    Public Sub CheckForUpdatesMovesTheDataIntoTheNewerTemplate()
        ' The manifest says 1.1 while the book's rVersion is 1.0, so an update is offered.
        Dim manager = VersionManager("1.1")
        Dim name = Path.Combine(addIn.Folder, "Book.xlsx")
        Dim book = addIn.Open(Templates.Template(name))
        Try
            ' The data comes by Import values, which leaves the version in its hidden cell alone.
            ImportExcel(addIn.Ribbon.ImportXLSValues, False, Dialogs.ChooseFile(Source("Filled.xlsx", Sub(wb)
                                                                                                          ' Neither value is in the new template, so finding
                                                                                                          ' them after the swap shows the data was carried
                                                                                                          ' over.
                                                                                                          wb.Worksheet("General data").Cell("D14").Value = "OLD-LEI"
                                                                                                          wb.Worksheet("S.02.01").Cell("C6").Value = 4242
                                                                                                      End Sub)))
            ' Answers go in order: Yes to the update prompt, then OK to the message that follows;
            ' Said joins both texts with vbLf.
            Dialogs.Answer(Dialogs.Click("Yes"), Dialogs.Click("OK"))
            addIn.Ribbon.CheckForUpdates.PerformClick()

            ' The message text may hold vbCrLf, which is turned into vbLf before comparing.
            Assert.Equal("Template update available: There is a new version available:" & vbLf & vbLf & "1.0 -> 1.1" & vbLf & vbLf & "Do you want to update?" & vbLf &
                         "DorneLor Conversion Tools: File has been updated.", Dialogs.Said().Replace(vbCrLf, vbLf))
            ' The update replaces the open workbook, so book is fetched again; the file keeps the
            ' path Book.xlsx.
            book = addIn.App.ActiveWorkbook
            Assert.Equal(name, book.FullName)
            ' rVersion and Index B4 come from the new template, while the identifier and C6 come
            ' from the imported data.
            Assert.Equal("1.1", book.Sheets("General data").Range("rVersion").Value)
            Assert.Equal("S.06.02", Cell(book, "Index", "B4"))
            Assert.Equal("OLD-LEI", book.Sheets("General data").Range("PP_Identifier").Value)
            Assert.Equal(4242.0, Cell(book, "S.02.01", "C6"))
            ' Reading the file on disk shows the update was saved, not only changed in the running
            ' workbook.
            Using saved As New XLWorkbook(name)
                Assert.Equal("1.1", saved.Worksheet("General data").Cell("H24").GetString())
            End Using
            ' The previous file stays beside the new one with -old appended, still at version 1.0
            ' and holding the imported 4242.
            Using old As New XLWorkbook(New MemoryStream(File.ReadAllBytes(name & "-old")))
                Assert.Equal("1.0", old.Worksheet("General data").Cell("H24").GetString())
                Assert.Equal(4242.0, old.Worksheet("S.02.01").Cell("C6").GetDouble())
            End Using
        Finally
            ' Cleans up the manifest and the temporary .xlsm left in the temp folder; book now
            ' refers to the updated workbook.
            File.Delete(manager)
            File.Delete(Path.Combine(Path.GetTempPath(), "DorneLor_TempFile.xlsm"))
            book.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    <Fact>
    Public Sub CheckForUpdatesSaysWhenThereAreNoneAndWhenTheCheckFails()
        ' The manifest version equals the template's 1.0, so nothing is offered and the active
        ' workbook stays the same.
        Dim manager = VersionManager("1.0")
        Dim book = addIn.Open(Templates.Template(Path.Combine(addIn.Folder, "Current.xlsx")))
        Try
            Dialogs.Answer(Dialogs.Click("OK"))
            addIn.Ribbon.CheckForUpdates.PerformClick()
            Assert.Equal("DorneLor Conversion Tools: There are no updates available.", Dialogs.Said())
            Assert.Same(book, addIn.App.ActiveWorkbook)

            ' Without the manifest the site answers 404, and the error text is shown in an OK
            ' dialog; File.Delete in Finally does not throw when the file is already gone.
            File.Delete(manager)
            Dialogs.Answer(Dialogs.Click("OK"))
            addIn.Ribbon.CheckForUpdates.PerformClick()
            Assert.Contains("(404) Not Found", Dialogs.Said())
        Finally
            File.Delete(manager)
            book.Close(False)
            addIn.Template.Activate()
        End Try
    End Sub

    ''' <summary>Waits for the desktop's opener, which runs apart, to record target.</summary>
    Private Function OpenedSoon(target As String) As String
        ' Polls up to 50 times at 100 ms, about five seconds, then returns whatever is recorded so
        ' the caller's Contains assertion reports a miss.
        For i = 1 To 50
            If addIn.Opened().Contains(target) Then Exit For
            Thread.Sleep(100)
        Next
        Return addIn.Opened()
    End Function

    <Fact>
    Public Sub AddInUpdateHandsTheInstallerToTheDesktop()
        ' The add-in check reads fileversion.txt and the installer from this folder on the
        ' fixture's site.
        Dim dir = Directory.CreateDirectory(Path.Combine(addIn.Site, "dornelorconversiontools")).FullName
        Dim version = Path.Combine(dir, "fileversion.txt")
        File.WriteAllBytes(Path.Combine(dir, "DorneLor_Conversion_Tools.msi"), {1, 2, 3})
        Dim msi = Path.Combine(Path.GetTempPath(), "DorneLor_Conversion_Tools.msi")
        Try
            ' 1.0.0 equals the add-in's own version, so no dialog is expected; Answer with no
            ' steps empties the queue, and any dialog would be cancelled after about five seconds
            ' and listed as unexpected in Said.
            File.WriteAllText(version, "1.0.0")
            Dialogs.Answer()
            Update.CheckForAddInUpdates()
            Assert.Equal("", Dialogs.Said())

            ' A newer version prompts; Yes copies the installer's three bytes into the temp folder
            ' and hands that path to the desktop's opener, which runs apart and is polled for.
            File.WriteAllText(version, "1.0.1")
            Dialogs.Answer(Dialogs.Click("Yes"), Dialogs.Click("OK"))
            Update.CheckForAddInUpdates()
            Assert.Equal("DorneLor Conversion Tools: There is an update available (1.0.0 -> 1.0.1. Do you want to update your Add-In?" & vbLf &
                         "DorneLor Conversion Tools: Please restart Excel to complete the update", Dialogs.Said())
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(msi))
            Assert.Contains(msi, OpenedSoon(msi))
        Finally
            File.Delete(version)
            File.Delete(msi)
        End Try
    End Sub

    <Fact>
    Public Sub ManualAddressReachesTheDesktop()
        ' The manual is opened by its web address, with the space in the file name encoded as %20.
        addIn.Ribbon.Manual.PerformClick()
        Assert.Contains("https://www.vendor.example/downloads/manuals/Conversion%20Tools%20Manual.pdf", OpenedSoon("Manual.pdf"))
    End Sub

    <Fact>
    Public Sub ProxySettingsComeBackAndTheConnectionUrlIsUsed()
        ' Another API, on a port of its own, that records the paths asked for.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        ' Binding to port 0 lets the system pick a free port, and stopping the listener at once
        ' frees that port for HttpListener.
        free.Start()
        Dim other = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim asked As New ConcurrentQueue(Of String)
        Dim listener As New HttpListener
        ' HttpListener prefixes must end in a slash.
        listener.Prefixes.Add(other & "/")
        listener.Start()
        ' Each request's path is recorded and answered with a token body; GetContext throws once
        ' the listener stops, which ends the loop through the empty Catch.
        Dim serve As New Thread(Sub()
                                    Try
                                        Do
                                            Dim ctx = listener.GetContext()
                                            asked.Enqueue(ctx.Request.Url.AbsolutePath)
                                            Dim body = Encoding.UTF8.GetBytes("{""access_token"":""other""}")
                                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                                            ctx.Response.Close()
                                        Loop
                                    Catch
                                    End Try
                                End Sub) With {.IsBackground = True}
        serve.Start()
        ' The current token is kept so Finally can put it back.
        Dim token = API_Functions.token
        Try
            ' Last picks the newest ProxySettings form in case an earlier one is still listed.
            addIn.Ribbon.ProxySettings.PerformClick()
            Dim form = Application.OpenForms.OfType(Of ProxySettings)().Last()
            form.TextBox1.Text = "proxy.example:3128"
            form.ConnectionURL.Text = other
            form.CheckBox1.Checked = True
            form.wfpbox.Text = "http://127.0.0.1:8001"
            ' Pressing Button1 and then reopening the form shows whether all four values were
            ' stored and read back.
            form.Button1.PerformClick()

            addIn.Ribbon.ProxySettings.PerformClick()
            form = Application.OpenForms.OfType(Of ProxySettings)().Last()
            Assert.Equal({"proxy.example:3128", other, "http://127.0.0.1:8001"}, {form.TextBox1.Text, form.ConnectionURL.Text, form.wfpbox.Text})
            Assert.True(form.CheckBox1.Checked)
            ' The proxy box is cleared before saving again, so the request below is not routed
            ' through proxy.example.
            form.TextBox1.Text = ""
            form.Button1.PerformClick()

            ' XBRL_link now holds the other address, so this request lands on the local listener
            ' and is recorded.
            API_Functions.ApiConnection(API_Functions.XBRL_link, "/api/validate/1/status", "GET")
            Assert.Contains("/api/validate/1/status", asked)
        Finally
            ' Finally stops the listener and restores the token, the connection URL, an empty
            ' proxy and XBRL_link; DeleteSetting throws when a key is missing, hence its empty
            ' Catch.
            listener.Stop()
            API_Functions.token = token
            SaveSetting("PPTools", "ProxySettings", "ConnectionURL", addIn.Url)
            SaveSetting("PPTools", "ProxySettings", "ProxyServer", "")
            Try
                DeleteSetting("PPTools", "ProxySettings", "useWorkflow")
                DeleteSetting("PPTools", "ProxySettings", "WorkflowConnectionURL")
            Catch
            End Try
            API_Functions.XBRL_link = addIn.Url
        End Try
    End Sub
End Class
