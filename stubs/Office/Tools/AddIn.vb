' Stand-in for the VSTO runtime's add-in side: the host item an add-in derives from, the
' application factory it is handed, and the way Excel loads it.
Imports System.Reflection

Namespace Microsoft.Office.Core

    Public Enum RibbonControlSize
        RibbonControlSizeRegular = 0
        RibbonControlSizeLarge = 1
    End Enum

End Namespace

Namespace Microsoft.Office.Tools.Excel

    ''' <summary>Hands an add-in its one ribbon factory.</summary>
    Public Class ApplicationFactory
        Private ReadOnly _ribbonFactory As New Microsoft.Office.Tools.Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>The add-in's host item. Load does what Excel does when it loads an add-in.</summary>
    Public MustInherit Class AddInBase

        Protected Sub New(factory As Microsoft.Office.Tools.Excel.ApplicationFactory, application As Microsoft.Office.Interop.Excel.Application)
            Me.Factory = factory
            Me.HostApplication = application
        End Sub

        Protected ReadOnly Property HostApplication As Microsoft.Office.Interop.Excel.Application
        Public ReadOnly Property Factory As Microsoft.Office.Tools.Excel.ApplicationFactory
        Public ReadOnly Property Ribbons As Microsoft.Office.Tools.Ribbon.RibbonBase() = {}

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Function CreateRibbonObjects() As Microsoft.Office.Tools.Ribbon.RibbonBase()
            Return {}
        End Function

        ''' <summary>
        ''' Constructs the assembly's one concrete AddInBase type with a new factory and the
        ''' application, calls Initialize, raises Startup, then creates and keeps the ribbons.
        ''' </summary>
        Public Shared Function Load(addInAssembly As Assembly, application As Microsoft.Office.Interop.Excel.Application) As AddInBase
            Dim addInType = addInAssembly.GetTypes().Single(Function(t) Not t.IsAbstract AndAlso GetType(AddInBase).IsAssignableFrom(t))
            Dim addIn = CType(Activator.CreateInstance(addInType, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing,
                                                       New Object() {New Microsoft.Office.Tools.Excel.ApplicationFactory(), application}, Nothing), AddInBase)
            addIn.Initialize()
            addIn.OnStartup()
            addIn._Ribbons = If(addIn.CreateRibbonObjects(), {})
            Return addIn
        End Function

        Private Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Sub Unload()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
