Imports System.Drawing.Imaging
Imports OrganizicaLib

''' <summary>
''' The command line, run as the built Aspecta.exe with HOME in a fresh folder.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Each argument runs in its own process, and help, the question mark and an option the program
    ''' does not know all exit with 0 and print the usage line.
    ''' </summary>
    <Fact>
    Public Sub HelpQuestionMarkAndUnknownOptionsPrintUsage()
        Dim Home As String = NewFolder()
        For Each Arg As String In {"-Help", "-?", "-Unknown=1"}
            Dim Result = RunAspecta(Home, Arg)
            Assert.Equal(0, Result.Code)
            Assert.Contains("Usage: Aspecta [file1] [file2] ... [options]", Result.Output)
        Next
    End Sub

    <Fact>
    Public Sub HeadlessConversionWritesTheAskedFormatAndSize()
        Dim Folder As String = NewFolder()
        Dim Source As String = MakeImage(Path.Combine(Folder, "photo.bmp"), 300, 200, ImageFormat.Bmp)
        Dim Output As String = Path.Combine(Folder, "square.png")

        ' Option names match regardless of case, so -display here and -Display below are the same
        ' option.
        Dim Result = RunAspecta(Folder, Source, "-display=None", "-Format=png", "-Aspect=1:1", "-Mode=Fill", "-Output=" & Output)

        Assert.Equal(0, Result.Code)
        Using Written As Image = Image.FromFile(Output)
            Assert.Equal(ImageFormat.Png, Written.RawFormat)
            ' A 1:1 Fill of the 300x200 source is expected at 200x200, the source's shorter side.
            Assert.Equal(New Size(200, 200), Written.Size)
        End Using

        ' A height alone keeps the source's ratio.
        Dim Lower As String = Path.Combine(Folder, "lower.png")
        Assert.Equal(0, RunAspecta(Folder, Source, "-Display=None", "-Height=100", "-Output=" & Lower).Code)
        ' The width follows the source ratio: 300 × 100 / 200 = 150.
        Assert.Equal(New Size(150, 100), ImageSize(Lower))
    End Sub

    <Fact>
    Public Sub MissingFileGivesOneAndCappedBitDepthGivesTwo()
        Dim Folder As String = NewFolder()
        Dim Source As String = MakeImage(Path.Combine(Folder, "photo.png"), 30, 20, ImageFormat.Png)

        ' Exit 1 marks a file that cannot be read, and exit 2 marks a warning, because the capped
        ' run still writes its output.
        Dim Missing = RunAspecta(Folder, Path.Combine(Folder, "none.png"), "-Display=None")
        Dim Capped = RunAspecta(Folder, Source, "-Display=None", "-BitDepth=16")

        Assert.Equal(1, Missing.Code)
        Assert.Contains("File not found", Missing.Output)
        Assert.Equal(2, Capped.Code)
        Assert.Contains("BitDepth capped: requested 16-bit, source is 8-bit", Capped.Output)
        ' With no -Format, no -Output and no saved settings in the fresh HOME, the output is a
        ' JPEG beside the source, named after it.
        Assert.True(File.Exists(Path.Combine(Folder, "photo.jpg")))
    End Sub

    <Fact>
    Public Sub ResetClearsASavedFormat()
        ' The test host's own registry, which a run with the same HOME reads.
        Dim Home As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        ' This reads and writes the same registry as the child process, because Home is the test
        ' host's own folder.
        Dim Settings As New SystemRegistry("Aspecta", "Organizica")
        Dim Folder As String = NewFolder()
        Dim Source As String = MakeImage(Path.Combine(Folder, "photo.bmp"), 30, 20, ImageFormat.Bmp)
        Settings.Value("Format") = "png"
        ' With png saved and no -Format given, the run uses the saved format.
        Assert.Equal(0, RunAspecta(Home, Source, "-Display=None").Code)
        Assert.True(File.Exists(Path.Combine(Folder, "photo.png")))

        Dim Reset = RunAspecta(Home, "-Reset")
        Dim After = RunAspecta(Home, Source, "-Display=None")

        Assert.Contains("Aspecta settings have been reset.", Reset.Output)
        ' Reset removes the saved key, so it reads back as Nothing and the next run falls back to
        ' JPEG.
        Assert.Null(Settings.Value("Format"))
        Assert.Equal(0, After.Code)
        Assert.True(File.Exists(Path.Combine(Folder, "photo.jpg")))
        ' Nothing left to remove is no error.
        Settings.DeleteApp()
    End Sub

    <Fact>
    Public Sub ArgumentsSplitIntoOptionsAndFiles()
        ' Arguments starting with a dash are options and the rest are input files, while -Output
        ' fills OutputFile rather than the file list.
        Dim Args As New CommandLineArgs({"a.png", "-display=None", "-Grayscale", "-Hue=abc", "-Sharp=false", "b.jpg", "-Output=c.gif", "-?"})

        Assert.False(Args.IsEmpty)
        Assert.True(New CommandLineArgs({}).IsEmpty)
        Assert.Equal({"a.png", "b.jpg"}, Args.InputFiles)
        Assert.Equal(2, Args.InputFileCount)
        Assert.Equal("a.png", Args.InputFile)
        Assert.Equal("c.gif", Args.OutputFile)
        Assert.True(Args.Has("Display"))
        Assert.True(Args.Has("?"))
        Assert.Equal("None", Args.Value("DISPLAY", "x"))
        ' For a flag with no value, Value returns the default and BoolValue returns true, and a
        ' missing option returns its default.
        Assert.Equal("x", Args.Value("Grayscale", "x"))
        Assert.True(Args.BoolValue("Grayscale", False))
        Assert.False(Args.BoolValue("Sharp", True))
        Assert.True(Args.BoolValue("Reset", True))
        ' A value that is not a number falls back to the default, the same as a missing option.
        Assert.Equal(7, Args.IntValue("Hue", 7))
        Assert.Equal(7, Args.IntValue("Width", 7))
        Assert.Null(New CommandLineArgs({"-Display=None"}).InputFile)
    End Sub

End Class
