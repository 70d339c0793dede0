' Copies mail items from one Outlook folder into the TblMail table of a database file opened
' through the ACE OLE DB provider, keeping only mails received within the last DaysBack days. The
' constructor resolves the folder, hooks its Items events and arms a one-shot timer. ItemAdd and
' ItemChange write single mails through ProcessItem, and ItemRemove starts a deletion pass. The
' timer calls SynchronizeFolder, which runs SynchronizeFolderWorker on a background thread to
' write every recent mail and then call ProcessDeleted. ProcessDeleted walks this folder's rows in
' blocks through DeleteBlock and deletes rows whose mail is not found; _Busy keeps those passes
' from overlapping.
Option Explicit On

Imports System.Timers
Imports Microsoft.Office.Interop

Public Class clsMailFolder
    Private _Properties As MailProperties
    Private _mapifolder As Outlook.MAPIFolder
    ''' <summary>
    ''' Thread running SynchronizeFolderWorker, or Nothing when no sync is running; the worker
    ''' clears it itself in its Finally block.
    ''' </summary>
    Private _BackgroundWorker As System.Threading.Thread
    Private _FullFolderPath As String
    ''' <summary>
    ''' Set only at the end of a successful constructor setup, so SynchronizeFolder does nothing for
    ''' an instance whose settings or folder failed.
    ''' </summary>
    Private _Enabled As Boolean
    ''' <summary>
    ''' Held in a field so the ItemAdd, ItemChange and ItemRemove handlers below stay attached to
    ''' the folder's items.
    ''' </summary>
    Private WithEvents _Items As Outlook.Items
    Private WithEvents _Tmr As System.Timers.Timer
    ''' <summary>
    ''' Earliest moment at which _Tmr_Elapsed will run a sync; Elapsed events before it only restart
    ''' the timer.
    ''' </summary>
    Private _TimerNextRun As DateTime
    ''' <summary>
    ''' 0 when no deletion pass runs, 1 while one does; switched only through Interlocked in
    ''' ProcessDeleted and reset in its Finally.
    ''' </summary>
    Private _Busy As Integer = 0

    ''' <summary>
    ''' Any failed check or error leaves the instance disabled; errors are logged, not thrown to the
    ''' caller.
    ''' </summary>
    Public Sub New(value As MailProperties)
        Try
            ' A disabled entry, an empty Database or an empty FolderID skips setup silently; only
            ' a missing database file is logged.
            If value.Enabled Then
                If (value.Database <> "") Then
                    If (value.FolderID <> "") Then
                        If IO.File.Exists(value.Database) Then
                            _Properties = value
                            Try
                                ' Set the class mapifolder object
                                _mapifolder = Globals.OutlookPoint.Application.Session.GetFolderFromID(_Properties.FolderID, _Properties.StoreID)
                            Catch ex As Exception
                                ' no such folder
                                Throw New Exception(_FullFolderPath & ": Error while retrieving folder information.")
                            End Try

                            ' Hook up the collections
                            _Items = _mapifolder.Items
                            ' Set the path
                            _FullFolderPath = FullFolderPath(_mapifolder)
                            ' Enable
                            _Enabled = True

                            LogActivity(_FullFolderPath & ": Watching folder")

                            ' Start the timer
                            _TimerNextRun = Now()
                            ' Rounds down to the start of the current hour and then adds 25 hours;
                            ' at 14:37:22 the first run is set to 15:00 the next day.
                            _TimerNextRun = _TimerNextRun.AddMinutes(_TimerNextRun.Minute * -1)
                            _TimerNextRun = _TimerNextRun.AddSeconds(_TimerNextRun.Second * -1)
                            _TimerNextRun = _TimerNextRun.AddMinutes(25 * 60)

                            ' AutoReset is off, so each Elapsed fires once; _Tmr_Elapsed restarts
                            ' the timer in its Finally.
                            _Tmr = New System.Timers.Timer()
                            With _Tmr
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
            ' Also catches the exception thrown when the folder cannot be retrieved, so
            ' construction still completes.
            LogActivity(_FullFolderPath & ": Error while synchronizing folder: " & ex.Message)
        End Try
    End Sub

    Public Sub [Stop]()
        ' Each failing step is skipped so the later ones still run.
        On Error Resume Next
        LogActivity(_FullFolderPath & ": Stop")

        If Not _Items Is Nothing Then
            ' Release the object collections
            _Items = Nothing
        End If

        ' Stop the backgroundworker thread
        If Not _BackgroundWorker Is Nothing Then
            ' Join waits for a running sync to finish; because the worker sets the field to
            ' Nothing on exit, the later check usually finds nothing to abort.
            If Not _BackgroundWorker Is Nothing Then
                _BackgroundWorker.Join()
            End If
            If Not _BackgroundWorker Is Nothing Then
                _BackgroundWorker.Abort()
            End If
        End If

        ' Stop the timer
        If Not _Tmr Is Nothing Then
            ' Stops the daily resync; Elapsed may still restart it if it is running at this
            ' moment.
            _Tmr.Stop()
            _Tmr.Dispose()
        End If

        ' Finalize.
        MyBase.Finalize()
    End Sub

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
    End Property

    Public Sub SynchronizeFolder()
        If Not _Enabled Then
            LogActivity(_FullFolderPath & ":Synchronization is disabled")
            Exit Sub
        End If

        ' Stop the background worker
        ' Join blocks until a running sync ends, so a new sync starts only after the previous
        ' one has finished. The field is read once, as the worker clears it when it ends.
        _BackgroundWorker?.Join()
        _BackgroundWorker?.Abort()

        LogActivity(_FullFolderPath & ": Synchronize mail folder")

        ' Start background worker thread
        _BackgroundWorker = New System.Threading.Thread(AddressOf SynchronizeFolderWorker)
        With _BackgroundWorker
            ' Lowest priority keeps the sync from competing with the user; IsBackground lets the
            ' process exit without waiting for it.
            .Priority = System.Threading.ThreadPriority.Lowest
            .IsBackground = True
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Exceptions are logged; the Finally block clears the worker reference so SynchronizeFolder
    ''' sees no running worker.
    ''' </summary>
    Private Sub SynchronizeFolderWorker()
        Dim Items As Outlook.Items
        Dim mailItem As Outlook.MailItem
        Dim obj As Object

        Try
            LogActivity(_FullFolderPath & ": Synchronizing in background")
            LogActivity(_FullFolderPath & ": Database = " & _Properties.Database)
            LogActivity(_FullFolderPath & ": DaysBack = " & _Properties.DaysBack)

            Items = _mapifolder.Items

            ' Midnight DaysBack days before today; DaysBack = 7 keeps mails received since
            ' midnight a week ago.
            Dim CutOff As Date = DateAndTime.Today.AddDays(-_Properties.DaysBack)

            ' The date is written in the current culture's short format, which the Items.Find
            ' filter parses.
            obj = Items.Find("[ReceivedTime] >= '" & CutOff.ToShortDateString & "'")
            Do Until obj Is Nothing
                ' Meeting requests, reports and other non-mail items are skipped.
                If (obj.Class = Outlook.OlObjectClass.olMail) Then
                    Try
                        ' A failure on one mail is logged and the loop moves to the next match.
                        mailItem = obj
                        Dim eid As String = CType(Globals.OutlookPoint.Application.Session.GetItemFromID(mailItem.EntryID), Outlook.MailItem).EntryID
                        ProcessItem(mailItem)
                    Catch ex As Exception
                        LogActivity(_FullFolderPath & ": Synchronize folder item " & mailItem.Subject & "failed: " & ex.Message)
                    End Try
                End If

                ' FindNext continues with the same filter from the previous Find.
                obj = Items.FindNext()
            Loop

            ' Runs after all recent mails are written, so rows removed from the folder are cleared
            ' in the same sync.
            ProcessDeleted()

            LogActivity(_FullFolderPath & ": Synchronization done")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Synchronization failed: " & ex.Message)
        Finally
            _BackgroundWorker = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one mail into TblMail, inserting a new row or overwriting the existing row with the
    ''' same EntryID; failures are logged and not passed to the caller.
    ''' </summary>
    Private Sub ProcessItem(value As Outlook.MailItem)
        ' Create connection
        Dim MailDBConn As New Data.OleDb.OleDbConnection
        Try
            ' Each call opens and closes its own connection, so event handlers and the worker
            ' thread share no connection.
            MailDBConn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" &
                _Properties.Database & ";"
            MailDBConn.Open()

            ' Create table
            Dim dtMail As New DataTable
            ' Create command to fill the mail table
            Dim MailDBCmd As New Data.OleDb.OleDbCommand
            With MailDBCmd
                .CommandType = CommandType.Text
                ' The lookup matches EntryID alone, so a row with this EntryID is overwritten
                ' whatever folder it was stored under.
                .CommandText = "SELECT * FROM TblMail WHERE EntryID = ?"
                .Parameters.AddWithValue("@EntryID", value.EntryID)
                .Connection = MailDBConn
            End With
            ' Create a dataadapter
            Dim MailDBDa As New Data.OleDb.OleDbDataAdapter(MailDBCmd)
            ' Create the commandbuilder
            Dim MailDBCb As New Data.OleDb.OleDbCommandBuilder(MailDBDa)
            ' Brackets quote the column names in the generated INSERT and UPDATE, as names such as
            ' To and Size are reserved words.
            MailDBCb.QuotePrefix = "["
            MailDBCb.QuoteSuffix = "]"
            ' Fill Mail dataTable
            MailDBDa.Fill(dtMail)

            Dim MailDBRow As DataRow
            ' No match gives a detached new row, which becomes an insert below; otherwise the
            ' first matching row is updated in place.
            If dtMail.Rows.Count = 0 Then
                MailDBRow = dtMail.NewRow
            Else
                MailDBRow = dtMail.Rows(0)
            End If

            With value
                ' Reads the column schema, including MaxLength, so text values can be cut to fit
                ' their columns.
                Dim dtTable As DataTable = MailDBDa.FillSchema(dtMail, SchemaType.Source)

                ' Concatenating "" turns a Nothing value into an empty string before Left cuts it
                ' to the column's maximum length.
                MailDBRow("FullFolderName") = Left(_FullFolderPath & "", dtTable.Columns("FullFolderName").MaxLength)
                MailDBRow("FolderName") = Left(_mapifolder.Name & "", dtTable.Columns("FolderName").MaxLength)
                MailDBRow("EntryID") = .EntryID
                MailDBRow("Body") = .Body
                MailDBRow("ConversationIndex") = Left(.ConversationIndex & "", dtTable.Columns("ConversationIndex").MaxLength)
                MailDBRow("ConversationTopic") = Left(.ConversationTopic & "", dtTable.Columns("ConversationTopic").MaxLength)
                ' Outlook reports an unset date as the sentinel compared here; it is stored as
                ' DBNull instead.
                MailDBRow("CreationTime") = IIf(.CreationTime = #1/1/4501#, DBNull.Value, .CreationTime)
                MailDBRow("DownloadState") = .DownloadState
                MailDBRow("FlagRequest") = Left(.FlagRequest & "", dtTable.Columns("FlagRequest").MaxLength)
                MailDBRow("FlagStatus") = .FlagStatus
                MailDBRow("HTMLBody") = .HTMLBody
                MailDBRow("Importance") = .Importance
                MailDBRow("LastModificationTime") = IIf(.LastModificationTime = #1/1/4501#, DBNull.Value, .LastModificationTime)
                MailDBRow("Mileage") = Left(.Mileage & "", dtTable.Columns("Mileage").MaxLength)
                MailDBRow("ReadReceiptRequested") = .ReadReceiptRequested
                MailDBRow("ReceivedByName") = Left(.ReceivedByName & "", dtTable.Columns("ReceivedByName").MaxLength)
                MailDBRow("ReceivedOnBehalfOfName") = Left(.ReceivedOnBehalfOfName & "", dtTable.Columns("ReceivedOnBehalfOfName").MaxLength)
                MailDBRow("ReceivedTime") = IIf(.ReceivedTime = #1/1/4501#, DBNull.Value, .ReceivedTime)
                MailDBRow("Sensitivity") = .Sensitivity
                MailDBRow("SenderEmailAddress") = Left(.SenderEmailAddress & "", dtTable.Columns("SenderEmailAddress").MaxLength)
                MailDBRow("SenderEmailType") = Left(.SenderEmailType & "", dtTable.Columns("SenderEmailType").MaxLength)
                MailDBRow("SenderName") = Left(.SenderName & "", dtTable.Columns("SenderName").MaxLength)
                MailDBRow("Sent") = .Sent
                MailDBRow("SentOn") = IIf(.SentOn = #1/1/4501#, DBNull.Value, .SentOn)
                MailDBRow("SentOnBehalfOfName") = Left(.SentOnBehalfOfName & "", dtTable.Columns("SentOnBehalfOfName").MaxLength)
                MailDBRow("Size") = .Size
                MailDBRow("Subject") = Left(.Subject & "", dtTable.Columns("Subject").MaxLength)
                MailDBRow("To") = Left(.To & "", dtTable.Columns("To").MaxLength)
                MailDBRow("UnRead") = .UnRead
                MailDBRow("VotingOptions") = Left(.VotingOptions & "", dtTable.Columns("VotingOptions").MaxLength)
                MailDBRow("VotingResponse") = Left(.VotingResponse & "", dtTable.Columns("VotingResponse").MaxLength)
            End With

            ' A row taken from the table is already attached, so only a new row is added; Update
            ' then issues INSERT or UPDATE by row state.
            If MailDBRow.RowState = Data.DataRowState.Detached Then
                ' Insert
                dtMail.Rows.Add(MailDBRow)
                LogActivity(_FullFolderPath & ": Inserting item " & value.Subject)
            Else
                ' Update
                LogActivity(_FullFolderPath & ": Updating item " & value.Subject)
            End If

            ' The command builder supplies the INSERT and UPDATE commands from the SELECT.
            MailDBDa.Update(dtMail)
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Failed to process item: " & ex.Message)
        Finally
            MailDBConn.Close()
        End Try
    End Sub


    Private Sub ProcessDeleted()
        Try
            ' Wait for another thread to finish its deletions; the flag is tested and set in one step
            While Threading.Interlocked.CompareExchange(_Busy, 1, 0) <> 0
                System.Threading.Thread.Sleep(100)
            End While

            LogActivity(_FullFolderPath & ": Looking for deletions")
            ' Total of rows deleted across all blocks, used only for the log line.
            Dim delcount As Double = 0

            Dim lastID As Integer = 0
            ' The first block starts after ID 0, that is, at the folder's lowest row ID.
            Dim delres As Double = DeleteBlock(lastID)

            delcount += delres

            ' Repeats while the previous block read rows; each block starts after the last row
            ' of the one before, and the first empty block ends the pass.
            While lastID > 0
                ' Each call sets lastID to 0 when its block is empty, which ends this loop.
                delres = DeleteBlock(lastID)
                delcount += delres
            End While

            LogActivity(_FullFolderPath & ": Deletions done: " & delcount & " record(s)")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item delete failed: " & ex.Message)
        Finally
            ' Released even after an error, so the next waiting pass can enter.
            _Busy = 0
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of rows in this block whose mail was not found in the folder. The block
    ''' holds the rows after lastID, which is set to the block's last row ID, or 0 when it is empty.
    ''' </summary>
    Private Function DeleteBlock(ByRef lastID As Integer) As Double
        ' Create connection
        Dim MailDBConn As New Data.OleDb.OleDbConnection
        ' Opened outside any Try, so a connection error goes to ProcessDeleted, which logs it and
        ' ends the whole pass.
        MailDBConn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" &
            _Properties.Database & ";"
        MailDBConn.Open()

        ' Create table
        Dim dtMail As New DataTable
        ' Create command to fill the mail table
        Dim MailDBCmd As New Data.OleDb.OleDbCommand
        With MailDBCmd
            .CommandType = CommandType.Text
            ' Reads up to 100 rows of this folder past lastID in ID order; for IDs 1 to 150, calls
            ' return 1 to 100, then 101 to 150, then none.
            .CommandText = "SELECT TOP 100 * FROM TblMail WHERE FullFolderName = ? AND ID > ? ORDER BY ID"
            .Parameters.AddWithValue("@FullFolderName", _FullFolderPath)
            .Parameters.AddWithValue("@ID", lastID)
            .Connection = MailDBConn
        End With
        ' Create a dataadapter
        Dim MailDBDa As New Data.OleDb.OleDbDataAdapter(MailDBCmd)
        ' Fill Mail dataTable
        MailDBDa.Fill(dtMail)
        ' lastID is taken before any row is deleted, so deleting rows in this block does not
        ' change where the next block starts.
        lastID = If(dtMail.Rows.Count = 0, 0, dtMail.Rows(dtMail.Rows.Count - 1)("ID"))

        ' Setup deletecommand
        Dim DelCmd As New Data.OleDb.OleDbCommand("DELETE FROM TblMail WHERE FullFolderName = @FullFolderName AND EntryID = @EntryID", MailDBConn)
        ' OLE DB binds parameters by position, so these two must stay in the order of the
        ' placeholders; each takes its value from the row's column.
        DelCmd.Parameters.Add("@FullFolderName", Data.OleDb.OleDbType.VarChar, 255, "FullFolderName")
        DelCmd.Parameters.Add("@EntryID", Data.OleDb.OleDbType.VarChar, 255, "EntryID")
        MailDBDa.DeleteCommand = DelCmd

        Dim Items As Outlook.Items = _mapifolder.Items

        Dim obj As Object
        Dim mailItem As Outlook.MailItem
        Dim ndeleted As Double = 0

        ' Only mails received since the cutoff are searched, so a row for an older mail still in
        ' the folder is not found and is deleted too.
        Dim CutOff As Date = DateAndTime.Today.AddDays(-_Properties.DaysBack)

        LogActivity(_FullFolderPath & ": Scanning " & dtMail.Rows.Count & " row(s).")
        For Each dr As DataRow In dtMail.Rows
            Try
                Dim bFoundDatabaseEntryInOutlook As Boolean = False

                ' The folder is searched again for every row, so a block costs up to 100 full
                ' scans of the recent mails.
                obj = Items.Find("[ReceivedTime] >= '" & CutOff.ToShortDateString & "'")
                Do Until obj Is Nothing ' Find IN Outlook the EntryID of the row that is being currently queried
                    If (obj.Class = Outlook.OlObjectClass.olMail) Then
                        mailItem = obj
                        If (dr("Entryid") = mailItem.EntryID) Then
                            bFoundDatabaseEntryInOutlook = True
                            Exit Do
                        End If
                    End If

                    obj = Items.FindNext()
                Loop

                If Not bFoundDatabaseEntryInOutlook Then
                    LogActivity(_FullFolderPath & ": Deleting entry " & dr("Subject") & " " & "[" & ndeleted + 1 & "/" & dtMail.Rows.Count & "]")
                    ' Only marks the row; the DELETE runs for all marked rows at the Update below.
                    dr.Delete() ' Clear the row from the database
                    ndeleted += 1
                    ' Pauses one second after each deletion, so a block with many deletions takes
                    ' as many seconds.
                    System.Threading.Thread.Sleep(1000)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Item delete " & dr("Subject") & " failed : " & ex.Message)
            End Try
        Next

        ' Sends a DELETE for each marked row; unchanged rows are left alone.
        MailDBDa.Update(dtMail)

        MailDBConn.Close()

        Return ndeleted
    End Function

    ''' <summary>
    ''' Writes a newly added mail at once when it falls within the DaysBack window; non-mail items
    ''' are ignored.
    ''' </summary>
    Private Sub _Items_ItemAdd(ByVal Item As Object) Handles _Items.ItemAdd
        Dim mailItem As Outlook.MailItem

        If (Item.Class = Outlook.OlObjectClass.olMail) Then
            Try

                mailItem = Item

                ' Same window as the sync, measured from midnight DaysBack days ago.
                If mailItem.ReceivedTime >= Today.AddDays(-_Properties.DaysBack) Then
                    LogActivity(_FullFolderPath & ": Item added " & mailItem.Subject & "")
                    ProcessItem(mailItem)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding item " & mailItem.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rewrites a changed mail within the DaysBack window so the stored row follows edits such as
    ''' read state or flags.
    ''' </summary>
    Private Sub _Items_ItemChange(ByVal Item As Object) Handles _Items.ItemChange
        Dim mailItem As Outlook.MailItem

        If (Item.Class = Outlook.OlObjectClass.olMail) Then
            Try
                mailItem = Item

                If (mailItem.ReceivedTime >= Today.AddDays(-_Properties.DaysBack)) Then
                    LogActivity(_FullFolderPath & ": Item changed " & mailItem.Subject & "")
                    ProcessItem(mailItem)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding change " & mailItem.Subject & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The ItemRemove event names no item, so a full deletion pass for this folder runs on its own
    ''' thread; removing several items starts several passes, which _Busy makes run one after
    ''' another.
    ''' </summary>
    Private Sub _Items_ItemRemove() Handles _Items.ItemRemove
        Try
            LogActivity(_FullFolderPath & ": Item deleted")

            ' Start background worker thread to remove items
            Dim worker As New System.Threading.Thread(AddressOf ProcessDeleted)
            With worker
                .Priority = System.Threading.ThreadPriority.Lowest
                .IsBackground = True
                .Start()
            End With

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item remove failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread; every Elapsed before _TimerNextRun does nothing except restart
    ''' the timer through the Finally block.
    ''' </summary>
    Private Sub _Tmr_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _Tmr.Elapsed
        Try
            ' Only run the moment NOW is later than next run
            If Now() > _TimerNextRun Then
                LogActivity(_FullFolderPath & ": Running background timer")

                ' Disable the timer to prevent endless loop
                _Tmr.Stop()

                ' Re-synchronize this folder
                SynchronizeFolder()

                LogActivity(_FullFolderPath & ": Background timer done")

                ' Set next timer moment to this moment tomorrow
                _TimerNextRun = Now()
                ' Next run is the start of the current hour plus ccTimerSyncBackground minutes.
                _TimerNextRun = _TimerNextRun.AddMinutes(_TimerNextRun.Minute * -1)
                _TimerNextRun = _TimerNextRun.AddSeconds(_TimerNextRun.Second * -1)
                _TimerNextRun = _TimerNextRun.AddMinutes(ccTimerSyncBackground)

                LogActivity(_FullFolderPath & ": Next timer at " & _TimerNextRun.ToString)

                ' Reset the timer
                ResetTimer(_Tmr)
            End If

        Catch ex As Exception
            ' Errors are logged and the timer is still restarted below, so the schedule keeps
            ' running.
            LogActivity(_FullFolderPath & ": Timer error: " & ex.Message)
        Finally
            ' Enable the timer
            _Tmr.Start()
        End Try
    End Sub
End Class
