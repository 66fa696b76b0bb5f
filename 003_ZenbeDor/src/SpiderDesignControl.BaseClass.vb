Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports ZenbeDor.Physics

Partial Public Class SpiderDesignControl
    Inherits UserControl
End Class
