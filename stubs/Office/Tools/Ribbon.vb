' Stand-in for the VSTO runtime's ribbon classes: the factory, the ribbon, its tabs, groups and
' controls, as plain objects a host reads and presses (PerformClick).
Imports System.ComponentModel

Namespace Microsoft.Office.Tools.Ribbon

    ''' <summary>Creates ribbon components and remembers the ribbons constructed with it.</summary>
    Public Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function

        Public Function CreateRibbonToggleButton() As RibbonToggleButton
            Return New RibbonToggleButton()
        End Function

        Public Function CreateRibbonMenu() As RibbonMenu
            Return New RibbonMenu()
        End Function

        Public Function CreateRibbonLabel() As RibbonLabel
            Return New RibbonLabel()
        End Function
    End Class

    ''' <summary>A ribbon (one per designer class); registers itself with its factory.</summary>
    Public MustInherit Class RibbonBase
        Inherits Component

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        Public ReadOnly Property Factory As RibbonFactory
        Public ReadOnly Property Tabs As New List(Of RibbonTab)
        Public Property Name As String
        Public Property RibbonType As String

        ''' <summary>
        ''' These layout calls do nothing in this stub because nothing is drawn. In VSTO they
        ''' suspend, resume and apply the ribbon's layout logic.
        ''' </summary>
        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(Optional performLayout As Boolean = True)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    ''' <summary>Gives the generated ribbon collection the ribbons made with its factory.</summary>
    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly _factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            _factory = factory
        End Sub

        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return _factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    ''' <summary>
    ''' This class carries nothing in this stub. In VSTO the event arguments expose the Control that
    ''' raised the event.
    ''' </summary>
    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>What tabs, groups and controls share. Hosts re-read Label and Visible.</summary>
    Public MustInherit Class RibbonComponent
        Public Property Name As String
        Public Property Label As String
        Public Property Visible As Boolean = True

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(Optional performLayout As Boolean = True)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent
        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent
        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public MustInherit Class RibbonControl
        Inherits RibbonComponent
        Public Property ControlSize As Microsoft.Office.Core.RibbonControlSize
        Public Property OfficeImageId As String
        Public Property ShowImage As Boolean
        Public Property ScreenTip As String
        Public Property SuperTip As String
        Public Property Description As String
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
        Public Event Click(sender As Object, e As RibbonControlEventArgs)

        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs())
        End Sub
    End Class

    Public Class RibbonToggleButton
        Inherits RibbonControl
        Public Property Checked As Boolean
        Public Event Click(sender As Object, e As RibbonControlEventArgs)

        ''' <summary>Flips Checked, then raises Click, as Excel does.</summary>
        Public Sub PerformClick()
            Checked = Not Checked
            RaiseEvent Click(Me, New RibbonControlEventArgs())
        End Sub
    End Class

    Public Class RibbonMenu
        Inherits RibbonControl
        Public ReadOnly Property Items As New List(Of RibbonControl)
        Public Property ItemSize As Microsoft.Office.Core.RibbonControlSize
    End Class

    Public Class RibbonLabel
        Inherits RibbonControl
    End Class

End Namespace
