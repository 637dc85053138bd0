''' <summary>
''' Asks for the API account. OK stores it where ApiConnection reads it and opens the add-in's
''' connection; Cancel stores nothing.
''' </summary>
Public Class Login

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        SaveSetting("PPTools", "Creds", "Username", UsernameBox.Text)
        SaveSetting("PPTools", "Creds", "Password", PasswordBox.Text)
        Globals.ThisAddIn.APIClient = New System.Net.Http.HttpClient()
        Me.Close()
    End Sub

    Private Sub CancelLoginButton_Click(sender As Object, e As EventArgs) Handles CancelLoginButton.Click
        Me.Close()
    End Sub
End Class
