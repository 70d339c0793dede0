''' <summary>
''' Settings for one monitored contact folder. Like NoteProperties it has no DaysBack period, and it
''' keeps the other rules of MailProperties, whose nested editors the Editor attributes use.
''' </summary>
Public Class ContactProperties
    ''' <summary>
    ''' Raised after Database, Folder or Enabled stores a value. A skipped folder value and a Name
    ''' change raise nothing, and handlers get no arguments.
    ''' </summary>
    Public Event Changed()

    Private _name As String
    ''' <summary>
    ''' Unlike the other editable properties, Name raises no Changed when set.
    ''' </summary>
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Enter the name of the connection.")> _
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' A new contact connection starts disabled, because a Boolean field defaults to False.
    ''' </summary>
    Private _enabled As Boolean
    Private _database As String
    ''' <summary>
    ''' Only the Folder setter writes these two IDs. They are Nothing until the first accepted
    ''' folder value.
    ''' </summary>
    Private _folderid As String
    Private _storeid As String
    Private _foldername As String

    ''' <summary>
    ''' Any string is stored, even an empty one, and Changed follows at once.
    ''' </summary>
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Specify in which database you want to store the Outlook information.")> _
    <System.ComponentModel.Editor(GetType(MailProperties.FilteredFileNameEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(value As String)
            _database = value
            RaiseEvent Changed()
        End Set
    End Property

    ''' <summary>
    ''' Reads return the display name, while writes expect "folderID|storeID". With "F|S", folder F
    ''' is looked up in store S and both IDs are replaced. With "F" alone, the store from the
    ''' previous value is used and kept.
    ''' </summary>
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Select the Outlook folder you would like to monitor.")> _
    <System.ComponentModel.Editor(GetType(MailProperties.FilteredFolderEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Folder() As String
        Get
            Return _foldername
        End Get
        Set(value As String)
            ' "", Nothing and "|" are ignored with no event. "F|" still goes through, with an
            ' empty store ID.
            If value <> "" And value <> "|" Then
                Dim folderlist() As String = value.Split("|")
                ' The name is looked up before the IDs are stored. If Outlook cannot resolve them,
                ' this throws and leaves the connection as it was, with no Changed event.
                _foldername = Globals.OutlookPoint.Application.Session.GetFolderFromID(folderlist(0), If(folderlist.GetUpperBound(0) >= 1, folderlist(1), _storeid)).Name
                ' This always runs, since Split returns at least one element.
                If folderlist.GetUpperBound(0) >= 0 Then _folderid = value.Split("|")(0)
                ' The store ID changes only when the value has a second part.
                If folderlist.GetUpperBound(0) >= 1 Then _storeid = value.Split("|")(1)
                RaiseEvent Changed()
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Name of the folder you are monitoring.")> _
    Public ReadOnly Property FolderName() As String
        Get
            Return _foldername
        End Get
    End Property
    ''' <summary>
    ''' Hidden from the grid. It returns the entry ID, not a name.
    ''' </summary>
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Name of the folder you are monitoring.")> _
    Public ReadOnly Property FolderID() As String
        Get
            Return _folderid
        End Get
    End Property
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Name of the folder you are monitoring.")> _
    Public ReadOnly Property StoreID() As String
        Get
            Return _storeid
        End Get
    End Property

    ''' <summary>
    ''' Enabled is stored and announced with no other check.
    ''' </summary>
    <System.ComponentModel.Category("Contact settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Enable or disable this connection for processing.")> _
    Public Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            _enabled = value
            RaiseEvent Changed()
        End Set
    End Property
End Class
