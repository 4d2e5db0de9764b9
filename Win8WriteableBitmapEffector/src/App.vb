''' <summary>
''' Starts the app through Main; each launch puts a new Frame in the current window, shows MainPage
''' in it, then activates the window.
''' </summary>
Public NotInheritable Class App
    Inherits Application

    Protected Overrides Sub OnLaunched(e As LaunchActivatedEventArgs)
        Dim rootFrame As New Frame
        Window.Current.Content = rootFrame
        rootFrame.Navigate(GetType(MainPage))
        Window.Current.Activate()
    End Sub

    Shared Sub Main()
        Application.Start(Function(p) New App())
    End Sub

End Class
