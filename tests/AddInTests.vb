Imports System.Reflection

''' <summary>
''' The add-in's jobs through its ribbon, its settings file and its log. One class, so that the
''' shutdown test can come last.
''' </summary>
Partial Public Class AddInTests
    ''' <summary>
    ''' The same folder that AddInHost.Start hands the add-in through XDG_CONFIG_HOME, so the tests
    ''' read and rewrite the add-in's own settings file.
    ''' </summary>
    Private Shared ReadOnly ConfigFile As String = Path.Combine(AddInHost.Folder, "PresentationPoint", "OutlookPoint", "OutlookPoint.xml")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so Start runs each time; only the first call loads
    ''' the add-in and later calls return at once.
    ''' </summary>
    Public Sub New()
        AddInHost.Start()
    End Sub

    ''' <summary>
    ''' The add-in's private _Processors field, reached by reflection so tests can count or add
    ''' processors directly; renaming that field fails these tests at run time, not at compile time.
    ''' </summary>
    Private Shared Function Processors() As Microsoft.VisualBasic.Collection
        Return GetType(OutlookPoint).GetField("_Processors", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(AddInHost.AddIn)
    End Function

    ''' <summary>
    ''' A new DataSet on each call, so the result reflects the file as last written rather than
    ''' anything the add-in holds in memory.
    ''' </summary>
    Private Shared Function ReadConfig() As DataSet
        Dim config As New DataSet
        config.ReadXml(ConfigFile)
        Return config
    End Function

    <Fact>
    Public Sub Startup_MakesConfigurationAndNoProcessorWithoutLicence()
        Dim config As DataSet = ReadConfig()
        ' Assert.Equal compares the sequences element by element, so the column order is checked
        ' as well as the names.
        Assert.Equal({"Version", "Language"}, config.Tables("OutlookPointSettings").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Name", "Type", "Enabled", "Database", "FolderID", "DaysBack", "DaysForward"}, config.Tables("FolderSettings").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))

        Dim database As String = NewDatabase()
        Dim inbox As Outlook.MAPIFolder = MailFolder("Inbox")
        ' The values follow the column order asserted above, for example FolderID as
        ' EntryID|StoreID, DaysBack 30 and DaysForward 0.
        config.Tables("FolderSettings").Rows.Add("Unlicensed", Outlook.OlItemType.olMailItem, True, database, inbox.EntryID & "|" & inbox.StoreID, 30, 0)
        ' WriteSchema keeps the column types in the file; LoadConfig then runs before
        ' SynchronizeFolders, so the synchronisation starts from the rewritten settings.
        config.WriteXml(ConfigFile, XmlWriteMode.WriteSchema)
        AddInHost.AddIn.LoadConfig()
        AddInHost.AddIn.SynchronizeFolders()

        Assert.Equal(0, Processors().Count)
        Assert.Empty(Rows(database, "TblMail"))
    End Sub

    <Fact>
    Public Sub Settings_SavesAddedConnectionLoadsItBackAndSavesItsRemoval()
        Dim inbox As Outlook.MAPIFolder = MailFolder("Inbox")
        Dim database As String = NewDatabase()
        ' The answer is queued before the click because the settings window is modal: the click
        ' returns only after the dialog closes, while the answering timer ticks on this same
        ' thread.
        AddInHost.Run(Sub()
                          AddInHost.OnDialog(Sub(dialog)
                                                 Dim settings As frmSettings = dialog
                                                 Assert.Equal({"Mail", "Calendar", "Contacts", "Tasks", "Notes"}, settings.TreeView1.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                                                 settings.TreeView1.SelectedNode = settings.TreeView1.Nodes(0)
                                                 settings.ButtonAdd.PerformClick()
                                                 ' The new connection is read from the selected node,
                                                 ' because Add on the Mail node leaves its new child
                                                 ' selected with the default database preset.
                                                 Dim mail As MailProperties = settings.TreeView1.SelectedNode.Tag
                                                 Assert.Equal(modVars.DefaultDatabase, mail.Database)
                                                 mail.Name = "Saved inbox"
                                                 mail.Folder = inbox.EntryID & "|" & inbox.StoreID
                                                 mail.Database = database
                                                 settings.ButtonOK.PerformClick()
                                             End Sub)
                          Globals.Ribbons.Ribbon1.ButtonSettings.PerformClick()
                      End Sub)

        ' Single fails if the connection was saved twice or not at all.
        Dim saved As DataRow = ReadConfig().Tables("FolderSettings").Select("Name = 'Saved inbox'").Single()
        Assert.Equal(inbox.EntryID & "|" & inbox.StoreID, saved("FolderID"))
        Assert.Equal(database, saved("Database"))

        Dim shown As MailProperties = Nothing
        AddInHost.Run(Sub()
                          AddInHost.OnDialog(Sub(dialog)
                                                 Dim settings As frmSettings = dialog
                                                 ' The connection is captured before removal so the
                                                 ' asserts below can show how a loaded FolderID comes
                                                 ' back: the folder's name in Folder and the StoreID
                                                 ' kept apart.
                                                 shown = settings.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Tag).OfType(Of MailProperties).Single(Function(m) m.Name = "Saved inbox")
                                                 For Each page As TreeNode In settings.TreeView1.Nodes
                                                     ' Each Remove must take the selected node out of
                                                     ' page.Nodes, or this loop on index 0 would never
                                                     ' end.
                                                     Do While page.Nodes.Count > 0
                                                         settings.TreeView1.SelectedNode = page.Nodes(0)
                                                         settings.ButtonRemove.PerformClick()
                                                     Loop
                                                 Next
                                                 settings.ButtonOK.PerformClick()
                                             End Sub)
                          Globals.Ribbons.Ribbon1.ButtonSettings.PerformClick()
                      End Sub)
        Assert.Equal("Inbox", shown.Folder)
        Assert.Equal(inbox.StoreID, shown.StoreID)
        Assert.Empty(ReadConfig().Tables("FolderSettings").Rows)
    End Sub

    <Fact>
    Public Sub Activity_ShowsLoggedLinesAndHidesWhenTheUserClosesIt()
        ' The line is logged from another thread, so it must reach the list across threads; the
        ' thread starts only after the window has opened.
        Dim worker As New Threading.Thread(Sub() LogActivity("logged from a worker"))
        AddInHost.Run(Sub() Globals.Ribbons.Ribbon1.ButtonActivity.PerformClick())
        worker.Start()
        AddInHost.WaitFor(Function()
                              Dim listed As Boolean
                              ' The list is read on the add-in's thread within each poll, because
                              ' the worker's line can arrive after some delay.
                              AddInHost.Run(Sub() listed = fActivity.ListActivity.Items.Cast(Of String).Any(Function(line) line.EndsWith("logged from a worker")))
                              Return listed
                          End Function)
        Assert.True(fActivity.Visible)

        ' A user's close hides the window instead of disposing it, so the Activity button can show
        ' it again below.
        AddInHost.Run(Sub() CType(fActivity, Form).Close())
        Assert.False(fActivity.Visible)
        AddInHost.Run(Sub() Globals.Ribbons.Ribbon1.ButtonActivity.PerformClick())
        Assert.True(fActivity.Visible)
    End Sub

    <Fact>
    Public Sub Website_Help_Updates_About_ReachTheLibraryWithProductCodeLanguageAndVersion()
        Dim version As String = GetType(OutlookPoint).Assembly.GetName().Version.ToString()
        Dim about As String = Nothing
        AddInHost.Run(Sub()
                          With Globals.Ribbons.Ribbon1
                              .ButtonWebsite.PerformClick()
                              .ButtonHelp.PerformClick()
                              .ButtonUpdates.PerformClick()
                              ' The answer is queued just before About, the one button whose modal
                              ' box this test reads; the other three buttons are checked only
                              ' through the log.
                              AddInHost.OnDialog(Sub(box)
                                                     ' The text of all the box's direct controls is
                                                     ' joined, so each asserted value only has to appear
                                                     ' somewhere in it.
                                                     about = String.Join(" ", box.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                                     box.Close()
                                                 End Sub)
                              .ButtonAbout.PerformClick()
                          End With
                      End Sub)

        Dim log As String = AddInHost.LogText()
        Assert.Contains("http://localhost/?page=", log)
        Assert.Contains("http://localhost/support?product=OP20&language=EN&version=" & version, log)
        Assert.Contains("http://localhost/update?product=OP20&language=EN&version=" & version, log)
        Assert.Contains("OP20", about)
        Assert.Contains("EN", about)
        Assert.Contains(PPLib.Licensing.ProductVersion, about)
    End Sub

    <Fact>
    Public Sub Shutdown_StopsProcessorsAndClosesActivityWindow()
        Dim database As String = NewDatabase()
        ' The processor is added by hand, bypassing SynchronizeFolders and the refused licence, so
        ' Unload has a running processor to stop.
        Dim notes As Object = Processor(EnabledConnection(Of NoteProperties)("Notes", database))
        Processors().Add(notes)
        AddInHost.Run(Sub() Globals.Ribbons.Ribbon1.ButtonActivity.PerformClick())

        ' Unload runs on the add-in's thread, as it does when the host's window closes.
        AddInHost.Run(Sub() AddInHost.Loader.Unload())

        ' A note saved after Unload leaves TblNotes empty only if the processor no longer reacts
        ' to its folder.
        AddItem(Of Outlook.NoteItem)("Notes", Sub(n) n.Subject = "after shutdown")
        Assert.Empty(Rows(database, "TblNotes"))
        Assert.True(fActivity.IsDisposed)
        Assert.Contains("Quitting", AddInHost.LogText())
    End Sub
End Class
