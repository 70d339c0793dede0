' Stands in for the Office add-in runtime that Outlook loads add-ins with: the part of it that the
' add-in uses, and its loading (AddInLoader). It is no Office runtime.
Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(index As Integer)
            Me.Index = index
        End Sub

        Public ReadOnly Property Index As Integer
    End Class

    ''' <summary>
    ''' Cached data services; an add-in with no cached data has none.
    ''' </summary>
    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface

    ''' <summary>
    ''' Loads an add-in as the runtime does: constructs the class marked StartupObjectAttribute with
    ''' a Factory and a service provider that hands out the host application, initializes it,
    ''' creates the assembly's ribbons, then finishes initialization, which raises Startup.
    ''' </summary>
    Public Class AddInLoader
        Implements IServiceProvider

        Private ReadOnly _application As Object
        Private ReadOnly _factory As New Microsoft.Office.Tools.Outlook.Factory

        Public Sub New(addInAssembly As System.Reflection.Assembly, application As Object)
            _application = application
            Dim startup As Type = addInAssembly.GetTypes().First(Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
            AddIn = CType(Activator.CreateInstance(startup, _factory, Me), Microsoft.Office.Tools.Outlook.OutlookAddInBase)
            AddIn.Initialize()
            For Each ribbonType As Type In addInAssembly.GetTypes().Where(Function(t) GetType(Microsoft.Office.Tools.Ribbon.RibbonBase).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
                Activator.CreateInstance(ribbonType)
            Next
            AddIn.InitializeDataBindings()
            AddIn.FinishInitialization()
        End Sub

        Public ReadOnly Property AddIn As Microsoft.Office.Tools.Outlook.OutlookAddInBase

        Public ReadOnly Property Ribbons As List(Of Microsoft.Office.Tools.Ribbon.RibbonBase)
            Get
                Return _factory.GetRibbonFactory().Ribbons
            End Get
        End Property

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType.IsInstanceOfType(_application), _application, Nothing)
        End Function

        ''' <summary>
        ''' Raises Shutdown.
        ''' </summary>
        Public Sub Unload()
            AddIn.OnShutdown()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools

    Public Class CustomTaskPaneCollection
        Implements IDisposable, ComponentModel.ISupportInitialize

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' Dispose does nothing here. The Office runtime's collection disposes the task panes it
        ''' holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public Interface IFormRegion
    End Interface

    Public Class FormRegionCollectionBase
        Private ReadOnly _formRegions As IList(Of IFormRegion)

        Public Sub New(list As IList(Of IFormRegion))
            _formRegions = list
        End Sub
    End Class

    Public Class Factory
        Private ReadOnly _ribbonFactory As New Ribbon.RibbonFactory

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function

        ''' <summary>
        ''' All five arguments are ignored, and the collection is tied to no host. The Office
        ''' runtime's factory builds it for the given host and container.
        ''' </summary>
        Public Function CreateCustomTaskPaneCollection(host As Object, hostServices As Object, primaryCookie As String, identifier As String, container As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function
    End Class

    Public MustInherit Class OutlookAddInBase
        Implements ComponentModel.ISupportInitialize

        Private ReadOnly _serviceProvider As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>
        ''' Only the service provider is kept. The factory, cookie and identifier are ignored, so
        ''' host items come only from GetService.
        ''' </summary>
        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            _serviceProvider = serviceProvider
        End Sub

        ''' <summary>
        ''' Nothing, as for an add-in with no cached data.
        ''' </summary>
        Protected ReadOnly Property DataHost As VisualStudio.Tools.Applications.Runtime.ICachedDataHost

        Protected Friend Overridable Sub Initialize()
        End Sub

        Protected Friend Overridable Sub InitializeDataBindings()
        End Sub

        Protected Friend Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Friend Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Function GetHostItem(Of T)(type As Type, primaryCookie As String) As T
            Return CType(_serviceProvider.GetService(type), T)
        End Function

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        ''' <summary>
        ''' This runtime has no form regions.
        ''' </summary>
        Public Function GetFormRegions() As IList(Of IFormRegion)
            Return New List(Of IFormRegion)
        End Function

        Public Function GetFormRegions(window As Object, collectionType As Type) As Object
            Return Activator.CreateInstance(collectionType, GetFormRegions())
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' The ribbon is drawn by the host; the layout calls have nothing to defer.
    ''' </summary>
    Public MustInherit Class RibbonComponent
        Inherits ComponentModel.Component

        Public Property Name As String

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public MustInherit Class RibbonControl
        Inherits RibbonComponent

        Public Property Label As String
    End Class

    Public Class RibbonTab
        Inherits RibbonControl

        Public ReadOnly Property Groups As New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonControl

        Public ReadOnly Property Items As New List(Of RibbonControl)
    End Class

    Public Class RibbonButton
        Inherits RibbonControl

        Public Event Click As EventHandler(Of RibbonControlEventArgs)

        Public Property Image As Drawing.Image
        Public Property ShowImage As Boolean
        Public Property ControlSize As Microsoft.Office.Core.RibbonControlSize

        ''' <summary>
        ''' The host calls this when the user clicks the button.
        ''' </summary>
        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs)
        End Sub
    End Class

    Public Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton
        End Function
    End Class

    ''' <summary>
    ''' Each ribbon that the runtime creates joins its factory's list.
    ''' </summary>
    Public MustInherit Class RibbonBase
        Inherits RibbonComponent

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        Public ReadOnly Property Factory As RibbonFactory
        Public Property RibbonType As String
        Public ReadOnly Property Tabs As New List(Of RibbonTab)
    End Class

    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly _factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            _factory = factory
        End Sub

        ''' <summary>
        ''' The ribbon of that type that the runtime made.
        ''' </summary>
        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return _factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function

        ''' <summary>
        ''' The host has one window, so every window's ribbons are these.
        ''' </summary>
        Protected Function GetRibbonContextCollection(Of T As RibbonCollectionBase)(context As Object) As T
            Return CType(CObj(Me), T)
        End Function
    End Class
End Namespace
