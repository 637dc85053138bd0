''' <summary>
''' The History Inventory tool: nothing of it but its name came with the add-in, so this is its plainest form.
''' </summary>
Public Class HistoricalInventoryDialog
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Me.Text = "History Inventory"
    End Sub
End Class
