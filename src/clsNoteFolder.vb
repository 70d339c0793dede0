' Keeps an Access table in step with the notes in one Outlook folder. The constructor resolves the
' folder, hooks its Items events and starts a timer. SynchronizeFolder, called by the timer or
' from outside, runs a background thread that writes every note through ProcessItem and then calls
' ProcessDeleted. ProcessDeleted pages through the table with DeleteBlock and removes rows whose
' notes are gone. Add and change events write single notes at once, while a remove event starts a
' separate deletion thread; _Busy keeps deletion passes from overlapping, and Stop unhooks events,
' waits for the sync thread and disposes the timer.
Imports zenlato.modFunctions
Imports Microsoft.Office.Tools.Outlook
Imports System.Timers
Imports System.Data.OleDb
Imports Microsoft.Office.Interop

''' <summary>
''' One instance watches one folder, and its _FullFolderPath is written into each row and used to
''' pick this folder's rows back out of the shared table.
''' </summary>
Public Class clsNoteFolder
    Private _Properties As NoteProperties
    Private _mapifolder As Outlook.MAPIFolder
    ''' <summary>
    ''' Held in a WithEvents field so the ItemAdd, ItemChange and ItemRemove handlers below are
    ''' wired to this folder's items; setting it to Nothing unhooks them.
    ''' </summary>
    Private WithEvents _Items As Outlook.Items
    ''' <summary>
    ''' The current sync thread, or Nothing when none runs; the worker clears it in its Finally
    ''' block.
    ''' </summary>
    Private _BackgroundWorker As Threading.Thread
    Private _FullFolderPath As String
    Private WithEvents _Tmr As Timers.Timer
    ''' <summary>
    ''' Time after which an Elapsed tick starts a sync; ticks before it only restart the timer.
    ''' </summary>
    Private _TimerNextRun As DateTime
    Private _Enabled As Boolean
    ''' <summary>
    ''' 0 when no deletion pass runs, 1 while one holds the table; taken with
    ''' Interlocked.CompareExchange in ProcessDeleted.
    ''' </summary>
    Private _Busy As Integer = 0
    Public Sub New(ByVal value As NoteProperties)
        Try
            ' Each early exit leaves _Enabled False with no folder, events or timer, so
            ' SynchronizeFolder only logs that sync is disabled.
            If value.Enabled = False Then Exit Sub
            If value.Database = "" Then Exit Sub
            If value.FolderID = "" Then Exit Sub
            If Not System.IO.File.Exists(value.Database) Then
                LogActivity(_FullFolderPath & ": Database " & value.Database & " does not exist.")
                Exit Sub
            End If
            _Properties = value
            Try
                Me._mapifolder = Globals.OutlookPoint.Application.Session.GetFolderFromID(_Properties.FolderID, _Properties.StoreID)
            Catch ex As Exception
                ' The lookup error is replaced by a generic one that the outer Catch logs; the
                ' object is still created but stays disabled.
                Throw New Exception(_FullFolderPath & ": Error while retrieving folder information.")
            End Try
            _Items = Me._mapifolder.Items
            _FullFolderPath = modFunctions.FullFolderPath(Me._mapifolder)
            _Enabled = True
            LogActivity(_FullFolderPath & ": Watching folder")
            '   Create background timer
            _TimerNextRun = Now()
            ' The first run is 25 hours after the start of the current hour: at 14:37:22 the
            ' minutes and then the seconds are removed, giving 14:00:00, and 1500 minutes later is
            ' 15:00 the next day; fractions of a second are kept.
            _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
            _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
            _TimerNextRun = _TimerNextRun.AddMinutes(1500)
            _Tmr = New Timers.Timer
            With _Tmr
                ' With AutoReset off each start gives one Elapsed tick, so the Elapsed handler
                ' restarts the timer itself.
                .AutoReset = False
                ResetTimer(_Tmr)
                .Start()
            End With
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Error while synchronizing folder: " & ex.Message)
        End Try
    End Sub
    Public Sub [Stop]()
        '   Disconnect events to prevent background thread
        On Error Resume Next
        LogActivity(_FullFolderPath & ": Stop")
        If Not IsNothing(_Items) Then _Items = Nothing
        If Not IsNothing(_BackgroundWorker) Then
            ' Waits for the running sync thread before the timer is stopped, so Stop can block
            ' until a whole pass over the folder ends.
            _BackgroundWorker.Join()
            _BackgroundWorker.Abort()
        End If
        If Not IsNothing(_Tmr) Then
            _Tmr.Stop()
            _Tmr.Dispose()
        End If
        Finalize()
    End Sub
    Public ReadOnly Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
    End Property
    Public Sub SynchronizeFolder()
        '   If synchronization is enabled for this folder it will be synchronized between Notes and SQL
        If _Enabled = True Then
            ' The field is read once, as the worker clears it when it ends.
            _BackgroundWorker?.Join()
            _BackgroundWorker?.Abort()
            LogActivity(_FullFolderPath & ": Synchronize notes folder")
            ' A background thread does not keep the process alive on exit, and lowest priority
            ' lets other work go first.
            _BackgroundWorker = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.SynchronizeFolderWorker))
            _BackgroundWorker.Priority = Threading.ThreadPriority.Lowest
            _BackgroundWorker.IsBackground = True
            _BackgroundWorker.Start()
        Else
            LogActivity(_FullFolderPath & ":Synchronization is disabled")
        End If
    End Sub
    ''' <summary>
    ''' Runs on the thread made by SynchronizeFolder. A failing note is logged and skipped, a
    ''' failure outside the loop ends the pass, and either way _BackgroundWorker is cleared.
    ''' </summary>
    Private Sub SynchronizeFolderWorker()
        '   Synchronize all currently existing items
        Try
            LogActivity(_FullFolderPath & ": Synchronizing in background")
            LogActivity(_FullFolderPath & ": Database = " & _Properties.Database)
            Dim objItem As Object
            Dim objNote As Outlook.NoteItem
            Dim itm As Outlook.Items
            itm = _mapifolder.Items
            itm.Sort("Subject")
            ' Every item created from 1900 on matches this filter, so Find and FindNext walk the
            ' whole folder in subject order; non-note items are passed over.
            objItem = itm.Find("[CreationTime] >= '" & (#1/1/1900#) & "'")
            Do While Not objItem Is Nothing
                If objItem.class = Outlook.OlObjectClass.olNote Then
                    Try
                        objNote = objItem
                        Dim id As String = CType(Globals.OutlookPoint.Application.Session.GetItemFromID(objNote.EntryID), Outlook.NoteItem).EntryID
                        ProcessItem(objNote)
                    Catch ex As Exception
                        LogActivity(_FullFolderPath & ": Synchronize folder item " & objNote.Subject & "failed: " & ex.Message)
                    End Try
                End If
                objItem = itm.FindNext()
            Loop
            '   Wait for any pending events on _Items to complete in other threads (can't interrupt COM events)
            ProcessDeleted()
            LogActivity(_FullFolderPath & ": Synchronization done")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Synchronization failed: " & ex.Message)
        Finally
            _BackgroundWorker = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Inserts or updates one note in TblNotes, keyed by EntryID. Errors are logged, not thrown, so
    ''' the callers' loops and event handlers go on, and the connection is closed in every case.
    ''' </summary>
    Private Sub ProcessItem(ByVal value As Outlook.NoteItem)
        '   Add or update item
        Dim conOutlookDatabase As New System.Data.OleDb.OleDbConnection
        Try
            conOutlookDatabase.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
            conOutlookDatabase.Open()
            Dim tblOutlook As New DataTable
            Dim cmdOutlook As New OleDbCommand
            cmdOutlook.CommandType = CommandType.Text
            ' OLE DB binds ? by position, so the parameter name plays no part in matching.
            cmdOutlook.CommandText = "SELECT * FROM TblNotes " & _
                                     "WHERE EntryID = ?"
            cmdOutlook.Parameters.AddWithValue("@EntryID", value.EntryID)
            cmdOutlook.Connection = conOutlookDatabase
            Dim daOutlook As New OleDbDataAdapter(cmdOutlook)
            ' The builder derives the INSERT and UPDATE commands from this single-table SELECT,
            ' quoting column names in brackets.
            Dim cbOutlook As New OleDbCommandBuilder(daOutlook)
            cbOutlook.QuotePrefix = "["
            cbOutlook.QuoteSuffix = "]"
            daOutlook.Fill(tblOutlook)
            Dim row As DataRow
            ' No row for this EntryID gives a new, detached row that is added to the table below
            ' so Update inserts it; otherwise the existing row is changed and Update sends an
            ' UPDATE.
            If tblOutlook.Rows.Count = 0 Then
                row = tblOutlook.NewRow()
            Else
                row = tblOutlook.Rows(0)
            End If
            ' The creation and modification times below are stored as null when they equal 1
            ' January 4501.
            With value
                ' Reading the source schema gives each column's MaxLength, used below to cut text
                ' to fit.
                Dim schema As DataTable = daOutlook.FillSchema(tblOutlook, SchemaType.Source)
                '   Store values in database
                row.Item("FullFolderName") = Left(_FullFolderPath & "", schema.Columns("FullFolderName").MaxLength)
                row.Item("FolderName") = Left(_mapifolder.Name & "", schema.Columns("FolderName").MaxLength)
                row.Item("EntryID") = .EntryID
                '   Body
                row.Item("Body") = .Body
                '   Categories
                row.Item("Categories") = Left(.Categories & "", schema.Columns("Categories").MaxLength)
                '   CreationTime
                row.Item("CreationTime") = IIf(.CreationTime = #1/1/4501#, DBNull.Value, .CreationTime)
                '   DownloadState
                row.Item("DownloadState") = .DownloadState
                '   LastModificationTime
                row.Item("LastModificationTime") = IIf(.LastModificationTime = #1/1/4501#, DBNull.Value, .LastModificationTime)
                '   Saved
                row.Item("Saved") = .Saved
                '   Subject
                row.Item("Subject") = Left(.Subject & "", schema.Columns("Subject").MaxLength)
            End With
            '   Update database with added or changed record
            If row.RowState = DataRowState.Detached Then
                tblOutlook.Rows.Add(row)
                LogActivity(_FullFolderPath & ": Inserting item " & value.Subject)
            Else
                LogActivity(_FullFolderPath & ": Updating item " & value.Subject)
            End If
            ' Sends the one insert or update through the builder's commands.
            daOutlook.Update(tblOutlook)

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Failed to process item: " & ex.Message)
        Finally
            conOutlookDatabase.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Can run on the sync thread and on any number of remove-event threads at once; the _Busy wait
    ''' makes them take turns, and Finally frees the flag even when a pass fails.
    ''' </summary>
    Private Sub ProcessDeleted()
        '   Checks if anything is deleted from Outlook List and if so deletes the corresponding Database record.
        Try
            ' This waits while another deletion pass holds _Busy, so only one pass at a time
            ' touches the table. The flag is tested and set in one step.
            Do While Threading.Interlocked.CompareExchange(_Busy, 1, 0) <> 0
                Threading.Thread.Sleep(100)
            Loop
            LogActivity(_FullFolderPath & ": Looking for deletions")
            Dim TotalDeletions As Double = 0
            Dim LastID As Integer = 0
            ' With this folder's rows holding IDs 1 to 250, the passes read 1-100, 101-200 and
            ' 201-250, setting LastID to 100, 200 and 250, and a fourth pass reads nothing and
            ' sets it to 0.
            Dim Deletions As Double = DeleteBlock(LastID)
            TotalDeletions += Deletions
            ' Each pass reads the next 100 rows of this folder, after the last row of the pass
            ' before. The loop ends at the first pass that reads nothing.
            Do While LastID > 0
                Deletions = DeleteBlock(LastID)
                TotalDeletions += Deletions
            Loop
            LogActivity(_FullFolderPath & ": Deletions done: " & TotalDeletions & " record(s)")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item delete failed: " & ex.Message)
        Finally
            _Busy = 0
        End Try
    End Sub
    ''' <summary>
    ''' Checks one page of this folder's rows against the folder and returns how many rows it
    ''' deleted.
    ''' </summary>
    Private Function DeleteBlock(ByRef lastID As Integer) As Double
        '   Delete items not in Outlook folder anymore. Reads the rows after lastID, and sets lastID
        '   to the last row ID read, or 0 when none was.
        Dim conOutlookDatabase As New System.Data.OleDb.OleDbConnection
        conOutlookDatabase.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
        conOutlookDatabase.Open()
        Dim tblOutlook As New DataTable
        Dim cmdOutlook As New OleDbCommand
        cmdOutlook.CommandType = CommandType.Text
        ' Paging by ID rather than by offset keeps rows deleted in earlier pages from shifting
        ' later pages.
        cmdOutlook.CommandText = "SELECT TOP 100 * FROM TblNotes " & _
                                 "WHERE FullFolderName = ? AND ID > ? ORDER BY ID"
        cmdOutlook.Parameters.AddWithValue("@FullFolderName", _FullFolderPath)
        cmdOutlook.Parameters.AddWithValue("@ID", lastID)
        cmdOutlook.Connection = conOutlookDatabase
        Dim daOutlook As New OleDbDataAdapter(cmdOutlook)
        daOutlook.Fill(tblOutlook)
        ' ORDER BY ID makes the last row the highest ID read, which the next page starts after.
        lastID = If(tblOutlook.Rows.Count = 0, 0, tblOutlook.Rows(tblOutlook.Rows.Count - 1)("ID"))
        Dim cmdOutlookDelete As New OleDbCommand("DELETE FROM TblNotes " & _
                                                " WHERE FullFolderName = @FullFolderName " & _
                                                " AND EntryID = @EntryID", conOutlookDatabase)
        ' OLE DB binds these by position, so they are added in the order the DELETE uses them;
        ' each takes its value from the named column of the deleted row.
        cmdOutlookDelete.Parameters.Add("@FullFolderName", OleDbType.VarChar, 255, "FullFolderName")
        cmdOutlookDelete.Parameters.Add("@EntryID", OleDbType.VarChar, 255, "EntryID")
        daOutlook.DeleteCommand = cmdOutlookDelete
        Dim itms As Outlook.Items
        itms = _mapifolder.Items
        Dim objItem As Object
        Dim objNote As Outlook.NoteItem
        Dim ndeleted As Double = 0
        LogActivity(_FullFolderPath & ": Scanning " & tblOutlook.Rows.Count & " row(s).")
        ' For each row the whole folder is walked again until a note with the same EntryID turns
        ' up, so one page can cost up to 100 folder scans.
        For Each rw As DataRow In tblOutlook.Rows
            Try
                Dim boolFound As Boolean = False
                objItem = itms.Find("[CreationTime] >= '" & (#1/1/1900#) & "'")
                Do While Not objItem Is Nothing
                    If objItem.class = Outlook.OlObjectClass.olNote Then
                        objNote = objItem
                        If rw("Entryid") = objNote.EntryID Then
                            boolFound = True
                            Exit Do
                        End If
                    End If
                    objItem = itms.FindNext()
                Loop
                If boolFound = False Then
                    LogActivity(_FullFolderPath & ": Deleting entry " & rw("subject") & " " & "[" & (ndeleted + 1) & "/" & tblOutlook.Rows.Count & "]")
                    ' Delete only marks the row; the DELETE statements go out in the Update after
                    ' the loop. A one-second pause follows each marked row.
                    rw.Delete()
                    ndeleted += 1
                    System.Threading.Thread.Sleep(1000)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Item delete " & rw("Subject") & " failed : " & ex.Message)
            End Try
        Next
        ' Sends the DELETE for every marked row in one call.
        daOutlook.Update(tblOutlook)
        conOutlookDatabase.Close()
        Return ndeleted
    End Function
    ''' <summary>
    ''' Outlook raises this for each item added to the folder; only notes are written, on the thread
    ''' that raised the event.
    ''' </summary>
    Private Sub _Items_ItemAdd(ByVal Item As Object) Handles _Items.ItemAdd
        '   Process the newly added message
        Dim objnote As Outlook.NoteItem
        If Item.class = Outlook.OlObjectClass.olNote Then
            Try
                objnote = Item
                LogActivity(_FullFolderPath & ": Item added " & objnote.Subject & "")
                ProcessItem(objnote)
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding item " & objnote.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each change rewrites the note's whole row through ProcessItem.
    ''' </summary>
    Private Sub _Items_ItemChange(ByVal Item As Object) Handles _Items.ItemChange
        '   Process the changed message
        Dim objnote As Outlook.NoteItem
        If Item.class = Outlook.OlObjectClass.olNote Then
            Try
                objnote = Item
                LogActivity(_FullFolderPath & ": Item changed " & objnote.Subject & "")
                ProcessItem(objnote)
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding change " & objnote.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub
    Private Sub _Items_ItemRemove() Handles _Items.ItemRemove
        '   Item has been removed, background thread the removal
        Try
            LogActivity(_FullFolderPath & ": Item deleted")
            ' ItemRemove does not say which item went, so the whole table is checked again. Stop
            ' and SynchronizeFolder never wait on this thread, as it is not kept in _BackgroundWorker.
            Dim deleteworker As New Threading.Thread(New Threading.ThreadStart(AddressOf Me.ProcessDeleted))
            deleteworker.Priority = Threading.ThreadPriority.Lowest
            deleteworker.IsBackground = True
            deleteworker.Start()
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item remove failed: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A tick either runs a sync, once _TimerNextRun has passed, or does nothing; in both cases and
    ''' after errors the Finally block restarts the one-shot timer.
    ''' </summary>
    Private Sub _Tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Tmr.Elapsed
        '   Timer runs once every 24 houres.  
        Try
            If Now() > _TimerNextRun Then
                LogActivity(_FullFolderPath & ": Running background timer")
                _Tmr.Stop()
                ' SynchronizeFolder returns once it has started the worker thread, after waiting
                ' for any earlier one, so "done" is logged before this pass finishes.
                SynchronizeFolder()
                LogActivity(_FullFolderPath & ": Background timer done")
                '       Next run scheduled one day after the start of the current hour
                _TimerNextRun = Now()
                _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                _TimerNextRun = _TimerNextRun.AddMinutes(ccTimerSyncBackground)
                LogActivity(_FullFolderPath & ": Next timer at " & _TimerNextRun.ToString)
                ResetTimer(_Tmr)
            End If
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Timer error: " & ex.Message)
        Finally
            _Tmr.Start()
        End Try
    End Sub
End Class
