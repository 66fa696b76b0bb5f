Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class EdgeDesignControl
    Inherits UserControl

    ''' <summary>
    ''' The cone meridian from the voice coil (RangeStart) to the rim (RangeEnd) in world mm, the
    ''' same shape DrawCone draws: y is minus the depth below the rim, Amplitude at the voice coil
    ''' and 0 at the rim. Mode 0 is straight, 1 adds a sine bulge of 0.4·Shape·Amplitude, 2 is the
    ''' elliptic power curve.
    ''' </summary>
    Private Class ArcProfile
        Public Amplitude As Double
        Public Thickness As Double
        Public Shape As Double
        Public Mode As Integer
        Public RangeStart As Double
        Public RangeEnd As Double
        Public Curve As Func(Of Double, Double)

        Public Function Evaluate(r As Double) As Double
            Dim t As Double = If(RangeEnd > RangeStart, (r - RangeStart) / (RangeEnd - RangeStart), 0.0)
            t = Math.Max(0.0, Math.Min(1.0, t))
            Dim dp As Double = Amplitude * (1 - t)
            Select Case Mode
                Case 1 : dp += Shape * Amplitude * 0.4 * Math.Sin(Math.PI * t)
                Case 2 : dp = Amplitude * (1 - Math.Pow(t, 1 / (1 + 3 * Math.Max(0, Shape))))
            End Select
            Return -dp
        End Function

        ''' <summary>The point at distance d from the curve at r, along the normal on the upper side.</summary>
        Public Function OffsetPoint(r As Double, d As Double) As Point
            Dim h As Double = Math.Max(0.0001, (RangeEnd - RangeStart) * 0.001)
            Dim s As Double = (Evaluate(r + h) - Evaluate(r - h)) / (2 * h)
            Dim n As Double = Math.Sqrt(1 + s * s)
            Return New Point(r - s * d / n, Evaluate(r) + d / n)
        End Function
    End Class

    ''' <summary>Sandwich box toggled: the sandwich rows follow it, as for any other cap input.</summary>
    Private Sub ChkSandwich_Changed(s As Object, e As RoutedEventArgs)
        ConeInput_Changed(s, e)
    End Sub

    ''' <summary>A toolbar button in the drawing window's style.</summary>
    Private Shared Function BlueButton(text As String) As Button
        Return New Button With {.Content = text, .Padding = New Thickness(15, 8, 15, 8), .Margin = New Thickness(10, 5, 5, 5),
                                .FontSize = 12, .Foreground = Brushes.White,
                                .Background = New SolidColorBrush(Color.FromRgb(&H0, &H83, &H9E))}
    End Function

    ''' <summary>Renders an element at its laid-out size (96 dpi) into a bitmap.</summary>
    Friend Shared Function CaptureForClipboard(el As FrameworkElement) As BitmapSource
        Dim w As Integer = CInt(Math.Ceiling(Math.Max(1, el.ActualWidth)))
        Dim h As Integer = CInt(Math.Ceiling(Math.Max(1, el.ActualHeight)))
        Dim bmp As New RenderTargetBitmap(w, h, 96, 96, PixelFormats.Pbgra32)
        bmp.Render(el)
        Return bmp
    End Function

    Private Shared Sub CopyVisualToClipboard(el As FrameworkElement, bar As UIElement)
        Try
            Clipboard.SetImage(CaptureForClipboard(el))
            MessageBox.Show("Drawing copied to clipboard.", "Copied", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show("Clipboard error: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>Prints the element; the job is named after the drawing and the design file.</summary>
    Private Shared Sub PrintVisual(el As FrameworkElement, bar As UIElement, owner As Window, designFile As String, stem As String)
        Try
            Dim dlg As New PrintDialog()
            If dlg.ShowDialog() = True Then
                Dim job As String = If(String.IsNullOrEmpty(designFile), stem, stem & " - " & Path.GetFileNameWithoutExtension(designFile))
                dlg.PrintVisual(el, job)
            End If
        Catch ex As Exception
            MessageBox.Show(owner, "Print error: " & ex.Message, "Print Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>Saves the surround drawing canvas as a PNG image.</summary>
    Private Sub SaveEdgeElementImage(path As String)
        ExportPdf.SavePng(CaptureForClipboard(MainDrawCanvas), path)
    End Sub

End Class

''' <summary>
''' Export of a drawing element to a file: a one-page PDF holding the rendered drawing, or a PNG.
''' Currentdwg remembers the last file written, which seeds the next dialog's folder.
''' </summary>
Public NotInheritable Class ExportPdf
    Public Shared Property Currentdwg As String = ""

    ''' <summary>Offers PDF and PNG under the bar; the chosen file is written from the element.</summary>
    Public Shared Sub Show_PDF_Menu(el As FrameworkElement, bar As FrameworkElement, owner As Window, lastFile As String, stem As String)
        Dim menu As New ContextMenu With {.PlacementTarget = bar}
        For Each kind In {"PDF", "PNG"}
            Dim k As String = kind
            Dim item As New MenuItem With {.Header = $"Save as {k}..."}
            AddHandler item.Click, Sub()
                                       Dim dlg As New Microsoft.Win32.SaveFileDialog With {
                                           .Filter = If(k = "PDF", "PDF document (*.pdf)|*.pdf", "PNG image (*.png)|*.png"),
                                           .DefaultExt = k.ToLowerInvariant(), .FileName = stem}
                                       If Not String.IsNullOrEmpty(lastFile) Then dlg.InitialDirectory = Path.GetDirectoryName(lastFile)
                                       If dlg.ShowDialog(owner) <> True Then Return
                                       Try
                                           Dim bmp = EdgeDesignControl.CaptureForClipboard(el)
                                           If k = "PDF" Then SavePdf(bmp, dlg.FileName) Else SavePng(bmp, dlg.FileName)
                                           Currentdwg = dlg.FileName
                                       Catch ex As Exception
                                           MessageBox.Show(owner, "Export error: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                       End Try
                                   End Sub
            menu.Items.Add(item)
        Next
        menu.IsOpen = True
    End Sub

    Public Shared Sub SavePng(bmp As BitmapSource, path As String)
        Dim enc As New PngBitmapEncoder()
        enc.Frames.Add(BitmapFrame.Create(bmp))
        Using fs As New FileStream(path, FileMode.Create)
            enc.Save(fs)
        End Using
    End Sub

    ''' <summary>Writes a one-page PDF whose page (1 px = 0.75 pt) shows the bitmap as a JPEG image.</summary>
    Public Shared Sub SavePdf(bmp As BitmapSource, path As String)
        Dim enc As New JpegBitmapEncoder With {.QualityLevel = 95}
        enc.Frames.Add(BitmapFrame.Create(New FormatConvertedBitmap(bmp, PixelFormats.Rgb24, Nothing, 0)))
        Dim jpg As Byte()
        Using ms As New MemoryStream()
            enc.Save(ms) : jpg = ms.ToArray()
        End Using
        WritePdfImage(path, jpg, bmp.PixelWidth, bmp.PixelHeight)
    End Sub

    Public Shared Sub WritePdfImage(path As String, jpeg As Byte(), w As Integer, h As Integer)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim pw As String = (w * 0.75).ToString("0.##", inv), ph As String = (h * 0.75).ToString("0.##", inv)
        Dim content As String = $"q {pw} 0 0 {ph} 0 0 cm /Im0 Do Q"
        Dim objs As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            $"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {pw} {ph}] /Resources << /XObject << /Im0 4 0 R >> >> /Contents 5 0 R >>",
            Nothing,
            $"<< /Length {content.Length} >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream"}
        Dim ascii = Text.Encoding.ASCII
        Using fs As New FileStream(path, FileMode.Create)
            Dim offsets As New List(Of Long)
            Dim put = Sub(t As String)
                          Dim b = ascii.GetBytes(t) : fs.Write(b, 0, b.Length)
                      End Sub
            put("%PDF-1.4" & vbLf)
            For i As Integer = 0 To objs.Length - 1
                offsets.Add(fs.Position)
                put($"{i + 1} 0 obj" & vbLf)
                If objs(i) Is Nothing Then
                    put($"<< /Type /XObject /Subtype /Image /Width {w} /Height {h} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length {jpeg.Length} >>" & vbLf & "stream" & vbLf)
                    fs.Write(jpeg, 0, jpeg.Length)
                    put(vbLf & "endstream")
                Else
                    put(objs(i))
                End If
                put(vbLf & "endobj" & vbLf)
            Next
            Dim xref As Long = fs.Position
            put($"xref" & vbLf & $"0 {objs.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                put(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            put($"trailer" & vbLf & $"<< /Size {objs.Length + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref.ToString() & vbLf & "%%EOF" & vbLf)
        End Using
    End Sub
End Class
