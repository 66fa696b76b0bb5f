Imports System.Globalization
Imports System.Printing
Imports System.Runtime
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Xps
Imports FenneLio.Data
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Lets the user pick a comparison spreadsheet, loads it into an ExcelDesign on a worker
    ''' thread, and returns without touching the design if the dialog is cancelled or the load is
    ''' invalid. On success, it pushes values into designData's named controls in a fixed order:
    ''' motor geometry, magnet, remaining geometry, VCID, former, coil layer, wire type, and then
    ''' wire size. Before the wire size is picked, it waits for one Background-priority dispatcher
    ''' pass so that pending UI updates run first. Measured Bg and BL are stored last, then the coil
    ''' is recalculated, the motor check runs, the design is marked dirty and the status line
    ''' reports the result.
    ''' </summary>
    Private Async Function ImportExcelAndPopulate(designData As DesignTabData) As Task
        Dim dlg As New Microsoft.Win32.OpenFileDialog() With {
            .Title = "Import FenneLio Comparison Excel Sheet",
            .Filter = "Excel files (*.xls;*.xlsx)|*.xls;*.xlsx|All files (*.*)|*.*",
            .DefaultExt = ".xls"
        }
        ' A False result, as from cancelling the dialog, returns here, so no status text or
        ' control changes.
        If dlg.ShowDialog() <> True Then Return

        ' Set before the await so the text shows while the file is read off the UI thread.
        lblStatus.Text = "Importing Excel…"

        ' ── Load Excel on background thread ──────────────────────────────────
        Dim ex As ExcelDesign = Await Task.Run(Function() ExcelImporter.Load(dlg.FileName))

        ' An invalid load returns before any control is set, so a bad file leaves the current
        ' design unchanged.
        If Not ex.IsValid Then
            MessageBox.Show($"Import failed:{vbCrLf}{ex.LoadError}",
                            "Import Error", MessageBoxButton.OK, MessageBoxImage.Error)
            lblStatus.Text = "Import failed"
            Return
        End If

        ' ── Populate Target Settings (motor geometry) ─────────────────────────
        SetControlValue(designData, "FPOD", ex.FPOD.ToString("F2"))
        ' Numeric fields are written as text with two decimals in the current culture, e.g.
        ' 3.14159 becomes "3.14".
        SetControlValue(designData, "FPTH", ex.FrontPlateThickness.ToString("F2"))
        SetControlValue(designData, "FPID", ex.FPID.ToString("F2"))
        SetControlValue(designData, "MGOD", ex.MGOD.ToString("F2"))
        SetControlValue(designData, "MGTH", ex.MagnetThickness.ToString("F2"))
        SetControlValue(designData, "MGID", ex.MGID.ToString("F2"))

        ' ── Magnet material ───────────────────────────────────────────────────
        If Not String.IsNullOrWhiteSpace(ex.MagnetMaterialName) Then
            ' Runs only for a non-blank material name, so an empty cell keeps whatever magnet is
            ' already selected.
            SetComboValue(designData, "MagnetType",
                          ex.MagnetMaterialName, "Magnet Material")
        End If

        ' ── Target Settings — continued numeric fields ────────────────────────
        SetControlValue(designData, "BPOD", ex.BPOD.ToString("F2"))
        SetControlValue(designData, "BPTH", ex.BackPlateThickness.ToString("F2"))
        SetControlValue(designData, "PPOD", ex.PPOD.ToString("F2"))
        SetControlValue(designData, "PPEX", ex.PPEX.ToString("F2"))
        SetControlValue(designData, "VHID", ex.VentHoleInnerDiameter.ToString("F2"))
        SetControlValue(designData, "Winding_Height", ex.WindingHeight.ToString("F2"))


        ' A zero or negative VCID leaves the combo alone; "G6" keeps up to six significant digits,
        ' e.g. 19.99999999 becomes "20".
        If ex.VCID > 0 Then
            SetComboValue(designData, "VCID", ex.VCID.ToString("G6"), "VCID")
        End If

        ' ── Coil former ───────────────────────────────────────────────────────
        If Not String.IsNullOrWhiteSpace(ex.FormerMaterial) Then
            SetComboValue(designData, "FormerPartNumber",
                          ex.FormerMaterial, "Former Material")
        End If

        ' ── Coil Layer — select the correct ComboBox item ────────────────────
        ' The layer name is tried as it stands first; otherwise its first run
        ' of digits is used (e.g. "FS1855_SVC" → "1855 SVC").
        If Not String.IsNullOrWhiteSpace(ex.LayerType) Then
            Dim layerRaw As String = ex.LayerType.Trim()
            Dim coilLayerGrid = TryCast(designData.Controls("Coil_Layer"), ComboBox)
            If coilLayerGrid IsNot Nothing Then
                ' Take the first run of digits from the name
                ' e.g. "FS1855_SVC" → "1855"
                Dim layerDigits As String = ""
                ' Collects digits until the first non-digit after them: "FS1855_SVC" gives "1855",
                ' "A12B34" gives "12", and a name with no digits gives "", which skips step 2.
                For Each ch In layerRaw
                    If Char.IsDigit(ch) Then
                        layerDigits &= ch
                    ElseIf layerDigits.Length > 0 Then
                        Exit For
                    End If
                Next

                Dim foundLayer As Boolean = False
                ' 1. Try the name directly (e.g. "1855_SVC")
                For Each item In coilLayerGrid.Items
                    ' The null-conditional chain makes a null item compare as Nothing rather than
                    ' True, so null entries are skipped instead of throwing.
                    If item?.ToString()?.Equals(layerRaw, StringComparison.OrdinalIgnoreCase) = True Then
                        coilLayerGrid.SelectedItem = item
                        foundLayer = True
                        Exit For
                    End If
                Next
                ' 2. Try newer convention: "1855 SVC"
                If Not foundLayer AndAlso layerDigits.Length > 0 Then
                    ' From "FS1855_SVC" this builds "1855 SVC", compared case-insensitively like
                    ' step 1.
                    Dim withSpace = $"{layerDigits} SVC"
                    For Each item In coilLayerGrid.Items
                        If item?.ToString()?.Equals(withSpace, StringComparison.OrdinalIgnoreCase) = True Then
                            coilLayerGrid.SelectedItem = item
                            foundLayer = True
                            Exit For
                        End If
                    Next
                End If

                ' The coil check runs only when one of the two lookups selected an item. An
                ' unmatched layer leaves both the selection and the check untouched.
                If foundLayer Then Coil_Check_for_enough(designData)
            End If
        End If

        ' ── Wire type (positive wire only) ────────────────────────────────────
        If Not String.IsNullOrWhiteSpace(ex.WireTypeName) Then
            ' Detect metal prefix and find the _wireTypeNames entries that match it
            Dim excelMetal As String = ex.WireTypeName.ToLower().Trim()
            Dim metalPrefix As String = Nothing
            ' Maps spellings in the sheet to one prefix. For example, "Aluminium wire" contains
            ' "aluminium" and becomes "aluminum", which is then matched against the start of each
            ' _wireTypeNames entry.
            Dim metalAliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"copper", "copper"}, {"ccaw", "ccaw"},
                {"aluminum", "aluminum"}, {"aluminium", "aluminum"}, {"alum", "aluminum"}
            }
            For Each kvp In metalAliases
                If excelMetal.Contains(kvp.Key) Then
                    metalPrefix = kvp.Value
                    Exit For
                End If
            Next
            ' With no alias found, the whole lowercased, trimmed cell text is used as the prefix.
            If metalPrefix Is Nothing Then metalPrefix = excelMetal

            ' Find matching wire type names for the metal
            Dim matchingWireTypes As List(Of String) =
                _wireTypeNames.Where(Function(n) Not String.IsNullOrEmpty(n) AndAlso
                                                 n.ToLower().StartsWith(metalPrefix.ToLower())).ToList()

            ' Stays Nothing when no wire type name starts with the prefix, and then the WireType
            ' combo keeps its current selection.
            Dim resolvedWireType As String = Nothing
            ' First prefer names starting with "m_"
            If matchingWireTypes.Count > 0 Then
                resolvedWireType = matchingWireTypes.FirstOrDefault(Function(n) n.ToLower().StartsWith("m_"))
                ' Otherwise the first match in _wireTypeNames order is taken.
                If resolvedWireType Is Nothing Then resolvedWireType = matchingWireTypes.First()
            End If

            If resolvedWireType IsNot Nothing Then
                ' Find and select this in the WireType combo
                Dim positiveWireTypeGrid = TryCast(designData.Controls("WireType"), ComboBox)
                If positiveWireTypeGrid IsNot Nothing Then
                    For i = 0 To positiveWireTypeGrid.Items.Count - 1
                        ' Unlike the layer lookup, this comparison is exact and case-sensitive.
                        If positiveWireTypeGrid.Items(i)?.ToString() = resolvedWireType Then
                            positiveWireTypeGrid.SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ' ── Let pending UI updates run before setting the wire size ──────────
        Await Dispatcher.InvokeAsync(Sub()
                                     End Sub, DispatcherPriority.Background)

        ' ── Wire size — match by nearest numeric value ─────────────────────────
        If ex.WireSize > 0 Then
            Dim wireSizeGrid = TryCast(designData.Controls("WireSize"), ComboBox)
            If wireSizeGrid IsNot Nothing AndAlso wireSizeGrid.Items.Count > 0 Then
                ' Formatted to three decimals in the current culture, e.g. 0.2 becomes "0.200",
                ' and an item with exactly that text wins outright.
                Dim targetStr = ex.WireSize.ToString("F3")
                Dim bestMatch As String = Nothing

                For Each item In wireSizeGrid.Items
                    If item?.ToString() = targetStr Then
                        bestMatch = item.ToString()
                        Exit For
                    End If
                Next

                If bestMatch IsNot Nothing Then
                    wireSizeGrid.SelectedItem = bestMatch
                Else
                    ' Nearest-value fallback. Items are parsed with the invariant culture, and any
                    ' item that does not parse is skipped.
                    Dim bestStr As String = Nothing
                    Dim bestDiff As Double = Double.MaxValue
                    For Each item In wireSizeGrid.Items
                        Dim v As Double = 0
                        If Double.TryParse(item?.ToString(),
                           System.Globalization.NumberStyles.Any,
                           System.Globalization.CultureInfo.InvariantCulture, v) Then
                            ' With a target of 0.215 and items 0.200 and 0.224, the differences
                            ' are 0.015 and 0.009, so 0.224 is chosen. Because the test is strict,
                            ' a tie keeps the earlier item.
                            Dim diff = Math.Abs(v - ex.WireSize)
                            If diff < bestDiff Then
                                bestDiff = diff
                                bestStr = item.ToString()
                            End If
                        End If
                    Next
                    ' bestStr is Nothing only when no item parsed as a number, and then the
                    ' selection is left as it was.
                    If bestStr IsNot Nothing Then wireSizeGrid.SelectedItem = bestStr
                End If
            End If
        End If

        ' ── Measured Bg / BL ──────────────────────────────────────────────────
        designData.MeasuredBg = ex.MeasuredBg * 10000.0 ' T → G
        ' BL is stored without conversion; the status line later shows it in T·m.
        designData.MeasuredBL = ex.MeasuredBL
        ' Called after both measured values are stored, so it sees the new Bg and BL together.
        UpdateMotorTabMeasured(designData)

        ' ── Rebuild geometry + coil calc ──────────────────────────────────────
        CalculateCoil(designData, False)
        ' Runs after CalculateCoil so the check works on the freshly calculated coil.
        Motor_Check_Enough(designData)
        ' Flags the design as changed, because every field above was written in code rather than
        ' typed by the user.
        designData.MarkDirty()

        ' The values shown are read back from designData, with Bg rounded to whole gauss and BL to
        ' four decimals.
        lblStatus.Text = $"Imported: {ex.PartName}  |  " &
                         $"Measured Bg={designData.MeasuredBg:F0} G  " &
                         $"BL={designData.MeasuredBL:F4} T·m"
    End Function


End Class
