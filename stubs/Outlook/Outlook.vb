' Stands in for Outlook, the add-in's host, which is not on this machine: the part of its object
' model that the add-in uses, working on one mailbox held in memory. It is no Outlook.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Outlook's values; saved settings hold them as integers.
    ''' </summary>
    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
        olTaskItem = 3
        olNoteItem = 5
    End Enum

    Public Enum OlObjectClass
        olAppointment = 26
        olContact = 40
        olMail = 43
        olNote = 44
        olTask = 48
    End Enum

    Public Delegate Sub ItemsEvents_ItemAddEventHandler(Item As Object)
    Public Delegate Sub ItemsEvents_ItemChangeEventHandler(Item As Object)
    Public Delegate Sub ItemsEvents_ItemRemoveEventHandler()
    Public Delegate Sub ApplicationEvents_NewMailEventHandler()

    ''' <summary>
    ''' The host: one session over one mailbox, filled from the store XML file when one is given.
    ''' </summary>
    Public Class Application
        Public Event NewMail As ApplicationEvents_NewMailEventHandler

        Private ReadOnly _explorer As New Explorer

        Public Sub New(Optional storeFile As String = Nothing)
            Session = New [NameSpace](Me)
            If storeFile <> "" Then Session.Load(storeFile)
        End Sub

        Public ReadOnly Property Session As [NameSpace]

        ''' <summary>
        ''' Fixed here; the real Application.Version reports the version of the Outlook that is
        ''' installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"

        Public Function ActiveExplorer() As Explorer
            ' Always the same Explorer here, where Outlook returns Nothing when no explorer window
            ' is open.
            Return _explorer
        End Function

        Friend Sub OnNewMail()
            RaiseEvent NewMail()
        End Sub
    End Class

    ''' <summary>
    ''' The main window; the host program keeps its bounds up to date.
    ''' </summary>
    Public Class Explorer
        ''' <summary>
        ''' These are plain values: setting them moves and sizes no window, where in Outlook they
        ''' would.
        ''' </summary>
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
    End Class

    Public Class Inspector
    End Class

    Public Class Folders
        Inherits List(Of MAPIFolder)

        ''' <summary>
        ''' As a List, the numeric index here starts at 0, not at 1 as in Outlook's Folders, and a
        ''' name that matches no folder gives Nothing, where Outlook throws.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(name As String) As MAPIFolder
            Get
                Return Find(Function(f) f.Name = name)
            End Get
        End Property
    End Class

    Public Class [NameSpace]
        Private ReadOnly _inbox As MAPIFolder

        Friend Sub New(application As Application)
            Me.Application = application
            Dim storeID As String = IDOf("Mailbox")
            Dim top As New MAPIFolder(Me, Me, "Mailbox", storeID, OlItemType.olMailItem)
            Folders.Add(top)
            _inbox = top.AddFolder("Inbox", OlItemType.olMailItem)
            top.AddFolder("Calendar", OlItemType.olAppointmentItem)
            top.AddFolder("Contacts", OlItemType.olContactItem)
            top.AddFolder("Tasks", OlItemType.olTaskItem)
            top.AddFolder("Notes", OlItemType.olNoteItem)
        End Sub

        Public ReadOnly Property Application As Application
        Public ReadOnly Property Folders As New Folders

        Friend Shared Function NewID() As String
            Return Guid.NewGuid().ToString("N").ToUpper()
        End Function

        ''' <summary>
        ''' Folders keep their IDs from one run to the next, as saved settings expect.
        ''' </summary>
        Friend Shared Function IDOf(path As String) As String
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(path))).Replace("-", "")
            End Using
        End Function

        Friend Sub OnItemAdded(folder As MAPIFolder, item As Object)
            ' Any mail item saved into the inbox raises NewMail here, including one the add-in
            ' creates itself; Outlook raises NewMail when new messages are delivered.
            If folder Is _inbox AndAlso TypeOf item Is MailItem Then Application.OnNewMail()
        End Sub

        ''' <summary>
        ''' Each element names an item type; its attributes set that item's properties by name.
        ''' The item goes to the top folder's subfolder that holds that type.
        ''' </summary>
        Friend Sub Load(storeFile As String)
            For Each element As XElement In XDocument.Load(storeFile).Root.Elements
                Dim folder As MAPIFolder = Folders(0).Folders.Find(Function(f) f.NewItem().GetType().Name = element.Name.LocalName)
                If folder Is Nothing Then Throw New COMException("Unknown item type " & element.Name.LocalName)
                Dim item As OutlookItem = folder.NewItem()
                For Each attribute As XAttribute In element.Attributes
                    Dim prop As System.Reflection.PropertyInfo = item.GetType().GetProperty(attribute.Name.LocalName)
                    prop.SetValue(item, Convert.ChangeType(attribute.Value, prop.PropertyType, CultureInfo.InvariantCulture))
                Next
                item.Save()
            Next
        End Sub

        Private Iterator Function AllFolders(folders As Folders) As IEnumerable(Of MAPIFolder)
            For Each folder As MAPIFolder In folders
                Yield folder
                For Each child As MAPIFolder In AllFolders(folder.Folders)
                    Yield child
                Next
            Next
        End Function

        Public Function GetFolderFromID(entryIDFolder As String, Optional entryIDStore As Object = Nothing) As MAPIFolder
            Dim found As MAPIFolder = AllFolders(Folders).FirstOrDefault(Function(f) f.EntryID = entryIDFolder AndAlso (entryIDStore & "" = "" OrElse f.StoreID = entryIDStore))
            If found Is Nothing Then Throw New COMException("The operation failed. An object could not be found.")
            Return found
        End Function

        ''' <summary>
        ''' The store ID is ignored here; every folder of the one store is searched.
        ''' </summary>
        Public Function GetItemFromID(entryIDItem As String, Optional entryIDStore As Object = Nothing) As Object
            For Each folder As MAPIFolder In AllFolders(Folders)
                Dim found As Object = folder.Snapshot().Find(Function(i) CType(i, OutlookItem).EntryID = entryIDItem)
                If found IsNot Nothing Then Return found
            Next
            Throw New COMException("The operation failed. An object could not be found.")
        End Function

        ''' <summary>
        ''' Lists the store's folders by path; Nothing on Cancel.
        ''' </summary>
        Public Function PickFolder() As MAPIFolder
            Dim all As List(Of MAPIFolder) = AllFolders(Folders).ToList()
            Using dialog As New Form With {.Text = "Select Folder", .Width = 320, .Height = 360, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
                Dim list As New ListBox With {.Left = 10, .Top = 10, .Width = 290, .Height = 270}
                list.Items.AddRange(all.Select(Function(f) CObj(f.FolderPath)).ToArray())
                Dim ok As New Button With {.Text = "OK", .Left = 140, .Top = 290, .DialogResult = DialogResult.OK}
                Dim cancel As New Button With {.Text = "Cancel", .Left = 225, .Top = 290, .DialogResult = DialogResult.Cancel}
                AddHandler list.DoubleClick, Sub() dialog.DialogResult = DialogResult.OK
                dialog.Controls.AddRange({list, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                If dialog.ShowDialog() = DialogResult.OK AndAlso list.SelectedIndex >= 0 Then Return all(list.SelectedIndex)
            End Using
            Return Nothing
        End Function
    End Class

    Public Class MAPIFolder
        Private ReadOnly _session As [NameSpace]
        Private ReadOnly _contents As New List(Of Object)
        Private ReadOnly _views As New List(Of WeakReference(Of Items))

        Friend Sub New(session As [NameSpace], parent As Object, name As String, storeID As String, defaultItemType As OlItemType)
            _session = session
            Me.Parent = parent
            Me.Name = name
            Me.StoreID = storeID
            Me.DefaultItemType = defaultItemType
            EntryID = [NameSpace].IDOf(FolderPath)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property StoreID As String
        Public ReadOnly Property DefaultItemType As OlItemType
        ''' <summary>
        ''' The folder above, or the NameSpace for the store's top folder.
        ''' </summary>
        Public ReadOnly Property Parent As Object
        Public ReadOnly Property Folders As New Folders

        Public ReadOnly Property FolderPath As String
            Get
                Return If(TypeOf Parent Is MAPIFolder, CType(Parent, MAPIFolder).FolderPath & "\", "\\") & Name
            End Get
        End Property

        ''' <summary>
        ''' Every read gives its own view, with its own sort and cursors, as Outlook does.
        ''' </summary>
        Public ReadOnly Property Items As Items
            Get
                Dim view As New Items(Me)
                SyncLock _views
                    _views.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
                    _views.Add(New WeakReference(Of Items)(view))
                End SyncLock
                Return view
            End Get
        End Property

        Friend Function AddFolder(name As String, defaultItemType As OlItemType) As MAPIFolder
            Dim folder As New MAPIFolder(_session, Me, name, StoreID, defaultItemType)
            Folders.Add(folder)
            Return folder
        End Function

        Friend Function NewItem(Optional type As OlItemType? = Nothing) As OutlookItem
            Dim item As OutlookItem
            Select Case If(type, DefaultItemType)
                Case OlItemType.olAppointmentItem : item = New AppointmentItem
                Case OlItemType.olContactItem : item = New ContactItem
                Case OlItemType.olTaskItem : item = New TaskItem
                Case OlItemType.olNoteItem : item = New NoteItem
                Case Else : item = New MailItem
            End Select
            item.Folder = Me
            Return item
        End Function

        Friend Function Snapshot() As List(Of Object)
            SyncLock _contents
                Return New List(Of Object)(_contents)
            End SyncLock
        End Function

        Private Function LiveViews() As List(Of Items)
            Dim alive As New List(Of Items)
            SyncLock _views
                For Each reference As WeakReference(Of Items) In _views
                    Dim view As Items = Nothing
                    If reference.TryGetTarget(view) Then alive.Add(view)
                Next
            End SyncLock
            Return alive
        End Function

        ''' <summary>
        ''' A new item joins the folder with its EntryID and raises ItemAdd; a known one raises
        ''' ItemChange.
        ''' </summary>
        Friend Sub Store(item As OutlookItem)
            Dim added As Boolean
            SyncLock _contents
                added = Not _contents.Contains(item)
                If added Then
                    item.EntryID = [NameSpace].NewID()
                    _contents.Add(item)
                End If
            End SyncLock
            For Each view As Items In LiveViews()
                If added Then view.OnItemAdd(item) Else view.OnItemChange(item)
            Next
            If added Then _session.OnItemAdded(Me, item)
        End Sub

        Friend Sub Remove(item As OutlookItem)
            SyncLock _contents
                If Not _contents.Remove(item) Then Return
            End SyncLock
            For Each view As Items In LiveViews()
                view.OnItemRemove()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A view of a folder's items: For Each, GetFirst/GetNext and Find/FindNext walk the folder
    ''' as it is when they start, in the view's sort order.
    ''' </summary>
    Public Class Items
        Implements IEnumerable

        Public Event ItemAdd As ItemsEvents_ItemAddEventHandler
        Public Event ItemChange As ItemsEvents_ItemChangeEventHandler
        Public Event ItemRemove As ItemsEvents_ItemRemoveEventHandler

        Private ReadOnly _folder As MAPIFolder
        Private _sortProperty As String
        Private _descending As Boolean
        Private _cursor As IEnumerator(Of Object)
        Private _findCursor As IEnumerator(Of Object)

        Friend Sub New(folder As MAPIFolder)
            _folder = folder
        End Sub

        ''' <summary>
        ''' Expands recurring appointments into their occurrences, merged by Start.
        ''' </summary>
        Public Property IncludeRecurrences As Boolean

        Public Function Add(Optional type As Object = Nothing) As Object
            ' Only an OlItemType value is accepted; a message class string, which Outlook's
            ' Items.Add also takes, fails the conversion with InvalidCastException.
            Return _folder.NewItem(If(type Is Nothing, CType(Nothing, OlItemType?), CType(type, OlItemType)))
        End Function

        Public Sub Sort([Property] As String, Optional Descending As Boolean = False)
            ' Any name is accepted: one that names no property sorts every item by Nothing and
            ' leaves the order as it was, where Outlook rejects an unknown property.
            _sortProperty = [Property].Trim("["c, "]"c)
            _descending = Descending
        End Sub

        Private Function Sequence() As IEnumerable(Of Object)
            Dim contents As IEnumerable(Of Object) = _folder.Snapshot()
            If _sortProperty <> "" Then
                contents = If(_descending, contents.OrderByDescending(Function(i) ValueOf(i, _sortProperty), Comparer(Of Object).Default),
                                           contents.OrderBy(Function(i) ValueOf(i, _sortProperty), Comparer(Of Object).Default))
            End If
            ' With recurrences on, items come out merged in ascending Start whatever sort is set,
            ' a descending one included; Outlook gives occurrences in order only after sorting on
            ' [Start].
            Return If(IncludeRecurrences, WithOccurrences(contents), contents)
        End Function

        Private Shared Function ValueOf(item As Object, name As String) As Object
            Dim prop As System.Reflection.PropertyInfo = item.GetType().GetProperty(name)
            Return If(prop Is Nothing, Nothing, prop.GetValue(item))
        End Function

        Private Shared Iterator Function WithOccurrences(contents As IEnumerable(Of Object)) As IEnumerable(Of Object)
            Dim heads As New List(Of IEnumerator(Of Object))
            For Each item As Object In contents
                Dim series As IEnumerator(Of Object) = If(TypeOf item Is AppointmentItem, CType(item, AppointmentItem).Occurrences(), {item}.AsEnumerable()).GetEnumerator()
                If series.MoveNext() Then heads.Add(series)
            Next
            Do While heads.Count > 0
                Dim first As IEnumerator(Of Object) = heads.OrderBy(Function(h) If(TypeOf h.Current Is AppointmentItem, CType(h.Current, AppointmentItem).Start, Date.MinValue)).First()
                Yield first.Current
                If Not first.MoveNext() Then heads.Remove(first)
            Loop
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Sequence().GetEnumerator()
        End Function

        Public Function GetFirst() As Object
            _cursor = Sequence().GetEnumerator()
            Return GetNext()
        End Function

        Public Function GetNext() As Object
            If _cursor Is Nothing OrElse Not _cursor.MoveNext() Then Return Nothing
            Return _cursor.Current
        End Function

        ''' <summary>
        ''' Filters such as "[ReceivedTime] >= '12/1/2026'", clauses joined by "or"; dates are in
        ''' the current culture's short form, and '' stands for the unset date 1/1/4501.
        ''' </summary>
        Public Function Find(Filter As String) As Object
            Dim clauses As New List(Of Func(Of Object, Boolean))
            For Each clause As String In Regex.Split(Filter, "\s+or\s+", RegexOptions.IgnoreCase)
                clauses.Add(Condition(clause))
            Next
            _findCursor = Sequence().Where(Function(i) clauses.Any(Function(c) c(i))).GetEnumerator()
            Return FindNext()
        End Function

        Public Function FindNext() As Object
            If _findCursor Is Nothing OrElse Not _findCursor.MoveNext() Then Return Nothing
            Return _findCursor.Current
        End Function

        Private Shared Function Condition(clause As String) As Func(Of Object, Boolean)
            ' Only clauses of the form [Name] op 'value' joined by or are understood; and,
            ' unquoted values and DASL filters, which Outlook's Find takes, raise the parse error
            ' here.
            Dim m As Match = Regex.Match(clause, "^\s*\[(\w+)\]\s*(>=|<=|<>|=|>|<)\s*'([^']*)'\s*$")
            If Not m.Success Then Throw New COMException("Cannot parse condition. Error at """ & clause & """.")
            Dim name As String = m.Groups(1).Value, op As String = m.Groups(2).Value, value As String = m.Groups(3).Value
            Return Function(item As Object) As Boolean
                       Dim actual As Object = ValueOf(item, name)
                       If actual Is Nothing Then Return False
                       Dim wanted As Object
                       If TypeOf actual Is Date Then
                           wanted = If(value = "", OutlookItem.NoDate, Date.Parse(value, CultureInfo.CurrentCulture))
                       Else
                           wanted = Convert.ChangeType(value, actual.GetType(), CultureInfo.CurrentCulture)
                       End If
                       ' Strings compare by Comparer.Default, which respects case; Outlook's
                       ' filters match text regardless of case.
                       Dim order As Integer = Comparer.Default.Compare(actual, wanted)
                       Select Case op
                           Case ">=" : Return order >= 0
                           Case "<=" : Return order <= 0
                           Case ">" : Return order > 0
                           Case "<" : Return order < 0
                           Case "<>" : Return order <> 0
                           Case Else : Return order = 0
                       End Select
                   End Function
        End Function

        Friend Sub OnItemAdd(item As Object)
            RaiseEvent ItemAdd(item)
        End Sub

        Friend Sub OnItemChange(item As Object)
            RaiseEvent ItemChange(item)
        End Sub

        Friend Sub OnItemRemove()
            RaiseEvent ItemRemove()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Core
    Public Enum RibbonControlSize
        RibbonControlSizeRegular = 0
        RibbonControlSizeLarge = 1
    End Enum
End Namespace
