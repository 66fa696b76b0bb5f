''' <summary>
''' App.xaml's StartupUri makes this application open MainWindow.xaml at startup.
''' </summary>
Public Class App
    Inherits System.Windows.Application
End Class
