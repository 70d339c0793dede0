' Runs as an Outlook add-in that keeps per-folder synchronization settings in an XML DataSet under
' the user's roaming application data and periodically drives one processor object per configured
' Outlook folder. Startup resolves the config and database paths, configures the PPLib library
' object, ensures the XML has its expected tables and columns, loads it, and starts two one-shot
' timers. The folder timer calls SynchronizeFolders, which stops the previous processors, rebuilds
' them from the FolderSettings rows and synchronizes the enabled ones. The settings dialog edits
' those same rows, writes the XML and asks for an early pass through SynchronizeFoldersNow, as
' does each new-mail event. State shared across these paths is _dsConfig, _Processors and the
' activity window held in modVars.
Imports PresentationPoint.Library
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The class demands full trust and is marked as the add-in's startup object; the lower half holds
''' host plumbing that wires the Outlook Application and task panes before Startup fires.
''' </summary>
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0),
 Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class OutlookPoint
    Inherits Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase

    ''' <summary>
    ''' First holds the config folder path, then the full path of OutlookPoint.xml; TouchConfigFile,
    ''' LoadConfig and the settings save all read and write this file.
    ''' </summary>
    Private _configfile As String
    ''' <summary>
    ''' Replaced by LoadConfig; if reading the XML fails it is left as a new DataSet with no tables,
    ''' so later Tables("FolderSettings") lookups return Nothing.
    ''' </summary>
    Private _dsConfig As DataSet
    ''' <summary>
    ''' Processor objects created by the last SynchronizeFolders pass, disabled ones included, so
    ''' UnsubscribeThread can stop every one of them before the next pass.
    ''' </summary>
    Private _Processors As New Collection
    ''' <summary>
    ''' One-shot daily timer; its Elapsed handler restarts it, so it keeps firing once a day.
    ''' </summary>
    Dim WithEvents _tmrLicense As Timers.Timer
    ''' <summary>
    ''' One-shot timer for synchronization passes; the Elapsed handler sets its interval and
    ''' restarts it after each pass.
    ''' </summary>
    Dim WithEvents _tmrProcessFolders As Timers.Timer
    ''' <summary>
    ''' Order matters: paths are set before the library is configured and logs them, PPLib exists
    ''' before the licence check, and the config is loaded before the timers can start a pass that
    ''' reads _dsConfig.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Try
            CustomizeRibbon()

            ' The config folder is created if missing so that TouchConfigFile can write the XML
            ' file into it.
            _configfile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\PresentationPoint\OutlookPoint"
            If Not (System.IO.Directory.Exists(_configfile)) Then Directory.CreateDirectory(_configfile)
            _configfile = _configfile & "\OutlookPoint.xml"
            ' The per-user database is preferred; only when that file is missing does the path
            ' switch to the machine-wide location, and that second path is not checked for
            ' existence.
            modVars.DefaultDatabase = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\PresentationPoint\OutlookPoint"
            modVars.DefaultDatabase = modVars.DefaultDatabase & "\OutlookPoint.mdb"
            If Not (File.Exists(modVars.DefaultDatabase)) Then
                modVars.DefaultDatabase = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\PresentationPoint\OutlookPoint"
                modVars.DefaultDatabase = modVars.DefaultDatabase & "\OutlookPoint.mdb"
            End If

            ' Creates and configures PPLib, which the licence check below and the logging calls
            ' further down depend on.
            OpenPresentationPointLibrary()

            LogActivity("Starting " & My.Application.Info.ProductName)
            LogActivity("Using configuration file " & _configfile)
            LogActivity("Using default database " & modVars.DefaultDatabase)

            LoadConfig()

            ' Only an activity window that already exists is repositioned here; ClickViewActivity
            ' creates one on demand with the same position.
            If modVars.fActivity IsNot Nothing Then
                modVars.fActivity.Top = 200
                modVars.fActivity.Left = 120
            End If
            ' This only warns the user; each synchronization pass checks the licence again and
            ' does nothing when neither flag is set.
            If PPLib.Licensing.IsLicensed = False AndAlso PPLib.Licensing.IsDemo = False Then
                MsgBox("License problem or period expired.", vbCritical, My.Application.Info.ProductName)
            End If

            ' 86,400,000 ms is 24 hours; with AutoReset off the timer fires once, and the
            ' handler's Finally restarts it.
            _tmrLicense = New System.Timers.Timer()
            _tmrLicense.AutoReset = False
            _tmrLicense.Interval = 86400000
            _tmrLicense.Start()

            ' The first pass runs 10 seconds after startup; the Elapsed handler then switches the
            ' interval to 15 minutes.
            _tmrProcessFolders = New System.Timers.Timer()
            _tmrProcessFolders.AutoReset = False
            _tmrProcessFolders.Interval = 10000.0R
            _tmrProcessFolders.Start()

        Catch ex As Exception
            ' An exception anywhere above skips every remaining step, including starting both
            ' timers, so no automatic pass will run in this session.
            LogActivity("Startup failed: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets each step run even if an earlier one fails; the processors are
    ''' stopped before the activity window is closed.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        On Error Resume Next
        LogActivity("Please wait while finalizing objects... ")
        UnsubscribeThread()
        If modVars.fActivity IsNot Nothing Then modVars.fActivity.Close()
        LogActivity("Quitting " & My.Application.Info.ProductName & ". ")
    End Sub
    ''' <summary>
    ''' Passes the active explorer's bounds so the About dialog is placed over Outlook; if no
    ''' explorer exists, the error is ignored and nothing is shown.
    ''' </summary>
    Public Sub ClickAbout()
        On Error Resume Next
        Dim myExplorer As Outlook.Explorer = Globals.OutlookPoint.Application.ActiveExplorer
        PPLib.Licensing.ShowAbout(myExplorer.Left, myExplorer.Top, myExplorer.Width, myExplorer.Height, "EN", PPLib.OEMProductName, PPLib.OEMProductLongName, PPLib.OEMAboutImage, PPLib.OEMAboutDisableOrderButton, PPLib.OEMAboutDisableActivateButton, PPLib.OEMAboutDisableUnlockButton, False, My.Application.Info.Copyright)
        myExplorer = Nothing
    End Sub
    Public Sub ClickCheckForUpdates()
        On Error Resume Next
        Dim appVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim fullversion As String = appVersion.Major.ToString & "." & appVersion.Minor.ToString & "." & appVersion.Build.ToString & "." & appVersion.Revision.ToString()
        PPLib.Website.CheckForUpdatesURL("OP20", "EN", fullversion)
    End Sub
    Public Sub ClickHelp()
        On Error Resume Next
        Dim appVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        ' Same four-part version string as ClickCheckForUpdates, passed with the product code and
        ' language to open the support page.
        Dim fullversion As String = appVersion.Major.ToString & "." & appVersion.Minor.ToString & "." & appVersion.Build.ToString & "." & appVersion.Revision.ToString()
        PPLib.Website.OpenSupportPage("OP20", "EN", fullversion)
    End Sub
    Public Sub ClickOpenWebsite()
        On Error Resume Next
        PPLib.Website.OpenCompanyWebsite("")
    End Sub
    ''' <summary>
    ''' The activity window lives in modVars so that Startup and Shutdown can also reach it; it is
    ''' created lazily and kept for later calls.
    ''' </summary>
    Public Sub ClickViewActivity()
        On Error Resume Next
        If modVars.fActivity Is Nothing Then
            modVars.fActivity = New frmActivity()
            modVars.fActivity.Top = 200
            modVars.fActivity.Left = 120
        End If
        If modVars.fActivity IsNot Nothing Then
            ' Both Visible and Show are applied, and BringToFront raises a window that is hidden
            ' behind Outlook.
            If Not modVars.fActivity.Visible Then modVars.fActivity.Visible = True
            modVars.fActivity.Show()
            modVars.fActivity.BringToFront()
        End If

    End Sub
    ''' <summary>
    ''' Loads the FolderSettings rows into the dialog's tree and shows it modally; on OK it replaces
    ''' every row with the edited tree, writes the XML and asks for a pass soon after.
    ''' </summary>
    Public Sub ClickSettings()
        With Globals.Ribbons.Ribbon1
            .EventHandler = Me
            ' The major version is the first dot-separated part of Application.Version, so a value
            ' such as "16.0" gives 16, and the tab label is uppercased for 15 and above.
            If CType(Globals.OutlookPoint.Application.Version.Split(CChar("."))(0), Integer) >= 15 Then
                .TabOutlookPoint.Label = .TabOutlookPoint.Label.ToUpper
            End If
        End With
        PPLib.Logging.LogMessageToFile("Open settings")
        Try
            Dim fSettings As New frmSettings
            Dim tSettings As DataTable = _dsConfig.Tables("FolderSettings")
            ' frmSettings must provide five top nodes in the order of ItemTypes, which places the
            ' rows.
            For Each rowConfig As DataRow In tSettings.Rows
                ' Type holds OlItemType values as Integer; rows with any other value get no tree
                ' node and are therefore dropped the next time the dialog is saved.
                Select Case rowConfig.Item("Type")
                    Case Outlook.OlItemType.olMailItem
                        Dim propMail As New MailProperties
                        PPLib.Logging.LogMessageToFile("Settings MailProperties *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*")
                        ' Concatenating with "" turns a DBNull cell into an empty string instead
                        ' of throwing.
                        propMail.Name = rowConfig.Item("Name") & ""
                        ' CBool throws on a DBNull Enabled cell; the Catch at the end then reports
                        ' it and the dialog is never shown.
                        propMail.Enabled = CBool(rowConfig.Item("Enabled"))
                        ' Folder receives the stored FolderID value, which the save below writes
                        ' as the folder ID and store ID joined by "|".
                        propMail.Folder = rowConfig.Item("FolderID") & ""
                        propMail.Database = rowConfig.Item("DataBase") & ""
                        propMail.DaysBack = rowConfig.Item("DaysBack")
                        ' The node shows the Name, while the Tag carries the properties object
                        ' that the save loop reads back.
                        Dim nodePropMail As New System.Windows.Forms.TreeNode(propMail.Name)
                        nodePropMail.Tag = propMail
                        fSettings.TreeView1.Nodes(ItemTypes.Mail).Nodes.Add(nodePropMail)
                    Case Outlook.OlItemType.olAppointmentItem
                        Dim propCalendar As New CalendarProperties
                        PPLib.Logging.LogMessageToFile("Settings olAppointmentItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*" & "*" & rowConfig.Item("DaysForward"))
                        propCalendar.Name = rowConfig.Item("Name") & ""
                        propCalendar.Enabled = CBool(rowConfig.Item("Enabled"))
                        propCalendar.Folder = rowConfig.Item("FolderID") & ""
                        propCalendar.Database = rowConfig.Item("DataBase") & ""
                        propCalendar.DaysBack = rowConfig.Item("DaysBack")
                        ' Only calendar rows carry DaysForward; the other types leave that column
                        ' unset.
                        propCalendar.DaysForward = rowConfig.Item("DaysForward")
                        Dim nodePropCalendar As New System.Windows.Forms.TreeNode(propCalendar.Name)
                        nodePropCalendar.Tag = propCalendar
                        fSettings.TreeView1.Nodes(ItemTypes.Calendar).Nodes.Add(nodePropCalendar)
                    Case Outlook.OlItemType.olContactItem
                        Dim propContact As New ContactProperties
                        PPLib.Logging.LogMessageToFile("Settings olContactItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*")
                        propContact.Name = rowConfig.Item("Name") & ""
                        propContact.Enabled = CBool(rowConfig.Item("Enabled"))
                        propContact.Folder = rowConfig.Item("FolderID") & ""
                        propContact.Database = rowConfig.Item("DataBase") & ""
                        Dim nodePropContact As New System.Windows.Forms.TreeNode(propContact.Name)
                        nodePropContact.Tag = propContact
                        fSettings.TreeView1.Nodes(ItemTypes.Contacts).Nodes.Add(nodePropContact)
                    Case Outlook.OlItemType.olTaskItem
                        Dim propTask As New TaskProperties
                        PPLib.Logging.LogMessageToFile("Settings olTaskItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*")
                        propTask.Name = rowConfig.Item("Name") & ""
                        propTask.Enabled = CBool(rowConfig.Item("Enabled"))
                        propTask.Folder = rowConfig.Item("FolderID") & ""
                        propTask.Database = rowConfig.Item("DataBase") & ""
                        propTask.DaysBack = rowConfig.Item("DaysBack")
                        Dim nodePropTask As New System.Windows.Forms.TreeNode(propTask.Name)
                        nodePropTask.Tag = propTask
                        fSettings.TreeView1.Nodes(ItemTypes.Tasks).Nodes.Add(nodePropTask)
                    Case Outlook.OlItemType.olNoteItem
                        Dim propNote As New NoteProperties
                        PPLib.Logging.LogMessageToFile("Settings olNoteItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*")
                        propNote.Name = rowConfig.Item("Name") & ""
                        propNote.Enabled = CBool(rowConfig.Item("Enabled"))
                        propNote.Folder = rowConfig.Item("FolderID") & ""
                        propNote.Database = rowConfig.Item("DataBase") & ""
                        Dim nodePropNote As New System.Windows.Forms.TreeNode(propNote.Name)
                        nodePropNote.Tag = propNote
                        fSettings.TreeView1.Nodes(ItemTypes.Notes).Nodes.Add(nodePropNote)
                End Select
            Next
            tSettings = Nothing
            ' Any result other than OK leaves _dsConfig and the XML file untouched.
            If fSettings.ShowDialog = Windows.Forms.DialogResult.OK Then
                PPLib.Logging.LogMessageToFile("Saving settings")
                'Save settings
                'Set new parameters
                Dim tEvent As DataTable = _dsConfig.Tables("FolderSettings")
                ' Deletes from the end so the remaining indexes stay valid while rows are removed.
                ' The deletions count as changes until AcceptChanges, after the XML is written.
                For i As Integer = tEvent.Rows.Count - 1 To 0 Step -1
                    tEvent.Rows(i).Delete()
                Next

                ' Rows are rebuilt in tree order, one for each child node under each top node, so
                ' the saved order follows the dialog.
                For Each nodePage As System.Windows.Forms.TreeNode In fSettings.TreeView1.Nodes
                    For Each nodeFolder As System.Windows.Forms.TreeNode In nodePage.Nodes
                        ' A row is added for every child node; when its Tag is Nothing or of none
                        ' of the five types, the row keeps only null columns.
                        Dim rowConfig As DataRow = tEvent.NewRow
                        If nodeFolder.Tag IsNot Nothing Then
                            If TypeOf (nodeFolder.Tag) Is MailProperties Then
                                Dim folder As MailProperties = nodeFolder.Tag
                                rowConfig.Item("Name") = folder.Name & ""
                                rowConfig.Item("Type") = Outlook.OlItemType.olMailItem
                                rowConfig.Item("Enabled") = folder.Enabled
                                rowConfig.Item("Database") = folder.Database & ""
                                ' FolderID and StoreID are stored in one column separated by "|",
                                ' for example "A1|B2".
                                rowConfig.Item("FolderID") = folder.FolderID & "|" & folder.StoreID & ""
                                rowConfig.Item("DaysBack") = folder.DaysBack
                                PPLib.Logging.LogMessageToFile("Settings MailProperties *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*")

                            ElseIf TypeOf (nodeFolder.Tag) Is CalendarProperties Then
                                Dim folder As CalendarProperties = nodeFolder.Tag
                                rowConfig.Item("Name") = folder.Name & ""
                                rowConfig.Item("Type") = Outlook.OlItemType.olAppointmentItem
                                rowConfig.Item("Enabled") = folder.Enabled
                                rowConfig.Item("Database") = folder.Database & ""
                                rowConfig.Item("FolderID") = folder.FolderID & "|" & folder.StoreID & ""
                                rowConfig.Item("DaysBack") = folder.DaysBack
                                rowConfig.Item("DaysForward") = folder.DaysForward
                                PPLib.Logging.LogMessageToFile("Settings olAppointmentItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*" & "*" & rowConfig.Item("DaysForward"))

                            ElseIf TypeOf (nodeFolder.Tag) Is ContactProperties Then
                                ' Contact and note rows set no DaysBack or DaysForward, so those
                                ' cells stay null.
                                Dim folder As ContactProperties = nodeFolder.Tag
                                rowConfig.Item("Name") = folder.Name & ""
                                rowConfig.Item("Type") = Outlook.OlItemType.olContactItem
                                rowConfig.Item("Enabled") = folder.Enabled
                                rowConfig.Item("Database") = folder.Database & ""
                                rowConfig.Item("FolderID") = folder.FolderID & "|" & folder.StoreID & ""
                                PPLib.Logging.LogMessageToFile("Settings olContactItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*")

                            ElseIf TypeOf (nodeFolder.Tag) Is TaskProperties Then
                                Dim folder As TaskProperties = nodeFolder.Tag
                                rowConfig.Item("Name") = folder.Name & ""
                                rowConfig.Item("Type") = Outlook.OlItemType.olTaskItem
                                rowConfig.Item("Enabled") = folder.Enabled
                                rowConfig.Item("Database") = folder.Database & ""
                                rowConfig.Item("FolderID") = folder.FolderID & "|" & folder.StoreID & ""
                                rowConfig.Item("DaysBack") = folder.DaysBack
                                PPLib.Logging.LogMessageToFile("Settings olTaskItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*" & rowConfig.Item("DaysBack") & "*")

                            ElseIf TypeOf (nodeFolder.Tag) Is NoteProperties Then
                                Dim folder As NoteProperties = nodeFolder.Tag
                                rowConfig.Item("Name") = folder.Name & ""
                                rowConfig.Item("Type") = Outlook.OlItemType.olNoteItem
                                rowConfig.Item("Enabled") = folder.Enabled
                                rowConfig.Item("Database") = folder.Database & ""
                                rowConfig.Item("FolderID") = folder.FolderID & "|" & folder.StoreID & ""
                                PPLib.Logging.LogMessageToFile("Settings olNoteItem *" & rowConfig.Item("Name") & "*" & rowConfig.Item("FolderID") & "*" & rowConfig.Item("DataBase") & "*")
                            End If
                        End If
                        tEvent.Rows.Add(rowConfig)
                    Next
                Next
                ' The deletions above make HasChanges true whenever at least one row existed, so
                ' the file is normally rewritten on OK even if nothing was edited.
                If _dsConfig.HasChanges Then
                    ' WriteSchema stores the column types, so reading the file again restores
                    ' Integer and Boolean columns instead of strings.
                    _dsConfig.WriteXml(_configfile, System.Data.XmlWriteMode.WriteSchema)
                End If
                ' Accepting after writing drops the deleted rows for good and lets later
                ' HasChanges checks see only newer edits.
                tEvent.AcceptChanges()
                tEvent = Nothing

                ' This pause runs on the thread that showed the dialog, before the timer is asked
                ' for an early pass.
                Threading.Thread.Sleep(3000)
                SynchronizeFoldersNow()
            End If
            PPLib.Logging.LogMessageToFile("Open settings done")
        Catch ex As Exception
            ' The error is added to the activity window and shown to the user; no settings are
            ' saved on this path.
            Dim errormessage As String = "Error: " & ex.Message
            modVars.fActivity.Add(errormessage)
            MsgBox(errormessage, vbExclamation, My.Application.Info.ProductName)
        End Try

    End Sub
    ''' <summary>
    ''' Called at shutdown, at the start of every pass and when the licence check fails; only the
    ''' five known processor types are stopped, and anything else in the collection is skipped.
    ''' </summary>
    Private Sub UnsubscribeThread()
        If _Processors.Count > 0 Then
            For Each obj As Object In _Processors
                If TypeOf (obj) Is clsMailFolder Then
                    CType(obj, clsMailFolder).Stop()
                ElseIf TypeOf (obj) Is clsCalendarFolder Then
                    CType(obj, clsCalendarFolder).Stop()
                ElseIf TypeOf (obj) Is clsContactFolder Then
                    CType(obj, clsContactFolder).Stop()
                ElseIf TypeOf (obj) Is clsTaskFolder Then
                    CType(obj, clsTaskFolder).Stop()
                ElseIf TypeOf (obj) Is clsNoteFolder Then
                    CType(obj, clsNoteFolder).Stop()
                End If
            Next
            ' A new collection is assigned instead of removing items, so the loop above never
            ' changes the collection it is walking.
            _Processors = New Collection
        End If
    End Sub
    ''' <summary>
    ''' TouchConfigFile runs first so the file exists with both tables and all columns before it is
    ''' read; AcceptChanges marks the loaded rows unchanged so that only dialog edits count as
    ''' changes.
    ''' </summary>
    Public Sub LoadConfig()
        Try
            TouchConfigFile()

            Try
                _dsConfig = New DataSet
                ' The reader prohibits DTD processing; ReadXml picks up the inline schema that the
                ' writes store.
                Using reader As Xml.XmlReader = Xml.XmlReader.Create(_configfile, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit})
                    _dsConfig.ReadXml(reader)
                End Using
                _dsConfig.AcceptChanges()
            Catch ex As Exception
                ' A read failure is logged to file and to the event log; if logging itself fails,
                ' that failure is ignored.
                Dim errormessage As String = "Fail to process configuration file " & _configfile & ": " & ex.Message
                Try
                    PPLib.Logging.LogMessageToFile(errormessage)
                    PPLib.Logging.WriteToEventLog(errormessage, My.Application.Info.ProductName, EventLogEntryType.Error, My.Application.Info.ProductName)
                Catch
                End Try
            End Try
        Catch ex As Exception
            LogActivity("Loading of configuration file " & _configfile & " failed: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the existing file, or starts empty, adds any missing tables and columns, and writes it
    ''' back with its schema; existing rows are kept, and columns added to old rows stay null.
    ''' </summary>
    Public Sub TouchConfigFile()
        Try
            Dim dsTemp As New DataSet
            If System.IO.File.Exists(_configfile) Then
                Using reader As Xml.XmlReader = Xml.XmlReader.Create(_configfile, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit})
                    dsTemp.ReadXml(reader)
                End Using
            End If
            ' Any exception is swallowed, so LoadConfig still goes on to read whatever file
            ' exists.
            dsTemp.AcceptChanges()

            'OutlookPointSettings
            If dsTemp.Tables.Contains("OutlookPointSettings") = False Then dsTemp.Tables.Add("OutlookPointSettings")
            With dsTemp.Tables("OutlookPointSettings")
                If .Columns.Contains("Version") = False Then .Columns.Add("Version", GetType(String))
                If .Columns.Contains("Language") = False Then .Columns.Add("Language", GetType(String))

                ' A default settings row is added only when the table is empty; both language
                ' branches set "EN".
                If .Rows.Count = 0 Then
                    Dim rowConfig As DataRow = .NewRow
                    rowConfig.Item("Version") = "1"
                    Select Case System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
                        Case "EN"
                            rowConfig.Item("Language") = "EN"
                        Case Else
                            rowConfig.Item("Language") = "EN"
                    End Select
                    .Rows.Add(rowConfig)
                End If
            End With

            'Folder settings
            If dsTemp.Tables.Contains("FolderSettings") = False Then dsTemp.Tables.Add("FolderSettings")
            With dsTemp.Tables("FolderSettings")
                If .Columns.Contains("Name") = False Then .Columns.Add("Name", GetType(String))
                ' Type is Integer so that it compares directly with the OlItemType values used in
                ' ClickSettings and SynchronizeFolders.
                If .Columns.Contains("Type") = False Then .Columns.Add("Type", GetType(Integer))
                If .Columns.Contains("Enabled") = False Then .Columns.Add("Enabled", GetType(Boolean))
                If .Columns.Contains("Database") = False Then .Columns.Add("Database", GetType(String))
                If .Columns.Contains("FolderID") = False Then .Columns.Add("FolderID", GetType(String))
                If .Columns.Contains("DaysBack") = False Then .Columns.Add("DaysBack", GetType(Integer))
                If .Columns.Contains("DaysForward") = False Then .Columns.Add("DaysForward", GetType(Integer))
            End With

            ' The file is rewritten on every call, even when no table or column was missing.
            dsTemp.WriteXml(_configfile, System.Data.XmlWriteMode.WriteSchema)
            dsTemp.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Setting the interval to one second and starting the timer brings the next tick close whether
    ''' the timer was waiting or stopped; several calls within that second give only one tick,
    ''' because each call restarts the countdown.
    ''' </summary>
    Public Sub SynchronizeFoldersNow()

        If _tmrProcessFolders IsNot Nothing Then
            _tmrProcessFolders.Interval = 1000.0
            _tmrProcessFolders.Start()
        End If
    End Sub
    ''' <summary>
    ''' One pass at a time: a pass asked for while another runs, by SynchronizeFoldersNow restarting
    ''' the timer, waits for it to end.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Public Sub SynchronizeFolders()
        Try
            ' Stops the processors from the previous pass before new ones are built, so each
            ' configured folder has only one live processor.
            UnsubscribeThread() 'Verify that there is no active thread
            ' When neither licensed nor demo, the pass ends here with the old processors stopped
            ' and no new ones created.
            If PPLib.Licensing.IsLicensed Or PPLib.Licensing.IsDemo Then
                PPLib.Logging.LogMessageToFile("SynchronizeFolders")
                Dim tSettings As DataTable = _dsConfig.Tables("FolderSettings")
                ' Each row is handled in its own Try, so a failure on one folder is logged and the
                ' loop continues with the next row.
                For Each rowEvent As DataRow In tSettings.Rows
                    Select Case rowEvent.Item("Type")
                        Case Outlook.OlItemType.olMailItem
                            Try
                                Dim propMail As New MailProperties
                                PPLib.Logging.LogMessageToFile("SynchronizeFolders MailProperties *" & rowEvent.Item("Name") & "*" & rowEvent.Item("FolderID") & "*" & rowEvent.Item("DataBase") & "*" & rowEvent.Item("DaysBack") & "*")
                                ' Unlike ClickSettings, CStr and CBool throw on a DBNull cell, so
                                ' a row with a null Name or Enabled fails here and is skipped with
                                ' a log entry.
                                propMail.Name = CStr(rowEvent.Item("Name"))
                                propMail.Enabled = CBool(rowEvent.Item("Enabled"))
                                propMail.Folder = CStr(rowEvent.Item("FolderID"))
                                propMail.Database = CStr(rowEvent.Item("DataBase"))
                                ' The stored Integer is widened to Double, for example 30 becomes
                                ' 30.0.
                                propMail.DaysBack = CDbl(rowEvent.Item("DaysBack"))
                                Dim recMailFolder As New clsMailFolder(propMail)
                                If recMailFolder.Enabled Then
                                    recMailFolder.SynchronizeFolder()
                                    ' Each enabled folder adds a 10-second pause while the
                                    ' Synchronized lock is held, so three enabled folders make a
                                    ' pass last at least 30 seconds.
                                    Threading.Thread.Sleep(10000)
                                End If
                                ' The processor is kept even when disabled, so UnsubscribeThread
                                ' stops it at the next pass.
                                _Processors.Add(Item:=recMailFolder)
                            Catch ex As Exception
                                LogActivity("Synchronize mail folder failed: " & ex.Message)
                            End Try
                        Case Outlook.OlItemType.olAppointmentItem
                            Try
                                Dim propCalendar As New CalendarProperties
                                PPLib.Logging.LogMessageToFile("SynchronizeFolders olAppointmentItem *" & rowEvent.Item("Name") & "*" & rowEvent.Item("FolderID") & "*" & rowEvent.Item("DataBase") & "*" & rowEvent.Item("DaysBack") & "*" & "*" & rowEvent.Item("DaysForward"))
                                propCalendar.Name = CStr(rowEvent.Item("Name"))
                                propCalendar.Enabled = CBool(rowEvent.Item("Enabled"))
                                propCalendar.Folder = CStr(rowEvent.Item("FolderID"))
                                propCalendar.Database = CStr(rowEvent.Item("DataBase"))
                                propCalendar.DaysBack = CDbl(rowEvent.Item("DaysBack"))
                                ' Only the calendar branch reads DaysForward; a null cell there
                                ' makes CDbl throw, and that row is skipped.
                                propCalendar.DaysForward = CDbl(rowEvent.Item("DaysForward"))
                                Dim recCalendarFolder As New clsCalendarFolder(propCalendar)
                                If recCalendarFolder.Enabled Then
                                    recCalendarFolder.SynchronizeFolder()
                                    Threading.Thread.Sleep(10000)
                                End If
                                _Processors.Add(Item:=recCalendarFolder)
                            Catch ex As Exception
                                LogActivity("Synchronize appointment folder failed: " & ex.Message)
                            End Try
                        Case Outlook.OlItemType.olContactItem
                            Try
                                Dim propContact As New ContactProperties
                                PPLib.Logging.LogMessageToFile("SynchronizeFolders olContactItem *" & rowEvent.Item("Name") & "*" & rowEvent.Item("FolderID") & "*")
                                propContact.Name = CStr(rowEvent.Item("Name"))
                                propContact.Enabled = CBool(rowEvent.Item("Enabled"))
                                propContact.Folder = CStr(rowEvent.Item("FolderID"))
                                propContact.Database = CStr(rowEvent.Item("DataBase"))
                                Dim recContactFolder As New clsContactFolder(propContact)
                                If recContactFolder.Enabled Then
                                    recContactFolder.SynchronizeFolder()
                                    Threading.Thread.Sleep(10000)
                                End If
                                _Processors.Add(Item:=recContactFolder)
                            Catch ex As Exception
                                LogActivity("Synchronize contact folder failed: " & ex.Message)
                            End Try
                        Case Outlook.OlItemType.olTaskItem
                            Try
                                Dim propTask As New TaskProperties
                                PPLib.Logging.LogMessageToFile("SynchronizeFolders olTaskItem *" & rowEvent.Item("Name") & "*" & rowEvent.Item("FolderID") & "*" & rowEvent.Item("DataBase") & "*" & rowEvent.Item("DaysBack") & "*")
                                propTask.Name = CStr(rowEvent.Item("Name"))
                                propTask.Enabled = CBool(rowEvent.Item("Enabled"))
                                propTask.Folder = CStr(rowEvent.Item("FolderID"))
                                propTask.Database = CStr(rowEvent.Item("DataBase"))
                                propTask.DaysBack = CDbl(rowEvent.Item("DaysBack"))
                                Dim recTaskFolder As New clsTaskFolder(propTask)
                                If recTaskFolder.Enabled Then
                                    recTaskFolder.SynchronizeFolder()
                                    Threading.Thread.Sleep(10000)
                                End If
                                _Processors.Add(Item:=recTaskFolder)
                            Catch ex As Exception
                                LogActivity("Synchronize task folder failed: " & ex.Message)
                            End Try
                        Case Outlook.OlItemType.olNoteItem
                            Try
                                Dim propNote As New NoteProperties
                                PPLib.Logging.LogMessageToFile("SynchronizeFolders olNoteItem *" & rowEvent.Item("Name") & "*" & rowEvent.Item("FolderID") & "*" & rowEvent.Item("DataBase") & "*")
                                propNote.Name = CStr(rowEvent.Item("Name"))
                                propNote.Enabled = CBool(rowEvent.Item("Enabled"))
                                propNote.Folder = CStr(rowEvent.Item("FolderID"))
                                propNote.Database = CStr(rowEvent.Item("DataBase"))
                                Dim recNoteFolder As New clsNoteFolder(propNote)
                                If recNoteFolder.Enabled Then
                                    recNoteFolder.SynchronizeFolder()
                                    Threading.Thread.Sleep(10000)
                                End If
                                _Processors.Add(Item:=recNoteFolder)
                            Catch ex As Exception
                                LogActivity("Synchronize note folder failed: " & ex.Message)
                            End Try
                    End Select
                Next
                tSettings = Nothing
            End If
        Catch ex As Exception
            LogActivity("Synchronize all folders failed: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs once at startup: it hooks the ribbon's event handler to this add-in and uppercases the
    ''' tab label only when the major version is exactly 15.
    ''' </summary>
    Private Sub CustomizeRibbon()
        Try
            With Globals.Ribbons.Ribbon1
                .EventHandler = Me
                ' A Version such as "15.0" gives 15; a parse failure is swallowed by the empty
                ' Catch, and the label is left as it was.
                Select Case CInt(Globals.OutlookPoint.Application.Version.Split(CChar("."))(0))
                    Case 14
                        .TabOutlookPoint.Label = .TabOutlookPoint.Label
                    Case 15
                        .TabOutlookPoint.Label = .TabOutlookPoint.Label.ToUpper
                    Case 16
                        .TabOutlookPoint.Label = .TabOutlookPoint.Label
                    Case Else
                        .TabOutlookPoint.Label = .TabOutlookPoint.Label
                End Select
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' PPLib is assigned here and used by the rest of the add-in, so this must run before any
    ''' licensing or logging call; the licensing fields are all set before IsLicensed is queried.
    ''' </summary>
    Private Sub OpenPresentationPointLibrary()
        PPLib = New PresentationPoint.Library.Application
        PPLib.Company = "PresentationPoint"
        PPLib.ProgramName = "OutlookPoint"
        PPLib.Version = My.Application.Info.Version.ToString
        PPLib.Logging.LogDeleteThreshold = 15
        With PPLib.Licensing
            .password = "YOUR_LICENSE_PASSWORD"
            .ProductCode = "OP20"
            .ProductName = "OutlookPoint"
            .ProductVersion = My.Application.Info.Version.ToString
            .Language = "EN"
            ' Only an event-log entry is written here; Startup shows the message box to the user
            ' separately.
            If .IsLicensed = False AndAlso .IsDemo = False Then
                PPLib.Logging.WriteToEventLog("License problem or period expired.", My.Application.Info.ProductName, EventLogEntryType.Error, My.Application.Info.ProductName)
            End If
        End With
    End Sub
    ''' <summary>
    ''' When neither licensed nor demo, the running processors are stopped; the Return still runs
    ''' Finally, so the check repeats every 24 hours in either case.
    ''' </summary>
    Private Sub _tmrLicense_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmrLicense.Elapsed
        Try
            If PPLib.Licensing.IsLicensed = False AndAlso PPLib.Licensing.IsDemo = False Then
                UnsubscribeThread()
                Return
            End If
        Catch ex As Exception
        Finally
            ' Restarting here rather than using AutoReset means a slow check never overlaps the
            ' next one.
            If _tmrLicense IsNot Nothing Then _tmrLicense.Start()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread, because the timer has no synchronizing object. AutoReset is
    ''' off and the timer is restarted in Finally, so a long pass just pushes the next one back; a
    ''' tick that SynchronizeFoldersNow brings during a pass waits in SynchronizeFolders.
    ''' </summary>
    Private Sub _tmrProcessFolders_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _tmrProcessFolders.Elapsed
        Try
            SynchronizeFolders()
        Catch ex As Exception
        Finally
            Const POLLMINUTES As Integer = 15
            ' 1000 × 60 × 15 gives 900,000 ms; this undoes the one-second interval set by
            ' SynchronizeFoldersNow, so after an early pass the schedule goes back to 15 minutes.
            If _tmrProcessFolders.Interval <> (1000.0 * 60 * POLLMINUTES) Then _tmrProcessFolders.Interval = 1000.0 * 60 * POLLMINUTES
            ' The timer restarts even if the pass threw, so the schedule keeps running.
            _tmrProcessFolders.Start()
        End Try
    End Sub
    Private Sub Application_NewMail() Handles Application.NewMail
        ' Each new-mail event only schedules a pass through the timer, so a burst of mail within a
        ' second leads to one pass.
        SynchronizeFoldersNow()
    End Sub

    ''' <summary>
    ''' Created by InitializeControls and disposed in OnShutdown.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection

    ''' <summary>
    ''' Declared WithEvents so that Application_NewMail can use Handles; it is set in Initialize
    ''' before Startup fires.
    ''' </summary>
    Friend WithEvents Application As Outlook.Application

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Outlook.Factory, ByVal serviceProvider As Global.System.IServiceProvider)
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        ' The factory is stored globally because InitializeControls uses Globals.Factory to build
        ' the task pane collection.
        Globals.Factory = factory
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' The host Application and Globals.OutlookPoint are set before FinishInitialization raises
        ' Startup, which is why ClickAbout and CustomizeRibbon can reach Globals.OutlookPoint.
        Me.Application = MyBase.GetHostItem(Of Outlook.Application)(GetType(Outlook.Application), "Application")
        Globals.OutlookPoint = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub FinishInitialization()
        ' Raises Startup, which runs ThisAddIn_Startup after all initialization above has
        ' finished.
        Me.OnStartup()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub InitializeDataBindings()
        ' Data binding sits between BeginInit and EndInit on the add-in and its task panes.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is initialized.
        If MyBase.DataHost IsNot Nothing AndAlso MyBase.DataHost.IsCacheInitialized Then
            MyBase.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StartCaching(ByVal MemberName As String)
        ' These caching helpers pass the member name straight to the base DataHost.
        MyBase.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StopCaching(ByVal MemberName As String)
        MyBase.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return MyBase.DataHost.IsCached(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub EndInitialization()
        ' Ends initialization in the reverse order of BeginInitialization.
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeControls()
        ' The owner argument is this add-in, which is how the collection is tied to it.
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return MyBase.DataHost.NeedsFill(Me, MemberName)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "14.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub OnShutdown()
        ' Task panes are disposed before the base class completes shutdown.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub
End Class
