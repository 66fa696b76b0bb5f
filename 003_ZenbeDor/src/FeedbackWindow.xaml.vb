Imports System.Collections.ObjectModel
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

''' <summary>
''' Dialog that gathers a bug report or feature request and then sends it through FeedbackClient,
''' saves it as a zip, or copies it to the clipboard. _isBug fixes the mode for the window's life,
''' and _snapshot is read once when the window is built. AddShot is the only way into _shots, so
''' every output path sees the same images in the same order. While _submitting is set, every
''' handler that changes input returns early.
''' </summary>
Public Class FeedbackWindow

    ''' <summary>
    ''' Set once in the constructor; decides the title texts, the severity, the log tail and the
    ''' "bug"/"request" strings in the request and the bundle name.
    ''' </summary>
    Private ReadOnly _isBug As Boolean

    Public ReadOnly Property IsBug As Boolean
        Get
            Return _isBug
        End Get
    End Property
    ''' <summary>
    ''' True only between SetBusy(True) and SetBusy(False) around the awaited send, so the form
    ''' cannot change or be sent twice while the request is in flight.
    ''' </summary>
    Private _submitting As Boolean = False

    Private Const SupportEmail As String = "support@feedback.example"

    ''' <summary>
    ''' Limits checked by AddShot, in order: the image count, the size of one encoded PNG, then the
    ''' sum of all encoded PNGs.
    ''' </summary>
    Private Const MaxShots As Integer = 6
    Private Const MaxShotBytes As Integer = 1024 * 1024
    Private Const MaxTotalShotBytes As Integer = 3 * 1024 * 1024
    ''' <summary>
    ''' Longest pixel edge that Downscale keeps.
    ''' </summary>
    Private Const MaxShotEdge As Double = 1600.0
    ''' <summary>
    ''' Design JSON longer than this many characters is left out of the sent request but is still
    ''' written to the bundle.
    ''' </summary>
    Private Const MaxDesignChars As Integer = 512 * 1024

    ''' <summary>
    ''' One attached image. Thumb keeps the source as loaded, at full size, for the thumbnail.
    ''' PngBytes holds the downscaled, compressed PNG that is actually sent or zipped.
    ''' </summary>
    Public Class ShotItem
        Public Property Caption As String = ""
        Public Property Thumb As BitmapSource
        Public Property PngBytes As Byte()
    End Class

    ''' <summary>
    ''' Bound to icShots in the constructor, so adds and removes appear at once.
    ''' </summary>
    Private ReadOnly _shots As New ObservableCollection(Of ShotItem)
    ''' <summary>
    ''' May be Nothing or not Available. Its Manifest is still used when the design itself cannot be
    ''' attached.
    ''' </summary>
    Private _snapshot As MainWindow.FeedbackDesignSnapshot
    ''' <summary>
    ''' Set only after a successful send, just before closing, so the opener can tell a sent report
    ''' from a cancelled one.
    ''' </summary>
    Public Property Submitted As Boolean = False

    ''' <summary>
    ''' InitializeComponent must run first because every named control used below is created by it.
    ''' </summary>
    Public Sub New(isBug As Boolean)
        InitializeComponent()

        _isBug = isBug

        If _isBug Then
            Me.Title = "Report a Bug"
            txtHeader.Text = "Report a Bug"
            txtDescHint.Text = "Description — steps to reproduce, what you expected, what happened instead."
            pnlSeverity.Visibility = Visibility.Visible
            ' Index 1 is the "Medium" item in the XAML list, the same value SelectedSeverity falls
            ' back to.
            cbSeverity.SelectedIndex = 1
        Else
            Me.Title = "Request a Feature"
            txtHeader.Text = "Request a Feature"
            txtDescHint.Text = "Description — what you want to be able to do, and why it matters in your workflow."
            ' Severity stays hidden for requests, and the request then carries no severity.
            pnlSeverity.Visibility = Visibility.Collapsed
        End If

        txtSubHeader.Text = $"Build {FeedbackEnvironment.AppVersion()} — version, operating system" &
                            If(_isBug, ", licence and the tail of the log", " and licence") &
                            " are attached automatically."

        icShots.ItemsSource = _shots
        Me.ShowInTaskbar = True

        txtAttachHint.Text =
            "The design file is sent with the report when ticked — leave it unticked if it is " &
            "confidential. Screen captures are compressed and sent with the report. Use " &
            "Save report bundle if you would rather email everything instead."

        PrefillReporter()
        LoadDesignSnapshot()
        ' Focus goes to the title because PrefillReporter usually fills name and email already.
        AddHandler Me.Loaded, Sub(s, ev) tbTitle.Focus()
        ' The preview event sees Ctrl+V before the focused text box does, so an image paste is
        ' caught anywhere in the window.
        AddHandler Me.PreviewKeyDown, AddressOf Window_PreviewKeyDown
    End Sub

    ''' <summary>
    ''' The identity stored by the last successful send wins. Only a blank name falls back to the
    ''' licence customer name; email has no fallback. Null results become empty text.
    ''' </summary>
    Private Sub PrefillReporter()
        Dim n As String = Nothing, e As String = Nothing
        ReporterIdentity.Load(n, e)
        If String.IsNullOrWhiteSpace(n) Then n = LicenceProbe.CustomerName()
        tbName.Text = If(n, String.Empty)
        tbEmail.Text = If(e, String.Empty)
    End Sub

    '---------------------------------------------------------------------
    ' Design attach
    '---------------------------------------------------------------------

    Private Sub LoadDesignSnapshot()
        ' The snapshot is taken only here, so edits made in the main window after the dialog opens
        ' are not picked up.
        Dim win = TryCast(Application.Current?.MainWindow, MainWindow)
        If win Is Nothing Then
            chkAttachDesign.IsEnabled = False
            txtDesignNote.Text = "The main window is not available, so no design can be attached."
            _snapshot = Nothing
            Exit Sub
        End If

        Try
            _snapshot = win.BuildFeedbackDesignSnapshot()
        Catch ex As Exception
            _snapshot = Nothing
            chkAttachDesign.IsEnabled = False
            txtDesignNote.Text = $"The design could not be read: {ex.Message}"
            Exit Sub
        End Try

        ' When a snapshot exists but is not Available, it is kept so its Manifest still reaches
        ' the report; only the design checkbox is disabled.
        If _snapshot Is Nothing OrElse Not _snapshot.Available Then
            chkAttachDesign.IsEnabled = False
            Dim why As String = If(_snapshot Is Nothing, "no snapshot returned", _snapshot.Reason)
            If String.IsNullOrWhiteSpace(why) Then why = "no design available"
            txtDesignNote.Text = $"No design can be attached ({why}). The environment details are still included."
            Exit Sub
        End If

        ' Length counts characters, not bytes. Example: 300 characters gives 0.29, which rounds to
        ' 0 and is raised to 1, so a tiny design shows "about 1 KB".
        Dim kb As Integer = Math.Max(1, CInt(_snapshot.DesignJson.Length / 1024.0))
        ' The box stays unchecked as set in the XAML, so the user must tick it to send the design.
        chkAttachDesign.IsEnabled = True
        txtDesignNote.Text =
            $"'{_snapshot.DesignName}' — about {kb} KB. " &
            "Includes motor, voice coil, thermal, soft parts, and the spider and diaphragm designers " &
            "when those tabs have been used."
    End Sub

    '---------------------------------------------------------------------
    ' Image attach
    '---------------------------------------------------------------------

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Pasting is blocked during a send, like the other input handlers.
        If _submitting Then Exit Sub
        If e.Key = Key.V AndAlso (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            Dim hasImage As Boolean = False
            Try
                ' Clipboard access can throw when another process holds the clipboard, so any
                ' failure is treated as no image.
                hasImage = Clipboard.ContainsImage()
            Catch
                hasImage = False
            End Try
            If hasImage Then
                ' The key is marked handled only when an image is present, so ordinary text paste
                ' into the text boxes still works.
                e.Handled = True
                PasteFromClipboard()
            End If
        End If
    End Sub

    Private Sub PasteFromClipboard()
        Try
            Dim img As BitmapSource = Clipboard.GetImage()
            If img Is Nothing Then
                ShowStatus("The clipboard did not contain an image.", True)
                Exit Sub
            End If
            ' The caption number comes from the current count, so after a removal two pasted
            ' images can share a caption.
            AddShot(img, $"Pasted {_shots.Count + 1}")
        Catch ex As Exception
            ShowStatus($"Could not paste the image: {ex.Message}", True)
        End Try
    End Sub

    Private Sub btnAddImage_Click(sender As Object, e As RoutedEventArgs)
        If _submitting Then Exit Sub

        Dim dlg As New OpenFileDialog With {
            .Title = "Add an image to this report",
            .Filter = "Image files (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif|All files (*.*)|*.*",
            .Multiselect = True
        }
        ' ShowDialog returns a nullable Boolean; only an explicit OK continues.
        If dlg.ShowDialog(Me) <> True Then Exit Sub

        ' Each file is handled on its own. A failed file only sets a status message and the loop
        ' moves on; once MaxShots is reached, AddShot refuses each further file.
        For Each fileName In dlg.FileNames
            Try
                Dim bmp As New BitmapImage()
                bmp.BeginInit()
                ' OnLoad reads the whole file during EndInit, so the file is not held open
                ' afterwards. Freeze makes the bitmap immutable.
                bmp.CacheOption = BitmapCacheOption.OnLoad
                bmp.UriSource = New Uri(fileName)
                bmp.EndInit()
                bmp.Freeze()
                AddShot(bmp, Path.GetFileName(fileName))
            Catch ex As Exception
                ShowStatus($"Could not read {Path.GetFileName(fileName)}: {ex.Message}", True)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The first failing check shows a warning and nothing is added.
    ''' </summary>
    Private Sub AddShot(src As BitmapSource, caption As String)
        If _shots.Count >= MaxShots Then
            ShowStatus($"That is the maximum of {MaxShots} images for one report. " &
                       $"Remove one, or file a second report.", True)
            Exit Sub
        End If

        Dim png As Byte()
        Try
            png = EncodePng(src)
        Catch ex As Exception
            ShowStatus($"Could not encode the image: {ex.Message}", True)
            Exit Sub
        End Try

        If png Is Nothing OrElse png.Length = 0 Then
            ShowStatus("The image came back empty and was not added.", True)
            Exit Sub
        End If
        ' Measured after Downscale and compression, so a large screenshot may still fit.
        If png.Length > MaxShotBytes Then
            ShowStatus($"That image is {KbText(png.Length)} even after compression, " &
                       $"over the {MaxShotBytes \ 1024} KB limit. Crop it to the part that matters and try again.", True)
            Exit Sub
        End If
        ' Example: three images of 1,024,000 bytes total 3,072,000. A fourth of 100,000 bytes
        ' would make 3,172,000, which is over 3,145,728, so it is refused.
        If TotalShotBytes() + png.Length > MaxTotalShotBytes Then
            ShowStatus($"Adding that image would put the report over the " &
                       $"{MaxTotalShotBytes \ (1024 * 1024)} MB attachment limit. " &
                       $"Remove one, or file a second report.", True)
            Exit Sub
        End If

        ' Blank captions become "Image N", numbered from the current count.
        Dim item As New ShotItem With {.Caption = If(String.IsNullOrWhiteSpace(caption), $"Image {_shots.Count + 1}", caption), .Thumb = src, .PngBytes = png}
        _shots.Add(item)
        ShowStatus($"{_shots.Count} image{If(_shots.Count = 1, "", "s")} attached " &
                   $"({KbText(TotalShotBytes())} total).", False)
    End Sub

    ''' <summary>
    ''' Sums the stored encoded sizes. With the limits above, the total stays well inside Integer
    ''' range.
    ''' </summary>
    Private Function TotalShotBytes() As Integer
        Dim total As Integer = 0
        For Each s In _shots
            If s.PngBytes IsNot Nothing Then total += s.PngBytes.Length
        Next
        Return total
    End Function

    ''' <summary>
    ''' MaxShotBytes doubles as the 1 MB switch point. Example: 1,048,576 bytes gives "1.0 MB";
    ''' 1,500 bytes gives Ceiling(1.46) = 2, so "2 KB".
    ''' </summary>
    Private Shared Function KbText(bytes As Integer) As String
        If bytes >= MaxShotBytes Then
            Return (bytes / 1024.0 / 1024.0).ToString("0.0") & " MB"
        End If
        Return CInt(Math.Ceiling(bytes / 1024.0)).ToString() & " KB"
    End Function

    ''' <summary>
    ''' Encodes both a 256-colour palette copy of the downscaled image and the full-colour image,
    ''' and keeps whichever PNG is smaller. If building the palette or converting fails, only the
    ''' full-colour PNG is returned. A failure in that fallback reaches the catch in AddShot.
    ''' </summary>
    Private Shared Function EncodePng(src As BitmapSource) As Byte()
        Dim scaled As BitmapSource = Downscale(src)
        Try
            Dim pal As New BitmapPalette(scaled, 256)
            Dim q As New FormatConvertedBitmap(scaled, PixelFormats.Indexed8, pal, 0.0)
            q.Freeze()
            Dim quant As Byte() = SavePng(q)
            Dim plain As Byte() = SavePng(scaled)
            ' On a tie the full-colour version is kept, which has no palette loss.
            If quant.Length < plain.Length Then Return quant
            Return plain
        Catch
            Return SavePng(scaled)
        End Try
    End Function

    Private Shared Function SavePng(src As BitmapSource) As Byte()
        Dim enc As New PngBitmapEncoder With {.Interlace = PngInterlaceOption.Off}
        enc.Frames.Add(BitmapFrame.Create(src))
        Using ms As New MemoryStream()
            enc.Save(ms)
            ' ToArray copies the bytes out before the stream is disposed.
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Scales both axes by the same factor so the longest edge becomes MaxShotEdge. Example:
    ''' 3200×1800 gives k = 0.5, so 1600×900. Images whose longest edge is 1600 or less are returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function Downscale(src As BitmapSource) As BitmapSource
        Dim longest As Integer = Math.Max(src.PixelWidth, src.PixelHeight)
        If longest <= MaxShotEdge Then Return src
        Dim k As Double = MaxShotEdge / longest
        Dim t As New TransformedBitmap(src, New ScaleTransform(k, k))
        t.Freeze()
        Return t
    End Function

    Private Sub btnRemoveShot_Click(sender As Object, e As RoutedEventArgs)
        If _submitting Then Exit Sub
        Dim btn = TryCast(sender, Button)
        ' The XAML template binds Tag to the item itself, so the item removed is the one whose
        ' button was clicked, matched by reference.
        If btn Is Nothing OrElse Not (TypeOf btn.Tag Is ShotItem) Then Exit Sub
        Dim s = CType(btn.Tag, ShotItem)
        _shots.Remove(s)
        If _shots.Count = 0 Then
            ShowStatus("No images attached.", False)
        Else
            ShowStatus($"{_shots.Count} image{If(_shots.Count = 1, "", "s")} attached " &
                       $"({KbText(TotalShotBytes())} total).", False)
        End If
    End Sub

    '---------------------------------------------------------------------
    ' Submit / bundle / copy / cancel
    '---------------------------------------------------------------------

    Private Async Sub btnSubmit_Click(sender As Object, e As RoutedEventArgs)
        ' Fields are checked in form order and the first blank one gets focus. The email check
        ' only requires an "@" somewhere.
        If _submitting Then Exit Sub
        If String.IsNullOrWhiteSpace(tbName.Text) Then
            ShowStatus("Please enter your name.", True) : tbName.Focus() : Exit Sub
        End If
        If String.IsNullOrWhiteSpace(tbEmail.Text) OrElse Not tbEmail.Text.Contains("@") Then
            ShowStatus("Please enter an email address we can reply to.", True) : tbEmail.Focus() : Exit Sub
        End If
        If String.IsNullOrWhiteSpace(tbTitle.Text) Then
            ShowStatus("Please enter a title.", True) : tbTitle.Focus() : Exit Sub
        End If
        If String.IsNullOrWhiteSpace(tbDescription.Text) Then
            ShowStatus("Please enter a description.", True) : tbDescription.Focus() : Exit Sub
        End If

        ' The request is built from trimmed text before the controls are disabled. Images are
        ' Base64-encoded here, and ImageCount counts all shots.
        Dim req As New FeedbackRequest With {
            .FeedbackType = If(_isBug, "bug", "request"),
            .Source = "app",
            .ReporterName = tbName.Text.Trim(),
            .ReporterEmail = tbEmail.Text.Trim(),
            .LicenceKey = LicenceProbe.LicenceKey(),
            .AppVersion = FeedbackEnvironment.AppVersion(),
            .OsDescription = FeedbackEnvironment.OsDescription(),
            .Severity = If(_isBug, SelectedSeverity(), Nothing),
            .Title = tbTitle.Text.Trim(),
            .Description = tbDescription.Text.Trim(),
            .LogTail = If(_isBug, FeedbackEnvironment.LogTail(40), Nothing),
            .Manifest = ManifestForSend(),
            .DesignFileName = DesignFileNameForSend(),
            .DesignJson = DesignJsonForSend(),
            .ImageCount = _shots.Count,
            .Images = ImagesForSend()
        }

        ' Disables the form and sets _submitting so nothing changes or is resent during the await.
        SetBusy(True)
        ShowStatus("Sending…", False)

        Dim resp As FeedbackResponse
        Try
            resp = Await FeedbackClient.SubmitAsync(req)
        Catch ex As Exception
            ' Any exception becomes a failed response, so one error path below handles both server
            ' and transport failures.
            resp = New FeedbackResponse With {.Ok = False, .Error = ex.Message}
        End Try

        ' The form is re-enabled before any message box, whatever the outcome.
        SetBusy(False)

        If resp IsNot Nothing AndAlso resp.Ok Then
            ' The identity is remembered only after success, and PrefillReporter loads it next
            ' time.
            ReporterIdentity.Save(req.ReporterName, req.ReporterEmail)
            Dim who = If(String.IsNullOrWhiteSpace(resp.Id), "your report", resp.Id)
            MessageBox.Show(Me, $"Thanks — logged as {who}.", "Feedback sent",
                            MessageBoxButton.OK, MessageBoxImage.Information)
            Submitted = True
            Me.Close()
            Exit Sub
        End If

        ' A missing response or a blank error is reported as an unreachable server.
        Dim err = If(resp Is Nothing OrElse String.IsNullOrWhiteSpace(resp.Error), "the server could not be reached", resp.Error)
        ShowStatus($"Couldn't send: {err}." & vbLf &
                   $"Please email {SupportEmail} and we'll pick it up. " &
                   $"Your text is still here — use Save report bundle, Copy to clipboard, or try Send again.", True)
        ' The copy button is collapsed in the XAML and is only revealed after a failed send.
        btnCopy.Visibility = Visibility.Visible
    End Sub

    Private Sub btnBundle_Click(sender As Object, e As RoutedEventArgs)
        If _submitting Then Exit Sub
        ' Only a title is required here because it names the zip; name and email may be blank.
        If String.IsNullOrWhiteSpace(tbTitle.Text) Then
            ShowStatus("Please enter a title before saving the bundle.", True) : tbTitle.Focus() : Exit Sub
        End If

        Dim suggested As String = SafeStem(tbTitle.Text)
        ' The suggested name combines the mode, the cleaned title and a timestamp to the minute.
        Dim dlg As New SaveFileDialog With {
            .Title = "Save report bundle",
            .Filter = "Report bundle (*.zip)|*.zip",
            .FileName = $"FenneLio-{If(_isBug, "bug", "request")}-{suggested}-{Date.Now:yyyyMMdd-HHmm}.zip",
            .AddExtension = True,
            .OverwritePrompt = True
        }
        If dlg.ShowDialog(Me) <> True Then Exit Sub

        Try
            ' FileMode.Create replaces an existing file; the save dialog has already asked before
            ' overwriting.
            Using fs As New FileStream(dlg.FileName, FileMode.Create, FileAccess.Write)
                ' The archive must be disposed before the file stream, because disposing it writes
                ' the zip directory; without that the file would not open as a zip.
                Using zip As New ZipArchive(fs, ZipArchiveMode.Create)
                    WriteZipText(zip, "report.txt", PlainTextReport())

                    ' Zip layout: report.txt, environment.txt when a manifest exists, the design
                    ' file when ticked, and images/NN-caption.png.
                    If _snapshot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_snapshot.Manifest) Then
                        WriteZipText(zip, "environment.txt", _snapshot.Manifest)
                    End If

                    If AttachingDesign() Then
                        ' Unlike the send path, the design is written whatever its length;
                        ' MaxDesignChars is not checked here.
                        WriteZipText(zip, DesignFileNameForSend(), _snapshot.DesignJson)
                    End If

                    Dim n As Integer = 1
                    For Each s In _shots
                        ' PNG data is already compressed, so the fastest level is used. The
                        ' two-digit number keeps entries in attach order and unique even when
                        ' captions repeat.
                        Dim entry = zip.CreateEntry($"images/{n:00}-{SafeStem(s.Caption)}.png", CompressionLevel.Fastest)
                        Using es = entry.Open()
                            es.Write(s.PngBytes, 0, s.PngBytes.Length)
                        End Using
                        n += 1
                    Next
                End Using
            End Using

            ShowStatus($"Bundle saved to {dlg.FileName}." & vbLf &
                       $"Email it to {SupportEmail} and it will be picked up.", False)
        Catch ex As Exception
            ShowStatus($"Could not save the bundle: {ex.Message}", True)
        End Try
    End Sub

    ''' <summary>
    ''' Text entries use the best compression level. Disposing the writer flushes and closes the
    ''' entry stream before the next entry is created. Encoding.UTF8 writes a byte order mark first.
    ''' </summary>
    Private Shared Sub WriteZipText(zip As ZipArchive, name As String, content As String)
        Dim entry = zip.CreateEntry(name, CompressionLevel.Optimal)
        Using sw As New StreamWriter(entry.Open(), Encoding.UTF8)
            sw.Write(content)
        End Using
    End Sub

    ''' <summary>
    ''' Turns free text into part of a file name. Example: "Crash: save?" becomes "Crash- save-".
    ''' Blank input, or input that cleans down to nothing, such as "...", gives "report". Results
    ''' over 60 characters are cut and trimmed.
    ''' </summary>
    Private Shared Function SafeStem(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "report"
        Dim bad = Path.GetInvalidFileNameChars()
        Dim sb As New StringBuilder(name.Length)
        For Each ch In name
            ' Invalid file-name characters and control characters below space become dashes, one
            ' for one.
            If Array.IndexOf(bad, ch) >= 0 OrElse ch < " "c Then
                sb.Append("-"c)
            Else
                sb.Append(ch)
            End If
        Next
        ' Trailing dots are removed because Windows does not keep them at the end of a file name.
        Dim result = sb.ToString().Trim().TrimEnd("."c)
        If result.Length = 0 Then Return "report"
        If result.Length > 60 Then result = result.Substring(0, 60).Trim()
        Return result
    End Function

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Ignored during a send so the window does not close while the request is awaited.
        If _submitting Then Exit Sub
        Me.Close()
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The error is shown rather than thrown when the clipboard is held by another process.
            Clipboard.SetText(PlainTextReport())
            ShowStatus("Report copied to the clipboard.", False)
        Catch ex As Exception
            ShowStatus($"Could not copy to the clipboard: {ex.Message}", True)
        End Try
    End Sub

    '---------------------------------------------------------------------
    ' Helpers
    '---------------------------------------------------------------------

    Private Function SelectedSeverity() As String
        ' Falls back to "Medium" when no item is selected.
        Dim cbi = TryCast(cbSeverity.SelectedItem, ComboBoxItem)
        Return If(cbi IsNot Nothing, cbi.Content.ToString(), "Medium")
    End Function

    Private Function ManifestForSend() As String
        ' Returns Nothing for a missing or blank manifest, so the request carries no empty value.
        If _snapshot Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(_snapshot.Manifest) Then Return Nothing
        Return _snapshot.Manifest
    End Function

    Private Function DesignFileNameForSend() As String
        ' Otherwise the name is the design name run through SafeStem, plus the design extension.
        If Not AttachingDesign() Then Return Nothing
        Return SafeStem(_snapshot.DesignName) & ".FenneLioDesign"
    End Function

    Private Function DesignJsonForSend() As String
        If Not AttachingDesign() Then Return Nothing
        ' Over MaxDesignChars the JSON is dropped, while DesignFileNameForSend still returns a
        ' name.
        If _snapshot.DesignJson.Length > MaxDesignChars Then Return Nothing
        Return _snapshot.DesignJson
    End Function

    Private Function ImagesForSend() As List(Of FeedbackImage)
        ' Returns Nothing rather than an empty list. AddShot never stores empty bytes, so the skip
        ' below does not shift the numbers, which therefore match the bundle's image entries.
        If _shots.Count = 0 Then Return Nothing
        Dim list As New List(Of FeedbackImage)
        Dim n As Integer = 1
        For Each s In _shots
            If s.PngBytes Is Nothing OrElse s.PngBytes.Length = 0 Then Continue For
            list.Add(New FeedbackImage With {
                .FileName = $"{n:00}-{SafeStem(s.Caption)}.png",
                .ContentType = "image/png",
                .Base64 = Convert.ToBase64String(s.PngBytes)
            })
            n += 1
        Next
        If list.Count = 0 Then Return Nothing
        Return list
    End Function

    Private Function AttachingDesign() As Boolean
        ' The checkbox is read at call time, so ticking or unticking it between Send and Save
        ' bundle changes what each includes.
        If chkAttachDesign.IsChecked <> True Then Return False
        If _snapshot Is Nothing OrElse Not _snapshot.Available Then Return False
        If String.IsNullOrWhiteSpace(_snapshot.DesignJson) Then Return False
        Return True
    End Function

    Private Function PlainTextReport() As String
        ' Built from the current, untrimmed field text; used both for report.txt and for the
        ' clipboard. Each optional section appears only when it has content.
        Dim sb As New StringBuilder()
        sb.AppendLine(If(_isBug, "FenneLio bug report", "FenneLio feature request"))
        sb.AppendLine($"Name: {tbName.Text}")
        sb.AppendLine($"Email: {tbEmail.Text}")
        If _isBug Then sb.AppendLine($"Severity: {SelectedSeverity()}")
        sb.AppendLine($"Version: {FeedbackEnvironment.AppVersion()}")
        sb.AppendLine($"OS: {FeedbackEnvironment.OsDescription()}")

        Dim lic = LicenceProbe.LicenceKey()
        If Not String.IsNullOrWhiteSpace(lic) Then sb.AppendLine($"Licence: {lic}")

        sb.AppendLine()
        sb.AppendLine($"Title: {tbTitle.Text}")
        sb.AppendLine()
        sb.AppendLine(tbDescription.Text)

        If AttachingDesign() Then
            sb.AppendLine()
            ' Uses the raw design name, not the SafeStem form used for the attached file itself.
            sb.AppendLine($"Design attached: {_snapshot.DesignName}.FenneLioDesign")
        End If
        If _shots.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine($"Images attached: {_shots.Count}")
            For Each s In _shots
                sb.AppendLine($"  {s.Caption}")
            Next
        End If

        If _snapshot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_snapshot.Manifest) Then
            sb.AppendLine()
            sb.AppendLine("--- environment ---")
            sb.AppendLine(_snapshot.Manifest)
        End If
        If _isBug Then
            ' The tail is read again here, so it can differ from the one in an earlier send.
            Dim tail = FeedbackEnvironment.LogTail(40)
            If Not String.IsNullOrWhiteSpace(tail) Then
                sb.AppendLine()
                sb.AppendLine("--- log tail ---")
                sb.AppendLine(tail)
            End If
        End If
        Return sb.ToString()
    End Function

    Private Sub SetBusy(busy As Boolean)
        _submitting = busy
        btnSubmit.IsEnabled = Not busy
        btnCancel.IsEnabled = Not busy
        btnBundle.IsEnabled = Not busy
        btnAddImage.IsEnabled = Not busy
        ' The checkbox is re-enabled only when a usable snapshot exists, so an unavailable design
        ' stays disabled after a send.
        chkAttachDesign.IsEnabled = Not busy AndAlso _snapshot IsNot Nothing AndAlso _snapshot.Available
        tbName.IsEnabled = Not busy
        tbEmail.IsEnabled = Not busy
        tbTitle.IsEnabled = Not busy
        tbDescription.IsEnabled = Not busy
        cbSeverity.IsEnabled = Not busy
        ' Setting the cursor to Nothing brings back the normal cursor.
        Me.Cursor = If(busy, Cursors.Wait, Nothing)
    End Sub

    Private Sub ShowStatus(text As String, warn As Boolean)
        ' warn picks between two fixed colours. The status block starts collapsed in the XAML and
        ' is shown on first use.
        txtStatus.Text = text
        txtStatus.Foreground = New SolidColorBrush(
            If(warn,
               Color.FromRgb(&HFB, &HBF, &H24),
               Color.FromRgb(&H94, &HA3, &HB8)))
        txtStatus.Visibility = Visibility.Visible
    End Sub

End Class
