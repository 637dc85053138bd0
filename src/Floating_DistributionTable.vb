''' <summary>
''' The Formula Generator tool: nothing of it but its name came with the add-in, so this is its plainest form.
''' </summary>
Public Class Floating_DistributionTable
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "Formula Generator"
    End Sub
End Class
