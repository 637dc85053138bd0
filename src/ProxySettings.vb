''' <summary>
''' Edits connection settings kept in the VB settings store under PPTools/ProxySettings. On load,
''' the form fills its boxes from stored values, or from fixed defaults when none are stored. The
''' checkbox grows or shrinks the form to show or hide the workflow URL fields. Saving writes the
''' values, sets API_Functions.XBRL_link and closes the form.
''' </summary>
Public Class ProxySettings

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        SaveSetting("PPTools", "ProxySettings", "ProxyServer", TextBox1.Text)
        SaveSetting("PPTools", "ProxySettings", "ConnectionURL", ConnectionURL.Text)

        If CheckBox1.Checked = True Then
            SaveSetting("PPTools", "ProxySettings", "useWorkflow", 1)
            SaveSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", wfpbox.Text)
        Else
            ' DeleteSetting raises an error when the key is not stored, such as when the workflow
            ' option was never saved, so that error is ignored.
            Try
                DeleteSetting("PPTools", "ProxySettings", "useWorkflow")
                DeleteSetting("PPTools", "ProxySettings", "WorkflowConnectionURL")
            Catch ex As Exception

            End Try
        End If

        ' Reads the link back from the store instead of the textbox, so XBRL_link always matches
        ' what was just saved.
        API_Functions.XBRL_link = GetSetting("PPTools", "ProxySettings", "ConnectionURL", "")
        Me.Close()

    End Sub

    Private Sub ProxySettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBox1.Text = GetSetting("PPTools", "ProxySettings", "ProxyServer", "")
        If GetSetting("PPTools", "ProxySettings", "ConnectionURL", "") = "" Then
            ConnectionURL.Text = "https://xbrlapi.example"
        Else : ConnectionURL.Text = GetSetting("PPTools", "ProxySettings", "ConnectionURL", "")
        End If

        ' Any stored useWorkflow value turns the workflow option on; only its absence leaves it
        ' off.
        If GetSetting("PPTools", "ProxySettings", "useWorkflow", "") = "" Then
            'don't show workflow checkbox
        Else
            ' Setting Checked here also raises CheckedChanged, which applies the same expanded
            ' layout as the lines below.
            CheckBox1.Checked = True

            Me.Height = 255
            Button1.Top = 171

            wfpbox.Visible = True
            wfplabel.Visible = True
            If GetSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", "") = "" Then
                wfpbox.Text = "http://localhost:8001"
            Else : wfpbox.Text = GetSetting("PPTools", "ProxySettings", "WorkflowConnectionURL", "")
            End If
        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            Me.Height = 255
            Button1.Top = 171

            wfpbox.Visible = True
            wfplabel.Visible = True
        Else
            ' Collapsed size 224/142 versus expanded 255/171; keep these in step with the values
            ' used in ProxySettings_Load.
            Me.Height = 224
            Button1.Top = 142

            wfpbox.Visible = False
            wfplabel.Visible = False
        End If
    End Sub
End Class
