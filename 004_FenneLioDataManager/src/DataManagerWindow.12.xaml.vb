Imports System.Windows

Partial Public Class DataManagerWindow
    Inherits Window

End Class
