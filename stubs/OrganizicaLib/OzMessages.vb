' Working replacement for the maker's OrganizicaLib, which can't be had: message and About boxes.

Public NotInheritable Class OzMessages

    ''' <summary>
    ''' A modal message box; returns the button pressed.
    ''' </summary>
    Public Shared Function MsgBox(Text As String, Title As String, Buttons As MessageBoxButtons, Icon As MessageBoxIcon) As DialogResult
        Return MessageBox.Show(Text, Title, Buttons, Icon)
    End Function

    ''' <summary>
    ''' A modal About dialog over Owner, with the logo when LogoPath names a file that exists. An
    ''' OK button closes it.
    ''' </summary>
    Public Shared Sub AboutBox(Owner As IWin32Window, AppName As String, Credits As String, Author As String,
                               Licensing As String, LogoPath As String, Extra As Object)
        Using Box As New Form With {.Text = "About " & AppName, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                    .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False,
                                    .MinimizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(420, 200)}
            Dim TextLeft As Integer = 12
            If Not String.IsNullOrEmpty(LogoPath) AndAlso IO.File.Exists(LogoPath) Then
                Box.Controls.Add(New PictureBox With {.Image = Image.FromFile(LogoPath), .SizeMode = PictureBoxSizeMode.Zoom,
                                                      .Bounds = New Rectangle(12, 12, 128, 128)})
                TextLeft = 152
            End If
            Box.Controls.Add(New Label With {.Text = String.Join(vbCrLf, {Credits, Author, "", Licensing}),
                                             .Bounds = New Rectangle(TextLeft, 12, Box.ClientSize.Width - TextLeft - 12, 140)})
            Dim OkButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK,
                                             .Bounds = New Rectangle(Box.ClientSize.Width - 92, 160, 80, 28)}
            Box.Controls.Add(OkButton)
            Box.AcceptButton = OkButton
            Box.ShowDialog(Owner)
        End Using
    End Sub

End Class
