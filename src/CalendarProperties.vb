''' <summary>
''' Settings for one monitored calendar folder, with the rules of MailProperties and a DaysForward
''' period beside DaysBack. The Editor attributes use the editors nested in MailProperties.
''' </summary>
Public Class CalendarProperties
    ''' <summary>
    ''' Raised after Database, Folder, Enabled, DaysBack or DaysForward stores a value. It carries
    ''' no arguments, so a handler must read the properties it needs. A refused days value, a
    ''' skipped folder value and any Name change raise nothing.
    ''' </summary>
    Public Event Changed()

    Private _name As String
    ''' <summary>
    ''' Name is the only setter that raises no Changed, so a rename on its own reaches no Changed
    ''' handler.
    ''' </summary>
    <System.ComponentModel.Category("Calendar settings")> _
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
    ''' Enabled starts False, so a new connection is off until it is switched on.
    ''' </summary>
    Private _enabled As Boolean
    Private _database As String
    ''' <summary>
    ''' _folderid and _storeid are written only by the Folder setter and stay Nothing until a folder
    ''' value is accepted. _foldername is the name Outlook returns for them.
    ''' </summary>
    Private _folderid As String
    Private _storeid As String
    Private _foldername As String
    ''' <summary>
    ''' A new connection looks back 15 days until DaysBack is set.
    ''' </summary>
    Private _daysback As Double = 15
    ''' <summary>
    ''' A new connection looks 15 days ahead until DaysForward is set.
    ''' </summary>
    Private _daysforward As Double = 15

    ''' <summary>
    ''' The setter stores any string, an empty one included, and checks nothing.
    ''' </summary>
    <System.ComponentModel.Category("Calendar settings")> _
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
    ''' The getter returns the folder's display name, but the setter takes "folderID|storeID", so a
    ''' value that is read back cannot be written back. For "A|B", Outlook is asked for folder A in
    ''' store B, and then A and B become FolderID and StoreID. For "A" alone, the lookup uses the
    ''' store kept from before. Parts after the second are ignored.
    ''' </summary>
    <System.ComponentModel.Category("Calendar settings")> _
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
            ' VB compares Nothing as equal to "", so Nothing is skipped along with "" and "|". A
            ' skipped value changes nothing and raises no event. "A|" is not skipped and passes an
            ' empty store ID.
            If value <> "" And value <> "|" Then
                Dim folderlist() As String = value.Split("|")
                ' The name is looked up before the IDs are stored. If Outlook cannot resolve them,
                ' this throws and leaves the connection as it was, with no Changed event.
                _foldername = Globals.OutlookPoint.Application.Session.GetFolderFromID(folderlist(0), If(folderlist.GetUpperBound(0) >= 1, folderlist(1), _storeid)).Name
                ' Split always yields at least one element, so the first part is always stored.
                If folderlist.GetUpperBound(0) >= 0 Then _folderid = value.Split("|")(0)
                ' With no second part, the earlier store ID is kept, which is the store the lookup
                ' above used.
                If folderlist.GetUpperBound(0) >= 1 Then _storeid = value.Split("|")(1)
                RaiseEvent Changed()
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Calendar settings")> _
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
    ''' Hidden from the grid. It returns the entry ID kept by the Folder setter, not a name.
    ''' </summary>
    <System.ComponentModel.Category("Calendar settings")> _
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
    <System.ComponentModel.Category("Calendar settings")> _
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

    <System.ComponentModel.Category("Calendar settings")> _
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

    <System.ComponentModel.Category("Calendar settings")> _
    <System.ComponentModel.DisplayName("Days back")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Specify what the active period is that you want to monitor for processing.")> _
    Public Property DaysBack() As Double
        Get
            Return _daysback
        End Get
        Set(value As Double)
            ' Not (value >= 0) rejects negatives and also NaN, because every comparison with NaN
            ' is False. Zero and fractions such as 0.5 pass. A refused value keeps the old one:
            ' after -1, the value stays 15, and no Changed is raised.
            If Not (value >= 0) Then
                ' No exception is thrown, so the caller learns of the refusal only through this
                ' modal box.
                MsgBox("Incorrect value. Please enter a positive number.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
            Else
                _daysback = value
                RaiseEvent Changed()
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Calendar settings")> _
    <System.ComponentModel.DisplayName("Days forward")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Specify how far ahead of today the active period reaches.")> _
    Public Property DaysForward() As Double
        Get
            Return _daysforward
        End Get
        Set(value As Double)
            ' The same rule as DaysBack.
            If Not (value >= 0) Then
                ' A refused value such as -2 keeps the previous DaysForward, and no Changed is
                ' raised.
                MsgBox("Incorrect value. Please enter a positive number.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
            Else
                _daysforward = value
                RaiseEvent Changed()
            End If
        End Set
    End Property
End Class
