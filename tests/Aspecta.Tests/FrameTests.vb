Imports System.Drawing.Imaging
Imports System.Reflection

''' <summary>
''' The main window under the display, created with a file as the program creates it.
''' </summary>
Public Class FrameTests

    <Fact>
    Public Sub LoadingFillsTheListsAndLimitsBitDepthToTheImage()
        Dim Source As String = MakeImage(Path.Combine(NewFolder(), "photo.png"), 300, 200, ImageFormat.Png)
        WithFrame({Source},
            Sub(Shown)
                Assert.Equal(11, Shown.OutputFormatList.Items.Count)
                ' Sizes larger than 300x200 are left out; ratios and the 170 x 170 profile stay.
                Assert.Contains("16:9", Shown.AspectRatioList.Items.Cast(Of String))
                ' 170 x 170 fits inside 300x200 and stays, while 800 x 500 px exceeds both sides
                ' and is dropped.
                Assert.Contains("Facebook: Profile (170 x 170)", Shown.AspectRatioList.Items.Cast(Of String))
                Assert.DoesNotContain("800 x 500 px", Shown.AspectRatioList.Items.Cast(Of String))
                ' With an 8-bit source the bit-depth slider tops out at step 1, the 8-bit step.
                Assert.Equal(1, Shown.val_BitDepth.Maximum)
                Assert.Equal("8-bit", Shown.val_BitDepth.ValueDisplay)
                Assert.StartsWith("Estimated output file size:", Shown.InfoLabel.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub GifLimitsASixteenBitImageToEightBitAndIcoForcesSquareFill()
        ' A 16-bit PPM lets the slider reach step 2, and loading starts at the source's own depth.
        Dim Source As String = MakeImage16(Path.Combine(NewFolder(), "deep.ppm"), 40, 30)
        WithFrame({Source},
            Sub(Shown)
                Assert.Equal(2, Shown.val_BitDepth.Maximum)
                Assert.Equal(2, Shown.val_BitDepth.Value)

                ' GIF takes only 8 bits, so the value drops from 2 to 1 and the quality slider is
                ' disabled.
                Shown.OutputFormatList.SelectedItem = "GIF (.gif)"
                Assert.Equal(1, Shown.val_BitDepth.Value)
                Assert.Equal("8-bit", Shown.val_BitDepth.ValueDisplay)
                Assert.False(Shown.val_Quality.Enabled)

                ' Fit is checked first so that ICO is seen overriding it: the format forces a
                ' square fill and locks the ratio and Fit controls.
                Shown.chk_Fit.Checked = True
                Shown.OutputFormatList.SelectedItem = "ICO (.ico)"
                Assert.Equal("1:1", Shown.AspectRatioList.SelectedItem)
                Assert.False(Shown.AspectRatioList.Enabled)
                Assert.True(Shown.chk_Fill.Checked)
                Assert.False(Shown.chk_Fit.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub PreviewFollowsTheCropAndItsOrientation()
        Dim Source As String = MakeImage(Path.Combine(NewFolder(), "photo.png"), 300, 200, ImageFormat.Png)
        ' The options preselect the crop; filling 300x200 to 1:1 keeps the shorter side, 200x200.
        WithFrame({Source, "-Aspect=1:1", "-Mode=Fill"},
            Sub(Shown)
                Assert.Equal(New Size(200, 200), Shown.DropZone.Image.Size)

                Shown.AspectRatioList.SelectedItem = "16:9"
                ' The preview's top row at x 150 is sampled under each orientation; 300 * 9 / 16 =
                ' 168.75 gives 169 rows, so TopCenter starts at source row 0 and BottomCenter at
                ' 200 - 169 = 31.
                Shown.CropOrientation.Orientation = OrganizicaLib.Orientations.TopCenter
                Dim Top As Color = CType(Shown.DropZone.Image, Bitmap).GetPixel(150, 0)
                Shown.CropOrientation.Orientation = OrganizicaLib.Orientations.BottomCenter
                Dim Bottom As Color = CType(Shown.DropZone.Image, Bitmap).GetPixel(150, 0)

                ' 300x200 filled to 16:9 keeps 300x169: from the top row of the image, or from row 31.
                Assert.Equal(New Size(300, 169), Shown.DropZone.Image.Size)
                ' The drop zone takes the preview's size as well.
                Assert.Equal(New Size(300, 169), Shown.DropZone.Size)
                ' The two red ranges don't overlap, so the test fails if changing the orientation
                ' leaves the crop where it was.
                Assert.InRange(CInt(Top.R), 250, 255)
                Assert.InRange(CInt(Bottom.R), 205, 220)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnsupportedOrUnreadableFileLeavesTheLoadedImage()
        Dim Folder As String = NewFolder()
        Dim Source As String = MakeImage(Path.Combine(Folder, "photo.png"), 30, 20, ImageFormat.Png)
        Dim Other As String = Path.Combine(Folder, "notes.txt")
        File.WriteAllText(Other, "not an image")
        Dim Broken As String = Path.Combine(Folder, "broken.png")
        File.WriteAllText(Broken, "not an image either")
        WithFrame({Source},
            Sub(Shown)
                ' The preview object itself is held to check it is not replaced.
                Dim Preview As Image = Shown.DropZone.Image
                ' The same load that a double-click on the drop zone makes with the chosen file.
                GetType(Frame).GetMethod("LoadImage", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Shown, {Other})
                ' Same, not Equal: a rejected .txt must not even swap in a new image object, and
                ' saving stays enabled.
                Assert.Same(Preview, Shown.DropZone.Image)
                Assert.Equal(New Size(30, 20), Shown.DropZone.Image.Size)
                Assert.True(Shown.SaveAsButton.Enabled)

                ' A supported extension that fails to load leaves the image to crop as well.
                GetType(Frame).GetMethod("LoadImage", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Shown, {Broken})
                ' Fill at 1:1 yields 20x20 only from the 30x20 source, which shows the broken file
                ' did not replace it.
                Shown.chk_Fill.Checked = True
                Shown.AspectRatioList.SelectedItem = "1:1"
                Assert.Equal(New Size(20, 20), Shown.DropZone.Image.Size)
            End Sub)
    End Sub

    <Fact>
    Public Sub SettingsSavedByConvertAreUsedByABatch()
        Dim Folder As String = NewFolder()
        ' A JPEG source with PNG chosen, so the output gets its own name, photo.png, in the same
        ' folder.
        Dim Source As String = MakeImage(Path.Combine(Folder, "photo.jpg"), 300, 200, ImageFormat.Jpeg)
        WithFrame({Source},
            Sub(Shown)
                Shown.OutputFormatList.SelectedItem = "PNG (.png)"
                Shown.AspectRatioList.SelectedItem = "16:9"
                Shown.chk_Fill.Checked = True
                Shown.val_Hue.Value = 90
                ' The batch below relies on this Convert having stored the format, ratio, fill and
                ' hue.
                Shown.ConvertButton.PerformClick()
            End Sub)
        ' 300 wide filled to 16:9 keeps 168.75, rounded to 169 rows.
        Assert.Equal(New Size(300, 169), ImageSize(Path.Combine(Folder, "photo.png")))

        Dim First As String = MakeImage(Path.Combine(Folder, "a.jpg"), 300, 200, ImageFormat.Jpeg)
        Dim Second As String = MakeImage(Path.Combine(Folder, "b.bmp"), 160, 200, ImageFormat.Bmp)
        ' Only file arguments are given, so the batch takes the settings saved by the window.
        Dim Batch = RunAspecta(Environment.GetFolderPath(Environment.SpecialFolder.Personal), First, Second)

        Assert.Equal(0, Batch.Code)
        Assert.Equal(New Size(300, 169), ImageSize(Path.Combine(Folder, "a.png")))
        ' b.bmp, 160x200, is bound by its width at 16:9: 160 * 9 / 16 = 90 rows.
        Assert.Equal(New Size(160, 90), ImageSize(Path.Combine(Folder, "b.png")))
        ' The same picture as photo.jpg, recoloured by the same saved hue as in the window.
        Using Window As New Bitmap(Path.Combine(Folder, "photo.png")), Batched As New Bitmap(Path.Combine(Folder, "a.png"))
            Dim Expected As Color = Window.GetPixel(150, 80)
            Dim Actual As Color = Batched.GetPixel(150, 80)
            ' A summed channel difference of up to 12 out of 765 is allowed between the two
            ' outputs.
            Assert.InRange(Math.Abs(CInt(Actual.R) - Expected.R) + Math.Abs(CInt(Actual.G) - Expected.G) + Math.Abs(CInt(Actual.B) - Expected.B), 0, 12)
        End Using

        ' A batch over the PNGs just written would write each over itself: both stay as they are.
        Dim Written As Byte() = File.ReadAllBytes(Path.Combine(Folder, "a.png"))
        Dim Again = RunAspecta(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Path.Combine(Folder, "a.png"), Path.Combine(Folder, "b.png"))
        ' Both files are skipped, and the run ends with code 1 instead of 0.
        Assert.Equal(1, Again.Code)
        Assert.Contains("Skipped, the output would overwrite the original", Again.Output)
        ' Byte equality shows the skipped file was not rewritten.
        Assert.Equal(Written, File.ReadAllBytes(Path.Combine(Folder, "a.png")))
    End Sub

    <Fact>
    Public Sub BatchLeavesInputsInTheChosenFormatAndEndsWhenOneImageIsChosen()
        Dim Folder As String = NewFolder()
        Dim First As String = MakeImage(Path.Combine(Folder, "a.png"), 30, 20, ImageFormat.Png)
        Dim Second As String = MakeImage(Path.Combine(Folder, "b.jpg"), 16, 20, ImageFormat.Jpeg)
        Dim Chosen As String = MakeImage(Path.Combine(Folder, "c.bmp"), 12, 10, ImageFormat.Bmp)
        ' Held to show that a.png, already PNG, is not rewritten by its own conversion.
        Dim Original As Byte() = File.ReadAllBytes(First)
        ' b.jpg first: the window shows it, so Convert stays enabled for PNG.
        WithFrame({Second, First},
            Sub(Shown)
                Shown.OutputFormatList.SelectedItem = "PNG (.png)"
                ' Convert covers both inputs: b.jpg becomes b.png at its own 16x20, and a.png
                ' stays byte for byte.
                Shown.ConvertButton.PerformClick()
                Assert.Equal(Original, File.ReadAllBytes(First))
                Assert.Equal(New Size(16, 20), ImageSize(Path.Combine(Folder, "b.png")))

                ' A double-click on the drop zone, with c.bmp chosen in the Open dialog.
                GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Shown.DropZone, {EventArgs.Empty})
                ' The window now holds c.bmp alone, so the next Convert writes just c.png.
                Assert.Equal(New Size(12, 10), Shown.DropZone.Image.Size)
                Shown.ConvertButton.PerformClick()
                Assert.Equal(New Size(12, 10), ImageSize(Path.Combine(Folder, "c.png")))
            End Sub, Chosen)
    End Sub

End Class
