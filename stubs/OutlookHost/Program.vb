' Stands in for Outlook as a program: builds the Outlook stand-in from the store XML file named on
' the command line, if any, loads the add-in into it through the runtime stand-in, and shows one
' window for Outlook's main window with the add-in's Explorer ribbon. It is no Outlook.
Module Program

    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim outlook As New Microsoft.Office.Interop.Outlook.Application(args.FirstOrDefault())
        Dim loader As New Microsoft.VisualStudio.Tools.Applications.Runtime.AddInLoader(Reflection.Assembly.Load("ZENLATO"), outlook)

        Dim window As New Form With {.Text = "Outlook", .Width = 900, .Height = 600, .StartPosition = FormStartPosition.CenterScreen}
        Dim tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 140}
        ' Only Explorer ribbons are built, so ribbons that Outlook shows in other window types
        ' never appear.
        For Each ribbon As RibbonBase In loader.Ribbons.Where(Function(r) r.RibbonType = "Microsoft.Outlook.Explorer")
            For Each tab As RibbonTab In ribbon.Tabs
                Dim page As New TabPage(tab.Label)
                Dim groups As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
                For Each group As RibbonGroup In tab.Groups
                    Dim box As New GroupBox With {.Text = group.Label, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                    Dim buttons As New FlowLayoutPanel With {.Location = New Point(6, 18), .AutoSize = True, .WrapContents = False}
                    ' Only ribbon buttons are drawn; any other control in a group, which Outlook
                    ' would show, is left out here.
                    For Each ribbonButton As RibbonButton In group.Items.OfType(Of RibbonButton)()
                        Dim button As New Button With {.Text = ribbonButton.Label, .Size = New Size(76, 76), .TextImageRelation = TextImageRelation.ImageAboveText}
                        If ribbonButton.ShowImage Then button.Image = ribbonButton.Image
                        AddHandler button.Click, Sub()
                                                     ribbonButton.PerformClick()
                                                     page.Text = tab.Label
                                                 End Sub
                        buttons.Controls.Add(button)
                    Next
                    box.Controls.Add(buttons)
                    groups.Controls.Add(box)
                Next
                page.Controls.Add(groups)
                tabs.TabPages.Add(page)
            Next
        Next
        window.Controls.Add(tabs)

        Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = outlook.ActiveExplorer()
        Dim follow As EventHandler = Sub()
                                         explorer.Left = window.Left
                                         explorer.Top = window.Top
                                         explorer.Width = window.Width
                                         explorer.Height = window.Height
                                     End Sub
        AddHandler window.Move, follow
        AddHandler window.Resize, follow
        AddHandler window.FormClosed, Sub() loader.Unload()
        Application.Run(window)
    End Sub
End Module
