' Mirrors the tasks of one Outlook folder into the TblTasks table of an Access database, one row
' per task, keyed by EntryID and tagged with the folder's full path. The constructor resolves the
' folder, hooks its Items events and starts an hourly-aligned timer; added or changed tasks are
' written at once through ProcessItem, while a removal triggers a deletion pass. Full passes run
' on a low-priority background thread that rewrites every task in the DaysBack window and then
' calls ProcessDeleted. That removes rows, in blocks of 100 by ID, whose task is no longer found
' in the folder. The _Busy flag keeps deletion passes from overlapping.
Imports System.Threading
Imports System.Data.OleDb
Imports Microsoft.Office.Interop

Public Class clsTaskFolder

    ''' <summary>
    ''' Assigned only after the database file is confirmed to exist, so every later method assumes
    ''' it is set.
    ''' </summary>
    Private _Properties As TaskProperties

    Private _mapifolder As Outlook.MAPIFolder

    ''' <summary>
    ''' The running full-synchronization thread, or Nothing; the worker clears it itself when it
    ''' ends.
    ''' </summary>
    Private _BackgroundWorker As Thread
    Private _FullFolderPath As String
    Private _Enabled As Boolean

    ''' <summary>
    ''' Kept in a field so the folder's ItemAdd, ItemChange and ItemRemove events stay wired to the
    ''' handlers below; Stop sets it to Nothing, which unhooks them.
    ''' </summary>
    Private WithEvents _Items As Outlook.Items
    ''' <summary>
    ''' Ticks repeatedly, but a full pass only runs once the clock passes _TimerNextRun.
    ''' </summary>
    Private WithEvents _Tmr As System.Timers.Timer

    Private _TimerNextRun As Date
    ''' <summary>
    ''' 0 when no deletion pass runs, 1 while one does; changed with Interlocked so ItemRemove
    ''' threads and the full pass see one value.
    ''' </summary>
    Private _Busy As Integer = 0

    ''' <summary>
    ''' Any missing setting, a disabled task or an absent database file leaves _Enabled False and
    ''' starts no timer. Errors are logged here rather than thrown, so a caller must check Enabled
    ''' to know whether watching began.
    ''' </summary>
    Public Sub New(ByVal value As TaskProperties)
        Try
            If value.Enabled = True Then
                If value.Database Is Nothing Then Exit Sub
                If value.Database = "" Then Exit Sub
                If value.FolderID Is Nothing Then Exit Sub
                If value.FolderID = "" Then Exit Sub

                If System.IO.File.Exists(value.Database) = True Then
                    _Properties = value
                    Try
                        _mapifolder = Globals.OutlookPoint.Application.Session.GetFolderFromID(_Properties.FolderID, _Properties.StoreID)
                    Catch ex As Exception
                        ' The outer Catch takes this exception and logs it, so construction ends
                        ' without the timer or event hooks.
                        Throw New Exception(_FullFolderPath & ": Error while retrieving folder information.")
                    End Try
                    _Items = _mapifolder.Items
                    _FullFolderPath = FullFolderPath(_mapifolder)
                    _Enabled = True
                    LogActivity(_FullFolderPath & ": Watching folder")

                    ' The first run is set to the start of the current hour plus 25 hours, e.g.
                    ' 14:37:22 becomes 14:00:00 and then 15:00:00 the next day. Milliseconds are
                    ' not removed.
                    _TimerNextRun = Now
                    _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                    _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                    _TimerNextRun = _TimerNextRun.AddMinutes(60 * 25)
                    _Tmr = New System.Timers.Timer()
                    With _Tmr
                        ' With AutoReset off, each tick stops the timer, and _Tmr_Elapsed must
                        ' start it again.
                        .AutoReset = False
                        ResetTimer(_Tmr)
                        .Start()
                    End With
                Else
                    LogActivity(_FullFolderPath & ": Database " & value.Database & " does not exist.")
                End If

            End If
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Error while synchronizing folder: " & ex.Message)
        End Try
    End Sub

    Public Sub [Stop]()
        ' Each step still runs if an earlier one fails, so the timer is stopped even when the
        ' thread calls raise.
        On Error Resume Next
        LogActivity(_FullFolderPath & ": Stop")
        If _Items IsNot Nothing Then _Items = Nothing
        If _BackgroundWorker IsNot Nothing Then
            ' Blocks the caller until a running full pass has finished.
            If _BackgroundWorker IsNot Nothing Then _BackgroundWorker.Join()
            If _BackgroundWorker IsNot Nothing Then _BackgroundWorker.Abort()
        End If
        If _Tmr IsNot Nothing Then
            _Tmr.Stop()
            _Tmr.Dispose()
        End If

        Me.Finalize()
    End Sub

    Public ReadOnly Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
    End Property

    ''' <summary>
    ''' Waits for any running pass before starting a new one, so at most one full synchronization
    ''' thread exists per folder. The field is read once, as the worker clears it when it ends.
    ''' </summary>
    Public Sub SynchronizeFolder()
        If _Enabled = True Then
            _BackgroundWorker?.Join()
            _BackgroundWorker?.Abort()
            LogActivity(_FullFolderPath & ": Synchronize task folder")
            _BackgroundWorker = New Thread(AddressOf SynchronizeFolderWorker)
            ' Lowest priority and background status keep the pass from competing with Outlook and
            ' from holding the process open at exit.
            _BackgroundWorker.Priority = ThreadPriority.Lowest
            _BackgroundWorker.IsBackground = True
            _BackgroundWorker.Start()
        Else
            LogActivity(_FullFolderPath & ":Synchronization is disabled")
        End If

    End Sub

    Private Sub SynchronizeFolderWorker()
        Try
            LogActivity(_FullFolderPath & ": Synchronizing in background")
            LogActivity(_FullFolderPath & ": Database = " & _Properties.Database)
            LogActivity(_FullFolderPath & ": DaysBack = " & _Properties.DaysBack)

            Dim objitems As Outlook.Items = _mapifolder.Items
            ' With DaysBack 30 the cutoff is 30 days before today; tasks starting on or after it,
            ' or with no start date, are synchronized.
            Dim dtStartDate As Date = Today.AddDays(-_Properties.DaysBack)
            objitems.Sort("Subject")
            Dim item = objitems.Find("[StartDate] >= '" & dtStartDate.ToShortDateString & "' or [StartDate] = ''")
            Do While item IsNot Nothing
                If item.class = Outlook.OlObjectClass.olTask Then
                    Dim taskItem As Outlook.TaskItem
                    Try
                        taskItem = item
                        ' The result is not used, but if the session cannot resolve the EntryID
                        ' this throws and the task skips ProcessItem and is logged.
                        Dim id As String = CType(Globals.OutlookPoint.Application.Session.GetItemFromID(taskItem.EntryID), Outlook.TaskItem).EntryID
                        ProcessItem(taskItem)
                    Catch ex As Exception
                        LogActivity(_FullFolderPath & ": Synchronize folder item " & taskItem.Subject & "failed: " & ex.Message)
                    End Try
                End If
                item = objitems.FindNext()
            Loop

            ' Runs after every listed task has been written, so rows for tasks still in the folder
            ' are not yet counted as missing.
            ProcessDeleted()

            LogActivity(_FullFolderPath & ": Synchronization done")

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Synchronization failed: " & ex.Message)
        Finally
            ' Clearing the field lets SynchronizeFolder and Stop see that no pass is running, even
            ' after a failure.
            _BackgroundWorker = Nothing
        End Try

    End Sub

    Private Sub ProcessItem(ByVal value As Outlook.TaskItem)
        ' A fresh connection per item lets the event handlers and the worker thread each use their
        ' own.
        Dim cnx As New OleDb.OleDbConnection
        Try
            cnx.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
            cnx.Open()
            Dim tbl As New DataTable
            Dim cmd As New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM TblTasks WHERE EntryID = ?"
            cmd.Parameters.AddWithValue("@EntryID", If(value.EntryID, ""))
            cmd.Connection = cnx
            Dim da As New OleDbDataAdapter(cmd)
            ' The builder generates the INSERT and UPDATE commands for da.Update; the brackets
            ' quote column names such as Size, Owner and Role.
            Dim cb As New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            da.Fill(tbl)
            ' A new row stays Detached until added below, which is how insert and update are told
            ' apart.
            Dim row As DataRow = If(tbl.Rows.Count = 0, tbl.NewRow(), tbl.Rows(0))
            With value
                ' The schema's MaxLength values trim text so it fits its column instead of making
                ' the update fail.
                Dim schm As DataTable = da.FillSchema(tbl, SchemaType.Source)
                row.Item("FullFolderName") = Left(_FullFolderPath, schm.Columns("FullFolderName").MaxLength)
                row.Item("FolderName") = Left(_mapifolder.Name, schm.Columns("FolderName").MaxLength)
                row.Item("EntryID") = .EntryID
                row.Item("ActualWork") = .ActualWork
                row.Item("AutoResolvedWinner") = .AutoResolvedWinner
                row.Item("BillingInformation") = Left(.BillingInformation, schm.Columns("BillingInformation").MaxLength)
                row.Item("Body") = .Body
                row.Item("CardData") = Left(.CardData, schm.Columns("CardData").MaxLength)
                row.Item("Categories") = Left(.Categories, schm.Columns("Categories").MaxLength)
                row.Item("Companies") = Left(.Companies, schm.Columns("Companies").MaxLength)
                row.Item("Complete") = .Complete
                row.Item("ContactNames") = .ContactNames
                row.Item("Contacts") = .Contacts
                row.Item("ConversationIndex") = Left(.ConversationIndex, schm.Columns("ConversationIndex").MaxLength)
                row.Item("ConversationTopic") = Left(.ConversationTopic, schm.Columns("ConversationTopic").MaxLength)
                ' Outlook reports an unset date as 1/1/4501, so such dates are stored as DBNull;
                ' the same applies to the other date columns.
                row.Item("CreationTime") = IIf(.CreationTime = #1/1/4501#, DBNull.Value, .CreationTime)
                row.Item("DateCompleted") = IIf(.DateCompleted = #1/1/4501#, DBNull.Value, .DateCompleted)
                row.Item("DelegationState") = .DelegationState
                row.Item("Delegator") = Left(.Delegator, schm.Columns("Delegator").MaxLength)
                row.Item("DownloadState") = .DownloadState
                row.Item("DueDate") = IIf(.DueDate = #1/1/4501#, DBNull.Value, .DueDate)
                row.Item("Importance") = .Importance
                row.Item("IsConflict") = .IsConflict
                row.Item("IsRecurring") = .IsRecurring
                row.Item("LastModificationTime") = IIf(.LastModificationTime = #1/1/4501#, DBNull.Value, .LastModificationTime)
                row.Item("Mileage") = Left(.Mileage, schm.Columns("Mileage").MaxLength)
                row.Item("NoAging") = .NoAging
                row.Item("Ordinal") = .Ordinal
                row.Item("Owner") = Left(.Owner, schm.Columns("Owner").MaxLength)
                row.Item("Ownership") = .Ownership
                row.Item("PercentComplete") = .PercentComplete
                row.Item("ReminderOverrideDefault") = .ReminderOverrideDefault
                row.Item("ReminderPlaySound") = .ReminderPlaySound
                row.Item("ReminderSet") = .ReminderSet
                row.Item("ReminderSoundFile") = Left(.ReminderSoundFile, schm.Columns("ReminderSoundFile").MaxLength)
                row.Item("ReminderTime") = IIf(.ReminderTime = #1/1/4501#, DBNull.Value, .ReminderTime)
                row.Item("ResponseState") = .ResponseState
                row.Item("Role") = Left(.Role, schm.Columns("Role").MaxLength)
                row.Item("SchedulePlusPriority") = Left(.SchedulePlusPriority, schm.Columns("SchedulePlusPriority").MaxLength)
                row.Item("Sensitivity") = .Sensitivity
                row.Item("Size") = .Size
                row.Item("StartDate") = IIf(.StartDate = #1/1/4501#, DBNull.Value, .StartDate)
                row.Item("Status") = .Status
                row.Item("StatusOnCompletionRecipients") = .StatusOnCompletionRecipients
                row.Item("StatusUpdateRecipients") = .StatusUpdateRecipients
                row.Item("Subject") = Left(.Subject, schm.Columns("Subject").MaxLength)
                row.Item("TeamTask") = .TeamTask
                row.Item("TotalWork") = .TotalWork
                row.Item("Unread") = .UnRead
            End With
            If row.RowState = DataRowState.Detached Then
                tbl.Rows.Add(row)
                LogActivity(_FullFolderPath & ": Inserting item " & value.Subject)
            Else
                LogActivity(_FullFolderPath & ": Updating item " & value.Subject)
            End If
            ' Sends one INSERT or one UPDATE, depending on the row state set above.
            da.Update(tbl)
        Catch ex As Exception
            ' Failures are only logged, so callers' Catch blocks never see database errors from
            ' here.
            LogActivity(_FullFolderPath & ": Failed to process item: " & ex.Message)
        Finally
            cnx.Close()
        End Try


    End Sub

    Private Sub ProcessDeleted()
        Try
            ' Deletion passes can be started by ItemRemove and by the full synchronization. This
            ' flag, tested and set in one step, makes a second pass wait until the first one ends.
            While Interlocked.CompareExchange(_Busy, 1, 0) <> 0
                Thread.Sleep(100)
            End While
            LogActivity(_FullFolderPath & ": Looking for deletions")
            ' With 250 rows for this folder, the blocks return 100, 100 and 50 rows; a fourth,
            ' empty block sets iLastID to 0 and ends the loop.
            Dim iCount As Double = 0
            Dim iLastID As Integer = 0
            Dim iCountLast As Double = DeleteBlock(iLastID)
            iCount += iCountLast
            ' Blocks are processed, each after the last row of the one before, until a block
            ' reads nothing.
            Do While iLastID > 0
                iCountLast = DeleteBlock(iLastID)
                iCount += iCountLast
            Loop
            LogActivity(_FullFolderPath & ": Deletions done: " & iCount & " record(s)")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item delete failed: " & ex.Message)
        Finally
            ' Released in Finally, so a failed pass does not leave later passes waiting forever.
            _Busy = 0
        End Try
    End Sub

    ''' <summary>
    ''' Checks the rows after lastID, and sets lastID to the last row ID read, or 0 when none was.
    ''' </summary>
    Private Function DeleteBlock(ByRef lastID As Integer) As Double
        Dim cnx As New OleDbConnection
        cnx.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
        cnx.Open()

        Dim tbl As New DataTable
        Dim cmd As New OleDbCommand
        cmd.CommandType = CommandType.Text
        ' Paging on ID > lastID keeps each query small and moves forward even when rows in a block
        ' are deleted.
        cmd.CommandText = "SELECT TOP 100 * FROM TblTasks WHERE FullFolderName = ? AND ID > ? ORDER BY ID"
        cmd.Parameters.AddWithValue("@FullFolderName", If(_FullFolderPath, ""))
        cmd.Parameters.AddWithValue("@ID", lastID)
        cmd.Connection = cnx
        Dim da As New OleDbDataAdapter(cmd)
        da.Fill(tbl)
        ' Set before the scan, so a failure while checking rows does not stop the caller from
        ' paging on.
        lastID = If(tbl.Rows.Count = 0, 0, tbl.Rows(tbl.Rows.Count - 1)("ID"))
        ' OleDb binds parameters by position, so the two Add calls must stay in this order; each
        ' takes its value from the row's source column when the deletion is sent.
        Dim deletecommand As New OleDbCommand("DELETE FROM TblTasks WHERE FullFolderName = @FullFolderName AND EntryID = @EntryID", cnx)
        With deletecommand.Parameters
            .Add("@FullFolderName", OleDbType.VarChar, 255, "FullFolderName")
            .Add("@EntryID", OleDbType.VarChar, 255, "EntryID")
        End With

        da.DeleteCommand = deletecommand

        Dim objitems As Outlook.Items = _mapifolder.Items

        Dim item As Object
        Dim taskItem As Outlook.TaskItem
        Dim iCount As Double = 0
        Dim dtStartDate As Date = Today.AddDays(-_Properties.DaysBack)

        LogActivity(_FullFolderPath & ": Scanning " & tbl.Rows.Count & " row(s).")
        For Each row As DataRow In tbl.Rows
            Try
                Dim blnFound As Boolean = False
                ' Uses the same DaysBack filter as the full pass, so a row whose task now starts
                ' before the cutoff is not found and is deleted as well. Each row rescans the
                ' folder, so cost grows with rows times items.
                item = objitems.Find("[StartDate] >= '" & dtStartDate.ToShortDateString & "' or [StartDate] = ''")
                Do While item IsNot Nothing
                    If item.class = Outlook.OlObjectClass.olTask Then
                        taskItem = item
                        If row.Item("Entryid") = taskItem.EntryID Then
                            blnFound = True
                            Exit Do
                        End If
                    End If
                    item = objitems.FindNext()
                Loop
                If blnFound = False Then
                    LogActivity(_FullFolderPath & ": Deleting entry " & row.Item("Subject") & " " & "[" & iCount + 1 & "/" & tbl.Rows.Count & "]")
                    ' Only marks the row; nothing is removed until da.Update below.
                    row.Delete()
                    iCount += 1
                    Thread.Sleep(1000)
                End If
            Catch ex As Exception
                ' A row that fails here is left unmarked and so is kept.
                LogActivity(_FullFolderPath & ": Item delete " & row.Item("Subject") & " failed : " & ex.Message)
            End Try
        Next

        ' Sends a DELETE for each marked row, using its FullFolderName and EntryID.
        da.Update(tbl)
        cnx.Close()

        Return iCount
    End Function

    Private Sub _Items_ItemAdd(ByVal Item As Object) Handles _Items.ItemAdd
        ' Runs on the thread that raised the event and writes the new task straight away; other
        ' item types are ignored.
        If Item.class = Outlook.OlObjectClass.olTask Then
            Dim taskItem As Outlook.TaskItem
            Try
                taskItem = Item
                LogActivity(_FullFolderPath & ": Item added " & If(taskItem.Subject, ""))
                ProcessItem(taskItem)
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding item " & taskItem.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub _Items_ItemChange(ByVal Item As Object) Handles _Items.ItemChange
        ' A change rewrites the task's whole row, or inserts it if it is not there yet.
        If Item.class = Outlook.OlObjectClass.olTask Then
            Dim taskItem As Outlook.TaskItem
            Try
                taskItem = Item
                LogActivity(_FullFolderPath & ": Item changed " & If(taskItem.Subject, ""))
                ProcessItem(taskItem)
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding change " & taskItem.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The event gives no item, so a full deletion pass compares every stored row with the folder;
    ''' it runs on its own thread and waits on _Busy if a pass is already running.
    ''' </summary>
    Private Sub _Items_ItemRemove() Handles _Items.ItemRemove
        Try
            LogActivity(_FullFolderPath & ": Item deleted")
            Dim ThrBack As New Thread(AddressOf ProcessDeleted)
            ThrBack.Priority = ThreadPriority.Lowest
            ThrBack.IsBackground = True
            ThrBack.Start()
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item remove failed: " & ex.Message)
        End Try
    End Sub

    Private Sub _Tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _Tmr.Elapsed
        Try
            ' Ticks before the due time do nothing except restart the timer in Finally.
            If Now > _TimerNextRun Then
                LogActivity(_FullFolderPath & ": Running background timer")
                _Tmr.Stop()
                ' Waits for a running pass, then only starts a new thread, so "Background timer
                ' done" is logged before that pass ends.
                SynchronizeFolder()
                LogActivity(_FullFolderPath & ": Background timer done")
                _TimerNextRun = Now
                _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                ' The next run is the start of the current hour plus ccTimerSyncBackground
                ' minutes; with 60, a run at 09:42:10 schedules 10:00:00.
                _TimerNextRun = _TimerNextRun.AddMinutes(ccTimerSyncBackground)
                LogActivity(_FullFolderPath & ": Next timer at " & _TimerNextRun.ToString)
                ResetTimer(_Tmr)
            End If
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Timer error: " & ex.Message)
        Finally
            ' Runs on every tick, due or not, and after errors, because AutoReset is off and the
            ' timer would otherwise stay stopped.
            _Tmr.Start()
        End Try

    End Sub

End Class
