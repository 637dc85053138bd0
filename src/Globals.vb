Option Strict Off
Option Explicit On

#Region "Generated Code"
<System.Diagnostics.DebuggerNonUserCode(), System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
Partial Friend NotInheritable Class Globals

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated and is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The setter accepts the add-in once; any later assignment throws NotSupportedException, so
    ''' the reference stays fixed after it is first set.
    ''' </summary>
    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New NotSupportedException()
            End If
        End Set
    End Property

    Private Shared _factory As Microsoft.Office.Tools.Excel.ApplicationFactory

    ''' <summary>
    ''' Like ThisAddIn, the factory can be set only once. Ribbons reads it, so Factory must be
    ''' assigned before Ribbons is first used.
    ''' </summary>
    Friend Shared Property Factory() As Microsoft.Office.Tools.Excel.ApplicationFactory
        Get
            Return _factory
        End Get
        Set(ByVal value As Microsoft.Office.Tools.Excel.ApplicationFactory)
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared ReadOnly Property Ribbons As ThisRibbonCollection
        Get
            ' The ribbon collection is built on first access from the factory's ribbon factory and
            ' then reused on every later read.
            If _ThisRibbonCollection Is Nothing Then
                _ThisRibbonCollection = New ThisRibbonCollection(Globals.Factory.GetRibbonFactory())
            End If

            Return _ThisRibbonCollection
        End Get
    End Property

End Class
#End Region
