Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Net.Http.Json

''' <summary>
''' A WPF Window subclass that declares no members, so it adds no behaviour beyond the base Window.
''' </summary>
Class MainWindow
    Inherits System.Windows.Window
End Class 
