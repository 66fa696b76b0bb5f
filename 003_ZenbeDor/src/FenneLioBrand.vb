Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Shapes

''' <summary>
''' FenneLio brand mark — used by windows + print stamp.
''' Style B: italic red D, red iris.
''' </summary>
Public Module FenneLioBrand
    ''' <summary>
    ''' Native design size of the mark; every child below is placed in this 320 by 130 space and
    ''' only scaled at the end.
    ''' </summary>
    Private Const NativeW As Double = 320
    Private Const NativeH As Double = 130

    ''' <summary>Stamp the logo on a canvas (top-right by default).</summary>
    Public Sub Stamp(cv As Canvas, Optional width As Double = 92.0,
                     Optional opacity As Double = 0.45,
                     Optional margin As Double = 8.0)
        ' Stamp always builds the light-background palette, since onDark is passed as False.
        Dim el = BuildLogoElement(width, opacity, False)
        ' Anchoring by Right keeps the mark in the top-right corner however wide cv becomes,
        ' with the same margin from the top edge.
        Canvas.SetRight(el, margin)
        Canvas.SetTop(el, margin)
        cv.Children.Add(el)
    End Sub

    ''' <summary>Build a scaled FrameworkElement of the logo (for FlowDocument, etc).</summary>
    Public Function BuildLogoElement(Optional width As Double = 92.0,
                                     Optional opacity As Double = 0.45,
                                     Optional onDark As Boolean = False) As FrameworkElement
        ' With onDark the near-black becomes near-white and the red becomes lighter, so both
        ' stay visible against a dark background.
        Dim black = If(onDark, New SolidColorBrush(Color.FromRgb(240, 240, 240)),
                                New SolidColorBrush(Color.FromRgb(10, 10, 10)))
        Dim red = If(onDark, New SolidColorBrush(Color.FromRgb(255, 85, 51)),
                              New SolidColorBrush(Color.FromRgb(204, 34, 0)))

        Dim cv As New Canvas() With {.Width = NativeW, .Height = NativeH, .Background = Brushes.Transparent}

        ' mkR draws a stroked ring of radius r centred at (58, 60) by offsetting its top-left
        ' corner by r; for r = 32 the ring spans 26 to 90 across and 28 to 92 down.
        Dim mkR = Sub(r As Double, sw As Double)
                      Dim e As New Ellipse() With {.Width = r * 2, .Height = r * 2, .Stroke = black, .StrokeThickness = sw}
                      Canvas.SetLeft(e, 58 - r)
                      Canvas.SetTop(e, 60 - r)
                      cv.Children.Add(e)
                  End Sub
        mkR(32, 4.0)
        mkR(17, 2.8)
        ' The filled iris is 11.2 wide, and 52.4 = 58 - 5.6 and 54.4 = 60 - 5.6 centre it
        ' inside both rings.
        Dim iris As New Ellipse() With {.Width = 11.2, .Height = 11.2, .Fill = red}
        Canvas.SetLeft(iris, 52.4)
        Canvas.SetTop(iris, 54.4)
        cv.Children.Add(iris)

        ' The lettering starts at x 106, just right of the outer ring's edge at 90.
        Dim line1 As New TextBlock() With {.FontFamily = New FontFamily("Arial"), .FontSize = 58}
        line1.Inlines.Add(New Run("Spea") With {.FontWeight = FontWeights.Black, .Foreground = black})
        line1.Inlines.Add(New Run("D") With {.FontWeight = FontWeights.Black, .FontStyle = FontStyles.Italic, .Foreground = red})
        Canvas.SetLeft(line1, 106)
        Canvas.SetTop(line1, 21.5)
        cv.Children.Add(line1)

        Dim line2 As New TextBlock() With {.FontFamily = New FontFamily("Arial"), .FontSize = 22}
        line2.Inlines.Add(New Run("Speaker") With {.FontWeight = FontWeights.Medium, .Foreground = black})
        line2.Inlines.Add(New Run("Designer") With {.FontWeight = FontWeights.Black, .FontStyle = FontStyles.Italic, .Foreground = black})
        Canvas.SetLeft(line2, 108)
        Canvas.SetTop(line2, 85)
        cv.Children.Add(line2)

        ' One factor for both axes keeps the 320:130 proportion; width 92 gives 0.2875, about
        ' 37.4 high. Using LayoutTransform lets the parent lay out the scaled size, not the
        ' native one.
        cv.LayoutTransform = New ScaleTransform(width / NativeW, width / NativeW)
        cv.Opacity = opacity
        ' With hit testing off, clicks pass through the mark to whatever lies beneath it.
        cv.IsHitTestVisible = False
        Return cv
    End Function
End Module
