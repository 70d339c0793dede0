' Mirrors the appointments of one Outlook calendar folder into the TblCalendar table of an Access
' database, opened through the ACE OLE DB provider. Only appointments in a window of DaysBack days
' before today to DaysForward days after it are kept. The constructor binds the folder, hooks its
' item events and starts a timer. A full sync runs on a background thread started by
' SynchronizeFolder: it upserts each in-window appointment through ProcessItem, then starts
' ProcessDeleted to remove rows no longer matched. Item events either upsert one appointment or
' ask for a full sync, removals start a deletion pass, and _BackgroundWorker and _Busy keep syncs
' and deletion passes from overlapping.
Option Explicit On
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Threading
Imports System.Timers
Public Class clsCalendarFolder
    Private _Properties As CalendarProperties
    Private _mapifolder As Outlook.MAPIFolder
    ''' <summary>
    ''' Held in a WithEvents field so the ItemAdd, ItemChange and ItemRemove handlers stay attached
    ''' to this collection; Stop sets it to Nothing to detach them.
    ''' </summary>
    Private WithEvents _Items As Outlook.Items
    ''' <summary>
    ''' The running full-sync thread, or Nothing when none runs; SynchronizeFolderWorker clears it
    ''' in its Finally.
    ''' </summary>
    Private _BackgroundWorker As Thread
    Private _FullFolderPath As String
    ''' <summary>
    ''' Set True only after the constructor has bound the folder; while False, SynchronizeFolder
    ''' only logs.
    ''' </summary>
    Private _Enabled As Boolean
    Private WithEvents _Tmr As Timers.Timer
    ''' <summary>
    ''' Time after which a timer tick runs a full sync; ticks before it do nothing but restart the
    ''' timer.
    ''' </summary>
    Private _TimerNextRun As Date
    ''' <summary>
    ''' 0 while no deletion pass runs and 1 while ProcessDeleted holds it; taken through Interlocked
    ''' and released in ProcessDeleted's Finally.
    ''' </summary>
    Private _Busy As Integer = 0

    ''' <summary>
    ''' Any unmet condition (disabled, empty Database or FolderID, missing database file) leaves the
    ''' instance disabled with no timer and no item events. Errors are logged rather than thrown, so
    ''' a caller learns the outcome only from Enabled.
    ''' </summary>
    Sub New(value As CalendarProperties)
        Try
            ' Zero-length entries indicate no sync.
            If value.Enabled Then
                If value.Database <> "" Then
                    If value.FolderID <> "" Then
                        If IO.File.Exists(value.Database) Then
                            _Properties = value
                            Try
                                ' A failure here is rethrown, lands in the outer Catch and leaves
                                ' the instance disabled, before _Items or the timer exist.
                                _mapifolder = Globals.OutlookPoint.Application.Session.GetFolderFromID(_Properties.FolderID, _Properties.StoreID)
                            Catch ex As Exception
                                Throw New Exception(_FullFolderPath & ": Error while retrieving folder information.")
                            End Try
                            _Items = _mapifolder.Items
                            _FullFolderPath = FullFolderPath(_mapifolder)
                            _Enabled = True
                            LogActivity(_FullFolderPath & ": Watching folder")
                            ' Start the timer
                            _TimerNextRun = Now
                            ' The first run is due at the current time cut back to the whole hour
                            ' plus 1500 minutes (25 hours). For example, a start at 14:37:20 gives
                            ' a first sync after 15:00 on the next day.
                            _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                            _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                            _TimerNextRun = _TimerNextRun.AddMinutes(1500)
                            _Tmr = New Timers.Timer
                            With _Tmr
                                ' The timer is one-shot, so each Elapsed fires once and the
                                ' handler restarts it in its Finally; ResetTimer is applied before
                                ' the first Start.
                                .AutoReset = False
                                ResetTimer(_Tmr)
                                .Start()
                            End With
                        Else
                            LogActivity(_FullFolderPath & ": Database " & value.Database & " does not exist.")
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Error while synchronizing folder: " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' On Error Resume Next lets every shutdown step run even when an earlier one fails.
    ''' </summary>
    Sub [Stop]()
        On Error Resume Next
        LogActivity(_FullFolderPath & ":Stop")

        If _Items IsNot Nothing Then
            _Items = Nothing
        End If

        If _BackgroundWorker IsNot Nothing Then
            ' Waits for a running full sync to end before the timer is stopped and disposed.
            If _BackgroundWorker IsNot Nothing Then _BackgroundWorker.Join()
            If _BackgroundWorker IsNot Nothing Then _BackgroundWorker.Abort()
        End If

        If _Tmr IsNot Nothing Then
            _Tmr.Stop()
            _Tmr.Dispose()
        End If

        Finalize()
    End Sub
    ReadOnly Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
    End Property
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Sub SynchronizeFolder()
        If _Enabled Then
            ' Waits for any running sync, so each instance has at most one sync worker; callers on
            ' other threads, the timer and the item events, take their turn. The calling thread
            ' blocks until that worker ends. The field is read once, as the worker clears it.
            _BackgroundWorker?.Join()
            _BackgroundWorker?.Abort()
            LogActivity(_FullFolderPath & ": Synchronize calendar folder")
            ' The new thread does the whole folder pass and then starts the deletion pass; this
            ' method returns without waiting for it.
            _BackgroundWorker = New Thread(AddressOf SynchronizeFolderWorker)
            _BackgroundWorker.Priority = ThreadPriority.Lowest
            _BackgroundWorker.IsBackground = True 'Thread WILL NOT run beyond the application shutdown
            _BackgroundWorker.Start()
        Else
            LogActivity(_FullFolderPath & ":Synchronization is disabled")
        End If
    End Sub
    Private Sub SynchronizeFolderWorker()
        ' Performs actual synchronization of the folder. Runs in a background thread
        Try
            LogActivity(_FullFolderPath & ": Synchronizing in background")
            LogActivity(_FullFolderPath & ": Database = " & _Properties.Database)
            LogActivity(_FullFolderPath & ": DaysBack = " & _Properties.DaysBack)
            LogActivity(_FullFolderPath & ": DaysForward = " & _Properties.DaysForward)

            ' Sorting and recurrence expansion are set on this collection, which the worker uses
            ' for its whole pass.
            Dim items As Outlook.Items = _mapifolder.Items

            ' The window runs from midnight DaysBack days ago to midnight DaysForward days ahead.
            ' For example, with DaysBack 7 and DaysForward 30 on 10 March, it spans 3 March 00:00
            ' to 9 April 00:00.
            Dim mindate As Date = Today.AddDays(-_Properties.DaysBack)
            Dim maxdate As Date = Today.AddDays(_Properties.DaysForward)

            ' Outlook expands recurrences into occurrences only in a collection sorted by Start,
            ' so the sort comes first; the sort also allows the early exit below.
            items.Sort("Start")
            items.IncludeRecurrences = True 'This will ensure recurring appointments are included

            For Each value As Outlook.AppointmentItem In items
                If value.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                    Try
                        ' Reading Subject and Start first makes an unreadable item raise here. COM
                        ' errors skip the item without a log entry, while other errors are logged.
                        Dim b = value.Subject
                        Dim c = value.Start
                        If value.Start > maxdate Then
                            ' Item is too new but since results are sorted we can quit looking now
                            Exit For
                        End If
                        If InTimeFrame(value.Start, value.End, mindate, maxdate) Then
                            ProcessItem(value, value.Start, value.End)
                        End If
                    Catch ex As System.Runtime.InteropServices.COMException
                    Catch ex As Exception
                        LogActivity(_FullFolderPath & ": Synchronize folder item " & value.Subject & "failed: " & ex.Message)
                        ' Continue with next record in error
                    End Try
                End If
            Next
            ' Start delete process
            Dim deleteworker As New Thread(AddressOf ProcessDeleted)
            ' The deletion pass is not awaited, so "Synchronization done" is logged before it
            ' ends; a second pass started meanwhile waits on _Busy.
            deleteworker.Priority = ThreadPriority.Lowest
            deleteworker.IsBackground = True
            deleteworker.Start()
            LogActivity(_FullFolderPath & ": Synchronization done")

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Synchronization failed: " & ex.Message)
        Finally
            ' Cleared even after a failure, so the field is Nothing whenever no sync runs.
            _BackgroundWorker = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' An overlap test: an item counts unless it ends before mindate or starts after maxdate, with
    ''' the "d" round trip dropping any time of day. With maxdate 9 April 00:00, an item starting 9
    ''' April 00:00 is kept, and one starting at 09:00 that day is not.
    ''' </summary>
    Private Function InTimeFrame(itemstart As Date, itemend As Date, mindate As Date, maxdate As Date) As Boolean
        Return Not (itemend < CDate(mindate.ToString("d")) Or itemstart > CDate(maxdate.ToString("d")))
    End Function
    ''' <summary>
    ''' Inserts or updates the TblCalendar row for one appointment or occurrence, using its own
    ''' connection.
    ''' </summary>
    Private Sub ProcessItem(value As Microsoft.Office.Interop.Outlook.AppointmentItem, itemStart As Date, itemEnd As Date)
        Dim conn As New OleDb.OleDbConnection
        Try

            conn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
            conn.Open()

            Dim tblCalendar As New DataTable
            Dim selcmd As New OleDbCommand
            selcmd.CommandType = CommandType.Text
            ' OLE DB binds "?" markers by position, so parameters must be added in the order the
            ' markers appear.
            selcmd.CommandText = "SELECT * FROM TblCalendar WHERE EntryID = ?"
            selcmd.Parameters.AddWithValue("@EntryID", value.EntryID & "")
            ' Occurrences of a series share one EntryID, so Start tells their rows apart; a single
            ' item is keyed by EntryID alone.
            If value.IsRecurring Then
                selcmd.CommandText = "SELECT * FROM TblCalendar WHERE EntryID = ? AND Start = ?"
                selcmd.Parameters.Add("@Start", OleDbType.Date).Value = itemStart
            End If
            selcmd.Connection = conn
            Dim sqlAdapter As New OleDbDataAdapter(selcmd)
            ' The builder derives the INSERT and UPDATE used by Update from the SELECT; bracket
            ' quoting keeps column names such as Start and End valid in those commands.
            Dim sqlCommandBuilder As New OleDbCommandBuilder(sqlAdapter)
            sqlCommandBuilder.QuotePrefix = "["
            sqlCommandBuilder.QuoteSuffix = "]"
            sqlAdapter.Fill(tblCalendar)

            Dim r As DataRow
            ' No match means a new row; otherwise the first matching row is overwritten.
            If tblCalendar.Rows.Count = 0 Then
                r = tblCalendar.NewRow()
            Else
                r = tblCalendar.Rows(0)
            End If
            With value
                ' FillSchema reads each column's MaxLength from the database; Left then cuts text
                ' to that length so the write is not rejected as too long.
                Dim tSchema As DataTable = sqlAdapter.FillSchema(tblCalendar, SchemaType.Source)

                r("FullFolderName") = Left(_FullFolderPath & "", tSchema.Columns("FullFolderName").MaxLength)
                r("FolderName") = Left(_mapifolder.Name & "", tSchema.Columns("FolderName").MaxLength)
                r("EntryID") = .EntryID
                r("AllDayEvent") = .AllDayEvent
                r("BillingInformation") = Left(.BillingInformation & "", tSchema.Columns("BillingInformation").MaxLength)
                r("Body") = Left(.Body & "", tSchema.Columns("Body").MaxLength)
                r("BusyStatus") = .BusyStatus
                ' 1/1/4501 is the date Outlook reports for an unset date, and it is stored as
                ' NULL.
                r("CreationTime") = IIf(.CreationTime = #1/1/4501#, DBNull.Value, .CreationTime)
                r("Duration") = .Duration
                r("Start") = IIf(itemStart = #1/1/4501#, DBNull.Value, itemStart)
                r("End") = IIf(itemEnd = #1/1/4501#, DBNull.Value, itemEnd)
                r("Importance") = .Importance
                r("LastModificationTime") = IIf(.LastModificationTime = #1/1/4501#, DBNull.Value, .LastModificationTime)
                r("Location") = Left(.Location & "", tSchema.Columns("Location").MaxLength)
                r("Organizer") = Left(.Organizer & "", tSchema.Columns("Organizer").MaxLength)
                r("ReminderMinutesBeforeStart") = .ReminderMinutesBeforeStart
                r("ReminderSet") = .ReminderSet
                r("Resources") = Left(.Resources & "", tSchema.Columns("Resources").MaxLength)
                r("Sensitivity") = .Sensitivity
                r("Subject") = Left(.Subject & "", tSchema.Columns("Subject").MaxLength)

            End With
            ' A row from NewRow stays Detached until added, so Update sends an INSERT for it; a
            ' filled row is already in the table and is sent as an UPDATE.
            If r.RowState = DataRowState.Detached Then
                tblCalendar.Rows.Add(r)
                LogActivity(_FullFolderPath & ": Inserting item " & value.Subject)
            Else
                LogActivity(_FullFolderPath & ": Updating item " & value.Subject)
            End If

            sqlAdapter.Update(tblCalendar)


        Catch ex As Exception
            ' The error is logged and swallowed so one bad item does not stop the caller's loop;
            ' Finally still closes the connection.
            LogActivity(_FullFolderPath & ": Failed to process item: " & ex.Message)
            ' Continue processing even if an error occured
        Finally
            conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Repeats DeleteBlock until a block reads no rows. Each block starts after the last row of the
    ''' one before, so every row of the folder is reached.
    ''' </summary>
    Private Sub ProcessDeleted()
        ' Delete deleted items
        Try
            ' The flag is tested and set in one step.
            While Interlocked.CompareExchange(_Busy, 1, 0) <> 0
                ' Another pass holds the flag, so this thread polls every 100 ms until it is
                ' released.
                Thread.Sleep(100)
            End While
            LogActivity(_FullFolderPath & ": Looking for deletions")
            Dim TotalDeleted As Double = 0
            Dim LastID As Integer = 0
            Dim LastDeleted = DeleteBlock(LastID)
            TotalDeleted += LastDeleted
            While (LastID > 0) 'After a block of 100 (even with error!) may have more rows to process
                LastDeleted = DeleteBlock(LastID)
                TotalDeleted += LastDeleted
            End While
            LogActivity(_FullFolderPath & ": Deletions done: " & TotalDeleted & " record(s)")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item delete failed: " & ex.Message)
        Finally
            ' Releases the flag even after a failure, so later passes are not blocked.
            _Busy = 0
        End Try
    End Sub
    ''' <summary>
    ''' Checks the rows after lastID, and sets lastID to the last row ID read, or 0 when none was.
    ''' </summary>
    Private Function DeleteBlock(ByRef lastID As Integer) As Double
        Dim ndeleted As Double = 0
        Dim conn As New OleDb.OleDbConnection
        conn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
        conn.Open()

        ' Select a block of items stored for this folder.
        Dim tblCalendar As New DataTable
        Dim selcmd As New OleDbCommand
        selcmd.CommandType = CommandType.Text
        ' Rows are paged by ascending ID. With lastID 0 this reads the folder's first 100 rows,
        ' then the next 100 after the highest ID already read.
        selcmd.CommandText = "SELECT TOP 100 * FROM TblCalendar WHERE FullFolderName = ? AND ID > ? ORDER BY ID"
        selcmd.Parameters.AddWithValue("@FullFolderName", _FullFolderPath & "")
        selcmd.Parameters.AddWithValue("@ID", lastID)
        selcmd.Connection = conn
        Dim sqlAdapter As New OleDbDataAdapter(selcmd)
        sqlAdapter.Fill(tblCalendar)
        ' Setting lastID to 0 when the page is empty is what ends ProcessDeleted's loop.
        lastID = If(tblCalendar.Rows.Count = 0, 0, tblCalendar.Rows(tblCalendar.Rows.Count - 1)("ID"))

        ' Delete command. Occurrences of a series share the EntryID, so Start picks the one row; a
        ' row without Start is picked by its EntryID. OLE DB binds by position, so Start comes twice.
        Dim delcmd As New OleDbCommand("DELETE FROM TblCalendar WHERE FullFolderName = @FullFolderName AND EntryID = @EntryID AND (Start = @Start OR (Start IS NULL AND @Start IS NULL))", conn)
        delcmd.Parameters.Add("@FullFolderName", OleDbType.VarChar, 255, "FullFolderName")
        delcmd.Parameters.Add("@EntryID", OleDbType.VarChar, 255, "EntryID")
        delcmd.Parameters.Add("@Start", OleDbType.Date, 0, "Start")
        delcmd.Parameters.Add("@Start", OleDbType.Date, 0, "Start")
        sqlAdapter.DeleteCommand = delcmd

        ' The in-window appointments are read from Outlook again for every block of 100 rows, with
        ' the same window and sort as the full sync.
        Dim items As Outlook.Items = _mapifolder.Items
        Dim value As Outlook.AppointmentItem
        Dim mindate As Date = Today.AddDays(-_Properties.DaysBack)
        Dim maxdate As Date = Today.AddDays(_Properties.DaysForward)
        items.Sort("Start")
        items.IncludeRecurrences = True 'This will ensure recurring appointments are included

        Dim lst As New List(Of Microsoft.Office.Interop.Outlook.AppointmentItem)

        For Each value In items
            If value.Class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
                Try
                    Dim b = value.Subject
                    Dim c = value.Start
                    If value.Start > maxdate Then
                        ' Item is too new but since results are sorted we can quit looking now
                        Exit For
                    End If
                    If InTimeFrame(value.Start, value.End, mindate, maxdate) Then

                        lst.Add(value)
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                Catch ex As Exception
                    LogActivity(_FullFolderPath & ": Synchronize folder item " & value.Subject & "failed: " & ex.Message)
                    ' Continue with next record in error
                End Try
            End If
        Next


        ' Each row is compared against the in-window list. A row with no match is marked deleted,
        ' and a row whose check throws is left in place.
        For Each r As DataRow In tblCalendar.Rows
            Try
                Dim blnFound As Boolean = False
                PPLib.Logging.LogMessageToFile("Looking for " & r("Subject"))
                For Each k In lst
                    Dim stp As Date = k.Start
                    Dim sep As Date = k.End
                    ' A row is kept if an in-window appointment has its EntryID and, for an
                    ' occurrence of a series, its Start, as ProcessItem keys the rows.
                    If k.EntryID = r("EntryID") AndAlso (Not k.IsRecurring OrElse r("Start") = stp) Then
                        PPLib.Logging.LogMessageToFile("p1")
                        ' The window is tested again from today's date, so a matching appointment
                        ' that ends before it or starts after it still counts as not found.
                        If sep >= Today.AddDays(-_Properties.DaysBack) And stp <= Today.AddDays(_Properties.DaysForward) Then
                            PPLib.Logging.LogMessageToFile("p2")
                            blnFound = True
                            Exit For
                        End If
                    End If
                Next
                If Not blnFound Then
                    LogActivity(_FullFolderPath & ": Deleting entry " & r("Subject") & " " & "[" & ndeleted + 1 & "/" & tblCalendar.Rows.Count & "]")
                    r.Delete()
                    ndeleted += 1
                    ' Each deletion is followed by a one-second pause, so large deletions run
                    ' slowly on this low-priority thread.
                    Thread.Sleep(1000)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Item delete " & r("Subject") & " failed : " & ex.Message)
                ' Continue with next record in error
            End Try
        Next
        ' One Update sends delcmd for every row marked deleted in this block, matching rows by
        ' folder, EntryID and Start.
        sqlAdapter.Update(tblCalendar)
        conn.Close()
        Return ndeleted
    End Function
    Private Sub _Items_ItemAdd(Item As Object) Handles _Items.ItemAdd
        ' Process new item
        Dim value As Outlook.AppointmentItem
        ' Non-appointment items added to the folder are ignored.
        If Item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
            Try
                value = Item
                ' A series spans one row per occurrence, so a full sync refreshes all of them; a
                ' single item is upserted right here on the event's thread.
                If value.IsRecurring Then
                    SynchronizeFolder()
                Else
                    Dim mindate As Date = Today.AddDays(-_Properties.DaysBack)
                    Dim maxdate As Date = Today.AddDays(_Properties.DaysForward)
                    ' An out-of-window item is skipped, and any row left from it stays until the
                    ' next deletion pass.
                    If InTimeFrame(value.Start, value.End, mindate, maxdate) Then
                        LogActivity(_FullFolderPath & ": Item added " & value.Subject & "")
                        ProcessItem(value, value.Start, value.End)
                    End If

                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding item " & value.Subject & " failed: " & ex.Message)
                ' Continue processing even in error situations
            End Try

        End If
    End Sub
    Private Sub _Items_ItemChange(Item As Object) Handles _Items.ItemChange
        ' Process changed item
        Dim value As Outlook.AppointmentItem
        If Item.class = Microsoft.Office.Interop.Outlook.OlObjectClass.olAppointment Then
            Try
                value = Item
                ' As in ItemAdd, a changed series triggers a full sync, because each of its
                ' occurrences has its own row.
                If value.IsRecurring Then
                    SynchronizeFolder()
                Else
                    Dim mindate As Date = Today.AddDays(-_Properties.DaysBack)
                    Dim maxdate As Date = Today.AddDays(_Properties.DaysForward)
                    ' An item changed so that it falls outside the window is not removed here; its
                    ' row waits for the next deletion pass.
                    If InTimeFrame(value.Start, value.End, mindate, maxdate) Then
                        LogActivity(_FullFolderPath & ": Item changed " & value.Subject & "")
                        ProcessItem(value, value.Start, value.End)
                    End If

                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding change " & value.Subject & " failed: " & ex.Message)
                ' Continue processing even in error situations
            End Try

        End If
    End Sub
    ''' <summary>
    ''' The event carries no item, so the deletion pass rechecks all of the folder's rows.
    ''' </summary>
    Private Sub _Items_ItemRemove() Handles _Items.ItemRemove
        Try
            LogActivity(_FullFolderPath & ": Item deleted")

            ' Start delete process
            Dim deleteworker As New Thread(AddressOf ProcessDeleted)
            deleteworker.Priority = ThreadPriority.Lowest
            deleteworker.IsBackground = True
            deleteworker.Start()
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item remove failed: " & ex.Message)
        End Try
    End Sub
    Private Sub _Tmr_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _Tmr.Elapsed
        Try
            ' Ticks before the due time only fall through to the Finally, which restarts the
            ' timer.
            If Now > _TimerNextRun Then
                LogActivity(_FullFolderPath & ": Running background timer")
                ' Stopped while the sync is started; the Finally restarts it whether or not the
                ' sync succeeded.
                _Tmr.Stop()
                SynchronizeFolder()
                LogActivity(_FullFolderPath & ": Background timer done")
                ' Set timer
                _TimerNextRun = Now
                ' As in the constructor, the next due time counts from the current whole hour,
                ' then adds the interval.
                _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                ' ccTimerSyncBackground is 1440 minutes, 24 hours, so later resyncs run at the same
                ' whole hour each day.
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
