' A stand-in for the licensing part of the add-in maker's own library. It stands for a licence
' server that always refuses: IsLicensed and IsDemo are always False, and nothing turns them on.
Namespace PresentationPoint.Library
    Public Class Licensing
        Private ReadOnly _App As Application
        Private _Password As String

        Friend Sub New(app As Application)
            _App = app
        End Sub

        ''' <summary>
        ''' Kept as given. The refusing server does not look at it.
        ''' </summary>
        Public WriteOnly Property Password As String
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property
        Public Property ProductCode As String = ""
        Public Property ProductName As String = ""
        Public Property ProductVersion As String = ""
        Public Property Language As String = ""

        ''' <summary>
        ''' Always False: the licence server refuses every request.
        ''' </summary>
        Public ReadOnly Property IsLicensed As Boolean
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Always False: the licence server grants no demo period either.
        ''' </summary>
        Public ReadOnly Property IsDemo As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Shows a modal About box centred on the rectangle Left, Top, Width, Height, with the names,
        ''' image, flags and copyright given, this product's code and version, the given language and
        ''' the licence state. The flags are only listed; there are no such buttons here.
        ''' </summary>
        Public Sub ShowAbout(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Language As String, ByVal ProductName As String, ByVal ProductLongName As String, ByVal AboutImage As Image, ByVal DisableOrderButton As Boolean, ByVal DisableActivateButton As Boolean, ByVal DisableUnlockButton As Boolean, ByVal DisableDeactivateButton As Boolean, ByVal Copyright As String)
            _App.Logging.LogMessageToFile("About " & ProductCode & " " & Language & " " & ProductVersion)

            Dim state As String = If(IsLicensed, "Licensed", If(IsDemo, "Demo", "Not licensed"))

            Using frm As New Form, lbl As New Label, btn As New Button, pic As New PictureBox
                frm.Text = "About " & ProductName
                frm.FormBorderStyle = FormBorderStyle.FixedDialog
                frm.MaximizeBox = False
                frm.MinimizeBox = False
                frm.ShowInTaskbar = False
                frm.ClientSize = New Size(420, 260)
                frm.StartPosition = FormStartPosition.Manual
                frm.Location = New Point(Left + (Width - frm.Width) \ 2, Top + (Height - frm.Height) \ 2)

                Dim x As Integer = 12
                If AboutImage IsNot Nothing Then
                    pic.Image = AboutImage
                    pic.SizeMode = PictureBoxSizeMode.Zoom
                    pic.SetBounds(12, 12, 64, 64)
                    frm.Controls.Add(pic)
                    x = 88
                End If

                lbl.SetBounds(x, 12, frm.ClientSize.Width - x - 12, 200)
                lbl.Text = ProductName & vbCrLf &
                    ProductLongName & vbCrLf &
                    "Product code: " & ProductCode & vbCrLf &
                    "Version: " & ProductVersion & vbCrLf &
                    "Language: " & Language & vbCrLf &
                    "Licence: " & state & vbCrLf &
                    "Order button disabled: " & DisableOrderButton & vbCrLf &
                    "Activate button disabled: " & DisableActivateButton & vbCrLf &
                    "Unlock button disabled: " & DisableUnlockButton & vbCrLf &
                    "Deactivate button disabled: " & DisableDeactivateButton & vbCrLf &
                    vbCrLf & Copyright
                frm.Controls.Add(lbl)

                btn.Text = "OK"
                btn.DialogResult = DialogResult.OK
                btn.SetBounds(frm.ClientSize.Width - 87, frm.ClientSize.Height - 35, 75, 23)
                frm.Controls.Add(btn)
                frm.AcceptButton = btn
                frm.CancelButton = btn

                frm.ShowDialog()
            End Using
        End Sub
    End Class
End Namespace
