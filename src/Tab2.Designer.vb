Partial Class Tab2
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Tab2))
        Me.TabOutlookPoint = Me.Factory.CreateRibbonTab
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.ButtonSettings = Me.Factory.CreateRibbonButton
        Me.ButtonActivity = Me.Factory.CreateRibbonButton
        Me.Group2 = Me.Factory.CreateRibbonGroup
        Me.ButtonWebsite = Me.Factory.CreateRibbonButton
        Me.ButtonHelp = Me.Factory.CreateRibbonButton
        Me.ButtonUpdates = Me.Factory.CreateRibbonButton
        Me.ButtonAbout = Me.Factory.CreateRibbonButton
        Me.TabOutlookPoint.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Group2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabOutlookPoint
        '
        Me.TabOutlookPoint.Groups.Add(Me.Group1)
        Me.TabOutlookPoint.Groups.Add(Me.Group2)
        Me.TabOutlookPoint.Label = "OutlookPoint"
        Me.TabOutlookPoint.Name = "TabOutlookPoint"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.ButtonSettings)
        Me.Group1.Items.Add(Me.ButtonActivity)
        Me.Group1.Label = "Actions"
        Me.Group1.Name = "Group1"
        '
        'ButtonSettings
        '
        Me.ButtonSettings.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonSettings.Image = My.Resources.Resources.settings2
        Me.ButtonSettings.Label = "Settings"
        Me.ButtonSettings.Name = "ButtonSettings"
        Me.ButtonSettings.ShowImage = True
        '
        'ButtonActivity
        '
        Me.ButtonActivity.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonActivity.Image = My.Resources.Resources.viewactivity2
        Me.ButtonActivity.Label = "Activity"
        Me.ButtonActivity.Name = "ButtonActivity"
        Me.ButtonActivity.ShowImage = True
        '
        'Group2
        '
        Me.Group2.Items.Add(Me.ButtonWebsite)
        Me.Group2.Items.Add(Me.ButtonHelp)
        Me.Group2.Items.Add(Me.ButtonUpdates)
        Me.Group2.Items.Add(Me.ButtonAbout)
        Me.Group2.Label = "View"
        Me.Group2.Name = "Group2"
        '
        'ButtonWebsite
        '
        Me.ButtonWebsite.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonWebsite.Image = My.Resources.Resources.website2
        Me.ButtonWebsite.Label = "Website"
        Me.ButtonWebsite.Name = "ButtonWebsite"
        Me.ButtonWebsite.ShowImage = True
        '
        'ButtonHelp
        '
        Me.ButtonHelp.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonHelp.Image = My.Resources.Resources.help2
        Me.ButtonHelp.Label = "Help"
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.ShowImage = True
        '
        'ButtonUpdates
        '
        Me.ButtonUpdates.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonUpdates.Image = My.Resources.Resources.checkforupdate2
        Me.ButtonUpdates.Label = "Updates"
        Me.ButtonUpdates.Name = "ButtonUpdates"
        Me.ButtonUpdates.ShowImage = True
        '
        'ButtonAbout
        '
        Me.ButtonAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.ButtonAbout.Image = CType(resources.GetObject("ButtonAbout.Image"), System.Drawing.Image)
        Me.ButtonAbout.Label = "About"
        Me.ButtonAbout.Name = "ButtonAbout"
        Me.ButtonAbout.ShowImage = True
        '
        'Tab2
        '
        Me.Name = "Tab2"
        Me.RibbonType = "Microsoft.Outlook.Explorer"
        Me.Tabs.Add(Me.TabOutlookPoint)
        Me.TabOutlookPoint.ResumeLayout(False)
        Me.TabOutlookPoint.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()
        Me.Group2.ResumeLayout(False)
        Me.Group2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TabOutlookPoint As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ButtonSettings As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonActivity As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group2 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ButtonWebsite As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonHelp As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonUpdates As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButtonAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class

<System.Diagnostics.DebuggerNonUserCode()> _
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0")> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend ReadOnly Property Ribbon1() As Tab2
        Get
            Return Me.GetRibbon(Of Tab2)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub

    Default Friend ReadOnly Property Item(ByVal inspector As Microsoft.Office.Interop.Outlook.Inspector) As ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of ThisRibbonCollection)(inspector)
        End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal explorer As Microsoft.Office.Interop.Outlook.Explorer) As ThisRibbonCollection
        Get
            Return Me.GetRibbonContextCollection(Of ThisRibbonCollection)(explorer)
        End Get
    End Property
End Class
