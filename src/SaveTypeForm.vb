''' <summary>
''' Each button stores its choice in API_Functions.SaveType as "Save", "SaveAs", "ShowOnly" or
''' "Cancel" and closes the form, so the choice stays readable after the form is gone.
''' </summary>
Public Class SaveTypeForm

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click

        API_Functions.SaveType = "Save"
        Me.Close()

    End Sub

    Private Sub SaveAsButton_Click(sender As Object, e As EventArgs) Handles SaveAsButton.Click

        API_Functions.SaveType = "SaveAs"
        Me.Close()

    End Sub

    Private Sub ShowButton_Click(sender As Object, e As EventArgs) Handles ShowButton.Click

        API_Functions.SaveType = "ShowOnly"
        Me.Close()

    End Sub

    Private Sub CButton_Click(sender As Object, e As EventArgs) Handles cButton.Click

        API_Functions.SaveType = "Cancel"
        Me.Close()

    End Sub

    Private Sub SaveTypeForm_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Preset to "Cancel" so closing the form without pressing a button leaves Cancel as the
        ' choice.
        API_Functions.SaveType = "Cancel"

    End Sub
End Class
