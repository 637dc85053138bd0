Imports Xunit

''' <summary>
''' Checks that the tab and FileKind follow the active workbook: hidden and empty for a plain
''' workbook, shown as SII for the tagged template.
''' </summary>
<Collection("AddIn")>
Public Class StartUpTests
    Private ReadOnly addIn As AddIn

    Public Sub New(addIn As AddIn)
        Me.addIn = addIn
    End Sub

    <Fact>
    Public Sub TabShowsForTemplatesOnly()
        Dim other = addIn.Open(Templates.Plain(IO.Path.Combine(addIn.Folder, "Plain.xlsx")))
        Assert.False(addIn.Ribbon.DorneLor.Visible)
        Assert.Equal("", GlobalVariables.FileKind)
        other.Close()

        addIn.Template.Activate()
        Assert.True(addIn.Ribbon.DorneLor.Visible)
        Assert.Equal("SII", GlobalVariables.FileKind)
        Assert.False(addIn.Ribbon.XMLExport.Visible)
        ' The label carries three parts, 1.0.0, while the template's rVersion cell holds 1.0.
        Assert.Equal("Version: 1.0.0", addIn.Ribbon.AppLabel.Label)
    End Sub
End Class
