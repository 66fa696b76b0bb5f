Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports LicenceClient
Imports Microsoft.Win32
Imports FenneLio.Data
Imports ZenbeDor.FennelioData
Partial Public Class MainWindow
    Inherits Window

    ' CreateLeSectionHeader, CreateLeFieldLabel, CreateLeNumBox 는 Le UI 생성 헬퍼입니다.

    Private Function CreateLeSectionHeader(text As String) As UIElement
        ' Returns a new TextBlock on every call, so each heading can have its own parent, since a
        ' WPF element can sit in only one parent. Its brush is also created fresh each time.
        Return New TextBlock With {
            .Text = text,
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H78, &H35, &HF)),
            .Margin = New Thickness(0, 4, 0, 4)
        }
    End Function

    ''' <summary>
    ''' Unlike the header helper, this returns TextBlock rather than UIElement, so callers can
    ''' change its properties without a cast.
    ''' </summary>
    Private Function CreateLeFieldLabel(text As String) As TextBlock
        Return New TextBlock With {
            .Text = text,
            .FontSize = 11,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 6, 0)
        }
    End Function

    Private Function CreateLeNumBox(value As String, width As Double) As TextBox
        ' The text is stored exactly as given, with no parsing or check, so an empty string gives
        ' an empty box. The right margin of 12 is twice the label's 6.
        Return New TextBox With {
            .Text = value,
            .Width = width,
            .FontSize = 11,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 12, 0),
            .Padding = New Thickness(4, 2, 4, 2)
        }
    End Function

End Class
