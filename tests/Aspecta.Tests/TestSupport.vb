Imports System.Diagnostics
Imports System.Drawing.Imaging
Imports System.Threading

' The GUI tests share the test host's registry and one display, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built Aspecta.exe as a user does, makes test images and drives Frame on its own
''' thread under the display.
''' </summary>
Friend Module TestSupport

    Friend Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "aspecta-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Runs Aspecta.exe under Mono with HOME pointed at Home; returns the exit code and output.
    ''' </summary>
    Friend Function RunAspecta(Home As String, ParamArray Args() As String) As (Code As Integer, Output As String)
        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Aspecta.exe")
        Dim Info As New ProcessStartInfo("mono", String.Join(" ", {Exe}.Concat(Args).Select(Function(A) """" & A & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Info.EnvironmentVariables("HOME") = Home
        Using Run As Process = Process.Start(Info)
            Dim Errors = Run.StandardError.ReadToEndAsync()
            Dim Output As String = Run.StandardOutput.ReadToEnd()
            Assert.True(Run.WaitForExit(60000), "Aspecta.exe did not finish")
            Return (Run.ExitCode, Output & Errors.Result)
        End Using
    End Function

    ''' <summary>
    ''' An 8-bit image that darkens from top to bottom, so a crop's position shows in its pixels.
    ''' </summary>
    Friend Function MakeImage(FilePath As String, Width As Integer, Height As Integer, Format As ImageFormat) As String
        Using Picture As New Bitmap(Width, Height)
            For Y As Integer = 0 To Height - 1
                Dim Shade As Integer = 255 - Y * 255 \ Height
                For X As Integer = 0 To Width - 1
                    Picture.SetPixel(X, Y, Color.FromArgb(Shade, Shade \ 2, 255 - Shade))
                Next
            Next
            Picture.Save(FilePath, Format)
        End Using
        Return FilePath
    End Function

    ''' <summary>
    ''' A 16-bit-per-channel PPM.
    ''' </summary>
    Friend Function MakeImage16(FilePath As String, Width As Integer, Height As Integer) As String
        Dim Header As Byte() = Text.Encoding.ASCII.GetBytes($"P6 {Width} {Height} 65535" & vbLf)
        Dim Pixels(Width * Height * 6 - 1) As Byte
        For I As Integer = 0 To Pixels.Length - 1
            Pixels(I) = CByte((I * 37) Mod 256)
        Next
        File.WriteAllBytes(FilePath, Header.Concat(Pixels).ToArray())
        Return FilePath
    End Function

    Friend Function ImageSize(FilePath As String) As Size
        Using Picture As Image = Image.FromFile(FilePath)
            Return Picture.Size
        End Using
    End Function

    ''' <summary>
    ''' Creates Frame with the arguments the program would hand it, shows it and runs Body on an
    ''' STA thread of its own. Any dialog that opens meanwhile is closed, as a user pressing OK,
    ''' but an Open file dialog, given ChosenFile, is answered with that file as a user types it.
    ''' Settings saved earlier are cleared first.
    ''' </summary>
    Friend Sub WithFrame(Args() As String, Body As Action(Of Frame), Optional ChosenFile As String = Nothing)
        Dim Failure As Exception = Nothing
        Dim Worker As New Thread(
            Sub()
                Try
                    Call New OrganizicaLib.SystemRegistry("Aspecta", "Organizica").DeleteApp()
                    NativeLibraries.BindMagickToItself()
                    Using Closer As New Windows.Forms.Timer With {.Interval = 200}, Shown As New Frame(New OrganizicaLib.CommandLineArgs(Args))
                        AddHandler Closer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(F) F IsNot Shown).ToList().ForEach(Sub(F) Answer(F, ChosenFile))
                        Closer.Start()
                        Shown.Show()
                        Application.DoEvents()
                        Body(Shown)
                        Shown.Close()
                    End Using
                Catch ex As Exception
                    Failure = ex
                End Try
            End Sub)
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        Worker.Join()
        If Failure IsNot Nothing Then Throw New Exception(Failure.ToString(), Failure)
    End Sub

    Private Sub Answer(Dialog As Form, ChosenFile As String)
        If ChosenFile Is Nothing OrElse Dialog.Text <> "Open" Then
            Dialog.Close()
            Return
        End If
        Dialog.Controls.OfType(Of ComboBox).First(Function(Box) Box.DropDownStyle = ComboBoxStyle.DropDown).Text = ChosenFile
        Dialog.Controls.OfType(Of Button).First(Function(Pressed) Pressed.Text = "Open").PerformClick()
    End Sub

End Module
