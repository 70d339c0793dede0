''' <summary>
''' Lists the activity lines. The user closing it only hides it, so the Activity button can show it
''' again; Close, as at shutdown, closes it.
''' </summary>
Public Class frmActivity
    Private _closing As Boolean

    ''' <summary>
    ''' Appends one line from any thread. Once the window has a handle, the line is handed to the
    ''' window's own thread.
    ''' </summary>
    Public Sub Add(s As String)
        If IsDisposed Then Exit Sub
        If IsHandleCreated AndAlso InvokeRequired Then
            BeginInvoke(New Action(Of String)(AddressOf Add), s)
        Else
            ListActivity.Items.Add(Now.ToString & "  " & s)
            ListActivity.TopIndex = ListActivity.Items.Count - 1
        End If
    End Sub

    Public Shadows Sub Close()
        _closing = True
        MyBase.Close()
    End Sub

    Private Sub frmActivity_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _closing AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub
End Class
