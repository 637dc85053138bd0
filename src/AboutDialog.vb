''' <summary>
''' Fills the About dialog's title, version and description labels from the add-in assembly's
''' information when the dialog loads, showing only the version's first three parts.
''' </summary>
Public Class AboutDialog

    Private Sub AboutDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TitleLabel.Text = My.Application.Info.Title
        VersionLabel.Text = "Version " & My.Application.Info.Version.ToString(3)
        DescriptionLabel.Text = My.Application.Info.Description
    End Sub
End Class
