Imports System.Windows.Controls

Partial Public Class EdgeDesignControl : Inherits UserControl

End Class
