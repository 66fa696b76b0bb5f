Imports FenneLio.Data
Imports FenneLio.Enumerations
Imports FenneLio.Units
Imports ZenbeDor.Overrides
Imports ZenbeDor.Utilities
Imports ZenbeDor.Units
Imports Microsoft.Win32
Imports FenneLio.Model
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports FenneLio.ModelReverse

Partial Public Class ReverseFenneLioControl
    Inherits UserControl

#Region "Variables"

#End Region

End Class
