' Gives the rest of the program shared access to the running OutlookPoint object, its Factory, and
' ribbon and form-region collections that are built lazily. OutlookPoint and Factory can each be
' assigned only once, and both must be assigned before Ribbons or FormRegions is first read,
' because those getters build their collections from them and then cache the result.
' ThisFormRegionCollection adds lookups by Explorer or Inspector window, and each lookup returns
' that window's regions as a WindowFormRegionCollection.
Option Explicit On

Imports Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
Partial Friend NotInheritable Class Globals

    ''' <summary>
    ''' The constructor is private, so Globals cannot be instantiated from outside and is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Private Shared _OutlookPoint As OutlookPoint
    Friend Shared Property OutlookPoint() As OutlookPoint
        Get
            Return _OutlookPoint
        End Get
        Set(ByVal value As OutlookPoint)
            ' The value is set once. The first non-Nothing value sticks, and any later assignment
            ' throws NotSupportedException, even one that passes the same object again. Assigning
            ' Nothing while the field is still unset leaves it unset.
            If (_OutlookPoint Is Nothing) Then
                _OutlookPoint = value
            Else
                Throw New NotSupportedException
            End If
        End Set
    End Property

    Private Shared _factory As Global.Microsoft.Office.Tools.Outlook.Factory
    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Outlook.Factory
        Get
            Return _factory
        End Get
        Set(ByVal value As Global.Microsoft.Office.Tools.Outlook.Factory)
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New NotSupportedException
            End If
        End Set
    End Property

    Private Shared _ThisRibbonCollection As ThisRibbonCollection
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            ' The collection is created on first read and then cached. Reading Ribbons before
            ' Factory is assigned fails, because _factory is still Nothing.
            If _ThisRibbonCollection Is Nothing Then _ThisRibbonCollection = New ThisRibbonCollection(_factory.GetRibbonFactory())
            Return _ThisRibbonCollection
        End Get
    End Property


    Private Shared _ThisFormRegionCollection As ThisFormRegionCollection
    ''' <summary>
    ''' Gets the group of top-level form regions displayed in an Outlook Explorer or Inspector.
    ''' </summary>
    Friend Shared ReadOnly Property FormRegions As ThisFormRegionCollection
        Get
            If _ThisFormRegionCollection Is Nothing Then
                ' The top-level list is cached after the first read, so it holds what
                ' OutlookPoint.GetFormRegions returned at that moment.
                _ThisFormRegionCollection = New ThisFormRegionCollection(OutlookPoint.GetFormRegions())
            End If
            Return _ThisFormRegionCollection
        End Get
    End Property
End Class

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class ThisFormRegionCollection
    Inherits Global.Microsoft.Office.Tools.Outlook.FormRegionCollectionBase
    Public Sub New(ByVal list As System.Collections.Generic.IList(Of Global.Microsoft.Office.Tools.Outlook.IFormRegion))
        MyBase.New(list)
    End Sub

    ''' <summary>
    ''' This is not cached: every read asks Globals.OutlookPoint again for the regions of the given
    ''' window.
    ''' </summary>
    Default Friend ReadOnly Property Item(ByVal explorer As Outlook.Explorer) As WindowFormRegionCollection
        Get
            Return Globals.OutlookPoint.GetFormRegions(explorer, GetType(WindowFormRegionCollection))
        End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal inspector As Outlook.Inspector) As WindowFormRegionCollection
        Get
            Return Globals.OutlookPoint.GetFormRegions(inspector, GetType(WindowFormRegionCollection))
        End Get
    End Property
End Class

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class WindowFormRegionCollection
    Inherits Global.Microsoft.Office.Tools.Outlook.FormRegionCollectionBase
    Public Sub New(ByVal list As System.Collections.Generic.IList(Of Global.Microsoft.Office.Tools.Outlook.IFormRegion))
        MyBase.New(list)
    End Sub

End Class
