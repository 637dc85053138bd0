''' <summary>
''' The Foreign Import tool: nothing of it but its name came with the add-in, so this is its plainest form.
''' </summary>
Public Class Form_ForeignImport
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Foreign Import"
    End Sub
End Class
