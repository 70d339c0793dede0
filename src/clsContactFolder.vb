' Mirrors the contacts of one Outlook folder into the TblContacts table of an Access database,
' reached through the ACE OLE DB provider. The constructor resolves the folder, subscribes to its
' Items events and arms a one-shot timer. ItemAdd and ItemChange upsert a single contact,
' ItemRemove starts a deletion sweep, and the timer periodically starts a full synchronization on
' a background thread. A full pass upserts every contact, then deletes rows whose EntryID no
' longer exists in the folder, reading the table in blocks of 100 by ID. Deletion sweeps share the
' _Busy flag so only one runs at a time, and Stop detaches the events, waits for the worker and
' disposes the timer.
Imports Microsoft.office.interop.outlook
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading
Imports ZENLATO.modFunctions

Public Class clsContactFolder


    ''' <summary>
    ''' Settings passed to the constructor; assigned only after every guard passes, so it stays
    ''' Nothing on an instance that returned early.
    ''' </summary>
    Private _Properties As ContactProperties
    ''' <summary>
    ''' Folder resolved once from FolderID and StoreID; both the synchronization worker and
    ''' DeleteBlock re-read its Items from here.
    ''' </summary>
    Private _mapifolder As Microsoft.Office.Interop.Outlook.MAPIFolder
    ''' <summary>
    ''' The synchronization thread; SynchronizeFolder waits on it before replacing it, and the
    ''' worker clears it in its Finally block.
    ''' </summary>
    Private _BackgroundWorker As Thread
    Private _FullFolderPath As String
    Private _Enabled As Boolean
    ''' <summary>
    ''' Holding the Items collection in a WithEvents field keeps the ItemAdd, ItemChange and
    ''' ItemRemove handlers connected while this object holds it; Stop sets it to Nothing to
    ''' disconnect them.
    ''' </summary>
    Private WithEvents _Items As Items
    ''' <summary>
    ''' Runs with AutoReset off, so each Elapsed fires once and the handler's Finally block starts
    ''' it again.
    ''' </summary>
    Private WithEvents _Tmr As Timers.Timer
    ''' <summary>
    ''' Earliest time at which an Elapsed event triggers a full synchronization; earlier ticks only
    ''' restart the timer.
    ''' </summary>
    Private _TimerNextRun As Date

    ''' <summary>
    ''' 0 when no deletion sweep runs, 1 while one does; changed through Interlocked in
    ''' ProcessDeleted.
    ''' </summary>
    Private _Busy As Integer = 0

    Public Sub New(ByVal value As ContactProperties)

        Try
            ' Each guard returns without enabling the instance, so _Enabled stays False and later
            ' SynchronizeFolder calls only log.
            If value.Enabled = False Then Exit Sub
            If value.Database = "" Then Exit Sub
            If value.FolderID = "" Then Exit Sub
            If File.Exists(value.Database) = False Then
                LogActivity(_FullFolderPath &
                            ": Database " & value.Database & " does not exist.")
                Exit Sub
            End If

            _Properties = value

            ' A failed lookup is replaced by a generic exception that the outer Catch logs,
            ' leaving the instance disabled and without item events.
            Try
                _mapifolder =
                Globals.OutlookPoint.Application.Session.GetFolderFromID(_Properties.FolderID, _Properties.StoreID)
            Catch ex As Exception
                Throw New Exception(_FullFolderPath & ": Error while retrieving folder information.")
            End Try

            With _mapifolder
                ' Assigning the WithEvents field here is what subscribes the three item event
                ' handlers.
                _Items = .Items
                _FullFolderPath = FullFolderPath(_mapifolder)
            End With

            _Enabled = True

            LogActivity(_FullFolderPath & ": Watching folder")

            ' The first run is the start of the current hour plus 25 hours: created at 14:37:12,
            ' minutes and seconds are removed to give 14:00, and the first full synchronization
            ' falls due at 15:00 the next day.
            _TimerNextRun = Now
            'Change Timer
            _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
            _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
            _TimerNextRun = _TimerNextRun.AddMinutes(25 * 60)
            _Tmr = New Timers.Timer
            With _Tmr
                .AutoReset = False
                ' ResetTimer is applied while the timer is still stopped, before Start.
                ResetTimer(_Tmr)
                .Start()
            End With

        Catch ex As Exception
            LogActivity(_FullFolderPath &
                       ": Error while synchronizing folder: " & ex.Message)
        End Try

    End Sub

    Public Sub [Stop]()
        ' With On Error Resume Next a failure in one step does not prevent the later ones, so the
        ' timer is still stopped and disposed.
        On Error Resume Next
        LogActivity(_FullFolderPath & ": Stop")

        If _Items IsNot Nothing Then
            ' Clearing the WithEvents field unhooks the item handlers, so no further Outlook
            ' events reach this object.
            _Items = Nothing
        End If

        If _BackgroundWorker IsNot Nothing Then
            ' Join makes Stop wait until a running synchronization has finished before the timer
            ' is torn down.
            _BackgroundWorker?.Join()
            _BackgroundWorker?.Abort()
        End If

        If _Tmr IsNot Nothing Then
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

    ''' <summary>
    ''' Starts one full synchronization on a low-priority background thread; a worker still running
    ''' from an earlier call is waited for first.
    ''' </summary>
    Public Sub SynchronizeFolder()
        If _Enabled = False Then
            LogActivity(_FullFolderPath &
                       ":Synchronization is disabled")
            Exit Sub
        End If

        ' When called from the timer handler, this Join blocks the timer thread until the previous
        ' pass ends.
        _BackgroundWorker?.Join()
        _BackgroundWorker?.Abort()

        LogActivity(_FullFolderPath &
                    ": Synchronize contact folder")
        _BackgroundWorker = New Thread(AddressOf SynchronizeFolderWorker)

        With _BackgroundWorker
            .Priority = ThreadPriority.Lowest
            ' As a background thread it does not keep the process running at exit.
            .IsBackground = True
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Upserts every contact in the folder, then runs a deletion sweep; a failure on one item is
    ''' logged and the loop moves on to the next.
    ''' </summary>
    Private Sub SynchronizeFolderWorker()
        Try
            Dim cIt As ContactItem

            LogActivity(_FullFolderPath &
                        ": Synchronizing in background")
            LogActivity(_FullFolderPath &
                        ": Database = " & _Properties.Database)

            Dim items As Items = _mapifolder.Items

            ' Sorting makes the Find/FindNext walk visit items in FullName order.
            items.Sort("FullName")

            'Find all newer items and clean-up deleted items
            Dim itm As Object = items.Find("[CreationTime] >= '" & #1/1/1900# & "'")
            ' The filter on a CreationTime from 1900 matches every item that has a creation time,
            ' so Find and FindNext together walk the whole folder.
            Do Until itm Is Nothing
                ' Items of any other class are skipped.
                If itm.class = OlObjectClass.olContact Then
                    Try
                        cIt = itm
                        ' Fetching the item again by its EntryID throws when the ID cannot be
                        ' resolved to a contact, which sends the item to the Catch and skips
                        ' ProcessItem for it.
                        Dim checkedEntryID As String = CType(Globals.OutlookPoint.Application.Session.GetItemFromID(cIt.EntryID), ContactItem).EntryID
                        ProcessItem(cIt)
                    Catch ex As Exception
                        LogActivity(_FullFolderPath & ": Synchronize folder item " & cIt.FullName & "failed: " & ex.Message)
                    End Try
                End If
                itm = items.FindNext
            Loop

            ' Deletions are checked only after all upserts, so the sweep compares the table
            ' against the folder's current contacts.
            ProcessDeleted()
            LogActivity(_FullFolderPath &
                       ": Synchronization done")

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Synchronization failed: " & ex.Message)
        Finally
            ' Clearing the reference in Finally lets the next SynchronizeFolder call skip the Join
            ' once this pass has ended, whether it succeeded or failed.
            _BackgroundWorker = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Inserts or updates the TblContacts row whose EntryID equals the contact's, copying the
    ''' folder names and the contact's fields; called by the full synchronization and directly by
    ''' the ItemAdd and ItemChange handlers.
    ''' </summary>
    Private Sub ProcessItem(ByVal value As ContactItem)
        Dim cn As New OleDbConnection
        Try

            With cn
                .ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" &
                _Properties.Database & ";"
                .Open()
            End With

            Dim dt As New DataTable
            Dim cm As New OleDbCommand
            With cm
                .CommandType = CommandType.Text
                .CommandText = "SELECT * FROM TblContacts " &
                                "WHERE EntryID = @EntryID"
                ' OLE DB binds parameters by position, so this single parameter fills the single
                ' placeholder whatever its name.
                .Parameters.AddWithValue("@EntryID", value.EntryID)

                .Connection = cn
            End With

            Dim da As New OleDbDataAdapter(cm)
            ' The command builder derives from the SELECT the INSERT and UPDATE commands that
            ' da.Update uses; the square brackets quote column names in those generated
            ' statements.
            Dim cb As New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"

            da.Fill(dt)
            Dim nr As DataRow
            ' No matching row gives a new detached row, which is inserted later; otherwise the
            ' first match is edited in place, so a duplicated EntryID only ever updates its first
            ' row.
            If dt.Rows.Count = 0 Then
                nr = dt.NewRow
            Else
                nr = dt.Rows(0)
            End If
            Dim m As ContactItem = value
            With cb.DataAdapter

                ' FillSchema reads the source column definitions into the table; their MaxLength
                ' values drive every Left truncation below.
                Dim schema As DataTable = .FillSchema(dt, SchemaType.Source)

                ' Text is cut to the column width so the update is not rejected for over-long
                ' values: with a MaxLength of 50, a 60-character value keeps its first 50
                ' characters.
                nr("FullFolderName") = Left(_FullFolderPath, schema.Columns("FullFolderName").MaxLength)
                nr("FolderName") = Left(_mapifolder.Name, schema.Columns("FolderName").MaxLength)
                nr("EntryID") = m.EntryID
                nr("Body") = m.Body
                ' Outlook reports an empty date as 1/1/4501, which is stored as NULL instead.
                nr("Anniversary") = IIf(m.Anniversary = #1/1/4501#, DBNull.Value, m.Anniversary)
                nr("AssistantName") = Left(m.AssistantName, schema.Columns("AssistantName").MaxLength)
                nr("Birthday") = IIf(m.Birthday = #1/1/4501#, DBNull.Value, m.Birthday)
                nr("Body") = m.Body
                nr("BusinessAddress") = Left(m.BusinessAddress, schema.Columns("BusinessAddress").MaxLength)
                nr("BusinessAddressCity") = Left(m.BusinessAddressCity, schema.Columns("BusinessAddressCity").MaxLength)
                nr("BusinessAddressCountry") = Left(m.BusinessAddressCountry, schema.Columns("BusinessAddressCountry").MaxLength)
                nr("BusinessAddressPostalCode") = Left(m.BusinessAddressPostalCode, schema.Columns("BusinessAddressPostalCode").MaxLength)
                nr("BusinessAddressPostOfficeBox") = Left(m.BusinessAddressPostOfficeBox, schema.Columns("BusinessAddressPostOfficeBox").MaxLength)
                nr("BusinessAddressState") = Left(m.BusinessAddressState, schema.Columns("BusinessAddressState").MaxLength)
                nr("BusinessAddressStreet") = Left(m.BusinessAddressStreet, schema.Columns("BusinessAddressStreet").MaxLength)
                nr("BusinessFaxNumber") = Left(m.BusinessFaxNumber, schema.Columns("BusinessFaxNumber").MaxLength)
                nr("BusinessHomePage") = Left(m.BusinessHomePage, schema.Columns("BusinessHomePage").MaxLength)
                nr("BusinessTelephoneNumber") = Left(m.BusinessTelephoneNumber, schema.Columns("BusinessTelephoneNumber").MaxLength)
                nr("Categories") = Left(m.Categories, schema.Columns("Categories").MaxLength)
                nr("CompanyAndFullName") = Left(m.CompanyAndFullName, schema.Columns("CompanyAndFullName").MaxLength)
                nr("CompanyLastFirstNoSpace") = Left(m.CompanyLastFirstNoSpace, schema.Columns("CompanyLastFirstNoSpace").MaxLength)
                nr("CompanyLastFirstSpaceOnly") = Left(m.CompanyLastFirstSpaceOnly, schema.Columns("CompanyLastFirstSpaceOnly").MaxLength)
                nr("CompanyMainTelephoneNumber") = Left(m.CompanyMainTelephoneNumber, schema.Columns("CompanyMainTelephoneNumber").MaxLength)
                nr("CompanyName") = Left(m.CompanyName, schema.Columns("CompanyName").MaxLength)
                nr("Department") = Left(m.Department, schema.Columns("Department").MaxLength)
                nr("Email1Address") = Left(m.Email1Address, schema.Columns("Email1Address").MaxLength)
                nr("Email1AddressType") = Left(m.Email1AddressType, schema.Columns("Email1AddressType").MaxLength)
                nr("Email1DisplayName") = Left(m.Email1DisplayName, schema.Columns("Email1DisplayName").MaxLength)
                nr("Email1EntryID") = Left(m.Email1EntryID, schema.Columns("Email1EntryID").MaxLength)
                nr("Email2Address") = Left(m.Email2Address, schema.Columns("Email2Address").MaxLength)
                nr("Email2AddressType") = Left(m.Email2AddressType, schema.Columns("Email2AddressType").MaxLength)
                nr("Email2DisplayName") = Left(m.Email2DisplayName, schema.Columns("Email2DisplayName").MaxLength)
                nr("Email2EntryID") = Left(m.Email2EntryID, schema.Columns("Email2EntryID").MaxLength)
                nr("Email3Address") = Left(m.Email3Address, schema.Columns("Email3Address").MaxLength)
                nr("Email3AddressType") = Left(m.Email3AddressType, schema.Columns("Email3AddressType").MaxLength)
                nr("Email3DisplayName") = Left(m.Email3DisplayName, schema.Columns("Email3DisplayName").MaxLength)
                nr("Email3EntryID") = Left(m.Email3EntryID, schema.Columns("Email3EntryID").MaxLength)
                nr("FileAs") = Left(m.FileAs, schema.Columns("FileAs").MaxLength)
                nr("FirstName") = Left(m.FirstName, schema.Columns("FirstName").MaxLength)
                nr("FullName") = Left(m.FullName, schema.Columns("FullName").MaxLength)
                nr("FullNameAndCompany") = Left(m.FullNameAndCompany, schema.Columns("FullNameAndCompany").MaxLength)
                ' Enumeration and Boolean values are stored as they are, without truncation.
                nr("Importance") = m.Importance
                nr("Initials") = Left(m.Initials, schema.Columns("Initials").MaxLength)
                nr("JobTitle") = Left(m.JobTitle, schema.Columns("JobTitle").MaxLength)
                nr("LastFirstAndSuffix") = Left(m.LastFirstAndSuffix, schema.Columns("LastFirstAndSuffix").MaxLength)
                nr("LastFirstNoSpace") = Left(m.LastFirstNoSpace, schema.Columns("LastFirstNoSpace").MaxLength)
                nr("LastFirstNoSpaceAndSuffix") = Left(m.LastFirstNoSpaceAndSuffix, schema.Columns("LastFirstNoSpaceAndSuffix").MaxLength)
                nr("LastFirstNoSpaceCompany") = Left(m.LastFirstNoSpaceCompany, schema.Columns("LastFirstNoSpaceCompany").MaxLength)
                nr("LastFirstSpaceOnly") = Left(m.LastFirstSpaceOnly, schema.Columns("LastFirstSpaceOnly").MaxLength)
                nr("LastFirstSpaceOnlyCompany") = Left(m.LastFirstSpaceOnlyCompany, schema.Columns("LastFirstSpaceOnlyCompany").MaxLength)
                nr("LastModificationTime") = IIf(m.LastModificationTime = #1/1/4501#, DBNull.Value, m.LastModificationTime)
                nr("LastName") = Left(m.LastName, schema.Columns("LastName").MaxLength)
                nr("LastNameAndFirstName") = Left(m.LastNameAndFirstName, schema.Columns("LastNameAndFirstName").MaxLength)
                nr("MailingAddress") = Left(m.MailingAddress, schema.Columns("MailingAddress").MaxLength)
                nr("MailingAddressCity") = Left(m.MailingAddressCity, schema.Columns("MailingAddressCity").MaxLength)
                nr("MailingAddressCountry") = Left(m.MailingAddressCountry, schema.Columns("MailingAddressCountry").MaxLength)
                nr("MailingAddressPostalCode") = Left(m.MailingAddressPostalCode, schema.Columns("MailingAddressPostalCode").MaxLength)
                nr("MailingAddressPostOfficeBox") = Left(m.MailingAddressPostOfficeBox, schema.Columns("MailingAddressPostOfficeBox").MaxLength)
                nr("MailingAddressState") = Left(m.MailingAddressState, schema.Columns("MailingAddressState").MaxLength)
                nr("MailingAddressStreet") = Left(m.MailingAddressStreet, schema.Columns("MailingAddressStreet").MaxLength)
                nr("ManagerName") = Left(m.ManagerName, schema.Columns("ManagerName").MaxLength)
                nr("MiddleName") = Left(m.MiddleName, schema.Columns("MiddleName").MaxLength)
                nr("MobileTelephoneNumber") = Left(m.MobileTelephoneNumber, schema.Columns("MobileTelephoneNumber").MaxLength)
                nr("NetMeetingAlias") = Left(m.NetMeetingAlias, schema.Columns("NetMeetingAlias").MaxLength)
                nr("NetMeetingServer") = Left(m.NetMeetingServer, schema.Columns("NetMeetingServer").MaxLength)
                nr("NickName") = Left(m.NickName, schema.Columns("NickName").MaxLength)
                nr("OfficeLocation") = Left(m.OfficeLocation, schema.Columns("OfficeLocation").MaxLength)
                nr("PagerNumber") = Left(m.PagerNumber, schema.Columns("PagerNumber").MaxLength)
                nr("PersonalHomePage") = Left(m.PersonalHomePage, schema.Columns("PersonalHomePage").MaxLength)
                nr("PrimaryTelephoneNumber") = Left(m.PrimaryTelephoneNumber, schema.Columns("PrimaryTelephoneNumber").MaxLength)
                nr("Profession") = Left(m.Profession, schema.Columns("Profession").MaxLength)
                nr("Saved") = m.Saved
                nr("SelectedMailingAddress") = m.SelectedMailingAddress
                nr("Sensitivity") = m.Sensitivity
                nr("Spouse") = Left(m.Spouse, schema.Columns("Spouse").MaxLength)
                nr("Subject") = Left(m.Subject, schema.Columns("Subject").MaxLength)
                nr("Suffix") = Left(m.Suffix, schema.Columns("Suffix").MaxLength)
                nr("TelexNumber") = Left(m.TelexNumber, schema.Columns("TelexNumber").MaxLength)
                nr("Title") = Left(m.Title, schema.Columns("Title").MaxLength)
                nr("Unread") = m.UnRead
                nr("Webpage") = Left(m.WebPage, schema.Columns("Webpage").MaxLength)
            End With

            m = Nothing

            ' A row from NewRow stays Detached until added; Rows.Add marks it Added so Update
            ' sends an INSERT, while an edited fetched row is Modified and gets an UPDATE.
            If nr.RowState = DataRowState.Detached Then
                dt.Rows.Add(nr)
                LogActivity(_FullFolderPath & ": Inserting item " & value.FullName)
            Else
                LogActivity(_FullFolderPath & ": Updating item " & value.FullName)
            End If

            da.Update(dt)

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Failed to process item: " & ex.Message)

        Finally
            ' The connection is closed on success and failure alike.
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Removes this folder's TblContacts rows whose contacts no longer exist, scanning the table
    ''' block by block and logging the total removed.
    ''' </summary>
    Private Sub ProcessDeleted()
        Try
            ' Serializes deletion sweeps. They can be started both by the full synchronization and
            ' by every ItemRemove event, each on its own thread. The flag is tested and set in one
            ' step.
            Do While Interlocked.CompareExchange(_Busy, 1, 0) <> 0
                ' Waiting callers poll every 100 ms until the running sweep resets the flag.
                Thread.Sleep(100)
            Loop

            LogActivity(_FullFolderPath & ": Looking for deletions")
            Dim rowcount As Double = 0
            Dim deleted As Double
            Dim lastID As Integer = 0
            ' DeleteBlock checks at most 100 rows per call, each block after the last row of the
            ' one before, and the loop repeats while the previous block read something. 250 rows
            ' go in blocks of 100, 100 and 50, and then a final empty block ends the pass.
            deleted = DeleteBlock(lastID)
            rowcount += deleted
            ' lastID returns to 0 only when a block reads no rows, which ends the loop.
            Do While lastID > 0
                deleted = DeleteBlock(lastID)
                rowcount += deleted
            Loop

            LogActivity(_FullFolderPath & ": Deletions done: " & rowcount & " record(s)")
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item delete failed: " & ex.Message)
        Finally
            ' Resetting the flag in Finally releases the next waiting sweep even when this one
            ' failed.
            _Busy = 0
        End Try
    End Sub

    ''' <summary>
    ''' Reads up to 100 rows for this folder after lastID, deletes those whose EntryID no longer
    ''' matches any contact, and returns how many were deleted. lastID is set to the last row ID
    ''' read, or 0 when none was.
    ''' </summary>
    Private Function DeleteBlock(ByRef lastID As Integer) As Double
        Dim cn As New OleDbConnection
        With cn
            .ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & _Properties.Database & ";"
            .Open()
        End With

        Dim dt As New DataTable
        Dim cm As New OleDbCommand
        With cm
            .CommandType = CommandType.Text
            ' Paging by ID keeps each query small, and ORDER BY ID lets the next call resume after
            ' the last ID already read.
            .CommandText = "SELECT TOP 100 * FROM TblContacts WHERE " &
                            "FullFolderName = @FullFolderName AND ID > @ID ORDER BY ID"
            .Parameters.AddWithValue("@FullFolderName", _FullFolderPath)
            .Parameters.AddWithValue("@ID", lastID)
            .Connection = cn
        End With

        Dim da As New OleDbDataAdapter(cm)
        da.Fill(dt)
        ' lastID is taken before any deletion, so deleting rows does not move where the next block
        ' starts.
        lastID = If(dt.Rows.Count = 0, 0, dt.Rows(dt.Rows.Count - 1)("ID"))

        ' The DELETE parameters are bound to the FullFolderName and EntryID source columns, so
        ' da.Update fills them from each row marked deleted.
        Dim del As New OleDbCommand("DELETE FROM TblContacts WHERE " &
                                "FullFolderName = @FullFolderName AND " &
                                "EntryID = @EntryID", cn)
        del.Parameters.Add("@FullFolderName", OleDbType.VarChar, 255, "FullFolderName")
        del.Parameters.Add("@EntryID", OleDbType.VarChar, 255, "EntryID")

        da.DeleteCommand = del

        Dim items As Items = _mapifolder.Items


        Dim itm As Object
        Dim cIt As ContactItem
        Dim rowcount As Double = 0

        LogActivity(_FullFolderPath & ": Scanning " & dt.Rows.Count & " row(s).")

        'Any item that does not exist any more must be removed

        For Each dr As DataRow In dt.Rows
            Try
                Dim itemfound As Boolean = False
                ' Each row walks the folder from its first item until an EntryID matches, so a
                ' block costs up to its row count times the folder's item count.
                itm = items.GetFirst
                Do Until itm Is Nothing
                    If itm.class = OlObjectClass.olContact Then
                        cIt = itm
                        If dr("Entryid") = cIt.EntryID Then
                            itemfound = True
                            Exit Do
                        End If
                    End If
                    itm = items.GetNext
                Loop
                If itemfound = False Then
                    LogActivity(_FullFolderPath & ": Deleting entry " & dr("FullName") & " " & "[" & rowcount + 1 & "/" & dt.Rows.Count & "]")
                    ' Delete only marks the row; the database changes when da.Update runs after
                    ' the whole block.
                    dr.Delete()
                    rowcount += 1
                    ' Each deletion pauses the thread for one second, so a block with 30 missing
                    ' contacts takes at least 30 seconds.
                    Thread.Sleep(1000)
                End If
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Item delete " & dr("FullName") & " failed : " & ex.Message)
            End Try
        Next


        ' A single Update sends one DELETE for each row marked deleted in this block.
        da.Update(dt)
        cn.Close()

        Return rowcount
    End Function

    ''' <summary>
    ''' Runs on the thread that raises the Outlook event and upserts the new contact at once; items
    ''' of other classes are ignored.
    ''' </summary>
    Private Sub _Items_ItemAdd(ByVal Item As Object) Handles _Items.ItemAdd
        Dim itm As ContactItem
        If Item.class = OlObjectClass.olContact Then
            Try
                itm = Item
                ' If(..., "") substitutes an empty name when FullName is Nothing.
                LogActivity(_FullFolderPath & ": Item added " & If(itm.FullName, ""))
                ProcessItem(itm)
            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding item " & itm.FullName & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Like ItemAdd: a change copies all mapped fields onto the existing row again, or inserts a
    ''' row when none matches.
    ''' </summary>
    Private Sub _Items_ItemChange(ByVal Item As Object) Handles _Items.ItemChange
        Dim itm As ContactItem
        If Item.class = OlObjectClass.olContact Then
            Try
                itm = Item
                LogActivity(_FullFolderPath & ": Item changed " & If(itm.FullName, ""))
                ProcessItem(itm)

            Catch ex As Exception
                LogActivity(_FullFolderPath & ": Adding change " & itm.FullName & " failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The event does not say which item was removed, so a full deletion sweep starts on its own
    ''' low-priority thread; overlapping sweeps wait on _Busy.
    ''' </summary>
    Private Sub _Items_ItemRemove() Handles _Items.ItemRemove
        Try
            LogActivity(_FullFolderPath & ": Item deleted")
            Dim deleter As New Thread(AddressOf ProcessDeleted)
            With deleter
                .Priority = ThreadPriority.Lowest
                .IsBackground = True
                .Start()
            End With
        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Item remove failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ticks before _TimerNextRun only restart the timer; once it has passed, a synchronization is
    ''' started and the next run becomes the current hour plus ccTimerSyncBackground minutes.
    ''' </summary>
    Private Sub _Tmr_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles _Tmr.Elapsed
        Try
            If Now > _TimerNextRun Then
                LogActivity(_FullFolderPath & ": Running background timer")
                ' Stopping keeps the timer idle while SynchronizeFolder may block on a previous
                ' worker.
                _Tmr.Stop()
                SynchronizeFolder()
                LogActivity(_FullFolderPath & ": Background timer done")
                'Change Timer
                _TimerNextRun = Now
                _TimerNextRun = _TimerNextRun.AddMinutes(-_TimerNextRun.Minute)
                _TimerNextRun = _TimerNextRun.AddSeconds(-_TimerNextRun.Second)
                _TimerNextRun = _TimerNextRun.AddMinutes(ccTimerSyncBackground)
                LogActivity(_FullFolderPath & ": Next timer at " & _TimerNextRun.ToString)
                ResetTimer(_Tmr)
            End If

        Catch ex As Exception
            LogActivity(_FullFolderPath & ": Timer error: " & ex.Message)
        Finally
            ' Restarting in Finally keeps the one-shot timer ticking after every Elapsed, whether
            ' or not a synchronization ran or failed.
            _Tmr.Start()
        End Try
    End Sub
End Class
