''' <summary>
''' Lists the folder connections under five top nodes, in the order of modVars.ItemTypes, which
''' ClickSettings fills by index. The grid edits the selected connection's properties object, kept
''' in the node's Tag.
''' </summary>
Public Class frmSettings

    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        PropertyGrid1.SelectedObject = e.Node.Tag
    End Sub

    Private Sub PropertyGrid1_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PropertyGrid1.PropertyValueChanged
        TreeView1.SelectedNode.Text = PropertyGrid1.SelectedObject.Name
    End Sub

    ''' <summary>
    ''' Adds a connection of the selected top node's type, on the default database.
    ''' </summary>
    Private Sub ButtonAdd_Click(sender As Object, e As EventArgs) Handles ButtonAdd.Click
        Dim page As TreeNode = TreeView1.SelectedNode
        If page Is Nothing Then Exit Sub
        If page.Parent IsNot Nothing Then page = page.Parent
        Dim connection As Object
        Select Case CType(page.Index, ItemTypes)
            Case ItemTypes.Mail : connection = New MailProperties
            Case ItemTypes.Calendar : connection = New CalendarProperties
            Case ItemTypes.Contacts : connection = New ContactProperties
            Case ItemTypes.Tasks : connection = New TaskProperties
            Case Else : connection = New NoteProperties
        End Select
        connection.Name = "New connection"
        connection.Database = modVars.DefaultDatabase
        Dim node As New TreeNode(connection.Name) With {.Tag = connection}
        page.Nodes.Add(node)
        TreeView1.SelectedNode = node
    End Sub

    Private Sub ButtonRemove_Click(sender As Object, e As EventArgs) Handles ButtonRemove.Click
        If TreeView1.SelectedNode IsNot Nothing AndAlso TreeView1.SelectedNode.Parent IsNot Nothing Then TreeView1.SelectedNode.Remove()
    End Sub
End Class
