Namespace Forms
    ''' <summary>
    ''' The File Report tool: nothing of it but its name came with the add-in, so this is its
    ''' plainest form.
    ''' </summary>
    Public Class UnmappedFileReportDialog
        Inherits System.Windows.Forms.Form

        Public Sub New()
            Me.Text = "File Report Tool"
        End Sub
    End Class
End Namespace
