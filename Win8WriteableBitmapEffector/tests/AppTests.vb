' Runs the app's Main on typed commands, with two pictures in a new HOME's Pictures/ageRecords.
Public Class AppTests
    ''' <summary>
    ''' Pictures folder under the temporary HOME; only the save test expects files directly inside
    ''' it.
    ''' </summary>
    Private ReadOnly pictures As String
    Private ReadOnly ageRecords As String

    ''' <summary>
    ''' Each test gets a fresh HOME, so pictures written by one test never reach another test's
    ''' gallery.
    ''' </summary>
    Public Sub New()
        Dim home = Directory.CreateTempSubdirectory().FullName
        Environment.SetEnvironmentVariable("HOME", home)
        pictures = Path.Combine(home, "Pictures")
        ageRecords = Directory.CreateDirectory(Path.Combine(pictures, "ageRecords")).FullName
        ' The two names sort so that "first" comes before "second", which makes it GridView index
        ' 0 and the 4x2 picture.
        MakePicture(Path.Combine(ageRecords, "2013010112-first.png"), 4)
        MakePicture(Path.Combine(ageRecords, "2013020203-second.png"), 6)
    End Sub

    ''' <summary>
    ''' Writes a solid-colour PNG that is two pixels high, so the test can tell pictures apart by
    ''' width alone.
    ''' </summary>
    Private Shared Sub MakePicture(path As String, width As Integer)
        Using bitmap As New SKBitmap(width, 2)
            bitmap.Erase(New SKColor(200, 120, 40))
            File.WriteAllBytes(path, bitmap.Encode(SKEncodedImageFormat.Png, 100).ToArray())
        End Using
    End Sub

    ' Each element's last printed state, and each other line printed.
    Private Shared Function Run(ParamArray commands As String()) As Dictionary(Of String, String)
        Dim output As New StringWriter
        ' Commands are joined by line feeds and fed to Main as standard input, one command per
        ' line.
        Console.SetIn(New StringReader(String.Join(vbLf, commands)))
        Console.SetOut(output)
        App.Main()
        Dim state As New Dictionary(Of String, String)
        For Each line In output.ToString().Split(vbLf)
            ' The split gives at most two parts, so a value that contains ": " stays whole; a line
            ' without ": " maps to itself.
            Dim parts = line.Split(": ", 2)
            ' A later line for the same key overwrites an earlier one, which keeps only the final
            ' state.
            state(parts(0)) = parts.Last()
        Next
        Return state
    End Function

    <Fact>
    Public Sub StartShowsTheGalleryAndEnablesTheListOnlyWithPicturesInTheRoot()
        Dim state = Run()
        Assert.Equal("2 items, selected -1", state("GridView1"))
        Assert.Equal("[一覧] off", state("ichiranButton"))
        Assert.Equal("[幕末] off", state("bakumatsuButton"))

        ' With ageRecords moved away and one PNG in the root, start must recreate the empty folder
        ' and enable the list button.
        Directory.Move(ageRecords, Path.Combine(pictures, "old"))
        MakePicture(Path.Combine(pictures, "a.png"), 1)
        state = Run()
        Assert.True(Directory.Exists(ageRecords))
        Assert.Equal("0 items, selected -1", state("GridView1"))
        Assert.Equal("[一覧] on", state("ichiranButton"))
    End Sub

    <Fact>
    Public Sub PickingAPictureShowsItAndResetsSaveAndTheMessage()
        ' The last selection, index 1, is the 6x2 picture, and it clears the save button and the
        ' message that the earlier steps set.
        Dim state = Run("select GridView1 0", "click grayButton", "click saveButton", "select GridView1 -1", "click grayButton", "select GridView1 1")
        Assert.Equal("BitmapImage 6x2", state("Image1"))
        Assert.Equal("[コントラスト] on", state("contrastButton"))
        Assert.Equal("[保存] off", state("saveButton"))
        Assert.Equal("""""", state("messageTextBlock"))
    End Sub

    <Fact>
    Public Sub SearchSelectsTheFirstNameWhoseFirstTenCharactersMatch()
        ' a.png sorts after both digit names, so index 1 stays "2013020203-second" among the three
        ' items.
        MakePicture(Path.Combine(ageRecords, "a.png"), 1)
        Assert.Equal("3 items, selected 1", Run("type searchTextBox 2013020203", "click okButton")("GridView1"))
        ' A seven-character query matches no ten-character prefix, so nothing is selected and no
        ' image is shown.
        Assert.Equal("empty", Run("type searchTextBox 2013020", "click okButton")("Image1"))
    End Sub

    <Fact>
    Public Async Function EachEffectButtonShowsItsEffectOnThePictureAsReadAfresh() As Task
        ' Min picks the path that sorts first, the same 4x2 picture that GridView index 0 selects.
        Dim original = Await WriteableBitmapExtensions.FromStreamAsync(File.OpenRead(Directory.GetFiles(ageRecords).Min()))
        Dim effects As New Dictionary(Of String, WriteableBitmap) From {
            {"bakumatsuButton", Await original.EffectBakumatsuAsync()},
            {"grayButton", original.EffectGrayscale()},
            {"negativeButton", original.EffectNegative()},
            {"sepiaButton", original.EffectSepia()},
            {"SaturationButton", original.EffectSaturation(1)},
            {"VignettingButton", Await original.EffectVignettingAsync(1)},
            {"ToycameraButton", Await original.EffectToycameraAsync()},
            {"PosterizeButton", original.EffectPosterize(255)},
            {"contrastButton", original.EffectContrast(1)}}
        For Each effect In effects
            ' Negative first: each effect applies to the file, not to what is shown.
            Dim state = Run("select GridView1 0", "click negativeButton", "click " & effect.Key)
            Assert.Equal("[保存] on", state("saveButton"))
            ' After Run, the page is read back through the window's Frame to get the bitmap that
            ' is actually shown.
            Dim shown As WriteableBitmap = CType(CType(Window.Current.Content, Frame).Content, MainPage).Image1.Source
            Assert.Equal(effect.Value.PixelBuffer.ToArray(), shown.PixelBuffer.ToArray())
        Next
    End Function

    <Fact>
    Public Sub SaveWritesA640x480JpegNamedByTheTimeToPictures()
        Dim state = Run("select GridView1 0", "click sepiaButton", "click saveButton")
        Assert.Equal("""Picturesフォルダに保存しました。""", state("messageTextBlock"))
        Assert.Equal("[一覧] on", state("ichiranButton"))
        ' GetFiles lists only files, so the ageRecords folder does not count and the saved JPEG
        ' must be the root's only file.
        Dim saved = Assert.Single(Directory.GetFiles(pictures))
        Assert.Matches("/\d{14}\.jpg$", saved)
        Using codec = SKCodec.Create(saved)
            Assert.Equal(SKEncodedImageFormat.Jpeg, codec.EncodedFormat)
            Assert.Equal(New SKSizeI(640, 480), codec.Info.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ListShowsEachPictureInTheRootOnceHoweverOftenClicked()
        MakePicture(Path.Combine(pictures, "a.png"), 2)
        MakePicture(Path.Combine(pictures, "b.png"), 2)
        ' Two clicks with two root pictures must still give 2 items, not 4.
        Assert.Equal("2 items, selected -1", Run("click ichiranButton", "click ichiranButton")("ListBox1"))
    End Sub
End Class
