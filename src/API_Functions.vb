' Sends XBRL files from an Excel add-in to a remote validation and rendering web service, then
' writes the results into the active workbook. ApiConnection gets a bearer token with a password
' grant, keeps it in the shared token field, and sends one GET or POST through HttpClient.
' Status_loop polls a status endpoint through ApiConnection until the body stops reading "false".
' Validate uploads the file, optionally submits it for rendering under a second token, waits for
' both jobs, fetches plain-text errors and passes them to SaveErrors, which adds rows to an "XBRL
' errors" sheet. Credentials and proxy come from the "PPTools" registry settings.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Microsoft.Office.Interop.Excel

Imports Newtonsoft

Partial Module API_Functions
    Public XBRL_ID As String
    Public XBRL_Time As Date
    ''' <summary>
    ''' Read once when the module initialises; an empty value makes ApiConnection fall back to its
    ''' default API host.
    ''' </summary>
    Public XBRL_link As String = GetSetting("PPTools", "ProxySettings", "ConnectionURL", "")
    Public XBRL_wb As Workbook
    Public strFileName As String
    Public xmlhttp As WinHttp.WinHttpRequest
    Public referenceList As New System.Text.StringBuilder
    Public SaveType As String

    ''' <summary>
    ''' Shared by every ApiConnection call: when it is non-empty the login request is skipped, so
    ''' Validate resets it to force a fresh login next time.
    ''' </summary>
    Public token As String

    Public CurrentWS As Worksheet
    ''' <summary>
    ''' Captured once from the current culture at module initialisation, so later culture changes in
    ''' the session are not picked up.
    ''' </summary>
    Public decimalSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    ''' <summary>
    ''' Returns Nothing when the login is rejected, when a POST gets HTTP 400, or when the outer
    ''' handler catches an exception; other non-success statuses are returned to the caller
    ''' unchanged.
    ''' </summary>
    Public Function ApiConnection(xbrllink As String, endpoint As String, apimethod As String, Optional formdata As MultipartFormDataContent = Nothing, Optional refToken As String = "") As HttpResponseMessage
        ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' An empty link or the service's web front-end host is redirected to the API host.
        If xbrllink = "" Or xbrllink = "https://xbrl.dornelor.com" Then xbrllink = "https://xbrlapi.dornelor.com"
        Try
            ' Runs first so that the username and password stored in the registry exist before the
            ' token request reads them.
            CheckCredentials()
            xmlhttp = New WinHttp.WinHttpRequest

            ' Overwrites the shared token, so calls after this one keep using the supplied token
            ' until it is cleared.
            If refToken <> "" Then
                token = refToken
            End If

            If token = "" Then
                Try
                    ' The third argument False makes the WinHttp request synchronous, so the token
                    ' is ready before the API call below.
                    xmlhttp.Open("POST", xbrllink + "/connect/token", False)
                    xmlhttp.SetCredentials(Environ("username"), "", WinHttp.WinHttpRequestCredTarget.WinHttpRequestCredTargetServer)
                    xmlhttp.SetRequestHeader("Content-Type", "application/x-www-form-urlencoded")
                    If GetSetting("PPTools", "ProxySettings", "ProxyServer", "") <> "" Then
                        ' Proxy setting 2 tells WinHttp to use the named proxy server.
                        xmlhttp.SetProxy(2, GetSetting("PPTools", "ProxySettings", "ProxyServer", ""))
                    End If

                    xmlhttp.Send("username=" & Uri.EscapeDataString(GetSetting("PPTools", "Creds", "Username", "")) & "&password=" & Uri.EscapeDataString(GetSetting("PPTools", "Creds", "Password", "")) & "&grant_type=password&scope=openid%20xbrl%20offline_access&client_id=YOUR_CLIENT_ID")

                    If xmlhttp.Status <> HttpStatusCode.OK Then
                        MsgBox("Username or password not accepted", vbCritical, "Username/password error")
                        ' Blanking the stored credentials makes CheckCredentials show the login
                        ' dialog on the next call.
                        SaveSetting("PPTools", "Creds", "Username", "")
                        SaveSetting("PPTools", "Creds", "Password", "")
                        xmlhttp = Nothing
                        Return Nothing
                    End If

                    ' Takes the text after access_token":" up to the next double quote, e.g.
                    ' {"access_token":"abc","expires_in":3600} gives abc.
                    token = Split(Split(xmlhttp.ResponseText, "access_token"":""")(1), """")(0)

                Catch ex As Exception
                    ' Execution continues after this message, so the request below is still sent
                    ' with the current token value.
                    MsgBox("Error during login: " & ex.Message & ". Info: " & GetSetting("PPTools", "ProxySettings", "ProxyServer", "") & "," & Environ("username"))
                End Try
            End If

            ' Mirrors the WinHttp proxy setup for HttpClient, using the Windows user name with an
            ' empty password.
            Dim handler As New HttpClientHandler()
            If GetSetting("PPTools", "ProxySettings", "ProxyServer", "") <> "" Then
                With handler
                    .Proxy = New WebProxy(GetSetting("PPTools", "ProxySettings", "ProxyServer", ""))
                    .UseProxy = True
                    .Credentials = New NetworkCredential(Environ("username"), "")
                End With
            End If
            Dim httpclient = New HttpClient(handler)

            httpclient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("bearer", token)

            Dim xresponse As HttpResponseMessage
            If apimethod = "POST" Then
                Try
                    ' .Result blocks the calling thread until the reply arrives; the endpoint is
                    ' appended directly to the host, so it must begin with "/".
                    xresponse = httpclient.PostAsync(xbrllink & endpoint, formdata).Result

                    If xresponse.StatusCode = HttpStatusCode.BadRequest Then
                        MsgBox("Error 400: Bad request")
                        Return Nothing
                    End If

                Catch ex As Exception
                    MsgBox("Connection could not be established. " & ex.Message)
                End Try
            Else
                Try
                    xresponse = httpclient.GetAsync(xbrllink & endpoint).Result
                Catch ex As Exception
                    MsgBox("Connection could not be established." & ex.Message)
                End Try

            End If

            ' If the request threw, xresponse was never assigned and Nothing is returned. The
            ' response is read in full, so the client and its connection are released here.
            httpclient.Dispose()
            Return xresponse

        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Polls every 2 seconds and returns the first body that is not "false". Returns "timedout"
    ''' after 3600 seconds and "" on any exception. refToken is passed through so that each job is
    ''' polled with the token that started it.
    ''' </summary>
    Public Function Status_loop(xbrllink As String, endpoint As String, statusbarmessage As String, timeoutmessage As String, oxlapp As Application, Optional refToken As String = "") As String
        Try
            Dim responseValue As String = "false"
            XBRL_Time = Now
            Do While responseValue = "false"
                Thread.Sleep(2000)
                ' Measured from XBRL_Time, which every call resets; for example, a check at 3602
                ' seconds leads to a timeout.
                If DateDiff("s", XBRL_Time, Now) > 3600 Then
                    MsgBox(timeoutmessage & " Please try again or contact support.", vbCritical, "Timeout")
                    Return "timedout"
                End If
                responseValue = ApiConnection(xbrllink, endpoint, "GET", Nothing, refToken).Content.ReadAsStringAsync().Result
                ' TimeSerial turns the elapsed seconds into a time value, so 75 seconds shows as
                ' 01:15.
                oxlapp.StatusBar = statusbarmessage & " (" & Format(TimeSerial(0, 0, DateDiff("s", XBRL_Time, Now)), "mm:ss") & " elapsed)"
            Loop
            Return responseValue
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ShowDialog is modal, so the calling code waits until the login form closes; the form appears
    ''' only when no username is stored.
    ''' </summary>
    Public Sub CheckCredentials()
        If GetSetting("PPTools", "Creds", "Username", "") = "" Then
            Dim openform As Login
            openform = New Login
            openform.ShowInTaskbar = False
            openform.ShowDialog()
        End If
    End Sub
    Public Sub SaveErrors(wb As Workbook, errmessages As String)
        Dim xErrorSheet As Worksheet
        Try
            ' Indexing a missing sheet throws, and the Catch turns that into Nothing so the sheet
            ' is created below.
            xErrorSheet = wb.Sheets("XBRL errors")
        Catch
            xErrorSheet = Nothing
        End Try
        If xErrorSheet Is Nothing Then
            Try
                ' Adds the new sheet after the last worksheet.
                xErrorSheet = wb.Worksheets.Add(, wb.Sheets(wb.Worksheets.Count))
                xErrorSheet.Name = "XBRL errors"
                xErrorSheet.Cells(1, 1).value = "Timestamp"
                xErrorSheet.Cells(1, 2).value = "Validation message"

            Catch ex As Exception
                MsgBox("Error trying to insert sheet: " & ex.Message)
                Return
            End Try
        End If

        Try
            xErrorSheet.Unprotect()

            If errmessages <> "" Then
                Dim arrErrors() = Split(errmessages, vbNewLine)
                ' New entries go in at row 2, under the header, and push older entries down. For
                ' "A" & vbNewLine & "B" & vbNewLine the split gives three items, so rows 2 to 4
                ' are inserted and A and B are written to rows 2 and 3.
                xErrorSheet.Range("2:" & 2 + UBound(arrErrors)).Insert(, XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                For i = 0 To UBound(arrErrors) - 1
                    xErrorSheet.Cells(i + 2, 1).Value = Now()
                    If arrErrors(i).Contains("|||") Then
                        ' Keeps only the first and last "|||" segments, so "X|||mid|||Y" becomes
                        ' "XY".
                        xErrorSheet.Cells(i + 2, 2).Value = Split(arrErrors(i), "|||")(0) & Split(arrErrors(i), "|||")(UBound(Split(arrErrors(i), "|||")))
                    Else
                        xErrorSheet.Cells(i + 2, 2).Value = arrErrors(i)
                    End If
                    xErrorSheet.Cells(i + 2, 2).WrapText = False
                Next
            Else
                xErrorSheet.Range("2:2").Insert(, XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                xErrorSheet.Cells(2, 1).Value = Now
                xErrorSheet.Cells(2, 2).Value = "XBRL file is valid."
                xErrorSheet.Cells(2, 2).WrapText = False
            End If
        Catch ex As Exception
            MsgBox("Error trying to insert errors: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ws is passed through to CheckExtraErrors and may be Nothing. When extraval is True, the
    ''' render job gets its own login and token, and the two jobs are polled and read separately.
    ''' </summary>
    Public Sub Validate(filename As String, Optional extraval As Boolean = False, Optional ws As Worksheet = Nothing)
        Dim xlApp As Application = Globals.ThisAddIn.Application
        Dim wb = xlApp.ActiveWorkbook
        Try

            Dim xForm = New MultipartFormDataContent
            Dim xString = File.ReadAllText(filename)
            xForm.Add(New StringContent(xString), "xbrl", Path.GetFileName(filename))
            Dim xResponse = ApiConnection(XBRL_link, "/api/validate", "POST", xForm)

            ' The validation id is cut from the JSON reply by splitting the text, in the same way
            ' as the access token.
            Dim xid = Split(Split(xResponse.Content.ReadAsStringAsync().Result, "validationId"":""")(1), """")(0)
            Dim rId As String
            ' Saved so that polling and error fetches keep using the validation job's token after
            ' token is cleared for the render login.
            Dim refToken = token
            Dim renderToken As String

            If extraval = True Then
                ' Clearing the token makes ApiConnection log in again, so renderToken is a
                ' separate token from refToken.
                token = ""
                xForm = New MultipartFormDataContent
                xString = File.ReadAllText(filename)
                xForm.Add(New StringContent(xString), "xbrl", Path.GetFileName(filename))
                xResponse = ApiConnection(XBRL_link, "/api/render?json=true", "POST", xForm)

                rId = Split(Split(xResponse.Content.ReadAsStringAsync().Result, "renderId"":""")(1), """")(0)
                renderToken = token
            End If

            Dim resp = Status_loop(XBRL_link, "/api/validate/" & xid & "/status", "Waiting for XBRL validation", "Your XBRL Validation timed out.", xlApp, refToken)
            ' Exits before the errors are fetched; the Finally block still clears the status bar
            ' and the token.
            If resp = "timedout" Then Exit Sub

            Dim errors As String

            If extraval = True Then
                Dim respR = Status_loop(XBRL_link, "/api/render/" & rId & "/status", "Waiting for XBRL rendering", "Your XBRL Rendering timed out.", xlApp, renderToken)
                If respR = "timedout" Then Exit Sub
            End If

            ' An empty error text means the file is valid; both SaveErrors and the message below
            ' depend on that.
            errors = ApiConnection(XBRL_link, "/api/validate/" & xid & "/errors?plaintext=true", "GET", Nothing, refToken).Content.ReadAsStringAsync().Result

            SaveErrors(wb, errors)

            If extraval = True Then
                Dim rData = ApiConnection(XBRL_link, "/api/render/" & rId & "/report", "GET", Nothing, renderToken).Content.ReadAsStringAsync().Result
                CheckExtraErrors(Newtonsoft.Json.JsonConvert.DeserializeObject(Of XBRLData)(rData), ws)
            End If

            If errors = "" Then
                MsgBox("XBRL File is valid.")
            Else
                MsgBox("Errors found during validation. Check the sheet 'XBRL errors'", MsgBoxStyle.Critical, "Errors Found!")
            End If

        Finally
            xlApp.StatusBar = ""
            ' Cleared so that the next operation starts with a fresh login.
            token = ""
        End Try
    End Sub

End Module
