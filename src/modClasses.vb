' Holds the settings of a mail connection and of a task connection for a property grid. Each has
' the same shape as the note settings, plus a DaysBack period that starts at 15. In both classes,
' Changed is raised when Database, Enabled, an accepted DaysBack or a resolvable Folder value is
' set, while Name is stored without raising it. Each class nests its own pair of modal editors: a
' file dialog for the database path, and Outlook's folder picker. The picker returns an
' "EntryID|StoreID" string, which the Folder setter splits, resolves to a name through
' Globals.OutlookPoint, and keeps as FolderID and StoreID.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class MailProperties
    ''' <summary>
    ''' Raised by the Database, Enabled, DaysBack and Folder setters after they store a value, even
    ''' if the new value equals the old one. A rejected DaysBack value and any Name change raise
    ''' nothing.
    ''' </summary>
    Public Event Changed()

    Private _name As String
    <System.ComponentModel.Category("Mail settings")> _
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

    Private _enabled As Boolean
    Private _database As String
    Private _folderid As String
    Private _storeid As String
    Private _foldername As String
    ''' <summary>
    ''' A new instance starts with an active period of 15, and only the DaysBack setter changes it
    ''' afterwards.
    ''' </summary>
    Private _daysback As Double = 15

    <System.ComponentModel.Category("Mail settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Specify in which database you want to store the Outlook information.")> _
    <System.ComponentModel.Editor(GetType(FilteredFileNameEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(value As String)
            ' Any string is accepted here, including an empty one, and the file is not checked for
            ' existence.
            _database = value
            RaiseEvent Changed()
        End Set
    End Property

    <System.ComponentModel.Category("Mail settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Select the Outlook folder you would like to monitor.")> _
    <System.ComponentModel.Editor(GetType(FilteredFolderEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Folder() As String
        Get
            Return _foldername
        End Get
        Set(value As String)
            ' A lone "|" would split into two empty IDs, so it is skipped along with Nothing and
            ' empty. Example: for "00AB|00CD", the folder name is read from entry 00AB in store
            ' 00CD before either ID is kept.
            If value <> "" And value <> "|" Then
                Dim folderlist() As String = value.Split("|")
                ' The name is looked up before the IDs are stored. If Outlook cannot resolve them,
                ' this throws and leaves the connection as it was, with no Changed event.
                _foldername = Globals.OutlookPoint.Application.Session.GetFolderFromID(folderlist(0), If(folderlist.GetUpperBound(0) >= 1, folderlist(1), _storeid)).Name
                ' Both tests split value again and get the same parts as folderlist. A value
                ' without "|" replaces only the folder ID and keeps the store ID from an earlier
                ' selection.
                If folderlist.GetUpperBound(0) >= 0 Then _folderid = value.Split("|")(0)
                If folderlist.GetUpperBound(0) >= 1 Then _storeid = value.Split("|")(1)
                RaiseEvent Changed()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) keeps FolderName, FolderID and StoreID out of the grid. Only the Folder row
    ''' is visible, and it shows the same name.
    ''' </summary>
    <System.ComponentModel.Category("Mail settings")> _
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
    <System.ComponentModel.Category("Mail settings")> _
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
    <System.ComponentModel.Category("Mail settings")> _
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

    <System.ComponentModel.Category("Mail settings")> _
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

    ''' <summary>
    ''' Because the value is a Double, fractions such as 0.5 pass the check in the setter.
    ''' </summary>
    <System.ComponentModel.Category("Mail settings")> _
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
            ' The test is written as Not (value >= 0), so NaN is rejected as well, since every
            ' comparison with NaN is false. Zero passes. A value such as -1 shows the message and
            ' keeps the previous value without raising Changed.
            If Not (value >= 0) Then
                MsgBox("Incorrect value. Please enter a positive number.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
            Else
                _daysback = value
                RaiseEvent Changed()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute on Database refers to this editor. GetEditStyle returns Modal, so the
    ''' grid offers a button that calls EditValue.
    ''' </summary>
    Friend Class FilteredFileNameEditor
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Using ofd As OpenFileDialog = New OpenFileDialog
                ' The current path, if there is one, fills the file name box; Nothing leaves the
                ' box empty.
                If Not value Is Nothing Then ofd.FileName = value.ToString()
                ofd.Title = "Select your OutlookPoint Microsoft Access database"
                ofd.Filter = "Microsoft Access databases|*.mdb;*.mde;*.accdb|All Files|*.*"
                If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Return ofd.FileName
                Else
                    ' When the user cancels, the incoming value is returned unchanged through the
                    ' base editor.
                    Return MyBase.EditValue(context, provider, value)
                End If
            End Using
        End Function
    End Class

    Friend Class FilteredFolderEditor
        Inherits System.Drawing.Design.UITypeEditor

        Private f As Outlook.MAPIFolder

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' The folder picker is reached through Globals.OutlookPoint, so this editor works only
            ' after that property has been assigned.
            f = Globals.OutlookPoint.Application.Session.PickFolder()
            If Not f Is Nothing Then
                ' EntryID and StoreID are joined with "|", which is the separator the Folder
                ' setter splits on.
                Return f.EntryID & "|" & f.StoreID
            Else
                Return MyBase.EditValue(context, provider, value)
            End If
        End Function
    End Class
End Class

Public Class TaskProperties
    ''' <summary>
    ''' Works the same way as MailProperties.Changed. The Database, Enabled, accepted DaysBack and
    ''' resolved Folder setters raise it, and Name does not.
    ''' </summary>
    Public Event Changed()

    Private _name As String
    <System.ComponentModel.Category("Task settings")> _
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
            ' Name is stored without raising Changed, so listeners are not told when a connection
            ' is renamed.
            _name = value
        End Set
    End Property

    Private _enabled As Boolean
    Private _database As String
    Private _folderid As String
    Private _storeid As String
    Private _foldername As String
    ''' <summary>
    ''' Starts at 15, as in the mail settings, and changes only through the DaysBack setter.
    ''' </summary>
    Private _daysback As Double = 15

    <System.ComponentModel.Category("Task settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Specify in which database you want to store the Outlook information.")> _
    <System.ComponentModel.Editor(GetType(FilteredFileNameEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Database() As String
        Get
            Return _database
        End Get
        Set(value As String)
            ' Changed is raised on every assignment; the path is neither validated nor normalised.
            _database = value
            RaiseEvent Changed()
        End Set
    End Property

    <System.ComponentModel.Category("Task settings")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.ReadOnly(False)> _
    <System.ComponentModel.Bindable(False)> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.DesignOnly(False)> _
    <System.ComponentModel.Description("Select the Outlook folder you would like to monitor.")> _
    <System.ComponentModel.Editor(GetType(FilteredFolderEditor), GetType(Drawing.Design.UITypeEditor))> _
    Public Property Folder() As String
        Get
            Return _foldername
        End Get
        Set(value As String)
            ' For "11|22", the name is read from folder 11 in store 22. For "11" alone, the store
            ' ID remembered from the previous selection is used instead.
            If value <> "" And value <> "|" Then
                Dim folderlist() As String = value.Split("|")
                ' The name is looked up before the IDs are stored. If Outlook cannot resolve them,
                ' this throws and leaves the connection as it was, with no Changed event.
                _foldername = Globals.OutlookPoint.Application.Session.GetFolderFromID(folderlist(0), If(folderlist.GetUpperBound(0) >= 1, folderlist(1), _storeid)).Name
                ' Each Split gives the same parts as folderlist, so the stored IDs match the ones
                ' just resolved.
                If folderlist.GetUpperBound(0) >= 0 Then _folderid = value.Split("|")(0)
                If folderlist.GetUpperBound(0) >= 1 Then _storeid = value.Split("|")(1)
                RaiseEvent Changed()
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Task settings")> _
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
    <System.ComponentModel.Category("Task settings")> _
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
    <System.ComponentModel.Category("Task settings")> _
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

    <System.ComponentModel.Category("Task settings")> _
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
            ' Changed is raised on every assignment, including setting the same value again.
            RaiseEvent Changed()
        End Set
    End Property

    <System.ComponentModel.Category("Task settings")> _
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
            ' Negatives and NaN are rejected. Zero and any positive value, fractions included, are
            ' kept and announced through Changed.
            If Not (value >= 0) Then
                ' The message box blocks until it is dismissed, and then the setter returns with
                ' the old value intact.
                MsgBox("Incorrect value. Please enter a positive number.", MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
            Else
                _daysback = value
                RaiseEvent Changed()
            End If
        End Set
    End Property

    Friend Class FilteredFileNameEditor
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Using ofd As OpenFileDialog = New OpenFileDialog
                ' The current path, if there is one, fills the dialog. The filter lists database
                ' file extensions first and then an all-files choice.
                If Not value Is Nothing Then ofd.FileName = value.ToString()
                ofd.Title = "Select your OutlookPoint Microsoft Access database"
                ofd.Filter = "Microsoft Access databases|*.mdb;*.mde;*.accdb|All Files|*.*"
                If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Return ofd.FileName
                Else
                    ' When the user cancels, the base editor returns the incoming value unchanged.
                    Return MyBase.EditValue(context, provider, value)
                End If
            End Using
        End Function
    End Class

    Friend Class FilteredFolderEditor
        Inherits System.Drawing.Design.UITypeEditor

        Private f As Outlook.MAPIFolder

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' When the user cancels the picker, it returns Nothing, which leads to the base editor
            ' and the incoming value.
            f = Globals.OutlookPoint.Application.Session.PickFolder()
            If Not f Is Nothing Then
                ' The Folder setter of this class parses the returned "EntryID|StoreID" pair.
                Return f.EntryID & "|" & f.StoreID
            Else
                Return MyBase.EditValue(context, provider, value)
            End If
        End Function
    End Class
End Class
