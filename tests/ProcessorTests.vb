''' <summary>
''' The processors, begun behind the licence check: each is made from its connection as
''' SynchronizeFolders makes it, and mirrors the stand-in's folders into a database file made
''' from the schema.
''' </summary>
Partial Public Class AddInTests

    ''' <summary>
    ''' DaysBack = 10 puts the cut-off at Today.AddDays(-10). The mail received exactly then must be
    ''' written, and the mail one minute earlier must not, so the limit itself counts as inside the
    ''' window. The "GONE" row has no matching item, so the full pass has to delete it.
    ''' </summary>
    <Fact>
    Public Sub Mail_FullPassWritesMailsWithinDaysBackAndDeletesGoneRows()
        Dim database As String = NewDatabase()
        AddItem(Of Outlook.MailItem)("Inbox", Sub(m)
                                                 m.Subject = "mail on the first day"
                                                 m.ReceivedTime = Today.AddDays(-10)
                                             End Sub)
        AddItem(Of Outlook.MailItem)("Inbox", Sub(m)
                                                 m.Subject = "mail just too old"
                                                 m.ReceivedTime = Today.AddDays(-10).AddMinutes(-1)
                                             End Sub)
        ' The third argument becomes the row's EntryID, which the last assertion looks up. The
        ' folder path "Mailbox\Inbox" places the stale row in the same folder the processor
        ' mirrors.
        AddRows(database, "TblMail", "Mailbox\Inbox", "GONE")
        Dim connection As MailProperties = EnabledConnection(Of MailProperties)("Inbox", database)
        connection.DaysBack = 10
        Dim mail As New clsMailFolder(connection)

        mail.SynchronizeFolder()
        ' The asserts run straight after Stop, with no WaitFor. This test therefore expects the
        ' mail pass's writes and deletions to be done by the time Stop returns.
        mail.Stop()

        Assert.Contains("mail on the first day", Subjects(database, "TblMail"))
        Assert.DoesNotContain("mail just too old", Subjects(database, "TblMail"))
        Assert.DoesNotContain(Rows(database, "TblMail"), Function(r) r("EntryID") = "GONE")
    End Sub

    ''' <summary>
    ''' The window is DaysBack = 5 and DaysForward = 5. An appointment ending at Today-5 minus one
    ''' minute falls before it, and one starting at Today+5 plus one minute falls after it. The
    ''' appointment on Today+1 from 09:00 to 10:00 lies inside and must be written.
    ''' </summary>
    <Fact>
    Public Sub Calendar_FullPassWritesAppointmentsWithinTheWindowAndDeletesGoneRows()
        Dim database As String = NewDatabase()
        AddItem(Of Outlook.AppointmentItem)("Calendar", Sub(a)
                                                            a.Subject = "meeting tomorrow"
                                                            a.Start = Today.AddDays(1).AddHours(9)
                                                            a.End = Today.AddDays(1).AddHours(10)
                                                        End Sub)
        AddItem(Of Outlook.AppointmentItem)("Calendar", Sub(a)
                                                            a.Subject = "meeting ended just before"
                                                            a.Start = Today.AddDays(-6)
                                                            a.End = Today.AddDays(-5).AddMinutes(-1)
                                                        End Sub)
        AddItem(Of Outlook.AppointmentItem)("Calendar", Sub(a)
                                                            a.Subject = "meeting starting just after"
                                                            a.Start = Today.AddDays(5).AddMinutes(1)
                                                            a.End = Today.AddDays(5).AddHours(1)
                                                        End Sub)
        ' This stale row gets a count of 1 and a start of Today, so it sits inside the window. The
        ' "NO START" row below carries no start value, and the test still expects both to be
        ' deleted.
        AddRows(database, "TblCalendar", "Mailbox\Calendar", "GONE", 1, Today)
        AddRows(database, "TblCalendar", "Mailbox\Calendar", "NO START")
        Dim connection As CalendarProperties = EnabledConnection(Of CalendarProperties)("Calendar", database)
        connection.DaysBack = 5
        connection.DaysForward = 5
        Dim calendar As New clsCalendarFolder(connection)

        calendar.SynchronizeFolder()
        ' Calendar deletions are polled for rather than asserted at once. The test waits until
        ' neither stale EntryID is left before stopping the processor.
        AddInHost.WaitFor(Function() Not Rows(database, "TblCalendar").Any(Function(r) r("EntryID") = "GONE" OrElse r("EntryID") = "NO START"))
        calendar.Stop()

        Assert.Contains("meeting tomorrow", Subjects(database, "TblCalendar"))
        Assert.DoesNotContain("meeting ended just before", Subjects(database, "TblCalendar"))
        Assert.DoesNotContain("meeting starting just after", Subjects(database, "TblCalendar"))
    End Sub

    <Fact>
    Public Sub Contacts_FullPassWritesContactsAndDeletesGoneRows()
        Dim database As String = NewDatabase()
        AddItem(Of Outlook.ContactItem)("Contacts", Sub(c)
                                                        c.FirstName = "Ada"
                                                        c.LastName = "Lovelace"
                                                        c.CompanyName = New String("c"c, 300)
                                                    End Sub)
        AddRows(database, "TblContacts", "Mailbox\Contacts", "GONE")
        Dim contacts As New clsContactFolder(EnabledConnection(Of ContactProperties)("Contacts", database))

        contacts.SynchronizeFolder()
        contacts.Stop()

        ' Single fails on zero or several matches. The full name built from FirstName and LastName
        ' must therefore appear in exactly one row.
        Dim ada As DataRow = Rows(database, "TblContacts").Single(Function(r) r("FullName") = "Ada Lovelace")
        Assert.Equal(255, ada("CompanyName").Length)
        Assert.DoesNotContain(Rows(database, "TblContacts"), Function(r) r("EntryID") = "GONE")
    End Sub

    ''' <summary>
    ''' DaysBack = 10 keeps the task started at Today-2 and drops the one started at Today-20. The
    ''' task with no StartDate is kept anyway, and its StartDate column must hold DBNull rather than
    ''' a date.
    ''' </summary>
    <Fact>
    Public Sub Tasks_FullPassWritesTasksWithinDaysBackOrUndatedAndDeletesGoneRows()
        Dim database As String = NewDatabase()
        AddItem(Of Outlook.TaskItem)("Tasks", Sub(t)
                                                  t.Subject = "task started this week"
                                                  t.StartDate = Today.AddDays(-2)
                                              End Sub)
        AddItem(Of Outlook.TaskItem)("Tasks", Sub(t) t.Subject = "task without start")
        AddItem(Of Outlook.TaskItem)("Tasks", Sub(t)
                                                  t.Subject = "task started long ago"
                                                  t.StartDate = Today.AddDays(-20)
                                              End Sub)
        AddRows(database, "TblTasks", "Mailbox\Tasks", "GONE")
        Dim connection As TaskProperties = EnabledConnection(Of TaskProperties)("Tasks", database)
        connection.DaysBack = 10
        Dim tasks As New clsTaskFolder(connection)

        tasks.SynchronizeFolder()
        tasks.Stop()

        ' The subjects are sorted before comparing, so the assertion does not depend on the order
        ' the rows were written in.
        Assert.Equal({"task started this week", "task without start"}, Subjects(database, "TblTasks").OrderBy(Function(s) s))
        Assert.IsType(Of DBNull)(Rows(database, "TblTasks").Single(Function(r) r("Subject") = "task without start")("StartDate"))
    End Sub

    <Fact>
    Public Sub Notes_FullPassWritesNotesAndDeletesGoneRows()
        Dim database As String = NewDatabase()
        AddItem(Of Outlook.NoteItem)("Notes", Sub(n) n.Subject = "a note")
        AddRows(database, "TblNotes", "Mailbox\Notes", "GONE")
        Dim notes As New clsNoteFolder(EnabledConnection(Of NoteProperties)("Notes", database))

        notes.SynchronizeFolder()
        notes.Stop()

        Assert.Contains("a note", Subjects(database, "TblNotes"))
        Assert.DoesNotContain(Rows(database, "TblNotes"), Function(r) r("EntryID") = "GONE")
    End Sub

    ''' <summary>
    ''' The processor is created before any item exists, and SynchronizeFolder is never called. Rows
    ''' can therefore only come from the processor reacting to items being added and saved in the
    ''' watched folder.
    ''' </summary>
    <Fact>
    Public Sub WatchedFolder_WritesAddedAndChangedItemsWithinDaysBack()
        Dim database As String = NewDatabase()
        Dim mail As New clsMailFolder(EnabledConnection(Of MailProperties)("Inbox", database))

        Dim added As Outlook.MailItem = AddItem(Of Outlook.MailItem)("Inbox", Sub(m) m.Subject = "arrived")
        AddItem(Of Outlook.MailItem)("Inbox", Sub(m)
                                                 m.Subject = "arrived too late"
                                                 ' No DaysBack is set here, so the value the
                                                 ' connection starts with must exclude a mail
                                                 ' received 16 days ago.
                                                 m.ReceivedTime = Today.AddDays(-16)
                                             End Sub)
        ' Only "arrived" is expected. The too-old mail stays out even when it arrives while the
        ' folder is watched.
        Assert.Equal({"arrived"}, Subjects(database, "TblMail"))
        added.Subject = "changed"
        ' After the subject change and Save, the table must hold the single subject "changed". The
        ' change has to update the existing row rather than add a second one.
        added.Save()
        mail.Stop()

        Assert.Equal({"changed"}, Subjects(database, "TblMail"))
    End Sub

    <Fact>
    Public Sub RecurringAppointment_KeepsOneRowPerOccurrenceAcrossPassesAndDeletesGoneOccurrences()
        Dim database As String = NewDatabase()
        Dim series As Outlook.AppointmentItem = AddItem(Of Outlook.AppointmentItem)("Calendar", Sub(a)
                                                                                                   a.Subject = "daily standup"
                                                                                                   a.Start = Today.AddDays(-1).AddHours(9)
                                                                                                   a.End = Today.AddDays(-1).AddHours(10)
                                                                                                   a.IsRecurring = True
                                                                                               End Sub)
        Dim calendar As New clsCalendarFolder(EnabledConnection(Of CalendarProperties)("Calendar", database))
        Dim standups As Func(Of DataRow()) = Function() Rows(database, "TblCalendar").Where(Function(r) r("EntryID") = series.EntryID).ToArray()

        ' A series without end, from yesterday to the last day of the 15 days forward.
        calendar.SynchronizeFolder()
        ' Sixteen occurrences means one per day from Today-1 through Today+14 inclusive. The first
        ' pass is awaited until all of them are present.
        AddInHost.WaitFor(Function() standups().Length = 16)
        ' A second pass over the same series must leave 16 rows, not 32. All rows share the series
        ' EntryID, so the distinct Start values are what show one row per occurrence.
        calendar.SynchronizeFolder()
        calendar.Stop()

        Assert.Equal(16, standups().Length)
        Assert.Equal(16, standups().Select(Function(r) r("Start")).Distinct().Count())

        ' The series now ends after 14 occurrences: the rows of the last two go, one by one.
        series.RecurrenceOccurrences = 14
        series.Save()
        ' A fresh processor is built for the changed series. Fourteen daily occurrences from
        ' Today-1 end on Today+12 at 09:00, which the Max assertion checks.
        calendar = New clsCalendarFolder(EnabledConnection(Of CalendarProperties)("Calendar", database))
        calendar.SynchronizeFolder()
        AddInHost.WaitFor(Function() standups().Length = 14)
        calendar.Stop()
        Assert.Equal(Today.AddDays(12).AddHours(9), standups().Max(Function(r) CDate(r("Start"))))
        series.Delete()
    End Sub

    <Fact>
    Public Sub DeletionPass_ReachesStaleRowsPastAHundredRowsThatStay()
        ' One item per folder stays for the whole loop. Each table gets 100 rows carrying that
        ' item's EntryID, ahead of one stale row, so the deletion pass must get past 100 rows that
        ' stay before it reaches "GONE".
        Dim kept As Object() = {AddItem(Of Outlook.MailItem)("Inbox", Sub(m) m.Subject = "kept"),
                                AddItem(Of Outlook.AppointmentItem)("Calendar", Sub(a)
                                                                                     a.Start = Today.AddHours(9)
                                                                                     a.End = Today.AddHours(10)
                                                                                 End Sub),
                                AddItem(Of Outlook.ContactItem)("Contacts", Sub(c) c.FirstName = "Kept"), AddItem(Of Outlook.TaskItem)("Tasks", Sub(t) t.Subject = "kept"),
                                AddItem(Of Outlook.NoteItem)("Notes", Sub(n) n.Subject = "kept")}
        Dim folders As String() = {"Inbox", "Calendar", "Contacts", "Tasks", "Notes"}
        Dim tables As String() = {"TblMail", "TblCalendar", "TblContacts", "TblTasks", "TblNotes"}
        ' The folders, tables, connections and kept items are parallel arrays indexed by i. Their
        ' elements are typed Object, so calls such as SynchronizeFolder and EntryID are bound
        ' late.
        Dim connections As Func(Of String, Object)() = {Function(d) EnabledConnection(Of MailProperties)("Inbox", d), Function(d) EnabledConnection(Of CalendarProperties)("Calendar", d),
                                                        Function(d) EnabledConnection(Of ContactProperties)("Contacts", d), Function(d) EnabledConnection(Of TaskProperties)("Tasks", d),
                                                        Function(d) EnabledConnection(Of NoteProperties)("Notes", d)}
        Try
            For i As Integer = 0 To 4
                Dim database As String = NewDatabase()
                Dim table As String = tables(i)
                Dim keptID As String = kept(i).EntryID
                AddRows(database, table, "Mailbox\" & folders(i), keptID, 100)
                ' Only the calendar table (i = 1) gets a start date of Today for its stale row.
                ' CObj gives both branches of If the common type Object, so the other tables get
                ' Nothing.
                AddRows(database, table, "Mailbox\" & folders(i), "GONE", 1, If(i = 1, CObj(Today), Nothing))
                Dim processor As Object = TestData.Processor(connections(i)(database))

                processor.SynchronizeFolder()
                AddInHost.WaitFor(Function() Not Rows(database, table).Any(Function(r) r("EntryID") = "GONE"))
                processor.Stop()

                ' All 100 duplicate rows of the kept item must survive. The pass deletes rows
                ' whose item is gone but does not collapse duplicates of an item that exists.
                Assert.Equal(100, Rows(database, table).Count(Function(r) r("EntryID") = keptID))
            Next
        Finally
            For Each item As Object In kept
                item.Delete()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Processor_StaysDisabledWithoutEnabledConnectionOrDatabaseFile()
        For Each connection As Object In {EnabledConnection(Of MailProperties)("Inbox", NewDatabase()), EnabledConnection(Of CalendarProperties)("Calendar", NewDatabase()),
                                          EnabledConnection(Of ContactProperties)("Contacts", NewDatabase()), EnabledConnection(Of TaskProperties)("Tasks", NewDatabase()),
                                          EnabledConnection(Of NoteProperties)("Notes", NewDatabase())}
            ' Two cases are checked for each connection type: a disabled connection, then an
            ' enabled connection pointing at a file that does not exist. The processor must report
            ' Enabled = False in both.
            connection.Enabled = False
            Assert.False(Processor(connection).Enabled)
            connection.Enabled = True
            connection.Database = Path.Combine(AddInHost.Folder, "missing.db")
            Assert.False(Processor(connection).Enabled)
        Next
        ' The missing database file must also leave a message naming missing.db in the add-in's
        ' log.
        Assert.Contains("missing.db does not exist.", AddInHost.LogText())
    End Sub

    <Fact>
    Public Sub FolderSetter_IgnoresEmptyValueAndLoneSeparatorAndKeepsIDsOfAnUnknownFolder()
        For Each connection As Object In {EnabledConnection(Of MailProperties)("Inbox", ""), EnabledConnection(Of CalendarProperties)("Calendar", ""),
                                          EnabledConnection(Of ContactProperties)("Contacts", ""), EnabledConnection(Of TaskProperties)("Tasks", ""),
                                          EnabledConnection(Of NoteProperties)("Notes", "")}
            Dim folderID As String = connection.FolderID
            Dim storeID As String = connection.StoreID
            ' Both an empty value and a lone "|" must be ignored without an exception. The value
            ' "Inbox|Mailbox" must throw.
            connection.Folder = ""
            connection.Folder = "|"
            Assert.ThrowsAny(Of Exception)(Sub() connection.Folder = "Inbox|Mailbox")
            ' After all three assignments, FolderID and StoreID must still equal what they were
            ' before, so a rejected or ignored value never replaces the IDs.
            Assert.Equal(folderID, connection.FolderID)
            Assert.Equal(storeID, connection.StoreID)
            ' StoreID is checked to be non-empty so that the equality checks above compare real
            ' IDs rather than two empty strings.
            Assert.NotEqual("", connection.StoreID)
        Next
    End Sub
End Class
