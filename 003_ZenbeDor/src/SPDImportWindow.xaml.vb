Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32

''' <summary>
''' Holds at most one parsed design at a time. A successful load fills every panel from that design.
''' Import may convert the design to metric in place, redraw the panels and then hand the design to
''' listeners through ImportRequested.
''' </summary>
Public Class SPDImportWindow
    Inherits Window

    ''' <summary>
    ''' The design shared by the loader, every Populate method and the import handler. It is Nothing
    ''' until a load succeeds and is set back to Nothing when a load fails, so each Populate method
    ''' returns early without it.
    ''' </summary>
    Private _loadedDesign As FileIO.SPDDesign = Nothing
    ''' <summary>
    ''' Raised once per import click, carrying the current design after any conversion, with this
    ''' window as the sender.
    ''' </summary>
    Public Event ImportRequested As EventHandler(Of FileIO.SPDDesign)

    Private _importButtonContent As Object
    Private _importButtonBackground As Media.Brush

    Public Sub New()
        InitializeComponent()
        _importButtonContent = btnImport.Content
        _importButtonBackground = btnImport.Background
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog()
        dlg.Filter = "FenneLio Design Files (*.SPD)|*.SPD|All Files (*.*)|*.*"
        dlg.Title = "Select VB6 FenneLio Design File"

        ' ShowDialog returns a nullable Boolean, so cancelling (False) skips loading and leaves
        ' any previously loaded design and its panels as they were.
        If dlg.ShowDialog() = True Then
            LoadSPDFile(dlg.FileName)
        End If
    End Sub

    Private Sub LoadSPDFile(filePath As String)
        ' Reading and populating share one Try, so an exception from either discards the design,
        ' hides the content and disables Import; panels already filled before the failure keep
        ' their rows but stay hidden.
        Try
            _loadedDesign = FileIO.SPDFileReader.ReadFile(filePath)

            txtFileName.Text = _loadedDesign.PrintTitle
            ' Falls back to the file name without extension when the design has no title, so
            ' "C:\d\woofer.SPD" shows as "woofer".
            If String.IsNullOrEmpty(_loadedDesign.PrintTitle) Then
                txtFileName.Text = System.IO.Path.GetFileNameWithoutExtension(filePath)
            End If
            txtFilePath.Text = filePath

            contentGrid.Visibility = Visibility.Visible
            btnImport.Content = _importButtonContent
            btnImport.Background = _importButtonBackground
            btnImport.IsEnabled = True

            ' Only the status text depends on NeedsConversion here; the actual conversion waits
            ' until Import, and only happens if the checkbox is ticked.
            If _loadedDesign.NeedsConversion Then
                txtStatus.Text = "⚠️ Imperial units detected - will convert to metric"
                txtStatus.Foreground = New Media.SolidColorBrush(Media.Colors.Orange)
            Else
                txtStatus.Text = "✓ Metric units"
                txtStatus.Foreground = New Media.SolidColorBrush(Media.Colors.Green)
            End If

            ' Each Populate method clears its own panel before adding rows, so loading a second
            ' file replaces the displayed values instead of appending to them.
            PopulateVoiceCoil()
            PopulateMotorParts()
            PopulateConeSpider()
            PopulateMaterials()
            PopulateThieleSmall()
            PopulateResults()
            PopulateNotes()

        Catch ex As Exception
            MessageBox.Show($"Error loading SPD file:{vbCrLf}{vbCrLf}{ex.Message}",
                          "Load Error", MessageBoxButton.OK, MessageBoxImage.Error)
            _loadedDesign = Nothing
            contentGrid.Visibility = Visibility.Collapsed
            btnImport.IsEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row with a 140-wide grey label and a semi-bold value. A null or empty value shows
    ''' as "-". The unit is added after a space only when given, so "12.50" with "mm" gives "12.50
    ''' mm", and "" with "mm" gives "- mm".
    ''' </summary>
    Private Sub AddField(panel As StackPanel, label As String, value As String, Optional unit As String = "")
        Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 2)}
        row.Children.Add(New TextBlock With {.Text = label, .Width = 140, .VerticalAlignment = VerticalAlignment.Center, .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(85, 85, 85))})

        Dim tb As New TextBlock With {.Text = If(String.IsNullOrEmpty(value), "-", value), .VerticalAlignment = VerticalAlignment.Center, .FontWeight = FontWeights.SemiBold}
        If Not String.IsNullOrEmpty(unit) Then
            tb.Text &= $" {unit}"
        End If
        row.Children.Add(tb)
        panel.Children.Add(row)
    End Sub

    ''' <summary>
    ''' Builds a label, original and mapped row with 100-wide label and original columns. Only the
    ''' original gets the "-" placeholder; the mapped text is shown exactly as passed, in green.
    ''' </summary>
    Private Sub AddMappingField(panel As StackPanel, label As String, original As String, mapped As String)
        Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 2)}
        row.Children.Add(New TextBlock With {.Text = label, .Width = 100, .VerticalAlignment = VerticalAlignment.Center, .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(85, 85, 85))})
        row.Children.Add(New TextBlock With {.Text = If(String.IsNullOrEmpty(original), "-", original), .Width = 100, .VerticalAlignment = VerticalAlignment.Center})
        row.Children.Add(New TextBlock With {.Text = " → ", .VerticalAlignment = VerticalAlignment.Center, .Foreground = New Media.SolidColorBrush(Media.Colors.Gray)})
        row.Children.Add(New TextBlock With {.Text = mapped, .VerticalAlignment = VerticalAlignment.Center, .FontWeight = FontWeights.SemiBold, .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(76, 175, 80))})
        panel.Children.Add(row)
    End Sub

    Private Sub PopulateVoiceCoil()
        pnlVoiceCoil.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        ' Numeric values use fixed-point format strings ("F2" gives two decimals), which follow
        ' the current culture's decimal separator.
        AddField(pnlVoiceCoil, "VCID:", _loadedDesign.VCID.ToString("F2"), "mm")
        AddField(pnlVoiceCoil, "Winding Height:", _loadedDesign.WindingHeight.ToString("F2"), "mm")
        AddField(pnlVoiceCoil, "Wire Size:", _loadedDesign.WireSize.ToString("F3"), "mm")
        ' Shows only the file name of the wire database path, without folder or extension.
        AddField(pnlVoiceCoil, "Wire Type:", System.IO.Path.GetFileNameWithoutExtension(_loadedDesign.WireDB), "")
        AddField(pnlVoiceCoil, "Oval Ratio:", _loadedDesign.WireOval.ToString("F1"))
        AddField(pnlVoiceCoil, "Layer Config:", _loadedDesign.CoilLayer, "")
        AddField(pnlVoiceCoil, "Former Material:", _loadedDesign.FormerPartNumber, "")
        AddField(pnlVoiceCoil, "Stretch:", _loadedDesign.Stretch.ToString("F1"), "%")
    End Sub

    Private Sub PopulateMotorParts()
        pnlMotorParts.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        AddField(pnlMotorParts, "FP OD:", _loadedDesign.FrontplateOuterDiameter.ToString("F2"), "mm")
        AddField(pnlMotorParts, "FP Thickness:", _loadedDesign.FrontplateThickness.ToString("F2"), "mm")
        AddField(pnlMotorParts, "FP ID:", _loadedDesign.FrontplateInnerDiameter.ToString("F2"), "mm")
        pnlMotorParts.Children.Add(New Separator With {.Margin = New Thickness(0, 5, 0, 5)})
        AddField(pnlMotorParts, "Magnet OD:", _loadedDesign.MagnetOuterDiameter.ToString("F2"), "mm")
        AddField(pnlMotorParts, "Magnet Thickness:", _loadedDesign.MagnetThickness.ToString("F2"), "mm")
        AddField(pnlMotorParts, "Magnet ID:", _loadedDesign.MagnetInnerDiameter.ToString("F2"), "mm")
        pnlMotorParts.Children.Add(New Separator With {.Margin = New Thickness(0, 5, 0, 5)})
        AddField(pnlMotorParts, "BP OD:", _loadedDesign.BackplateOuterDiameter.ToString("F2"), "mm")
        AddField(pnlMotorParts, "BP Thickness:", _loadedDesign.BackplateThickness.ToString("F2"), "mm")
        AddField(pnlMotorParts, "Pole OD:", _loadedDesign.PolePieceOuterDiameter.ToString("F2"), "mm")
        AddField(pnlMotorParts, "Pole Extension:", _loadedDesign.PolePieceExtension.ToString("F2"), "mm")
        AddField(pnlMotorParts, "Vent Hole ID:", _loadedDesign.VentHoleDiameter.ToString("F2"), "mm")
    End Sub

    Private Sub PopulateConeSpider()
        pnlConeSpider.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        ' The four-quote literal is a one-character string holding a double quote, shown as an
        ' inch mark after the cone size.
        AddField(pnlConeSpider, "Cone Size:", _loadedDesign.ConeSize, """")
        ' Sd is multiplied by 10000 to display cm², which fits a value held in m²: 0.0214 shows as
        ' "214.00 cm²".
        AddField(pnlConeSpider, "Sd:", (_loadedDesign.ConeSd * 10000).ToString("F2"), "cm²")
        AddField(pnlConeSpider, "Cone Fo:", _loadedDesign.ConeFo.ToString("F1"), "Hz")
        AddField(pnlConeSpider, "Cone+Edge Weight:", _loadedDesign.ConeEdgeWeight.ToString("F1"), "g")
        pnlConeSpider.Children.Add(New Separator With {.Margin = New Thickness(0, 5, 0, 5)})
        AddField(pnlConeSpider, "Spider Deflection:", _loadedDesign.SpiderDeflection.ToString("F2"), "mm")
        AddField(pnlConeSpider, "Deflection Weight:", _loadedDesign.SpiderDeflectionWeight.ToString("F0"), "g")
        AddField(pnlConeSpider, "Misc Weight:", _loadedDesign.MiscWeight.ToString("F1"), "g")
    End Sub

    Private Sub PopulateMaterials()
        pnlMaterials.Children.Clear()
        pnlMaterialMapping.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        AddField(pnlMaterials, "Geometry:", _loadedDesign.MotorGeometry)
        AddField(pnlMaterials, "Magnet Material:", _loadedDesign.MagnetMaterial)
        AddField(pnlMaterials, "Steel Material:", _loadedDesign.MetalMaterial)

        ' Each legacy material name is passed through the reader's mapping so the mapping panel
        ' can show the original name beside the name it maps to.
        Dim mappedMagnet = FileIO.SPDFileReader.MapMagnetMaterial(_loadedDesign.MagnetMaterial)
        Dim mappedSteel = FileIO.SPDFileReader.MapSteelMaterial(_loadedDesign.MetalMaterial)
        AddMappingField(pnlMaterialMapping, "Magnet:", _loadedDesign.MagnetMaterial, mappedMagnet)
        AddMappingField(pnlMaterialMapping, "Steel:", _loadedDesign.MetalMaterial, mappedSteel)
    End Sub

    Private Sub PopulateThieleSmall()
        pnlThieleSmall.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        AddField(pnlThieleSmall, "Re:", _loadedDesign.DcResistance.ToString("F4"), "Ω")
        AddField(pnlThieleSmall, "Fo:", _loadedDesign.ResonanceFrequency.ToString("F2"), "Hz")
        AddField(pnlThieleSmall, "Qts:", _loadedDesign.TotalQFactor.ToString("F4"))
        AddField(pnlThieleSmall, "Qes:", _loadedDesign.ElectricalQFactor.ToString("F4"))
        AddField(pnlThieleSmall, "Qms:", _loadedDesign.MechanicalQFactor.ToString("F2"))
        AddField(pnlThieleSmall, "Vas:", _loadedDesign.EquivalentVolume.ToString("F2"), "L")
        AddField(pnlThieleSmall, "Cms:", _loadedDesign.MechanicalCompliance.ToString("F2"), "µm/N")
        AddField(pnlThieleSmall, "BL:", _loadedDesign.ForceFactor.ToString("F2"), "T·m")
        AddField(pnlThieleSmall, "Mmd:", _loadedDesign.DiaphragmMass.ToString("F2"), "g")
        AddField(pnlThieleSmall, "Mms:", _loadedDesign.MovingMassWithAirLoad.ToString("F2"), "g")
    End Sub

    Private Sub PopulateResults()
        pnlResults.Children.Clear()
        If _loadedDesign Is Nothing Then Return

        AddField(pnlResults, "Bg:", _loadedDesign.GapFluxDensity.ToString("F0"), "Gauss")
        AddField(pnlResults, "Lg:", _loadedDesign.GapLength.ToString("F3"), "mm")
        AddField(pnlResults, "Ag:", _loadedDesign.GapArea.ToString("F2"), "mm²")
        AddField(pnlResults, "Xmax:", _loadedDesign.Xmax.ToString("F2"), "mm")
        AddField(pnlResults, "Inductance:", _loadedDesign.Inductance.ToString("F3"), "mH")
        pnlResults.Children.Add(New Separator With {.Margin = New Thickness(0, 5, 0, 5)})
        ' The saturation values use ToString() with no format, so they appear in their type's
        ' default formatting rather than a fixed number of decimals.
        AddField(pnlResults, "FP Saturation:", _loadedDesign.FP_Saturation.ToString(), "%")
        AddField(pnlResults, "BP Saturation:", _loadedDesign.BP_Saturation.ToString(), "%")
        AddField(pnlResults, "Pole Saturation:", _loadedDesign.Pole_Saturation.ToString(), "%")
        AddField(pnlResults, "Sat. Loss:", _loadedDesign.SatLossPercent.ToString("F1"), "%")
        pnlResults.Children.Add(New Separator With {.Margin = New Thickness(0, 5, 0, 5)})
        AddField(pnlResults, "SPL @ 2.83V:", _loadedDesign.SensitivityAt2Point83V.ToString("F1"), "dB")
        AddField(pnlResults, "SPL @ 1W:", _loadedDesign.SensitivityAt1W.ToString("F1"), "dB")
    End Sub

    Private Sub PopulateNotes()
        ' Unlike the other Populate methods this one clears nothing; it overwrites txtNotes, so
        ' the old text is replaced on every successful load.
        If _loadedDesign Is Nothing Then Return

        Dim notes As String = _loadedDesign.Notes
        ' Strips RTF roughly with three passes. For "{\rtf1 {\fonttbl x}\pard Hello\par}", the
        ' first pass removes "{\rtf1 {\fonttbl x}", which runs up to the first closing brace. The
        ' second removes control words such as "\pard " and "\par". The last removes the leftover
        ' braces, leaving "Hello".
        If notes.StartsWith("{\rtf") Then
            notes = System.Text.RegularExpressions.Regex.Replace(notes, "\{\\rtf[^}]*\}", "")
            notes = System.Text.RegularExpressions.Regex.Replace(notes, "\\[a-z]+\d*\s?", "")
            notes = notes.Replace("{", "").Replace("}", "").Trim()
        End If
        ' Empty or whitespace-only notes show a placeholder, so the box is never blank after a
        ' load.
        txtNotes.Text = If(String.IsNullOrWhiteSpace(notes), "(No notes)", notes)
    End Sub

    Private Sub BtnImport_Click(sender As Object, e As RoutedEventArgs)
        If _loadedDesign Is Nothing Then Return

        ' IsChecked is a nullable Boolean; comparing with True treats an indeterminate (Nothing)
        ' state the same as unchecked.
        Dim shouldConvert = chkConvertUnits.IsChecked

        If shouldConvert = True Then
            If _loadedDesign.NeedsConversion Then
                ' Conversion happens only when the box is ticked and the design reports imperial
                ' units; otherwise the design is passed on unchanged.
                FileIO.SPDFileReader.ConvertToMetric(_loadedDesign)
                ' The panels are redrawn after conversion so the window shows the converted values
                ' that are about to be imported; the notes are not redrawn.
                PopulateVoiceCoil()
                PopulateMotorParts()
                PopulateConeSpider()
                PopulateMaterials()
                PopulateThieleSmall()
                PopulateResults()
                txtStatus.Text = "✓ Converted to metric"
                txtStatus.Foreground = New Media.SolidColorBrush(Media.Colors.Green)
            End If
        End If

        ' The event is raised whether or not a conversion ran.
        RaiseEvent ImportRequested(Me, _loadedDesign)

        btnImport.Content = "✓ Imported"
        btnImport.Background = New Media.SolidColorBrush(Media.Color.FromRgb(76, 175, 80))
        ' Disabling the button allows one import per loaded design; only a later successful load
        ' enables it again.
        btnImport.IsEnabled = False

        txtStatus.Text = "✓ Design imported to main window"
        txtStatus.Foreground = New Media.SolidColorBrush(Media.Colors.Green)
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Wired to the window's Closing event; it leaves e unchanged, so closing always proceeds.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
    End Sub
End Class
