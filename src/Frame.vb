' Runs an image editor window that loads a picture from a file dialog, a drop, the clipboard or
' command-line arguments, previews crop, resize, hue, saturation and grayscale changes, and writes
' the result in a chosen format. Control handlers funnel into RebuildTarget, which rebuilds the
' preview from SourceImage, while ProcessAndSave and the batch loop in ConvertButton_Click repeat
' the same steps on the files themselves. UpdatingPreview and LoadingSettings stop control events
' from re-entering the preview or counting as user edits during a settings restore. Loading must
' call FilterAspectRatios before LoadAllSettings so a remembered ratio is only chosen when it fits
' the image.
Imports ImageMagick
Imports OrganizicaLib

Public Class Frame
    ''' <summary>
    ''' The decoded image as loaded. RebuildTarget works on a new instance built from it, so crop
    ''' and colour changes never pile up here. LoadImage and PasteFromClipboard replace it and
    ''' dispose the old one.
    ''' </summary>
    Private SourceImage As MagickImage = Nothing
    ''' <summary>
    ''' The preview bitmap currently shown in DropZone. RebuildTarget assigns the new bitmap to the
    ''' picture box before disposing this one, so the box never paints a disposed image.
    ''' </summary>
    Private TargetBitmap As Bitmap = Nothing
    ''' <summary>
    ''' The file that saves reload from, so output is built from the full-resolution data rather
    ''' than from the preview. For pasted images it is the temporary PNG.
    ''' </summary>
    Private SourcePath As String = Nothing
    ''' <summary>
    ''' Kept from construction and applied only in OnShown, once the form and its controls exist.
    ''' </summary>
    Private ReadOnly PreloadArgs As CommandLineArgs = Nothing
    Private Tips As ToolTip = Nothing
    ''' <summary>
    ''' Re-entrancy guard for RebuildTarget. Control changes made while a preview is being built
    ''' would otherwise start another rebuild from inside the first.
    ''' </summary>
    Private UpdatingPreview As Boolean = False
    ''' <summary>
    ''' The saturation value from before grayscale was switched on, put back when grayscale is
    ''' switched off.
    ''' </summary>
    Private SavedSaturation As Integer = 0
    ''' <summary>
    ''' Set for clipboard images. It switches the buttons to Save wording and sends Convert to a
    ''' timestamped file instead of next to a source. It also lets MarkUserChange enable Convert.
    ''' </summary>
    Private IsPastedImage As Boolean = False

    ''' <summary>
    ''' The folder of the last loaded file, used as the starting folder for the open and save
    ''' dialogs.
    ''' </summary>
    Private InputFolder As String = Nothing
    ''' <summary>
    ''' The last folder saved to. SaveSettings persists it, and LoadOutputSettings drops it when the
    ''' folder no longer exists.
    ''' </summary>
    Private OutputFolder As String = Nothing
    ''' <summary>
    ''' True while LoadAllSettings assigns controls, so MarkUserChange ignores the change events
    ''' those assignments raise.
    ''' </summary>
    Private LoadingSettings As Boolean = False
    ''' <summary>
    ''' The settings store shared by SaveSettings, LoadAllSettings and LoadOutputSettings. Every key
    ''' is written and read back as a string.
    ''' </summary>
    Private ReadOnly registry As New SystemRegistry("Aspecta", "Organizica")

    ''' <summary>
    ''' Files queued by a multi-file drop or by the command line. Convert runs the current settings
    ''' over each of them while batch mode is on.
    ''' </summary>
    Private BatchFiles As List(Of String) = Nothing
    ''' <summary>
    ''' Drops stay disabled while it is set. Choosing a single image by double-click clears it.
    ''' </summary>
    Private IsBatchMode As Boolean = False

    ''' <summary>
    ''' Lower-case extensions accepted for input. Callers lower-case a file's extension before
    ''' testing membership, and the open dialog builds its filter from this list, so an entry added
    ''' here becomes openable everywhere.
    ''' </summary>
    Private Shared ReadOnly InputExtensions() As String = {
        ".jpg", ".jpeg", ".jpe", ".jfif",
        ".png",
        ".bmp", ".dib",
        ".gif",
        ".tif", ".tiff",
        ".tga",
        ".ico",
        ".webp",
        ".avif",
        ".heif", ".heic",
        ".psd",
        ".jp2", ".j2k",
        ".cr2", ".nef", ".arw", ".dng", ".orf", ".rw2",
        ".svg",
        ".pcx",
        ".ppm", ".pgm", ".pbm"
    }

    ''' <summary>
    ''' GetOutputExtension parses the part in parentheses to get the extension. SaveSettings stores
    ''' the selected index, so reordering entries changes which format a stored setting restores.
    ''' Several handlers also test this text by substring.
    ''' </summary>
    Private Shared ReadOnly OutputFormats() As String = {
        "JPEG (.jpg)",
        "PNG (.png)",
        "BMP (.bmp)",
        "GIF (.gif)",
        "WebP (.webp)",
        "AVIF (.avif)",
        "TIFF (.tif)",
        "TGA (.tga)",
        "ICO (.ico)",
        "JPEG2000 (.jp2)",
        "PDF (.pdf)"
    }

    ''' <summary>
    ''' ApplyCropResize matches these strings exactly, and sizes are read back out of the text.
    ''' ParsePlatformSize reads the parenthesised part, and FilterAspectRatios reads the W x H px
    ''' form, so rewording a label changes behaviour.
    ''' </summary>
    Private Shared ReadOnly AspectRatios() As String = {
        "Free ratio",
        "Current Aspect",
        "Fixed Size",
        "1:1",
        "2:1",
        "3:1",
        "3:2",
        "4:3",
        "13:9",
        "15:10",
        "16:9",
        "1280 x 720 px",
        "1920 x 1080 px",
        "800 x 500 px",
        "Facebook: Cover (820 x 312)",
        "Facebook: Event (1920 x 1005)",
        "Facebook: Post (1200 x 630)",
        "Facebook: Profile (170 x 170)",
        "Facebook: Story (1080 x 1920)",
        "Instagram: Landscape (1080 x 566)",
        "Instagram: Portrait (1080 x 1350)",
        "Instagram: Square (1080 x 1080)",
        "Instagram: Story (1080 x 1920)",
        "LinkedIn: Cover (1584 x 396)",
        "LinkedIn: Post (1200 x 627)",
        "LinkedIn: Profile (400 x 400)",
        "X: Header (1500 x 500)",
        "X: Post (1600 x 900)",
        "X: Profile (400 x 400)",
        "YouTube: Banner (2560 x 1440)",
        "YouTube: Thumbnail (1280 x 720)"
    }

    '==================================================================================================================================
    ' INITIALIZATION
    '==================================================================================================================================

    Public Sub New(Optional PreloadArgs As CommandLineArgs = Nothing)
        ' Stored before InitializeComponent; nothing reads it until OnShown.
        Me.PreloadArgs = PreloadArgs
        InitializeComponent()
        ' ApplyDesign fills the dropdowns and slider items, so it must run after
        ' InitializeComponent has created those controls.
        ApplyDesign()
        ' Lets the form see key presses before the focused control does, so the Ctrl+V check in
        ' OnKeyDown works wherever focus is.
        Me.KeyPreview = True
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Ctrl+V to paste image from clipboard
    '----------------------------------------------------------------------------------------------------------------------------------

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Paste is offered only while no image is loaded. Once an image is open, Ctrl+V passes
        ' through untouched.
        If e.Control AndAlso e.KeyCode = Keys.V AndAlso SourceImage Is Nothing AndAlso Clipboard.ContainsImage() Then
            PasteFromClipboard()
            e.Handled = True
        End If
    End Sub

    ' Loads an image from the clipboard into the editor. The image is saved to a temp file so that
    ' ProcessAndSave can work with it just like a file loaded from disk.
    '
    ' The user is shown "Save" and "Save As..." instead of "Convert" and "Convert As..." because
    ' Aspecta normally prevents accidentally overwriting the original file. Pasted images have no
    ' original file to protect, so the full Save controls are appropriate.
    Private Sub PasteFromClipboard()
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim ClipImage As Image = Clipboard.GetImage()
            If ClipImage Is Nothing Then Return

            ' A fixed name in the temp folder, so each paste overwrites the previous temporary
            ' file.
            Dim TempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "Aspecta_clipboard.png")
            ' Writing a real file gives ProcessAndSave a path to reload, since saves always read
            ' from SourcePath; PNG keeps any transparency the clipboard image has.
            ClipImage.Save(TempPath, Imaging.ImageFormat.Png)
            ClipImage.Dispose()

            SourceImage?.Dispose()
            SourceImage = New MagickImage(TempPath)
            SourcePath = TempPath
            ' Set before the settings and button updates below, which all read it.
            IsPastedImage = True
            DropLabel.Visible = False
            DropZone.BackColor = Color.FromArgb(255, 240, 240, 240)

            Tips?.SetToolTip(DropZone, "")

            ' 32-bit is always available for pasted images
            val_BitDepth.Maximum = BitDepths.Bit32
            val_BitDepth.Value = BitDepths.Bit32
            val_BitDepth.ValueDisplay = "32-bit"

            ' Same sequence as LoadImage, except only the format and output folder are restored.
            ' UpdateButtonState runs after them, so any Convert enabling caused by the format
            ' change event is reset to off.
            FilterAspectRatios()
            LoadOutputSettings()
            UpdateButtonState()
            RebuildTarget()

        Catch ex As Exception
            OzMessages.MsgBox("Could not paste image: " & ex.Message, "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Aesthetics
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub ApplyDesign()
        ' Each optional asset loads in its own Try with an empty Catch. A missing or unreadable
        ' icon, background or logo is skipped without stopping the others or the control setup
        ' below.
        Try
            Dim IcoPath As String = IO.Path.Combine(Application.StartupPath, "Aspecta.ico")
            If IO.File.Exists(IcoPath) Then Me.Icon = New Icon(IcoPath)
        Catch
        End Try
        Try
            Dim BgPath As String = IO.Path.Combine(Application.StartupPath, "Background.png")
            If IO.File.Exists(BgPath) Then Me.BackgroundImage = Image.FromFile(BgPath)
            Me.BackgroundImageLayout = ImageLayout.Stretch
        Catch
        End Try
        Try
            Dim LogoPath As String = IO.Path.Combine(Application.StartupPath, "Logo.png")
            If IO.File.Exists(LogoPath) Then cmd_About.Image = Image.FromFile(LogoPath)
        Catch
        End Try
        ' Alpha 80 of 255 leaves the group panels partly see-through over the background image.
        GroupOutput.BackColor = Color.FromArgb(80, 40, 40, 40)
        GroupCrop.BackColor = Color.FromArgb(80, 40, 40, 40)
        GroupAdjust.BackColor = Color.FromArgb(80, 40, 40, 40)
        ' The drop zone starts mostly transparent; loading an image makes it opaque with alpha
        ' 255.
        DropZone.BackColor = Color.FromArgb(60, 240, 240, 240)

        ' Selecting index 0 raises the change handlers before any image exists. RebuildTarget
        ' returns at once there, because SourceImage is still Nothing.
        OutputFormatList.Items.AddRange(OutputFormats)
        OutputFormatList.SelectedIndex = 0
        AspectRatioList.Items.AddRange(AspectRatios)
        AspectRatioList.SelectedIndex = 0
        ' Every item starts enabled; OutputFormatList_SelectedIndexChanged later turns items off
        ' according to the chosen format.
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit8, "8-bit", Nothing, True))
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit16, "16-bit", Nothing, True))
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit24, "24-bit", Nothing, True))
        val_BitDepth.Items.Add(New Slider.SliderItem(BitDepths.Bit32, "32-bit", Nothing, True))
        val_BitDepth.ShowTicks = True
        val_BitDepth.ShowTickLabels = True
        val_BitDepth.Value = 0
        val_BitDepth.Value = BitDepths.Bit32
        ' Crop anchoring only matters in fill mode, so the orientation picker follows the Fill
        ' checkbox from the start.
        CropOrientation.Enabled = chk_Fill.Checked

        ' Gives the hue and saturation sliders accent colours for their initial values.
        UpdateSwatches()

        '------------------------------------------------------------------------------------------------------------------------------
        ' ToolTips
        '------------------------------------------------------------------------------------------------------------------------------

        Tips = New ToolTip With {.AutoPopDelay = 5000, .InitialDelay = 400, .ReshowDelay = 200}
        ' These texts describe the empty drop zone. LoadImage and PasteFromClipboard blank the
        ' drop zone's tip once a picture is shown.
        With Tips
            .SetToolTip(DropZone, "Drop a file here, paste from clipboard (Ctrl+V), or double-click to browse. " &
                                  "The original will not be changed unless you choose to overwrite it.")
            .SetToolTip(cmd_About, "About Aspecta...")
            .SetToolTip(OutputFormatList, "Choose the output file format")
            .SetToolTip(val_BitDepth, "Color depth per channel. Maximum is limited to the source image's depth. Lower = smaller file, fewer colors.")
            .SetToolTip(val_Quality, "Compression quality (higher = better quality, larger file)")
            .SetToolTip(AspectRatioList, "Choose an aspect ratio or target size for cropping/resizing")
            .SetToolTip(chk_Fit, "Resize to fit within the target dimensions (no pixels lost)")
            .SetToolTip(chk_Fill, "Resize to fill the target dimensions, cropping the excess")
            .SetToolTip(CropOrientation, "When filling, choose which part of the image to keep")
            .SetToolTip(CustomWidthBox, "Target width in pixels")
            .SetToolTip(CustomHeightBox, "Target height in pixels")
            .SetToolTip(val_Hue, "Adjust color hue")
            .SetToolTip(val_Saturation, "Adjust color saturation")
            .SetToolTip(chk_Grayscale, "Convert the image to grayscale (sets saturation to zero)")
            .SetToolTip(ConvertButton, "Convert and save to the same folder as the original")
            .SetToolTip(SaveAsButton, "Convert and choose where to save")
        End With

    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Process the input file
    '----------------------------------------------------------------------------------------------------------------------------------

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Arguments are applied only after the form is shown, so any image load and message box
        ' happen with the window visible.
        If PreloadArgs IsNot Nothing Then ApplyArgs(PreloadArgs)
        ' The update check runs after the arguments, when any startup image is already in the
        ' editor.
        UpdateChecker.CheckAndInstall("Aspecta", "0.3.0", Me)
    End Sub

    ''' <summary>
    ''' Applies command-line options on top of what LoadImage restored from the registry, because
    ''' every option below is set after the image loads. Options that are absent or zero leave their
    ''' control as it is.
    ''' </summary>
    Private Sub ApplyArgs(Args As CommandLineArgs)
        'Input file(s) - batch mode if 2+ files are given
        If Args.InputFileCount > 1 Then

            'Batch mode - collect all existing files
            BatchFiles = New List(Of String)
            ' Paths that do not exist are dropped silently. If none exist, batch mode is still
            ' set, with an empty list and no image loaded.
            For Each f As String In Args.InputFiles
                If IO.File.Exists(f) Then BatchFiles.Add(f)
            Next
            IsBatchMode = True
            DropZone.AllowDrop = False
            DropLabel.Text = $"{BatchFiles.Count} files to process"
            DropLabel.Visible = True

            'Load the first file to set up the editor
            If BatchFiles.Count > 0 Then
                ' LoadImage hides DropLabel, so it is shown and raised again afterwards to keep
                ' the file count over the preview.
                LoadImage(BatchFiles(0))
                DropLabel.Visible = True
                DropLabel.BringToFront()
            End If

        ElseIf Args.InputFile IsNot Nothing AndAlso IO.File.Exists(Args.InputFile) Then
            ' A single path that does not exist is ignored without a message.
            LoadImage(Args.InputFile)
        End If

        'Output format — match by extension (e.g. "jpg", "png") or substring in dropdown text
        Dim FormatArg As String = Args.Value("Format", Nothing)
        ' A case-insensitive substring match where the first hit wins. Both jpg and jpeg select
        ' JPEG (.jpg) at index 0, ahead of JPEG2000 (.jp2).
        If FormatArg IsNot Nothing Then
            For i As Integer = 0 To OutputFormatList.Items.Count - 1
                If OutputFormatList.Items(i).ToString().ToLower().Contains(FormatArg.ToLower()) Then
                    OutputFormatList.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        'Output quality
        Dim QualityVal As Integer = Args.IntValue("Quality", 0)
        ' Zero means the option was absent; any other value is clamped into the slider's range.
        If QualityVal > 0 Then val_Quality.Value = Math.Max(val_Quality.Minimum, Math.Min(val_Quality.Maximum, QualityVal))

        'Aspect ratio — substring match against dropdown items
        Dim AspectArg As String = Args.Value("Aspect", Nothing)
        ' A case-sensitive substring match where the first hit wins. The list may already be
        ' filtered to the loaded image's size, so a preset larger than the image is not found.
        If AspectArg IsNot Nothing Then
            For i As Integer = 0 To AspectRatioList.Items.Count - 1
                If AspectRatioList.Items(i).ToString().Contains(AspectArg) Then
                    AspectRatioList.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        'Width/height — if provided, select "Fixed Size" mode
        Dim WidthVal As Integer = Args.IntValue("Width", 0)
        Dim HeightVal As Integer = Args.IntValue("Height", 0)
        ' Values above the boxes' maximum of 10000 are clamped to it.
        If WidthVal > 0 Then CustomWidthBox.Value = Math.Min(WidthVal, CustomWidthBox.Maximum)
        If HeightVal > 0 Then CustomHeightBox.Value = Math.Min(HeightVal, CustomHeightBox.Maximum)
        ' The mode switches to Fixed Size only when both sizes are given; a single one just
        ' presets its box.
        If WidthVal > 0 AndAlso HeightVal > 0 Then
            For i As Integer = 0 To AspectRatioList.Items.Count - 1
                If AspectRatioList.Items(i).ToString() = "Fixed Size" Then
                    AspectRatioList.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

        'Crop mode (fit vs fill)
        Dim ModeArg As String = Args.Value("Mode", Nothing)
        ' Only fill is acted on; any other value leaves the Fit and Fill checkboxes as restored.
        If ModeArg IsNot Nothing AndAlso ModeArg.ToLower() = "fill" Then chk_Fill.Checked = True

        'Grayscale
        If Args.BoolValue("Grayscale", False) Then chk_Grayscale.Checked = True

        'Hue adjustment
        Dim HueVal As Integer = Args.IntValue("Hue", 0)
        ' Zero cannot be told apart from absent, so it never resets a restored hue.
        If HueVal <> 0 Then val_Hue.Value = Math.Max(val_Hue.Minimum, Math.Min(val_Hue.Maximum, HueVal))


    End Sub



    '----------------------------------------------------------------------------------------------------------------------------------
    ' Drop zone — accepts single files (starts working) or multiple files (batch mode)
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub DropZone_DragEnter(sender As Object, e As DragEventArgs) Handles DropZone.DragEnter
        ' Only file drops get the copy effect; other data gets none, so the drop is refused.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub DropZone_DoubleClick(sender As Object, e As EventArgs) Handles DropZone.DoubleClick
        Using O As New OpenFileDialog
            ' Builds *.jpg;*.jpeg;… from InputExtensions, plus an all-files choice. Anything
            ' picked through that choice is still checked by extension in LoadImage.
            O.Filter = "Image files|" & String.Join(";", InputExtensions.Select(Function(x) "*" & x)) & "|All files|*.*"
            O.InitialDirectory = If(InputFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            If O.ShowDialog() = DialogResult.OK Then
                ' A single image chosen here ends a batch, so Convert saves this image.
                IsBatchMode = False
                DropZone.AllowDrop = True
                LoadImage(O.FileName)
            End If
        End Using
    End Sub

    Private Sub DropZone_DragDrop(sender As Object, e As DragEventArgs) Handles DropZone.DragDrop
        ' Files are filtered by extension only. Unsupported ones are dropped silently, and if none
        ' remain nothing happens.
        Dim Files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If Files Is Nothing OrElse Files.Length = 0 Then Return
        'Filter to supported image formats
        Dim ImageFiles As New List(Of String)
        For Each f As String In Files
            If InputExtensions.Contains(IO.Path.GetExtension(f).ToLower()) Then ImageFiles.Add(f)
        Next
        If ImageFiles.Count = 0 Then Return
        ' The count is taken after filtering, so one supported file goes to the editor even if
        ' several files were dropped.
        If ImageFiles.Count = 1 Then

            'Single file: load for editing
            LoadImage(ImageFiles(0))
        Else

            'Multiple files: batch mode
            BatchFiles = ImageFiles
            ' Further drops are refused until a double-click picks a single image and ends the
            ' batch.
            IsBatchMode = True
            DropZone.AllowDrop = False

            'Load the first file so the editor is populated with real settings
            LoadImage(ImageFiles(0))

            'Scan all files for max bit depth, clamp the slider, and note any variation
            Dim FileMax As Integer = 0
            Dim FileMin As Integer = Integer.MaxValue
            For Each F As String In ImageFiles
                Try
                    Using Img As New MagickImage(F)
                        Dim FileBits As Integer = CInt(Img.Depth)
                        If FileBits > FileMax Then FileMax = FileBits
                        If FileBits < FileMin Then FileMin = FileBits
                    End Using
                Catch
                End Try
            Next
            ' Same step rule as LoadImage: bits divided by 8, kept between the Bit8 and Bit32
            ' steps. With an 8-bit and a 16-bit file, FileMax is 16, the step is 16 \ 8 = 2, and
            ' the label reads 16-bit. If no file could be read, FileMax stays 0 and the step falls
            ' to Bit8.
            Dim BatchMaxStep As Integer = Math.Max(BitDepths.Bit8, Math.Min(BitDepths.Bit32, FileMax \ 8))
            val_BitDepth.Maximum = BatchMaxStep
            val_BitDepth.Value = BatchMaxStep
            ' Both this slider change and the load above rebuild the preview and rewrite InfoLabel
            ' with a size estimate. The mixed-depth note therefore comes last, and the next
            ' rebuild replaces it.
            val_BitDepth.ValueDisplay = (BatchMaxStep * 8).ToString() & "-bit"
            'Note that if bit depths are mixed in the batch - unlikely but possible!
            If FileMin < FileMax Then InfoLabel.Text = $"Note: some files are {FileMin}-bit"

            DropLabel.Text = $"{ImageFiles.Count} files to process"
            DropLabel.Visible = True
            DropLabel.BringToFront()

        End If
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Input image and output control bindings
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub LoadImage(FilePath As String)
        ' Rejects by extension before any decoding; a file with an accepted extension that still
        ' fails to decode ends in the Catch below.
        Dim Ext As String = IO.Path.GetExtension(FilePath).ToLower()
        If Not InputExtensions.Contains(Ext) Then OzMessages.MsgBox("Unsupported format: " & Ext, "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        Me.Cursor = Cursors.WaitCursor
        Try

            'Destroy the current image once the new one has loaded; a file that fails to load
            'leaves the current image in place
            Dim LoadedImage As New MagickImage(FilePath)
            SourceImage?.Dispose()
            SourceImage = LoadedImage
            SourcePath = FilePath
            IsPastedImage = False
            ' Remembered so the next open dialog starts in this folder.
            InputFolder = IO.Path.GetDirectoryName(FilePath)
            DropLabel.Visible = False
            DropZone.BackColor = Color.FromArgb(255, 240, 240, 240)

            '-------------------------------------------------------------------------------
            ' ToolTips are disabled because being invisible and mysterious they often get 
            ' in the way of reading a specific picture properly
            '-------------------------------------------------------------------------------
            Tips?.SetToolTip(DropZone, "")

            ' Set the bit depth slider maximum dynamically
            Dim DepthInBits As Integer = CInt(SourceImage.Depth)
            ' ImageMagick reports depth per channel, so a typical 8-bit photo gives 8 \ 8 = 1 and
            ' a 16-bit image gives 2. The clamp keeps the result between the Bit8 and Bit32 steps.
            Dim DepthStep As Integer = Math.Max(BitDepths.Bit8, Math.Min(BitDepths.Bit32, DepthInBits \ 8))
            val_BitDepth.Maximum = DepthStep
            val_BitDepth.Value = DepthStep
            'Use the approrpiate number label on the slider
            val_BitDepth.ValueDisplay = (DepthStep * 8).ToString() & "-bit"

            '-------------------------------------------------------------------------------
            ' Now create a temporary bitmap for display from the original image
            '-------------------------------------------------------------------------------

            FilterAspectRatios()

            ' Runs after FilterAspectRatios, so a remembered ratio is restored only if it is in
            ' the list filtered for this image's size.
            LoadAllSettings()
            ' Placed after the restores, so the Convert state reflects the restored output format.
            UpdateButtonState()

            '-------------------------------------------------------------------------------
            ' Finally show the masterpiece...
            '-------------------------------------------------------------------------------

            RebuildTarget()

        Catch ex As Exception
            OzMessages.MsgBox("Could not load image: " & ex.Message, "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub RebuildTarget()
        ' Rebuilds the preview from scratch on every call. It copies SourceImage, applies crop and
        ' colour steps, estimates the encoded size and fits the result into the drop zone. It
        ' returns at once when there is no image or another rebuild is running.
        If SourceImage Is Nothing OrElse UpdatingPreview Then Return
        '-----------------------------------------------------------------------------------------------------------------------
        ' This Update flag prevents event chaos
        '-----------------------------------------------------------------------------------------------------------------------
        UpdatingPreview = True
        Me.Cursor = Cursors.WaitCursor

        Try
            ' Edits go to this new instance while SourceImage stays as loaded, so each rebuild
            ' starts from the original instead of stacking changes.
            Using Img As New MagickImage(SourceImage)
                ' Crop/resize
                ApplyCropResize(Img)

                '-------------------------------------------------------------------------------------------------------------------
                ' The hue and saturation sliders cover -180 to +180 (zero = unmodified)
                ' ImageMagick's Modulate function's values for saturation and hue are 0 to 200 (100 = unmodified)
                ' Here we convert them to percentages
                '-------------------------------------------------------------------------------------------------------------------

                Dim Saturation As Double = (val_Saturation.Value - val_Saturation.Minimum) / (val_Saturation.Maximum - val_Saturation.Minimum) * 200.0
                Dim Hue As Double = (val_Hue.Value - val_Hue.Minimum) / (val_Hue.Maximum - val_Hue.Minimum) * 200.0
                ' When both values are within one point of 100 they count as unchanged, and
                ' Modulate is skipped.
                If Math.Abs(Saturation - 100) > 1 OrElse Math.Abs(Hue - 100) > 1 Then
                    ' The arguments are brightness, saturation and hue; brightness stays at 100.
                    Img.Modulate(New Percentage(100), New Percentage(Saturation), New Percentage(Hue))
                End If

                ' Grayscale
                If chk_Grayscale.Checked Then Img.Grayscale()

                '-----------------------------------------------------------------------------------------------------------------------
                ' ImageMagick does this extremely well.
                ' Now we just convert it to a bitmap for display in a picturebox, disposing the previous one.
                '-----------------------------------------------------------------------------------------------------------------------

                Dim OldBitmap As Bitmap = TargetBitmap

                ' Show estimated output file size based on current converter settings (quality, format)
                Try
                    ' Quality is applied before encoding, so the estimate follows the quality
                    ' slider.
                    Img.Quality = CUInt(val_Quality.Value)
                    ' The whole image is encoded in memory in the chosen output format just to
                    ' measure its length. For a large image this means a full encode on every
                    ' rebuild.
                    Dim EstimateFormat As MagickFormat = GetMagickFormat(GetOutputExtension())
                    Using ms As New IO.MemoryStream()
                        Img.Write(ms, EstimateFormat)
                        Dim SizeKB As Double = ms.Length / 1024.0
                        ' Uses 1024-based units: 1536 KB shows as 1.5 MB, and 800 KB as 800 KB.
                        Dim SizeText As String = If(SizeKB >= 1024, $"{SizeKB / 1024.0:F1} MB", $"{SizeKB:F0} KB")
                        InfoLabel.ForeColor = Color.White
                        InfoLabel.Text = $"Estimated output file size: {SizeText}"
                    End Using
                Catch ex As Exception
                    ' A failed estimate only changes the label; the preview is still built below.
                    InfoLabel.Text = $"Size estimate error: {ex.Message}"
                End Try

                TargetBitmap = Img.ToBitmap()

                '---------------------------------------------------------------------------------------------------------------
                ' START OF DISPLAY CODE
                '---------------------------------------------------------------------------------------------------------------
                ' Scale the image to fit the drop zone
                Dim ImgWidth As Integer = TargetBitmap.Width
                Dim ImgHeight As Integer = TargetBitmap.Height
                ' Fits within a 500 × 500 area and never enlarges. A 2000 × 1000 image gives
                ' min(0.25, 0.5) = 0.25, so it shows at 500 × 250.
                Dim ScaleFactor As Double = Math.Min(500.0 / ImgWidth, 500.0 / ImgHeight)
                If ScaleFactor > 1.0 Then ScaleFactor = 1.0 ' Don't scale up
                Dim DisplayWidth As Integer = CInt(ImgWidth * ScaleFactor)
                Dim DisplayHeight As Integer = CInt(ImgHeight * ScaleFactor)

                ' Center the image in the picure box
                Dim DropCenterX As Integer = 262
                Dim DropCenterY As Integer = 262
                ' The drop zone itself is moved and resized so its centre stays at (262, 262). The
                ' 500 × 250 example lands at (12, 137).
                DropZone.Location = New Point(DropCenterX - DisplayWidth \ 2, DropCenterY - DisplayHeight \ 2)
                DropZone.Size = New Size(DisplayWidth, DisplayHeight)
                DropZone.Image = TargetBitmap
                ' Needs to be disposed
                OldBitmap?.Dispose()
            End Using

        Catch
        Finally
            ' Reset in Finally, so an exception cannot leave rebuilding locked off. The empty
            ' Catch leaves the previous preview on screen.
            UpdatingPreview = False
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Dropdown handling
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub OutputFormatList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles OutputFormatList.SelectedIndexChanged
        ' Called first so that switching format enables Save for a pasted image.
        MarkUserChange()
        ' Appending an empty string turns a missing selection into an empty one, so the Contains
        ' tests below simply fail.
        Dim SelectedExt As String = (OutputFormatList.SelectedItem?.ToString() & "").ToLower()

        ' ICO files are always square
        If SelectedExt.Contains("ico") Then
            ' Ratio entries carry no pixel size, so FilterAspectRatios never removes 1:1 and
            ' IndexOf always finds it. Fill with 1:1 gives a square cut of the image.
            AspectRatioList.SelectedIndex = AspectRatioList.Items.IndexOf("1:1")
            AspectRatioList.Enabled = False
            chk_Fill.Checked = True
            chk_Fit.Enabled = False
            chk_Fill.Enabled = False
        Else
            AspectRatioList.Enabled = True
            chk_Fit.Enabled = True
            chk_Fill.Enabled = True
        End If

        ' Substring tests on the lower-cased label. The JPEG2000 label contains jpeg, so JPEG2000
        ' gets the quality slider too.
        Dim SupportsQuality As Boolean = SelectedExt.Contains("jpg") OrElse SelectedExt.Contains("jpeg") OrElse
                                         SelectedExt.Contains("webp") OrElse SelectedExt.Contains("avif")
        val_Quality.Enabled = SupportsQuality

        ' These assignments are correct because a true = enabled for the slider item's bit size

        Dim Bit8Enabled As Boolean = True
        Dim Bit16Enabled As Boolean = True
        Dim Bit24Enabled As Boolean = True
        Dim Bit32Enabled As Boolean = True

        ' The first matching branch wins. PNG, BMP, TIFF, TGA and PDF match no branch, so they
        ' keep all four depths.
        If SelectedExt.Contains("gif") Then
            ' GIF max is 8-bit
            Bit16Enabled = False
            Bit24Enabled = False
            Bit32Enabled = False
        ElseIf SelectedExt.Contains("ico") Then
            ' ICO is 32-bit only
            Bit8Enabled = False
            Bit16Enabled = False
            Bit24Enabled = False
        ElseIf SelectedExt.Contains("jpg") OrElse SelectedExt.Contains("jpeg") OrElse SelectedExt.Contains("jp2") Then
            ' JPEG/JP2 are 24-bit only
            Bit8Enabled = False
            Bit16Enabled = False
            Bit32Enabled = False
        ElseIf SelectedExt.Contains("webp") OrElse SelectedExt.Contains("avif") Then
            ' WebP/AVIF allow 24-bit or 32-bit
            Bit8Enabled = False
            Bit16Enabled = False
        End If

        ' Apply enable/disable to each slider item
        For Each Item As Slider.SliderItem In val_BitDepth.Items
            Select Case Item.Value
                Case BitDepths.Bit8 : Item.Enabled = Bit8Enabled
                Case BitDepths.Bit16 : Item.Enabled = Bit16Enabled
                Case BitDepths.Bit24 : Item.Enabled = Bit24Enabled
                Case BitDepths.Bit32 : Item.Enabled = Bit32Enabled
            End Select
        Next

        ' If the current selection is now disabled, move to the highest available value
        If val_BitDepth.SelectedItem IsNot Nothing AndAlso Not val_BitDepth.SelectedItem.Enabled Then
            ' Picks the highest enabled step. For example, with 32-bit selected, choosing JPEG
            ' leaves only 24-bit enabled, so the slider moves to 24-bit.
            Dim HighestEnabled = val_BitDepth.Items.Where(Function(I) I.Enabled).OrderByDescending(Function(I) I.Value).FirstOrDefault
            If HighestEnabled IsNot Nothing Then val_BitDepth.Value = HighestEnabled.Value
        End If

        ' A brilliant hack to force the slider to paint
        val_BitDepth.Enabled = True
        val_BitDepth.ShowTicks = True
        val_BitDepth.ShowTickLabels = True
        val_BitDepth.Invalidate()

        ' The output path follows the format, so Convert is enabled or not anew (pasted images
        ' keep the state that MarkUserChange gives them).
        If Not IsPastedImage Then UpdateButtonState()
        RebuildTarget()
    End Sub

    Private Sub val_Quality_ValueChanged(sender As Object, e As EventArgs) Handles val_Quality.ValueChanged
        MarkUserChange()
        RebuildTarget()
    End Sub

    Private Sub val_BitDepth_ValueChanged(sender As Object, e As EventArgs) Handles val_BitDepth.ValueChanged
        MarkUserChange()
        ' Keeps the label in step with the value using the same ×8 rule as LoadImage.
        val_BitDepth.ValueDisplay = (val_BitDepth.Value * 8).ToString() & "-bit"
        RebuildTarget()
    End Sub

    Private Sub val_Hue_ValueChanged(sender As Object, e As EventArgs) Handles val_Hue.ValueChanged
        MarkUserChange()
        ' Both swatches use the hue, so a hue change recolours both sliders.
        UpdateSwatches()
        RebuildTarget()
    End Sub

    Private Sub val_Saturation_ValueChanged(sender As Object, e As EventArgs) Handles val_Saturation.ValueChanged
        ' At minimum saturation, that is grayscale mode. The grayscale control catches it.
        If val_Saturation.Value = val_Saturation.Minimum AndAlso Not chk_Grayscale.Checked Then
            chk_Grayscale.Checked = True
        Else
            UpdateSwatches()
            RebuildTarget()
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Grayscale removes the color element entirely, being equivalent to 100% desaturated...but it still has hue!
    ' So when saturation reaches the leftmost position or if grayscale is selected by the user, saturation disabled
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub chk_Grayscale_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Grayscale.CheckedChanged
        MarkUserChange()
        If chk_Grayscale.Checked Then
            ' When the saturation slider reaching its minimum triggered this, the value saved is
            ' that minimum, so unchecking returns the slider to the minimum.
            SavedSaturation = val_Saturation.Value
            ' If the value actually changes, the saturation handler runs, finds Grayscale checked
            ' and rebuilds; the RebuildTarget below then runs again.
            val_Saturation.Value = val_Saturation.Minimum
            val_Saturation.Enabled = False
        Else
            val_Saturation.Enabled = True
            val_Saturation.Value = SavedSaturation
        End If
        RebuildTarget()
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' A visual indication of what hue and saturation does.
    ' Not exact, but a visual cue which actually happens to be quite accurate.
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub UpdateSwatches()
        ' Shifts the -180 to 180 slider onto 0 to 360 degrees, so a slider at 0 asks for hue 180.
        Dim HueAngle As Integer = val_Hue.Value + 180
        val_Hue.AccentColor = ColorFromHSL(HueAngle, 1.0, 0.5)              ' Full saturation, mid
        ' Maps the saturation slider onto 0 to 1: the minimum gives a gray swatch and the maximum
        ' full colour.
        Dim Sat As Double = (val_Saturation.Value + 180) / 360.0
        val_Saturation.AccentColor = ColorFromHSL(HueAngle, Sat, 0.5)       ' Current hue and saturation, mid lightness
    End Sub

    ' Converts HSL to RGB for showing a rough shift along a hue range
    Private Shared Function ColorFromHSL(H As Integer, S As Double, L As Double) As Color
        ' A standard HSL-to-RGB conversion over six 60-degree sectors. C is the chroma, X the
        ' middle component, and m the offset added to all three; Mod 360 folds 360 back to 0,
        ' which is red.
        H = H Mod 360
        Dim C As Double = (1.0 - Math.Abs(2.0 * L - 1.0)) * S
        ' Worked for H 180, S 1 and L 0.5: C = 1, X = 1 × (1 − |3 Mod 2 − 1|) = 1, m = 0. The
        ' 180-to-240 branch then gives R 0, G 1, B 1, which is cyan (0, 255, 255).
        Dim X As Double = C * (1.0 - Math.Abs((H / 60.0) Mod 2.0 - 1.0))
        Dim m As Double = L - C / 2.0
        Dim R1, G1, B1 As Double
        If H < 60 Then
            R1 = C : G1 = X : B1 = 0
        ElseIf H < 120 Then
            R1 = X : G1 = C : B1 = 0
        ElseIf H < 180 Then
            R1 = 0 : G1 = C : B1 = X
        ElseIf H < 240 Then
            R1 = 0 : G1 = X : B1 = C
        ElseIf H < 300 Then
            R1 = X : G1 = 0 : B1 = C
        Else
            R1 = C : G1 = 0 : B1 = X
        End If
        Return Color.FromArgb(
            CInt((R1 + m) * 255),
            CInt((G1 + m) * 255),
            CInt((B1 + m) * 255))
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Crop and resize
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub AspectRatioList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles AspectRatioList.SelectedIndexChanged
        MarkUserChange()
        ' Only Fixed Size shows the width and height boxes; other presets carry their own size.
        Dim IsCustom As Boolean = (AspectRatioList.SelectedItem?.ToString() = "Fixed Size")
        CustomWidthLabel.Visible = IsCustom
        CustomWidthBox.Visible = IsCustom
        CustomHeightLabel.Visible = IsCustom
        CustomHeightBox.Visible = IsCustom
        RebuildTarget()
    End Sub

    Private Sub chk_Fit_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Fit.CheckedChanged
        MarkUserChange()
        ' Both checkbox handlers set the picker from chk_Fill, so it stays correct whichever box
        ' raised the event.
        CropOrientation.Enabled = chk_Fill.Checked
        'Fit positions the image fully within the target area, so there is not excess to crop.
        If chk_Fit.Checked Then
            ' Recentring here means a later switch back to Fill starts from a centred crop.
            CropOrientation.Orientation = Orientations.Center
        End If
        RebuildTarget()
    End Sub

    Private Sub chk_Fill_CheckedChanged(sender As Object, e As EventArgs) Handles chk_Fill.CheckedChanged
        MarkUserChange()
        CropOrientation.Enabled = chk_Fill.Checked
        RebuildTarget()
    End Sub

    Private Sub CustomWidthBox_ValueChanged(sender As Object, e As EventArgs) Handles CustomWidthBox.ValueChanged
        RebuildTarget()
    End Sub

    Private Sub CustomHeightBox_ValueChanged(sender As Object, e As EventArgs) Handles CustomHeightBox.ValueChanged
        RebuildTarget()
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Convert the image and save it
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub ConvertButton_Click(sender As Object, e As EventArgs) Handles ConvertButton.Click

        'Batch mode - process all files with current settings
        If IsBatchMode AndAlso BatchFiles IsNot Nothing Then
            ' Settings are stored before the loop, so they persist even if every file fails.
            SaveSettings()
            Dim Converted As Integer = 0
            Dim Errors As Integer = 0
            Me.Cursor = Cursors.WaitCursor
            For Each File As String In BatchFiles
                Try
                    ' Each output keeps its own file's folder and name, with the selected
                    ' extension.
                    Dim BatchOutput As String = GetOutputPath(File)
                    ' A file whose output would be itself is skipped, so no original is overwritten.
                    If BatchOutput IsNot Nothing AndAlso BatchOutput.ToLower() <> File.ToLower() Then
                        ' Each file is decoded afresh, and SetFromRatio works out ratio presets
                        ' from that file's own size, so files of different sizes each get their
                        ' own crop.
                        Using Img As New MagickImage(File)
                            ApplyCropResize(Img)
                            ' Same colour mapping and skip threshold as RebuildTarget and
                            ' ProcessAndSave; the three copies need to change together.
                            Dim Saturation As Double = (val_Saturation.Value - val_Saturation.Minimum) / (val_Saturation.Maximum - val_Saturation.Minimum) * 200.0
                            Dim Hue As Double = (val_Hue.Value - val_Hue.Minimum) / (val_Hue.Maximum - val_Hue.Minimum) * 200.0
                            If Math.Abs(Saturation - 100) > 1 OrElse Math.Abs(Hue - 100) > 1 Then
                                Img.Modulate(New Percentage(100), New Percentage(Saturation), New Percentage(Hue))
                            End If
                            If chk_Grayscale.Checked Then Img.Grayscale()
                            Img.Quality = CUInt(val_Quality.Value)
                            ' The slider step times 8 gives bits per channel. Math.Min never
                            ' raises depth above the file's own.
                            Dim BitDepthValue As UInteger = CUInt(val_BitDepth.Value * 8)
                            Img.Depth = Math.Min(BitDepthValue, Img.Depth)
                            ' The format comes from the output path's extension, mapped through
                            ' GetMagickFormat.
                            Dim BatchFmt As MagickFormat = GetMagickFormat(IO.Path.GetExtension(BatchOutput).ToLower())
                            Img.Write(BatchOutput, BatchFmt)
                            Converted += 1
                        End Using
                    End If
                Catch ex As Exception
                    ' Any failure counts as one error and the loop moves on. Files skipped because
                    ' their output equals the input count as neither converted nor errors.
                    Errors += 1
                End Try
            Next
            Me.Cursor = Cursors.Default
            Dim Msg As String = $"Converted {Converted} of {BatchFiles.Count} files."
            If Errors > 0 Then Msg &= $" ({Errors} errors)"
            OzMessages.MsgBox(Msg, "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If SourceImage Is Nothing Then Return
        Dim Output As String
        If IsPastedImage Then
            ' Pasted images have no original file to protect, so auto-save
            ' to the Pictures folder with a timestamped filename.
            ' The registry remembers the last folder the user chose;
            Dim Ext As String = GetOutputExtension()
            Dim Filename As String = $"Aspecta_{DateTime.Now:yyyyMMdd_HHmmss}{Ext}"
            ' OutputFolder is set even on first use, so the Pictures folder becomes the remembered
            ' folder once SaveSettings writes it.
            Dim OutFolder As String = If(OutputFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
            Output = IO.Path.Combine(OutFolder, Filename)
            OutputFolder = OutFolder
        Else
            ' For file images the output sits beside the source with the new extension.
            ' UpdateButtonState disables Convert when that path is the source itself and exists.
            Output = GetOutputPath(SourcePath)
        End If

        If Output Is Nothing Then Return

        SaveSettings()
        ProcessAndSave(Output)

    End Sub


    Private Sub SaveAsButton_Click(sender As Object, e As EventArgs) Handles SaveAsButton.Click
        If SourceImage Is Nothing Then Return
        Using S As New SaveFileDialog
            ' FilterIndex is 1-based and follows this order, so the numbers in FormatMap below
            ' must change with it. ICO and JPEG2000 have no entry here.
            S.Filter = "JPEG (*.jpg)|*.jpg|" &
                       "PNG (*.png)|*.png|" &
                       "WebP (*.webp)|*.webp|" &
                       "AVIF (*.avif)|*.avif|" &
                       "BMP (*.bmp)|*.bmp|" &
                       "GIF (*.gif)|*.gif|" &
                       "TIFF (*.tif)|*.tif|" &
                       "TGA (*.tga)|*.tga|" &
                       "PDF (*.pdf)|*.pdf"

            S.InitialDirectory = If(OutputFolder, If(InputFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)))
            Dim CurrentFormat As String = (OutputFormatList.SelectedItem?.ToString() & "").ToLower()
            ' A substring match on the dropdown label. The JPEG2000 label contains jpeg and opens
            ' on the JPEG filter, while the ICO label matches no key and keeps the dialog's
            ' default index.
            Dim FormatMap As New Dictionary(Of String, Integer) From {
                {"jpg", 1}, {"jpeg", 1}, {"png", 2}, {"webp", 3}, {"avif", 4},
                {"bmp", 5}, {"gif", 6}, {"tif", 7}, {"tiff", 7}, {"tga", 8}, {"pdf", 9}
            }
            For Each Entry As KeyValuePair(Of String, Integer) In FormatMap
                If CurrentFormat.Contains(Entry.Key) Then S.FilterIndex = Entry.Value : Exit For
            Next
            If IsPastedImage Then
                ' No extension is given here; the dialog appends the one from the chosen filter.
                S.FileName = $"Aspecta_{DateTime.Now:yyyyMMdd_HHmmss}"
            Else
                S.FileName = IO.Path.GetFileNameWithoutExtension(SourcePath)
            End If
            If S.ShowDialog() <> DialogResult.OK Then Return
            ' The chosen folder becomes the remembered output folder before SaveSettings writes
            ' it.
            OutputFolder = IO.Path.GetDirectoryName(S.FileName)
            SaveSettings()
            ' The format is taken from the extension of the path the user confirmed, not from the
            ' dropdown.
            ProcessAndSave(S.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the output from the file at SourcePath rather than from the preview. It applies the
    ''' same crop, colour, quality and depth steps as the batch loop, then reports the saved path or
    ''' the error in a message box.
    ''' </summary>
    Private Sub ProcessAndSave(OutputPath As String)
        Try
            Using Image As New MagickImage(SourcePath)
                ApplyCropResize(Image)

                Dim Saturation As Double = (val_Saturation.Value - val_Saturation.Minimum) / (val_Saturation.Maximum - val_Saturation.Minimum) * 200.0
                Dim Hue As Double = (val_Hue.Value - val_Hue.Minimum) / (val_Hue.Maximum - val_Hue.Minimum) * 200.0
                If Math.Abs(Saturation - 100) > 1 OrElse Math.Abs(Hue - 100) > 1 Then
                    Image.Modulate(New Percentage(100), New Percentage(Saturation), New Percentage(Hue))
                End If

                If chk_Grayscale.Checked Then Image.Grayscale()

                ' Set quality and bit depth before writing
                Image.Quality = CUInt(val_Quality.Value)
                Dim BitDepthValue As UInteger = CUInt(val_BitDepth.Value * 8)
                Image.Depth = Math.Min(BitDepthValue, Image.Depth)
                Dim Format As MagickFormat = GetMagickFormat(IO.Path.GetExtension(OutputPath).ToLower())
                Image.Write(OutputPath, Format)

            End Using
            OzMessages.MsgBox($"Saved: {OutputPath}", "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            OzMessages.MsgBox("Error saving: " & ex.Message, "Aspecta", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Crop and resize routine
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub ApplyCropResize(Img As MagickImage)
        Dim Selection As String = AspectRatioList.SelectedItem?.ToString()
        ' Returns without changes when nothing is selected or when the preset keeps the source
        ' shape.
        If Selection Is Nothing Then Return
        Select Case Selection
            Case "Free ratio", "Current Aspect"
                'No change here
                Return
        End Select

        Dim TargetW As Integer = 0
        Dim TargetH As Integer = 0
        ' Fit and Fill are treated as exclusive; anything that is not Fit is handled as Fill.
        Dim UseFit As Boolean = chk_Fit.Checked         'else fill crop mode

        Select Case Selection
            Case "Fixed Size"
                TargetW = CInt(CustomWidthBox.Value)
                TargetH = CInt(CustomHeightBox.Value)

            ' A ratio becomes the largest rectangle of that shape that fits inside the current
            ' image, computed by SetFromRatio.
            Case "1:1" : SetFromRatio(Img, 1, 1, TargetW, TargetH)
            Case "2:1" : SetFromRatio(Img, 2, 1, TargetW, TargetH)
            Case "3:1" : SetFromRatio(Img, 3, 1, TargetW, TargetH)
            Case "3:2" : SetFromRatio(Img, 3, 2, TargetW, TargetH)
            Case "4:3" : SetFromRatio(Img, 4, 3, TargetW, TargetH)
            Case "13:9" : SetFromRatio(Img, 13, 9, TargetW, TargetH)
            Case "15:10" : SetFromRatio(Img, 15, 10, TargetW, TargetH)
            Case "16:9" : SetFromRatio(Img, 16, 9, TargetW, TargetH)

            Case "1280 x 720 px" : TargetW = 1280 : TargetH = 720
            Case "1920 x 1080 px" : TargetW = 1920 : TargetH = 1080
            Case "800 x 500 px" : TargetW = 800 : TargetH = 500

            ' Platform presets carry their size in parentheses. A label without one leaves both
            ' targets at 0, and the check below returns.
            Case Else
                ' Platform sizes come from the dropdown with an embedded target in parentheses
                ParsePlatformSize(Selection, TargetW, TargetH)
        End Select

        ' Zero or negative sizes, from the boxes or from parsing, mean no resize at all.
        If TargetW <= 0 OrElse TargetH <= 0 Then Return

        If UseFit Then
            ' Fit: scale to fit within target, keeping the aspect ratio
            Dim SizeInFit As New MagickGeometry(CUInt(TargetW), CUInt(TargetH)) With {.IgnoreAspectRatio = False}
            ' Fit keeps the whole picture: 4000 × 3000 fitted into a 16:9 target of 4000 × 2250
            ' comes out 3000 × 2250.
            Img.Resize(SizeInFit)
        Else
            ' Fill: scale to cover target, then crop excess
            Dim SizeInFill As New MagickGeometry(CUInt(TargetW), CUInt(TargetH)) With {.IgnoreAspectRatio = False, .FillArea = True}
            Img.Resize(SizeInFill)
            Img.Crop(CUInt(TargetW), CUInt(TargetH), OrientationToGravity())
            ' Clears the page offset that ImageMagick keeps after a crop, so the canvas is exactly
            ' the cropped size.
            Img.ResetPage()
        End If
    End Sub

    ''' <summary>
    ''' Maps the nine-position picker onto ImageMagick gravity; any other value crops from the
    ''' centre.
    ''' </summary>
    Private Function OrientationToGravity() As Gravity
        Select Case CropOrientation.Orientation
            Case Orientations.TopLeft : Return Gravity.Northwest
            Case Orientations.TopCenter : Return Gravity.North
            Case Orientations.TopRight : Return Gravity.Northeast
            Case Orientations.MiddleLeft : Return Gravity.West
            Case Orientations.Center : Return Gravity.Center
            Case Orientations.MiddleRight : Return Gravity.East
            Case Orientations.BottomLeft : Return Gravity.Southwest
            Case Orientations.BottomCenter : Return Gravity.South
            Case Orientations.BottomRight : Return Gravity.Southeast
            Case Else : Return Gravity.Center
        End Select
    End Function

    Private Sub CropOrientation_OrientationChanged(sender As Object, e As EventArgs) Handles CropOrientation.OrientationChanged
        RebuildTarget()
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Aspect ratio support functions
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub FilterAspectRatios()
        ' Rebuilds the dropdown for the current image. Fixed-pixel presets larger than the image
        ' in either dimension are dropped, and entries without a size are always kept.
        If SourceImage Is Nothing Then Return
        Dim SrcW As Integer = CInt(SourceImage.Width)
        Dim SrcH As Integer = CInt(SourceImage.Height)

        Dim CurrentSelection As String = AspectRatioList.SelectedItem?.ToString()

        AspectRatioList.Items.Clear()
        For Each S As String In AspectRatios
            Dim TW As Integer = 0
            Dim TH As Integer = 0
            ' Platform entries get their size here. The W x H px entries have no parentheses and
            ' go through the branch below instead.
            ParsePlatformSize(S, TW, TH)
            If TW = 0 AndAlso TH = 0 AndAlso S.Contains(" x ") AndAlso S.Contains(" px") Then
                ' 1920 x 1080 px becomes 1920 x 1080, which is split on the x into 1920 and 1080.
                Dim PixelParts() As String = S.Replace(" px", "").Trim().Split({"x"c, "X"c}, StringSplitOptions.None)
                If PixelParts.Length = 2 Then
                    Integer.TryParse(PixelParts(0).Trim(), TW)
                    Integer.TryParse(PixelParts(1).Trim(), TH)
                End If
            End If
            ' Example: a 1200 × 800 source keeps 800 x 500 px but loses 1280 x 720 px and every
            ' larger preset.
            If TW = 0 OrElse TH = 0 OrElse (SrcW >= TW AndAlso SrcH >= TH) Then AspectRatioList.Items.Add(S)
        Next
        ' Keeps the previous choice if it survived the filter, otherwise falls back to the first
        ' entry, Free ratio.
        If CurrentSelection IsNot Nothing AndAlso AspectRatioList.Items.Contains(CurrentSelection) Then
            AspectRatioList.SelectedItem = CurrentSelection
        ElseIf AspectRatioList.Items.Count > 0 Then
            AspectRatioList.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Reads W x H between the last pair of parentheses, so Cover (820 x 312) gives 820 and 312.
    ''' Without parentheses the targets keep their values; a part that is not a number is set to 0
    ''' by TryParse.
    ''' </summary>
    Private Shared Sub ParsePlatformSize(Selection As String, ByRef TargetW As Integer, ByRef TargetH As Integer)
        Dim PLeft As Integer = Selection.LastIndexOf("("c)
        Dim PRight As Integer = Selection.LastIndexOf(")"c)
        If PLeft < 0 OrElse PRight <= PLeft Then Return
        Dim Pixels As String = Selection.Substring(PLeft + 1, PRight - PLeft - 1).Trim()
        Dim Parts() As String = Pixels.Split({"x"c, "X"c}, StringSplitOptions.None)
        If Parts.Length = 2 Then
            Integer.TryParse(Parts(0).Trim(), TargetW)
            Integer.TryParse(Parts(1).Trim(), TargetH)
        End If
    End Sub

    ''' <summary>
    ''' Finds the largest RatioW:RatioH rectangle inside the image. A wider source keeps its height,
    ''' so 4000 × 3000 at 1:1 gives 3000 × 3000. A narrower one keeps its width, so the same image
    ''' at 16:9 gives 4000 × 2250.
    ''' </summary>
    Private Shared Sub SetFromRatio(Img As MagickImage, RatioW As Integer, RatioH As Integer, ByRef TargetW As Integer, ByRef TargetH As Integer)
        Dim SourceRatio As Double = Img.Width / Img.Height
        Dim TargetRatio As Double = RatioW / RatioH
        If SourceRatio > TargetRatio Then
            TargetH = CInt(Img.Height)
            TargetW = CInt(TargetH * TargetRatio)
        Else
            TargetW = CInt(Img.Width)
            TargetH = CInt(TargetW / TargetRatio)
        End If
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Save files without trampling input files
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Function GetOutputPath(InputPath As String) As String
        ' Keeps the same folder and base name with the selected extension, so holiday.png with
        ' JPEG selected gives holiday.jpg. Existing files are not checked here; UpdateButtonState
        ' and the batch loop deal with a clash with the source.
        Dim Ext As String = GetOutputExtension()
        Dim Dir As String = IO.Path.GetDirectoryName(InputPath)
        Dim NameOnly As String = IO.Path.GetFileNameWithoutExtension(InputPath)
        Return IO.Path.Combine(Dir, NameOnly & Ext)
    End Function

    Private Function GetOutputExtension() As String
        ' Takes the text from the opening parenthesis and dot up to the closing parenthesis,
        ' keeping the dot, so PNG (.png) gives .png. Falls back to .jpg when nothing is selected
        ' or the label has no such part.
        Dim SelectedText As String = OutputFormatList.SelectedItem?.ToString()
        If SelectedText Is Nothing Then Return ".jpg"
        Dim Start As Integer = SelectedText.IndexOf("(.") : Dim Finish As Integer = SelectedText.IndexOf(")")
        If Start >= 0 AndAlso Finish > Start Then Return SelectedText.Substring(Start + 1, Finish - Start - 1)
        Return ".jpg"
    End Function

    ''' <summary>
    ''' Any extension it does not recognise is written as JPEG. Being Public Shared, it needs no
    ''' form instance.
    ''' </summary>
    Public Shared Function GetMagickFormat(Ext As String) As MagickFormat
        Select Case Ext.ToLower()
            Case ".jpg", ".jpeg", ".jpe", ".jfif" : Return MagickFormat.Jpeg
            Case ".png" : Return MagickFormat.Png
            Case ".bmp", ".dib" : Return MagickFormat.Bmp
            Case ".gif" : Return MagickFormat.Gif
            Case ".webp" : Return MagickFormat.WebP
            Case ".avif" : Return MagickFormat.Avif
            Case ".tif", ".tiff" : Return MagickFormat.Tiff
            Case ".tga" : Return MagickFormat.Tga
            Case ".ico" : Return MagickFormat.Ico
            Case ".jp2", ".j2k" : Return MagickFormat.Jp2
            Case ".pdf" : Return MagickFormat.Pdf
            Case Else : Return MagickFormat.Jpeg
        End Select
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Settings support funtions
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub UpdateButtonState()
        ' With no image, both buttons are off and carry the Convert wording.
        If SourceImage Is Nothing Then
            ConvertButton.Enabled = False : SaveAsButton.Enabled = False
            ConvertButton.Text = "Convert" : SaveAsButton.Text = "Convert As..."
            Return
        End If
        If IsPastedImage Then
            ' Pasted images always show "Save" / "Save As..." because
            ' there is no original file to overwrite or protect.
            ConvertButton.Text = "Save"
            SaveAsButton.Text = "Save As..."
            ConvertButton.Enabled = False       ' Off until user changes a setting
        Else
            ConvertButton.Text = "Convert"
            SaveAsButton.Text = "Convert As..."
            Dim OutputPath As String = GetOutputPath(SourcePath)
            ' Convert is off only when the output path equals the source, ignoring case, and that
            ' file exists. So photo.jpg with JPEG selected is disabled, while photo.png with JPEG
            ' selected is enabled.
            ConvertButton.Enabled = Not IO.File.Exists(OutputPath) OrElse OutputPath.ToLower() <> SourcePath.ToLower()
        End If
        SaveAsButton.Enabled = True
    End Sub

    ''' <summary>
    ''' For pasted images, any user edit enables Save, and LoadingSettings stops restores from
    ''' counting as edits. File images are left alone because their Convert state depends on the
    ''' output path.
    ''' </summary>
    Private Sub MarkUserChange()
        If IsPastedImage AndAlso Not LoadingSettings Then
            ConvertButton.Text = "Save"
            SaveAsButton.Text = "Save As..."
            ConvertButton.Enabled = True
        End If
    End Sub

    Private Sub SaveSettings()
        Try
            ' Stores the index, so the stored value depends on the order of OutputFormats.
            registry.Value("OutputFormat") = OutputFormatList.SelectedIndex.ToString()
            ' Falls back to Free ratio when nothing is selected.
            registry.Value("AspectRatio") = If(AspectRatioList.SelectedItem?.ToString(), "Free ratio")
            registry.Value("Fit") = chk_Fit.Checked.ToString()
            ' The command line reads the format as an extension and the mode as Fit or Fill.
            registry.Value("Format") = GetOutputExtension().TrimStart("."c)
            registry.Value("Mode") = If(chk_Fit.Checked, "Fit", "Fill")
            registry.Value("Quality") = val_Quality.Value.ToString()
            registry.Value("Hue") = val_Hue.Value.ToString()
            registry.Value("Saturation") = val_Saturation.Value.ToString()
            registry.Value("Grayscale") = chk_Grayscale.Checked.ToString()
            ' Stored as the orientation's integer value and cast back in LoadAllSettings.
            registry.Value("Orientation") = CInt(CropOrientation.Orientation).ToString()
            ' A Nothing folder is not written, so the previously stored folder remains.
            If OutputFolder IsNot Nothing Then registry.Value("OutputFolder") = OutputFolder
        Catch
        End Try
    End Sub

    Private Sub LoadAllSettings()
        ' Each assignment below raises its normal handler and a RebuildTarget, while this flag
        ' blocks MarkUserChange.
        LoadingSettings = True
        Try
            LoadOutputSettings()
            Dim Ratio As String = registry.Value("AspectRatio")
            ' A Nothing string compares as empty in Visual Basic, so the greater-than-empty test
            ' skips values that are missing or empty.
            If Ratio > "" AndAlso AspectRatioList.Items.Contains(Ratio) Then
                AspectRatioList.SelectedItem = Ratio
            End If
            Dim Fit As String = registry.Value("Fit")
            ' Boolean.Parse and CInt throw on malformed text, and the Catch then ends the restore,
            ' so settings after a bad one stay as they were. Fill is set to the opposite of Fit,
            ' so exactly one mode is on.
            If Fit > "" Then chk_Fit.Checked = Boolean.Parse(Fit) : chk_Fill.Checked = Not chk_Fit.Checked
            Dim Quality As String = registry.Value("Quality")
            If Quality > "" Then val_Quality.Value = Math.Max(val_Quality.Minimum, Math.Min(val_Quality.Maximum, CInt(Quality)))
            Dim Hue As String = registry.Value("Hue")
            If Hue > "" Then val_Hue.Value = Math.Max(val_Hue.Minimum, Math.Min(val_Hue.Maximum, CInt(Hue)))
            Dim Saturation As String = registry.Value("Saturation")
            If Saturation > "" Then val_Saturation.Value = Math.Max(val_Saturation.Minimum, Math.Min(val_Saturation.Maximum, CInt(Saturation)))
            Dim Gray As String = registry.Value("Grayscale")
            If Gray > "" Then chk_Grayscale.Checked = Boolean.Parse(Gray)
            Dim Orientation As String = registry.Value("Orientation")
            ' Stored as an integer by SaveSettings and converted back implicitly.
            If Orientation > "" Then CropOrientation.Orientation = CInt(Orientation)
        Catch
        End Try
        ' Reset outside the Try, so a failed restore still re-enables MarkUserChange.
        LoadingSettings = False
    End Sub

    ' Restore just the format and output folder from the registry.
    ' Output folder is validated: kept only if the folder still exists
    Private Sub LoadOutputSettings()
        Try
            Dim FormatValue As String = registry.Value("OutputFormat")
            If FormatValue > "" Then
                Dim Index As Integer = CInt(FormatValue)
                ' An index outside the current list is ignored, leaving the selection as it is.
                If Index >= 0 AndAlso Index < OutputFormatList.Items.Count Then OutputFormatList.SelectedIndex = Index
            End If
            Dim FolderValue As String = registry.Value("OutputFolder")
            OutputFolder = If(FolderValue > "" AndAlso IO.Directory.Exists(FolderValue), FolderValue, Nothing)
        Catch
        End Try
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' About Aspecta
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Sub cmd_About_Click(sender As Object, e As EventArgs) Handles cmd_About.Click
        ' The version comes from the running assembly; the libraries report their own versions.
        Dim Credits As String = "Aspecta " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim Licensing As String = "Powered by ImageMagick " & ImageMagick.MagickNET.Version & vbCrLf &
                                  "OrganizicaLib " & OrganizicaLib.Version.GetLibraryVersion()
        OzMessages.AboutBox(Me, "Aspecta", Credits, "by Dana Morrow", Licensing,
                            IO.Path.Combine(Application.StartupPath, "AboutLogo.png"), Nothing)
    End Sub

End Class
