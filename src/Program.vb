' Decides at startup whether to reset saved settings, print usage, open the window or convert
' images from the command line, and does the conversions with ImageMagick. Main checks the parsed
' arguments in a fixed order, and the first match returns. Batch runs and explicit single-file
' runs both go through RunSingleFile. RunSingleFile takes each setting from the command line
' first, then from the registry through RegVal, then from a built-in default. It loads the image,
' applies grayscale, hue, saturation, resize or crop and bit depth in that order, then writes the
' result and returns 0, 1 or 2, which Main stores as the process exit code.
Imports System.IO
Imports ImageMagick
Imports OrganizicaLib
Module Program

    ''' <summary>
    ''' STAThread is needed because this method can open Windows Forms windows and message boxes,
    ''' which need a single-threaded apartment.
    ''' </summary>
    <STAThread()> Public Sub Main()

        NativeLibraries.BindMagickToItself()
        Dim cmd As New CommandLineArgs

        ' -Reset: clear all saved settings
        If cmd.BoolValue("Reset", False) Then
            Dim resetReg As New SystemRegistry("Aspecta", "Organizica")
            resetReg.DeleteApp()
            Console.WriteLine("Aspecta settings have been reset.")
            Return
        End If

        ' -Help or -? : show usage
        If cmd.BoolValue("Help", False) OrElse cmd.Has("?") Then
            ShowHelp()
            Return
        End If

        ' No arguments: launch GUI
        If cmd.IsEmpty Then
            ' SetCompatibleTextRenderingDefault must run before any window is created, so each GUI
            ' path calls it right before its first Frame or MessageBox.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New Frame)
            Return
        End If

        ' Single file argument (no -Display): launch GUI with file
        If cmd.InputFileCount = 1 AndAlso Not cmd.Has("Display") Then
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New Frame(cmd))
            Return
        End If

        ' Multiple files: check registry for saved settings
        Dim reg As SystemRegistry
        If cmd.InputFileCount > 1 Then
            reg = New SystemRegistry("Aspecta", "Organizica")

            ' If conversion format is configured, use saved settings
            If reg.Value("Format") <> "" Then
                Dim ExitCode As Integer = 0
                ' A failure (1) wins over a capped bit depth (2), which wins over success. A
                ' missing file, or one the batch would write over, sets it straight to 1. For
                ' example, results 0, 2 and 0 give 2, and results 1 and 2 give 1.
                For Each InputPath In cmd.InputFiles
                    ' The skip only applies when no -Output is given, because only then is the
                    ' output path built from the input's name. For example, with format ".JPG",
                    ' the input "a.jpg" compares as "jpg" against "jpg" and is skipped.
                    If File.Exists(InputPath) AndAlso cmd.OutputFile Is Nothing AndAlso
                       Path.GetExtension(InputPath).TrimStart("."c).ToLower() = cmd.Value("Format", RegVal(reg, "Format", "jpg")).TrimStart("."c).ToLower() Then
                        ' As in the window, a batch never writes over its own input files.
                        Console.WriteLine($"Skipped, the output would overwrite the original: {InputPath}")
                        ExitCode = 1
                    ElseIf File.Exists(InputPath) Then
                        ' RunSingleFile checks that the file exists again and returns 1 if it has
                        ' vanished since the test above.
                        Dim result As Integer = RunSingleFile(InputPath, cmd, reg)
                        If result = 1 OrElse ExitCode = 0 Then ExitCode = result
                    Else
                        Console.WriteLine($"File not found: {InputPath}")
                        ExitCode = 1
                    End If
                Next
                Environment.ExitCode = ExitCode
                Return
            Else
                ' No settings saved: launch GUI to let user configure
                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)
                Dim msg As String = String.Format("You dropped {0} files, but conversion settings haven't been configured yet.",
                                                  cmd.InputFileCount) &
                                    vbCrLf & vbCrLf & "Click OK to set them up now, or Cancel to abort."

                ' If the user picks Cancel, Main returns without opening a window, so the exit
                ' code keeps its default of 0.
                Dim result As DialogResult = MessageBox.Show(msg,
                                                             "Aspecta",
                                                             MessageBoxButtons.OKCancel,
                                                             MessageBoxIcon.Information)
                If result = DialogResult.OK Then
                    Application.Run(New Frame(cmd))
                End If
                Return
            End If
        End If

        ' Single explicit file argument: run with saved settings from registry
        If cmd.InputFile IsNot Nothing Then
            reg = New SystemRegistry("Aspecta", "Organizica")
            Environment.ExitCode = RunSingleFile(cmd.InputFile, cmd, reg)
            Return
        End If

        ' No recognizable args
        ShowHelp()

    End Sub

    ''' <summary>
    ''' Returns 0 on success, 2 when the requested bit depth exceeded the source and was lowered,
    ''' and 1 when the file is missing or any load, processing or write step throws. Width and
    ''' Height are read only from the command line, never from the registry.
    ''' </summary>
    Private Function RunSingleFile(InputPath As String, Args As CommandLineArgs, Reg As SystemRegistry) As Integer
        Dim depthCapped As Boolean = False

        If Not File.Exists(InputPath) Then
            Console.WriteLine($"File not found: {InputPath}")
            Return 1
        End If

        ' Resolve settings with registry fallback
        Dim fmt As String = Args.Value("Format", RegVal(Reg, "Format", "jpg"))
        Dim outputPath As String = Args.OutputFile
        ' Without -Output, the result goes beside the input with the format as its extension. For
        ' example, "pics\a.png" with format ".webp" gives "pics\a.webp", since the leading dot is
        ' trimmed.
        If outputPath Is Nothing Then
            outputPath = Path.Combine(Path.GetDirectoryName(InputPath),
                                       $"{Path.GetFileNameWithoutExtension(InputPath)}.{fmt.TrimStart("."c)}")
        End If

        Try
            ' Using disposes the image's native memory even when a later step throws into the
            ' Catch below.
            Using image As New MagickImage(InputPath)

                Console.WriteLine($"Loaded: {Path.GetFileName(InputPath)} " +
                                  $"({image.Width}x{image.Height})")

                ' Quality
                Dim quality As Integer = Args.IntValue("Quality",
                    CInt(Val(RegVal(Reg, "Quality", "85"))))
                image.Quality = CUInt(quality)

                ' Grayscale
                If Args.BoolValue("Grayscale",
                        RegVal(Reg, "Grayscale", "False").ToLower = "true") Then
                    image.Grayscale()
                    Console.WriteLine("  Applied grayscale")
                End If

                ' Hue
                Dim hue As Integer = Args.IntValue("Hue",
                    CInt(Val(RegVal(Reg, "Hue", "0"))))
                ' Modulate treats 100 percent as unchanged and spans -180..180 with 0..200
                ' percent, as the window's slider does, so a hue of 90 becomes 150 percent.
                If hue <> 0 Then
                    image.Modulate(New Percentage(100), New Percentage(100),
                                   New Percentage(100 + hue / 1.8))
                    Console.WriteLine($"  Applied hue shift: {hue}")
                End If

                ' Saturation
                Dim saturation As Integer = Args.IntValue("Saturation",
                    CInt(Val(RegVal(Reg, "Saturation", "0"))))
                ' The same scale: a saturation of -180 gives 0 percent, which removes all colour.
                If saturation <> 0 Then
                    image.Modulate(New Percentage(100), New Percentage(100 + saturation / 1.8),
                                   New Percentage(100))
                    Console.WriteLine($"  Applied saturation: {saturation}")
                End If

                ' Resize/Crop
                Dim targetWidth As Integer = Args.IntValue("Width", 0)
                Dim targetHeight As Integer = Args.IntValue("Height", 0)
                ' "Free ratio" and "Current Aspect" mean no forced ratio, so any -Width and
                ' -Height are used as given.
                Dim aspect As String = Args.Value("Aspect", RegVal(Reg, "AspectRatio", ""))
                Dim mode As String = Args.Value("Mode", RegVal(Reg, "Mode", "Fit"))

                If aspect <> "" AndAlso aspect <> "Free ratio" AndAlso
                   aspect <> "Current Aspect" Then
                    ' A value that is not two integers around one colon, such as "16x9", is
                    ' ignored, and the Width and Height arguments stay in force. A valid ratio
                    ' replaces them.
                    Dim parts As String() = aspect.Split(":"c)
                    Dim aspectX, aspectY As Integer
                    If parts.Length = 2 AndAlso
                       Integer.TryParse(parts(0), aspectX) AndAlso
                       Integer.TryParse(parts(1), aspectY) Then
                        ' Resolve aspect ratio into concrete width/height.
                        ' Constrain to the source image's longer matching
                        ' dimension so height is used when it's the bound.
                        Dim sourceRatio As Double = image.Width / image.Height
                        Dim targetRatio As Double = aspectX / aspectY
                        ' Example: a 4000x3000 source (about 1.33) with 16:9 (about 1.78) keeps
                        ' width 4000 and gets height CInt(4000 / 1.78) = 2250. The same source
                        ' with 1:1 is wider than the target, so height 3000 gives width 3000.
                        If sourceRatio > targetRatio Then
                            ' Source is wider than target: fit by height
                            targetHeight = image.Height
                            targetWidth = CInt(targetHeight * targetRatio)
                        Else
                            ' Source is taller than or equal to target: fit by width
                            targetWidth = image.Width
                            targetHeight = CInt(targetWidth / targetRatio)
                        End If
                    End If
                End If

                If targetWidth > 0 AndAlso targetHeight > 0 Then
                    ' Any mode other than "fill", in any letter case, falls through to Fit.
                    If mode.ToLower = "fill" Then
                        ' Resize to cover the target area, then crop the excess.
                        Dim fillGeo As New MagickGeometry(CUInt(targetWidth), CUInt(targetHeight)) With {
                            .IgnoreAspectRatio = False,
                            .FillArea = True
                        }
                        image.Resize(fillGeo)
                        ' FillArea leaves one side at least as large as the target, so the centred
                        ' crop trims only the overflow. For example, 4000x2250 filled to 1000x1000
                        ' becomes about 1778x1000 and then loses about 389 columns on each side.
                        image.Crop(CUInt(targetWidth), CUInt(targetHeight), Gravity.Center)
                        ' ResetPage clears the page offset that Crop leaves on the image, so
                        ' formats that store a canvas offset do not write one.
                        image.ResetPage()
                    Else
                        ' Fit: shrink to fit within the bounds only when larger, no pixels lost.
                        Dim fitGeo As New MagickGeometry(CUInt(targetWidth), CUInt(targetHeight)) With {
                            .IgnoreAspectRatio = False,
                            .Greater = True
                        }
                        ' Greater makes the resize happen only when the image exceeds the bounds,
                        ' so smaller images keep their size.
                        image.Resize(fitGeo)
                    End If
                    Console.WriteLine($"  Resized to {image.Width}x{image.Height} ({mode})")
                ElseIf targetWidth > 0 Then
                    ' With only a width, the height is scaled by the same factor. For example,
                    ' 4000x3000 with Width=1000 gives ratio 0.25 and 1000x750.
                    Dim ratio As Double = targetWidth / image.Width
                    image.Resize(CUInt(targetWidth), CUInt(image.Height * ratio))
                    Console.WriteLine($"  Resized to {image.Width}x{image.Height}")
                ElseIf targetHeight > 0 Then
                    Dim ratio As Double = targetHeight / image.Height
                    image.Resize(CUInt(image.Width * ratio), CUInt(targetHeight))
                    Console.WriteLine($"  Resized to {image.Width}x{image.Height}")
                End If

                ' BitDepth: 0 means use source depth (no change).
                ' Values above the source depth are capped — we never
                ' artificially enlarge the data size of the original.
                Dim bitDepth As Integer = Args.IntValue("BitDepth",
                    CInt(Val(RegVal(Reg, "BitDepth", "0"))))
                ' 0, the default when nothing is stored, leaves the loaded depth untouched.
                If bitDepth > 0 Then
                    Dim srcDepth As UInt32 = image.Depth
                    ' Example: a request for 16 on an 8-bit source writes 8 and sets depthCapped,
                    ' so the function returns 2. A request for 8 on a 16-bit source lowers the
                    ' depth without flagging.
                    Dim targetDepth As UInt32 = Math.Min(CUInt(bitDepth), srcDepth)
                    If CUInt(bitDepth) > srcDepth Then
                        Console.WriteLine($"  BitDepth capped: requested {bitDepth}-bit, " +
                                          $"source is {srcDepth}-bit")
                        depthCapped = True
                    End If
                    image.Depth = targetDepth
                    Console.WriteLine($"  BitDepth: {targetDepth}-bit")
                End If

                ' Write
                Dim writeFormat As MagickFormat = Frame.GetMagickFormat(Path.GetExtension(outputPath).ToLower)
                image.Write(outputPath, writeFormat)
                Console.WriteLine($"Saved: {Path.GetFileName(outputPath)} " +
                                  $"({image.Width}x{image.Height})")
            End Using
            ' This line is only reached after a successful write. Any exception leaves through the
            ' Catch with 1 instead.
            Return If(depthCapped, 2, 0)
        Catch ex As Exception
            Console.WriteLine($"Error processing {Path.GetFileName(InputPath)}: {ex.Message}")
            Return 1
        End Try

    End Function

    Private Function RegVal(Reg As SystemRegistry, Key As String, DefaultValue As String) As String
        ' A missing or empty registry value counts as unset, so a stored "" can never override the
        ' default.
        Dim val As String = Reg.Value(Key)
        Return If(String.IsNullOrEmpty(val), DefaultValue, val)
    End Function

    ''' <summary>
    ''' Prints usage, options, supported formats, the meaning of exit codes 0, 1 and 2, and
    ''' examples. It is shown for -Help, -?, and any argument set that no branch in Main handles.
    ''' </summary>
    Private Sub ShowHelp()
        Console.WriteLine("Aspecta v0.3.0 - Image conversion and cropping tool")
        Console.WriteLine("by Alex Example")
        Console.WriteLine()
        Console.WriteLine("Usage: Aspecta [file1] [file2] ... [options]")
        Console.WriteLine()
        Console.WriteLine("Modes:")
        Console.WriteLine("  No arguments         Launch the graphical interface")
        Console.WriteLine("  Single file           Launch GUI with file loaded and saved settings applied")
        Console.WriteLine("  Multiple files        Batch convert using saved settings (if configured)")
        Console.WriteLine("                        If no settings saved, prompts to configure first")
        Console.WriteLine()
        Console.WriteLine("Options:")
        Console.WriteLine("  -Output=path          Output file path (single file mode)")
        Console.WriteLine("  -Format=ext           Output format: jpg, png, bmp, gif, webp, avif,")
        Console.WriteLine("                        tif, tga, ico, jp2, pdf (default: jpg)")
        Console.WriteLine("  -Width=N              Target width in pixels")
        Console.WriteLine("  -Height=N             Target height in pixels")
        Console.WriteLine("  -Aspect=W:H           Aspect ratio (e.g., 16:9, 1:1, 3:2, 2:1, 3:1)")
        Console.WriteLine("  -Mode=Fit|Fill        Fit: resize within bounds, no pixels lost")
        Console.WriteLine("                        Fill: resize to cover bounds, crop excess")
        Console.WriteLine("  -Quality=N            Compression quality 10-100 (default: 85)")
        Console.WriteLine("  -Grayscale            Convert to grayscale")
        Console.WriteLine("  -Hue=N                Hue shift, -180 to 180")
        Console.WriteLine("  -Saturation=N         Saturation adjustment, -180 to 180")
        Console.WriteLine("  -BitDepth=N           Color depth in bits (8, 16, 24, 32)")
        Console.WriteLine("                        Never exceeds source depth; capped automatically")
        Console.WriteLine("  -Display=None         Headless mode (no UI, process and exit)")
        Console.WriteLine("  -Show                 Launch GUI with arguments pre-loaded")
        Console.WriteLine("  -Reset                Clear all saved settings from Registry")
        Console.WriteLine("  -Help or -?           Show this help")
        Console.WriteLine()
        Console.WriteLine("Settings Persistence:")
        Console.WriteLine("  When you use the GUI, your settings (format, quality, aspect ratio,")
        Console.WriteLine("  mode, hue, saturation, grayscale, output folder) are saved to the")
        Console.WriteLine("  Registry. These settings are reused when files are dropped on the")
        Console.WriteLine("  shortcut or processed from the command line. Use -Reset to clear.")
        Console.WriteLine()
        Console.WriteLine("Supported input:  JPG, PNG, BMP, GIF, WebP, AVIF, HEIF, HEIC, TIFF,")
        Console.WriteLine("                  TGA, PSD, RAW (CR2/NEF/ARW/DNG), SVG, ICO, JP2, PCX, PPM")
        Console.WriteLine("Supported output: JPG, PNG, BMP, GIF, WebP, AVIF, TIFF, TGA, ICO, JP2, PDF")
        Console.WriteLine()
        Console.WriteLine("Return codes:")
        Console.WriteLine("  0  Success")
        Console.WriteLine("  1  Error (file not found, conversion failed)")
        Console.WriteLine("  2  Partial success (some files in batch had bit depth capped)")
        Console.WriteLine()
        Console.WriteLine("Examples:")
        Console.WriteLine("  Aspecta photo.png                            Open in GUI with file loaded")
        Console.WriteLine("  Aspecta photo.png -Format=jpg -Display=None  Convert headless")
        Console.WriteLine("  Aspecta a.png b.jpg c.gif                    Batch convert all three")
        Console.WriteLine("  Aspecta photo.jpg -Output=out.jpg -Aspect=1:1 -Mode=Fill")
        Console.WriteLine("  Aspecta photo.jpg -BitDepth=8                 Reduce to 8-bit color")
        Console.WriteLine("  Aspecta -Reset                               Clear saved settings")
    End Sub
End Module
