Imports System.Threading
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCaseOrderer("ZENLATO.Tests.ShutdownLast", "ZENLATO.Tests")>

''' <summary>
''' The add-in, loaded once per run by the runtime stand-in into the Outlook stand-in, as the host
''' program does, on a Windows Forms thread of its own; settings and logs go to a new folder.
''' </summary>
Public Class AddInHost
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zenlato-" & Guid.NewGuid().ToString("N"))
    Public Shared Outlook As Outlook.Application
    Public Shared Loader As AddInLoader
    Private Shared _ui As Control

    ''' <summary>
    ''' Loads the add-in on the first call; the later calls find it loaded.
    ''' </summary>
    Public Shared Sub Start()
        SyncLock Folder
            If Loader IsNot Nothing Then Return
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder)
            Dim ready As New ManualResetEvent(False)
            Dim thread As New Thread(Sub()
                                         _ui = New Control
                                         _ui.CreateControl()
                                         ready.Set()
                                         Application.Run()
                                     End Sub)
            thread.SetApartmentState(ApartmentState.STA)
            thread.IsBackground = True
            thread.Start()
            ready.WaitOne()
            Outlook = New Outlook.Application()
            ' The licence stand-in refuses, so startup shows its message box.
            Run(Sub()
                    OnDialog(Sub(box) box.Close())
                    Loader = New AddInLoader(GetType(OutlookPoint).Assembly, Outlook)
                End Sub)
        End SyncLock
    End Sub

    Public Shared ReadOnly Property AddIn As OutlookPoint
        Get
            Return Globals.OutlookPoint
        End Get
    End Property

    ''' <summary>
    ''' Runs the action on the add-in's Windows Forms thread and waits for it.
    ''' </summary>
    Public Shared Sub Run(action As Action)
        Dim failure As Exception = Nothing
        _ui.Invoke(New Action(Sub()
                                  Try
                                      action()
                                  Catch ex As Exception
                                      failure = ex
                                  End Try
                              End Sub))
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>
    ''' Hands the next modal window to answer once it shows; call it on the add-in's thread before
    ''' the call that shows the window.
    ''' </summary>
    Public Shared Sub OnDialog(answer As Action(Of Form))
        Dim timer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   answer(dialog)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Waits up to 30 seconds for the condition, which the processors' worker threads bring about.
    ''' </summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function LogText() As String
        Dim logs As String = Path.Combine(Folder, "PresentationPoint", "OutlookPoint")
        Return String.Join("", Directory.GetFiles(logs, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function
End Class

''' <summary>
''' Shutdown unloads the one add-in of the run, so its test comes last.
''' </summary>
Public Class ShutdownLast
    Implements Xunit.Sdk.ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name.StartsWith("Shutdown")).ThenBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class

''' <summary>
''' Database files made from the schema that ships in src/, and the folders and items of the
''' Outlook stand-in's mailbox.
''' </summary>
Public Module TestData
    Public Function NewDatabase() As String
        Dim file As String = Path.Combine(AddInHost.Folder, Guid.NewGuid().ToString("N") & ".db")
        Using connection As New SqliteConnection("Data Source=" & file)
            connection.Open()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
                command.ExecuteNonQuery()
            End Using
        End Using
        Return file
    End Function

    Public Function Rows(database As String, table As String) As DataRow()
        Dim result As New DataTable
        Using adapter As New SqliteDataAdapter("SELECT * FROM " & table, "Data Source=" & database)
            adapter.Fill(result)
        End Using
        Return result.Select()
    End Function

    ''' <summary>
    ''' Rows of the folder for the item with this EntryID; "GONE" names no item, so its rows are
    ''' stale. A calendar row also takes a Start.
    ''' </summary>
    Public Sub AddRows(database As String, table As String, folderPath As String, entryID As String, Optional count As Integer = 1, Optional start As Object = Nothing)
        Using connection As New SqliteConnection("Data Source=" & database)
            connection.Open()
            For i As Integer = 1 To count
                Using command As SqliteCommand = connection.CreateCommand()
                    command.CommandText = "INSERT INTO " & table & " (FullFolderName, EntryID" & If(start Is Nothing, ") VALUES (?, ?)", ", Start) VALUES (?, ?, ?)")
                    command.Parameters.Add(New SqliteParameter With {.Value = folderPath})
                    command.Parameters.Add(New SqliteParameter With {.Value = entryID})
                    If start IsNot Nothing Then command.Parameters.Add(New SqliteParameter With {.Value = start})
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Function MailFolder(name As String) As Outlook.MAPIFolder
        Return AddInHost.Outlook.Session.Folders(0).Folders(name)
    End Function

    Public Function AddItem(Of T)(folder As String, setup As Action(Of T)) As T
        Dim item As Object = MailFolder(folder).Items.Add()
        setup(item)
        item.Save()
        Return item
    End Function

    ''' <summary>
    ''' An enabled connection to the folder, as SynchronizeFolders fills it from a settings row.
    ''' </summary>
    Public Function EnabledConnection(Of T As New)(folder As String, database As String) As T
        Dim properties As Object = New T
        Dim mapiFolder As Outlook.MAPIFolder = MailFolder(folder)
        properties.Name = folder
        properties.Enabled = True
        properties.Folder = mapiFolder.EntryID & "|" & mapiFolder.StoreID
        properties.Database = database
        Return properties
    End Function

    ''' <summary>
    ''' The processor for a connection, as SynchronizeFolders makes it.
    ''' </summary>
    Public Function Processor(properties As Object) As Object
        If TypeOf properties Is MailProperties Then Return New clsMailFolder(properties)
        If TypeOf properties Is CalendarProperties Then Return New clsCalendarFolder(properties)
        If TypeOf properties Is ContactProperties Then Return New clsContactFolder(properties)
        If TypeOf properties Is TaskProperties Then Return New clsTaskFolder(properties)
        Return New clsNoteFolder(properties)
    End Function

    Public Function Subjects(database As String, table As String) As String()
        Return Rows(database, table).Select(Function(r) CStr(r("Subject") & "")).ToArray()
    End Function
End Module
