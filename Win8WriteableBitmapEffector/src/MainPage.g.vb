' What the XAML compiler generates for MainPage.xaml. DesignerGenerated has the constructor call InitializeComponent.
<DesignerGenerated>
Partial Class MainPage
    Friend WithEvents searchTextBox As TextBox
    Friend WithEvents okButton As Button
    Friend WithEvents GridView1 As GridView
    Friend WithEvents Image1 As Image
    Friend WithEvents bakumatsuButton As Button
    Friend WithEvents grayButton As Button
    Friend WithEvents negativeButton As Button
    Friend WithEvents sepiaButton As Button
    Friend WithEvents SaturationButton As Button
    Friend WithEvents VignettingButton As Button
    Friend WithEvents ToycameraButton As Button
    Friend WithEvents PosterizeButton As Button
    Friend WithEvents contrastButton As Button
    Friend WithEvents saveButton As Button
    Friend WithEvents ichiranButton As Button
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents messageTextBlock As TextBlock

    Private Sub InitializeComponent()
        Application.LoadComponent(Me, New Uri("ms-appx:///MainPage.xaml"))
    End Sub
End Class
