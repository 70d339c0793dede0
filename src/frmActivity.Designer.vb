<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActivity
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListActivity = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'ListActivity
        '
        Me.ListActivity.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListActivity.HorizontalScrollbar = True
        Me.ListActivity.IntegralHeight = False
        Me.ListActivity.Name = "ListActivity"
        Me.ListActivity.TabIndex = 0
        '
        'frmActivity
        '
        Me.ClientSize = New System.Drawing.Size(640, 360)
        Me.Controls.Add(Me.ListActivity)
        Me.Name = "frmActivity"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Activity"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ListActivity As System.Windows.Forms.ListBox
End Class
