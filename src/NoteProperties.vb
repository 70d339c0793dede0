' Holds the settings of one note connection for editing in a property grid: a name, an enabled
' flag, a database file path and the Outlook folder to monitor. Setting Database or Enabled, or a
' Folder value that resolves, raises Changed so that a listener can react; setting Name does not.
' The nested editors give the grid modal pickers. One is a file dialog for the database, and the
' other is Outlook's folder picker, which returns an "EntryID|StoreID" string. The Folder setter
' turns that string into a display name through Globals.OutlookPoint, so Globals.OutlookPoint must
' be assigned before a folder is chosen.
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class NoteProperties
    ''' <summary>
    ''' Raised after a change to Database or Enabled, or after a Folder value resolves. An ignored
    ''' or failing Folder value raises nothing, and neither does any change to Name.
    ''' </summary>
    Public Event Changed()

    Private _name As String
    <System.ComponentModel.Category("Note settings")> _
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
    ''' <summary>
    ''' _folderid and _storeid keep the raw Outlook IDs from the last accepted Folder value, and
    ''' _foldername keeps the resolved display name that the grid shows.
    ''' </summary>
    Private _folderid As String
    Private _storeid As String
    Private _foldername As String

    <System.ComponentModel.Category("Note settings")> _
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
            ' Changed is raised on every assignment, even when the same path is assigned again,
            ' and the path is not checked in any way.
            _database = value
            RaiseEvent Changed()
        End Set
    End Property

    <System.ComponentModel.Category("Note settings")> _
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
            ' In VB, Nothing compares equal to "", so Nothing, an empty string and a lone "|" all
            ' leave every field unchanged. For "AB|CD", the name is read from entry AB in store
            ' CD. A value without "|" falls back to the store ID already held.
            If value <> "" And value <> "|" Then
                Dim folderlist() As String = value.Split("|")
                ' The name is looked up before the IDs are stored. If Outlook cannot resolve them,
                ' this throws and leaves the connection as it was, with no Changed event.
                _foldername = Globals.OutlookPoint.Application.Session.GetFolderFromID(folderlist(0), If(folderlist.GetUpperBound(0) >= 1, folderlist(1), _storeid)).Name
                ' Splitting a non-empty string yields at least one part, so the first test always
                ' holds. Parts after the second are ignored; for example, "AB|CD|EF" stores AB and
                ' CD.
                If folderlist.GetUpperBound(0) >= 0 Then _folderid = value.Split("|")(0)
                If folderlist.GetUpperBound(0) >= 1 Then _storeid = value.Split("|")(1)
                RaiseEvent Changed()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides this row from the grid, so it and the two ID properties below are
    ''' read only by code.
    ''' </summary>
    <System.ComponentModel.Category("Note settings")> _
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
    <System.ComponentModel.Category("Note settings")> _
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
    <System.ComponentModel.Category("Note settings")> _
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

    <System.ComponentModel.Category("Note settings")> _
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
    ''' Because GetEditStyle returns Modal, the grid shows a button that calls EditValue. The dialog
    ''' opens with the current path filled in, and Using disposes it afterwards.
    ''' </summary>
    Friend Class FilteredFileNameEditor
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Using ofd As OpenFileDialog = New OpenFileDialog
                If Not value Is Nothing Then ofd.FileName = value.ToString()
                ofd.Title = "Select your OutlookPoint Microsoft Access database"
                ofd.Filter = "Microsoft Access databases|*.mdb;*.mde;*.accdb|All Files|*.*"
                If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Return ofd.FileName
                Else
                    ' When the dialog is cancelled, the base UITypeEditor returns the incoming
                    ' value, so the path stays as it was.
                    Return MyBase.EditValue(context, provider, value)
                End If
            End Using
        End Function
    End Class

    Friend Class FilteredFolderEditor
        Inherits System.Drawing.Design.UITypeEditor

        ''' <summary>
        ''' Holds the last picked folder; EditValue overwrites it on every call.
        ''' </summary>
        Private f As Outlook.MAPIFolder

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' PickFolder shows Outlook's folder dialog and returns Nothing when the user cancels.
            f = Globals.OutlookPoint.Application.Session.PickFolder()
            If Not f Is Nothing Then
                ' The Folder setter splits this "EntryID|StoreID" pair and resolves it to a folder
                ' name.
                Return f.EntryID & "|" & f.StoreID
            Else
                Return MyBase.EditValue(context, provider, value)
            End If
        End Function
    End Class
End Class
