' Shows the pictures from the "ageRecords" subfolder of the Pictures library in a grid, applies
' the effect chosen by a button to the selected picture, displays the result and saves it as a
' JPEG to the Pictures library. OnNavigatedTo fills myImageList, fileNameList and GridView1.Items
' in the same order, so GridView1.SelectedIndex addresses all three. Each effect handler decodes
' the selected file again through GetSelectedImageAsync, so effects do not stack. Saving is
' possible only after an effect, and a new selection turns it off again. The ichiran button lists
' every file in the Pictures library in ListBox1.
Imports System.IO
Imports Windows.Storage
Imports Windows.Storage.Streams
Imports Windows.UI.Xaml.Controls
Imports Windows.UI.Xaml.Media.Imaging
Imports Dorvelia.Media

Public NotInheritable Class MainPage
    Inherits Page

    ''' <summary>
    ''' Kept parallel to fileNameList and GridView1.Items, so index i in each of them refers to the
    ''' same file.
    ''' </summary>
    Dim myImageList As New List(Of BitmapImage)
    Dim myPictureFiles As IReadOnlyList(Of IStorageFile)
    Dim fileNameList As New List(Of String)
    Dim mySubFolder As StorageFolder
    ''' <summary>
    ''' Latest effect result; it is also placed in Image1, which is where saveButton_Click reads the
    ''' bitmap from.
    ''' </summary>
    Dim mySource As WriteableBitmap

    Private Sub GridView1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles GridView1.SelectionChanged
        ' SelectedIndex is -1 when nothing is selected, so every effect button is disabled and
        ' Image1 is cleared.
        Dim picked As Boolean = Me.GridView1.SelectedIndex >= 0
        Me.bakumatsuButton.IsEnabled = picked
        Me.grayButton.IsEnabled = picked
        Me.negativeButton.IsEnabled = picked
        Me.sepiaButton.IsEnabled = picked
        Me.SaturationButton.IsEnabled = picked
        Me.VignettingButton.IsEnabled = picked
        Me.ToycameraButton.IsEnabled = picked
        Me.PosterizeButton.IsEnabled = picked
        Me.contrastButton.IsEnabled = picked
        ' Image1 now shows the unprocessed BitmapImage, which saveButton_Click cannot treat as a
        ' WriteableBitmap.
        Me.saveButton.IsEnabled = False

        ' VB's If operator evaluates only the chosen branch, so Item(-1) is never read when
        ' nothing is picked.
        Dim myImage As BitmapImage = If(picked, myImageList.Item(Me.GridView1.SelectedIndex), Nothing)
        Me.Image1.Source = myImage
        Me.messageTextBlock.Text = String.Empty
    End Sub

    Private Sub okButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles okButton.Click
        Dim i As Integer = 0
        ' The counter i is used as the grid index, so this relies on fileNameList and
        ' GridView1.Items having the same order. Exit For keeps the first match, and when nothing
        ' matches the selection stays as it was.
        For Each s As String In fileNameList.ToList
            ' Only the first 10 characters of the file name (all of a shorter one) are compared, and
            ' they must equal the whole search text. For example, "abcdefghij.jpg" matches the
            ' search "abcdefghij", but the search "abc" matches nothing.
            Dim selectName As String = Left(s, 10)
            If selectName = searchTextBox.Text Then
                Me.GridView1.SelectedIndex = i
                Me.GridView1.ScrollIntoView(Me.GridView1.Items(i))
                Exit For
            End If
            i = i + 1
        Next
    End Sub

    Protected Overrides Async Sub OnNavigatedTo(e As Windows.UI.Xaml.Navigation.NavigationEventArgs)
        Dim myPictures As StorageFolder = KnownFolders.PicturesLibrary
        Dim myPictureFiles As IReadOnlyList(Of IStorageFile) = Await myPictures.GetFilesAsync()
        If myPictureFiles.Count > 0 Then
            Me.ichiranButton.IsEnabled = True
        Else
            Me.ichiranButton.IsEnabled = False
        End If

        ' OpenIfExists creates the folder on the first run and reuses it after that;
        ' GetSelectedImageAsync depends on mySubFolder being set here.
        mySubFolder = Await myPictures.CreateFolderAsync("ageRecords", CreationCollisionOption.OpenIfExists)

        Dim myFiles As IReadOnlyList(Of IStorageFile) = Await mySubFolder.GetFilesAsync
        For Each myFile As IStorageFile In myFiles
            Dim bi As New BitmapImage
            Using myStream = Await myFile.OpenReadAsync
                ' SetSource reads the stream while it is still open, before Using disposes it.
                bi.SetSource(myStream)
            End Using
            Me.myImageList.Add(bi)
            Me.fileNameList.Add(Path.GetFileName(myFile.Path))

            Dim img As New Image
            img.Width = 320
            img.Height = 240
            img.Source = bi
            GridView1.Items.Add(img)
        Next
    End Sub

    Private Async Function GetSelectedImageAsync() As Task(Of WriteableBitmap)
        ' A BitmapImage exposes no pixels, so the file is found again by its name at the selected
        ' index and decoded into a WriteableBitmap.
        Dim selFile As StorageFile = Await mySubFolder.GetFileAsync(fileNameList(Me.GridView1.SelectedIndex))
        Using selStream As IRandomAccessStreamWithContentType = Await selFile.OpenReadAsync
            ' Awaiting inside the Using keeps the stream open until FromStreamAsync has finished
            ' decoding.
            Return Await selStream.FromStreamAsync
        End Using
    End Function

    Private Async Sub bakumatsuButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles bakumatsuButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        ' Some effects are awaited and others return immediately, but all of them yield a
        ' WriteableBitmap that is stored in mySource.
        Me.mySource = Await myBitmap.EffectBakumatsuAsync
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub grayButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles grayButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectGrayscale
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub negativeButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles negativeButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectNegative
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub sepiaButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles sepiaButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectSepia
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub SaturationButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles SaturationButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectSaturation(1)
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub VignettingButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles VignettingButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = Await myBitmap.EffectVignettingAsync(1)
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub ToycameraButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles ToycameraButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = Await myBitmap.EffectToycameraAsync
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub PosterizeButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles PosterizeButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectPosterize(255)
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub contrastButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles contrastButton.Click
        Dim myBitmap = Await GetSelectedImageAsync()
        Me.mySource = myBitmap.EffectContrast(1)
        Me.Image1.Source = Me.mySource
        Me.saveButton.IsEnabled = True
    End Sub

    Private Async Sub saveButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles saveButton.Click
        ' This cast works because saveButton is enabled only after an effect handler has put a
        ' WriteableBitmap into Image1.
        Dim myBitmap As WriteableBitmap = Me.Image1.Source
        ' The name is the local time at 14 digits, so 14:05:09 ends in "140509"; the image is
        ' saved as 640 by 480.
        Await myBitmap.SaveAsync(ImageFormat.Jpeg, ImageDirectories.PicturesLibrary, Date.Now.ToString("yyyyMMddHHmmss"), 640, 480)
        ' After a save the Pictures library holds at least one file, so the list button can be
        ' used.
        Me.ichiranButton.IsEnabled = True
        Me.messageTextBlock.Text = "Picturesフォルダに保存しました。"
    End Sub

    Private Async Sub ichiranButton_Click(sender As Object, e As Windows.UI.Xaml.RoutedEventArgs) Handles ichiranButton.Click
        Dim myPictures As StorageFolder = KnownFolders.PicturesLibrary
        Dim myPictureFiles = Await myPictures.GetFilesAsync()

        ' Cleared first, so that repeated clicks rebuild the list instead of adding duplicates.
        Me.ListBox1.Items.Clear()
        ' Every file is decoded as an image with no filter on its type, each shown in a 320 by 240
        ' tile like those in the grid.
        For Each myFile As IStorageFile In myPictureFiles
            Dim bi As New BitmapImage
            Using myStream = Await myFile.OpenReadAsync
                bi.SetSource(myStream)
            End Using
            Dim img As New Image
            img.Width = 320
            img.Height = 240
            img.Source = bi
            ListBox1.Items.Add(img)
        Next
    End Sub

End Class
