Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

''' <summary>
''' Each test gets its own fresh folder: xUnit builds a new instance for every test and calls
''' Dispose after it, which deletes the folder with everything in it.
''' </summary>
Public Class FileEditTest
    Implements IDisposable
    Private ReadOnly Fe As New ClFileEdit
    ''' <summary>
    ''' The Guid in "N" form makes the folder name unique, so tests in separate runs never share
    ''' files.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "CalvaNiaFileEdit" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' A 40x20 picture, white with a red 10x10 square in its top-left corner.
    ''' </summary>
    Private Function MarkedImage(ByVal name As String) As String
        ' Saved through SaveImage, so the file's format follows the extension that the caller
        ' picks.
        Dim file As String = Path.Combine(Dir, name)
        Using bmp As New Bitmap(40, 20, PixelFormat.Format24bppRgb), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Red, 0, 0, 10, 10)
            Fe.SaveImage(bmp, file)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Checks the size, red at (x, y) and white at the point mirrored through the centre. This
    ''' proves the square sits in one corner and the picture isn't all red. For w=20, h=40, x=15,
    ''' y=5, white is checked at (4, 34).
    ''' </summary>
    Private Sub AssertMarked(ByVal file As String, ByVal w As Integer, ByVal h As Integer, ByVal x As Integer, ByVal y As Integer)
        Using bmp As New Bitmap(file)
            Assert.Equal(New Size(w, h), bmp.Size)
            Assert.Equal(Color.Red.ToArgb, bmp.GetPixel(x, y).ToArgb)
            Assert.Equal(Color.White.ToArgb, bmp.GetPixel(w - 1 - x, h - 1 - y).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub RotateImgTurnsAQuarterEachWay()
        ' Turning right maps the 40x20 picture to 20x40 and moves the top-left square to the
        ' top-right, centred near (15, 5). Turning left restores (5, 5). A second left turn takes
        ' the square to the bottom-left, near (5, 35). The turns act on the same file one after
        ' another.
        For Each ext As String In {".png", ".bmp", ".tif"}
            Dim file As String = MarkedImage("r" & ext)
            Assert.True(Fe.RotateImg(file, True))
            AssertMarked(file, 20, 40, 15, 5)
            Assert.True(Fe.RotateImg(file, False))
            AssertMarked(file, 40, 20, 5, 5)
            Assert.True(Fe.RotateImg(file, False))
            AssertMarked(file, 20, 40, 5, 35)
            ' Expects no rR90.tmp left in the folder after the turns.
            Assert.False(IO.File.Exists(Path.Combine(Dir, "rR90.tmp")))
        Next
    End Sub

    <Fact>
    Public Sub FlipImgMirrorsEachWay()
        For Each ext As String In {".png", ".bmp", ".tif"}
            Dim file As String = MarkedImage("f" & ext)
            ' Flips add up on the same file. The first mirrors left to right, moving the square to
            ' (35, 5), and the second mirrors top to bottom, moving it to (35, 15).
            Assert.True(Fe.FlipImg(file, True))
            AssertMarked(file, 40, 20, 35, 5)
            Assert.True(Fe.FlipImg(file, False))
            AssertMarked(file, 40, 20, 35, 15)
        Next
    End Sub

    ''' <summary>
    ''' Expects both methods to return False for a read-only file, a GIF and an 8-bit indexed PNG.
    ''' The read-only picture must come out unchanged, and no iR90.tmp may stay behind.
    ''' </summary>
    <Fact>
    Public Sub RotateAndFlipRefuseReadOnlyAndUnknownFiles()
        Dim file As String = MarkedImage("ro.png")
        IO.File.SetAttributes(file, FileAttributes.ReadOnly)
        Assert.False(Fe.RotateImg(file, True))
        Assert.False(Fe.FlipImg(file, True))
        AssertMarked(file, 40, 20, 5, 5)
        Dim gif As String = Path.Combine(Dir, "a.gif")
        Call New Bitmap(4, 4).Save(gif, ImageFormat.Gif)
        Assert.False(Fe.RotateImg(gif, True))
        Assert.False(Fe.FlipImg(gif, True))
        Dim indexed As String = Path.Combine(Dir, "i.png")
        Call New Bitmap(4, 4, PixelFormat.Format8bppIndexed).Save(indexed, ImageFormat.Png)
        Assert.False(Fe.RotateImg(indexed, True))
        Assert.False(Fe.FlipImg(indexed, True))
        Assert.False(IO.File.Exists(Path.Combine(Dir, "iR90.tmp")))
    End Sub

    <Fact>
    Public Sub SaveImageWritesTheFormatOfTheExtension()
        ' .tif and .tiff must both give TIFF, and the formats are compared by their Guid.
        Dim formats As New Dictionary(Of String, ImageFormat) From {
            {".jpg", ImageFormat.Jpeg}, {".bmp", ImageFormat.Bmp}, {".tif", ImageFormat.Tiff}, {".tiff", ImageFormat.Tiff}, {".png", ImageFormat.Png}}
        Using bmp As New Bitmap(8, 8)
            For Each f In formats
                Fe.SaveImage(bmp, Path.Combine(Dir, "two" & f.Key))
                ' Each extension is saved once with and once without the third argument. Both
                ' files must be read back in the extension's format.
                Fe.SaveImage(bmp, Path.Combine(Dir, "three" & f.Key), 50)
                For Each name As String In {"two", "three"}
                    Using img As Image = Image.FromFile(Path.Combine(Dir, name & f.Key))
                        Assert.Equal(f.Value.Guid, img.RawFormat.Guid)
                    End Using
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' ShortName joins the kept parts with the platform's separator, so it is read back as "\".
    ''' </summary>
    Private Function Shortened(ByVal fullpath As String, ByVal maxlen As Integer) As String
        Return Fe.ShortName(fullpath, maxlen).Replace(Path.DirectorySeparatorChar, "\"c)
    End Function

    <Fact>
    Public Sub ShortNameDropsLeadingFoldersStepByStep()
        ' The path is 31 characters long. At 30, dropping C:\a leaves 30 characters. At 25 the
        ' next folder goes too, leaving 21. At 20 only ...\file.txt (12) remains. The UNC case
        ' keeps its leading \\. A path with only C:\a before the file name comes back whole, even
        ' past a limit of 5.
        Assert.Equal("...\bbbbbbbb\cccccccc\file.txt", Shortened("C:\a\bbbbbbbb\cccccccc\file.txt", 30))
        Assert.Equal("...\cccccccc\file.txt", Shortened("C:\a\bbbbbbbb\cccccccc\file.txt", 25))
        Assert.Equal("...\file.txt", Shortened("C:\a\bbbbbbbb\cccccccc\file.txt", 20))
        Assert.Equal("...\cccccccc\dddd", Shortened("C:\a\bbbbbbbb\cccccccc\dddd", 20))
        Assert.Equal("...\dddd", Shortened("C:\a\bbbbbbbb\cccccccc\dddd", 15))
        Assert.Equal("\\...\folder\file.txt", Shortened("\\server\share\folder\file.txt", 20))
        Assert.Equal("C:\a\file.txt", Shortened("C:\a\file.txt", 5))
        Assert.Equal("C:\a\b\file.txt", Shortened("C:\a\b\file.txt", 50))
    End Sub

    ''' <summary>
    ''' Each file holds its own name as content, so a later read tells which file arrived where.
    ''' Missing parent folders are created.
    ''' </summary>
    Private Function NewFile(ByVal name As String) As String
        Dim file As String = Path.Combine(Dir, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, name)
        Return file
    End Function

    ''' <summary>
    ''' XDG_DATA_HOME sends the trash into the test folder. Following the freedesktop trash layout,
    ''' the file lands in Trash/files and its original path is recorded in
    ''' Trash/info/NAME.trashinfo. A second call on the now-missing file must return False.
    ''' </summary>
    <Fact>
    Public Sub DeleteFilesToRecycleBinMovesIntoTheTrash()
        Dim data As String = Path.Combine(Dir, "data")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", data)
        Dim file As String = NewFile("bin.txt")
        Assert.True(Fe.DeleteFilesToRecycleBin(New ArrayList({file}), True))
        Assert.False(IO.File.Exists(file))
        Assert.Equal("bin.txt", IO.File.ReadAllText(Path.Combine(data, "Trash", "files", "bin.txt")))
        Assert.Contains("Path=" & file, IO.File.ReadAllText(Path.Combine(data, "Trash", "info", "bin.txt.trashinfo")))
        Assert.False(Fe.DeleteFilesToRecycleBin(New ArrayList({file}), True))
    End Sub

    <Fact>
    Public Sub MoveFilesIntoAFolderOrOntoTargets()
        ' Zero means success. The folder "to" doesn't exist yet, and the file must still arrive
        ' there.
        Dim file As String = NewFile("m.txt")
        Assert.Equal(0, Fe.MoveFiles(New ArrayList({file}), Path.Combine(Dir, "to"), True))
        Assert.False(IO.File.Exists(file))
        Assert.Equal("m.txt", IO.File.ReadAllText(Path.Combine(Dir, "to", "m.txt")))
        ' With a list of targets, each file is moved onto the named path. Moving the old path
        ' again, after it is gone, must give a non-zero result.
        Assert.Equal(0, Fe.MoveFiles(New ArrayList({Path.Combine(Dir, "to", "m.txt")}), New ArrayList({Path.Combine(Dir, "n.txt")}), True))
        Assert.Equal("m.txt", IO.File.ReadAllText(Path.Combine(Dir, "n.txt")))
        Assert.NotEqual(0, Fe.MoveFiles(New ArrayList({file}), Dir, True))
    End Sub

    <Fact>
    Public Sub CopyFilesIntoAFolderOrOntoTargets()
        Dim file As String = NewFile("c.txt")
        Assert.Equal(0, Fe.CopyFiles(New ArrayList({file}), Path.Combine(Dir, "to"), True))
        Assert.Equal("c.txt", IO.File.ReadAllText(Path.Combine(Dir, "to", "c.txt")))
        ' Copying into the file's own folder must not overwrite the file; the copy is named "c -
        ' Copy.txt".
        Assert.Equal(0, Fe.CopyFiles(New ArrayList({file}), Dir, True))
        Assert.Equal("c.txt", IO.File.ReadAllText(Path.Combine(Dir, "c - Copy.txt")))
        Assert.Equal(0, Fe.CopyFiles(New ArrayList({file}), New ArrayList({Path.Combine(Dir, "d.txt")}), True))
        Assert.Equal("c.txt", IO.File.ReadAllText(Path.Combine(Dir, "d.txt")))
        Assert.Equal("c.txt", IO.File.ReadAllText(file))
        ' A missing source gives a non-zero result.
        Assert.NotEqual(0, Fe.CopyFiles(New ArrayList({Path.Combine(Dir, "none.txt")}), Dir, True))
    End Sub
End Class
