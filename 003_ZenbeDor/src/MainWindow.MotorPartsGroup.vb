Imports System.ComponentModel
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports ExcelDataReader
Imports FenneLio.Data
Imports ZenbeDor.Physics

Partial Public Class MainWindow
    Inherits Window

    ' Shared material lists used by all motor designs
    ' --- BField profile drawing on a WPF Canvas ---
    ' xs/ys: imported actual B-field profile (solid red)
    ' femmXs/femmYs: FEMM B-field profile (dashed blue), may be Nothing
    Private Sub DrawBProfileArrays(cv As Canvas,
                                    xs As Double(), ys As Double(),
                                    Optional femmXs As Double() = Nothing,
                                    Optional femmYs As Double() = Nothing)
        ' Clearing first makes every call a full redraw. The brand stamp is added before the axes
        ' and curves, so later children paint over it.
        cv.Children.Clear()
        FenneLioBrand.Stamp(cv, 92, 0.45, 8)
        Dim cw = cv.Width
        Dim ch = cv.Height
        ' At least two points are needed for a curve. Without them the chart falls back to a
        ' -30..30 mm span and a 1.0 T ceiling, so the axes still draw.
        Dim hasData = xs IsNot Nothing AndAlso xs.Length > 1
        Dim xMin = -30.0
        Dim xMax = 30.0
        Dim yMax = 1.0
        If hasData Then
            xMin = xs.Min()
            xMax = xs.Max()
            ' The 0.01 floor keeps mapY's divisor positive when every measured value is zero or
            ' negative.
            yMax = Math.Max(ys.Max(), 0.01)
        End If
        ' The FEMM profile only widens the range, so both curves fit one scale. For example, data
        ' spanning -25..25 and FEMM spanning -30..28 gives an axis of -30..28.
        If femmXs IsNot Nothing AndAlso femmXs.Length > 1 Then
            xMin = Math.Min(xMin, femmXs.Min())
            xMax = Math.Max(xMax, femmXs.Max())
            yMax = Math.Max(yMax, femmYs.Max())
        End If
        ' Linear map in which xMin lands at the Y-axis (40) and xMax at cw-40. With xMin=-30, xMax=30
        ' and cw=600, x=0 maps to 300 and x=15 maps to 430.
        Dim mapX = Function(x As Double) As Double
                       Return 40 + (x - xMin) / (xMax - xMin) * (cw - 80)
                   End Function
        ' Flips Y so that 0 T sits on the X-axis (ch-40) and yMax at the Y-axis top (40). With ch=300
        ' and yMax=1.2, y=0.6 maps to 300-40-0.5*220=150.
        Dim mapY = Function(y As Double) As Double
                       Return ch - 40 - (y / yMax) * (ch - 80)
                   End Function
        ' Draw minimal border around entire canvas with wider right/bottom for data labels
        ' X-axis (bottom border)
        cv.Children.Add(New Line() With {.X1 = 40, .Y1 = ch - 40, .X2 = cw - 40, .Y2 = ch - 40,
                                         .Stroke = Brushes.Black, .StrokeThickness = 1.2})
        ' Y-axis (left border)
        cv.Children.Add(New Line() With {.X1 = 40, .Y1 = 40, .X2 = 40, .Y2 = ch - 40,
                                         .Stroke = Brushes.Black, .StrokeThickness = 1.2})
        ' X=0 reference line (light)
        Dim zeroX = mapX(0)
        ' Dashed vertical guide at the mapped x=0, spanning the same 40..ch-40 band as the Y-axis
        ' line.
        cv.Children.Add(New Line() With {.X1 = zeroX, .Y1 = 40, .X2 = zeroX, .Y2 = ch - 40,
                                         .Stroke = Brushes.LightGray, .StrokeThickness = 0.8,
                                         .StrokeDashArray = New DoubleCollection({4.0, 3.0})})
        ' The label is not kept in a variable. The next two lines reach it as the last child just
        ' added, shifting it 5 px left and 4 px below the axis.
        cv.Children.Add(New TextBlock() With {.Text = "0", .FontSize = 10, .Foreground = Brushes.Gray})
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), zeroX - 5)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), ch - 40 + 4)
        ' --- Y-axis (left): horizontal tick marks and fractional labels ---
        Dim yFractions = {0.0, 0.25, 0.5, 0.75, 1.0}
        ' Five evenly spaced labels from 0 to yMax. With yMax=1.2 they read 0.00, 0.30, 0.60, 0.90
        ' and 1.20.
        For Each frac In yFractions
            Dim yVal = frac * yMax
            Dim py = mapY(yVal)
            ' Horizontal tick mark on Y-axis
            cv.Children.Add(New Line() With {.X1 = 36, .Y1 = py, .X2 = 40, .Y2 = py,
                                             .Stroke = Brushes.Black, .StrokeThickness = 0.8})
            ' Label
            Dim lbl = New TextBlock() With {.Text = yVal.ToString("F2"), .FontSize = 9, .Foreground = Brushes.DimGray}
            ' Y labels sit at the canvas left edge. The -8 offset roughly centres the 9-pt text on
            ' its tick.
            Canvas.SetLeft(lbl, 0)
            Canvas.SetTop(lbl, py - 8)
            cv.Children.Add(lbl)
        Next
        ' --- X-axis: tick marks and labels ---
        Dim axisY = ch - 40
        ' Ticks fall at both ends, the half-points and zero. With -30..30 they are -30, -15, 0, 15
        ' and 30, and the "F0" format rounds each label to whole millimetres.
        Dim xFractions = {xMin, xMin / 2, 0.0, xMax / 2, xMax}
        For Each xVal In xFractions
            Dim px = mapX(xVal)
            cv.Children.Add(New Line() With {.X1 = px, .Y1 = axisY, .X2 = px, .Y2 = axisY + 4,
                                             .Stroke = Brushes.Black, .StrokeThickness = 0.8})
            ' Labels are shifted 10 px left and 5 px below the axis so they sit centred under the
            ' 4 px tick.
            Dim lbl = New TextBlock() With {.Text = xVal.ToString("F0"), .FontSize = 9, .Foreground = Brushes.DimGray}
            Canvas.SetLeft(lbl, px - 10)
            Canvas.SetTop(lbl, axisY + 5)
            cv.Children.Add(lbl)
        Next
        ' "mm" on x-axis bottom
        cv.Children.Add(New TextBlock() With {.Text = "mm", .FontSize = 10, .Foreground = Brushes.DimGray})
        ' Unit label placed just past the right end of the X-axis, level with it.
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), cw - 40 + 4)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), ch - 40 - 6)
        ' "Tesla" on y-axis top-left
        cv.Children.Add(New TextBlock() With {.Text = "Tesla", .FontSize = 10, .Foreground = Brushes.DimGray})
        ' Unit label placed above the top of the Y-axis, just right of it.
        Canvas.SetLeft(cv.Children(cv.Children.Count - 1), 44)
        Canvas.SetTop(cv.Children(cv.Children.Count - 1), 24)
        ' Data profile (solid red) - only when we have actual XML data
        If hasData Then
            Dim pts As New PointCollection()
            ' Points are joined in array order, so xs should already be sorted along the gap. ys
            ' is indexed in parallel and needs at least as many entries as xs.
            For i = 0 To xs.Length - 1
                pts.Add(New Point(mapX(xs(i)), mapY(ys(i))))
            Next
            cv.Children.Add(New Polyline() With {.Points = pts, .Stroke = Brushes.Red, .StrokeThickness = 2, .Fill = Brushes.Transparent})
        End If
        ' FEMM B-field profile (dashed blue)
        If femmXs IsNot Nothing AndAlso femmXs.Length > 1 Then
            Dim ptsF As New PointCollection()
            ' Same parallel indexing as the measured curve: femmYs must have at least as many
            ' entries as femmXs.
            For i = 0 To femmXs.Length - 1
                ptsF.Add(New Point(mapX(femmXs(i)), mapY(femmYs(i))))
            Next
            Dim poly2 As New Polyline()
            poly2.Points = ptsF
            poly2.Stroke = Brushes.Blue
            poly2.StrokeThickness = 2
            poly2.Fill = Brushes.Transparent
            ' A 6-on, 3-off dash pattern separates the FEMM curve from the solid red measured one.
            poly2.StrokeDashArray = New DoubleCollection({6.0, 3.0})
            cv.Children.Add(poly2)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the motor tab displays, reads the dimensions by control key and checks the minimum
    ''' ones for the chosen geometry. It then opens a non-modal Motor3DWindow; on failed checks it
    ''' shows a warning and opens nothing.
    ''' </summary>
    Private Sub CreateMotor3DWindow(designData As DesignTabData)
        UpdateMotorTabDisplays(designData)

        Dim FPOD As Double = GetNumericValue(designData, "FPOD")
        Dim FPTH As Double = GetNumericValue(designData, "FPTH")
        Dim FPID As Double = GetNumericValue(designData, "FPID")
        Dim MGOD As Double = GetNumericValue(designData, "MGOD")
        Dim MGTH As Double = GetNumericValue(designData, "MGTH")
        Dim MGID As Double = GetNumericValue(designData, "MGID")
        Dim BPOD As Double = GetNumericValue(designData, "BPOD")
        Dim BPTH As Double = GetNumericValue(designData, "BPTH")
        ' BPBD is read only on the non-CYoke path. For CYoke a literal 0 is passed instead.
        Dim BPBD As Double
        Dim PPOD As Double = GetNumericValue(designData, "PPOD")
        Dim PPEX As Double = GetNumericValue(designData, "PPEX")
        Dim VHID As Double = GetNumericValue(designData, "VHID")

        Dim PVDIA As Double
        Dim PVNUM As Integer
        Dim TPSD As Double

        ' Magnet type comes from GetComboText, while geometry and cup configuration come from
        ' GetComboValue.
        Dim Magtype As String
        Dim MotorType As String

        Dim CYOKEID As Double
        Dim WallTH As Double
        Dim CYokeBPTH As Double
        Dim CYokeFPOD As Double
        Dim CYokeFPTH As Double
        Dim WSHID As Double

        Dim WSHTH As Double
        Dim WasherOD As Double
        Dim HasCup As Boolean

        Magtype = GetComboText(designData, "MagnetType")
        MotorType = GetComboValue(designData, "MotorGeometry")

        ' "CYoke" must match the dropdown option added in CreateMotorPartsGroup. "Standard",
        ' "TPole" and any other value take the Else branch.
        If MotorType = "CYoke" Then
            CYOKEID = GetNumericValue(designData, "CyokeID")
            WallTH = GetNumericValue(designData, "WallTH")
            ' The C-yoke base thickness is read from the same BPTH control as the standard back
            ' plate.
            CYokeBPTH = GetNumericValue(designData, "BPTH")

            ' The C-yoke front plate reuses the standard front plate's outside diameter and
            ' thickness.
            CYokeFPOD = FPOD
            CYokeFPTH = FPTH

            ' Any non-positive required dimension, including a 0 default, aborts before the window
            ' is built.
            If CYOKEID <= 0 OrElse MGTH <= 0 OrElse CYokeFPOD <= 0 OrElse WallTH <= 0 OrElse CYokeBPTH <= 0 Then
                ' Without an indicator the warning is skipped, but the method still exits.
                If designData.MotorRefreshIndicator IsNot Nothing Then
                    designData.MotorRefreshIndicator.Text = "⚠ Enter motor dimensions and refresh first."
                    designData.MotorRefreshIndicator.Foreground = Brushes.OrangeRed
                End If
                Exit Sub
            End If
            PVDIA = GetNumericValue(designData, "PVDIA")
            PVNUM = CInt(GetNumericValue(designData, "PVNUM"))
            ' Washer and vent values are read only after validation passes and are not themselves
            ' checked.
            WSHID = GetNumericValue(designData, "WasherID")
            WSHTH = GetNumericValue(designData, "WasherTH")
            WasherOD = GetNumericValue(designData, "WasherOD")
            ' Determine CUP visibility: 3.,4.,7.,8. configs include cups
            Dim _cupCfg As String = GetComboValue(designData, "CupConfiguration")
            ' Matches the numeric prefixes of the configOptions list. "3. Extension", "4. Incut +
            ' Ext", "7. Ext + Flange" and "8. Incut + Ext + Flange" give True; "5. Flange" gives
            ' False.
            HasCup = _cupCfg.StartsWith("3.") OrElse _cupCfg.StartsWith("4.") OrElse _cupCfg.StartsWith("7.") OrElse _cupCfg.StartsWith("8.")
            ' On the C-yoke path the back-plate bump depth and shaft OD arguments are fixed at 0.
            Dim FrmCYoke As New Motor3DWindow(FPOD, FPTH, FPID,
                                              MGOD, MGTH, MGID,
                                              BPOD, BPTH, 0,
                                              PPOD, PPEX, VHID,
                                              PVDIA, PVNUM,
                                              Magtype, MotorType, 0,
                                              CYOKEID, WallTH, CYokeBPTH, CYokeFPOD, CYokeFPTH, WSHID,
                                              WSHTH, WasherOD, HasCup) With {.Owner = Me}
            ' Owner keeps the 3D window above the main window and closes it with it. Show returns
            ' immediately, so several 3D windows can be open at once.
            FrmCYoke.Show()
        Else
            ' Standard and TPole only require a positive back plate OD and magnet thickness. Other
            ' dimensions pass through even when zero.
            If BPOD <= 0 OrElse MGTH <= 0 Then
                If designData.MotorRefreshIndicator IsNot Nothing Then
                    designData.MotorRefreshIndicator.Text = "⚠ Enter motor dimensions and refresh first."
                    designData.MotorRefreshIndicator.Foreground = Brushes.OrangeRed
                End If
                Exit Sub
            End If

            BPBD = GetNumericValue(designData, "BPBD")
            PVDIA = GetNumericValue(designData, "PVDIA")
            PVNUM = CInt(GetNumericValue(designData, "PVNUM"))
            TPSD = GetNumericValue(designData, "TPSD")

            ' All C-yoke arguments are zero and HasCup is False, so the C-yoke-only parts get no
            ' dimensions.
            Dim FrmMotor As New Motor3DWindow(FPOD, FPTH, FPID,
                                              MGOD, MGTH, MGID,
                                              BPOD, BPTH, BPBD,
                                              PPOD, PPEX, VHID,
                                              PVDIA, PVNUM,
                                              Magtype, MotorType, TPSD,
                                              0, 0, 0, 0, 0, 0,
                                              0, 0, False) With {.Owner = Me}
            FrmMotor.Show()
        End If
    End Sub

    ' ────────────────────────────────────────────────────────────────────
    ' Creates the Motor parts semicolumn column with its control field rows.
    ' Returns the Grid to add as column 1 of the Motor parts tab.
    ' ────────────────────────────────────────────────────────────────────
    Private Function CreateMotorPartsGroup(designData As DesignTabData) As Grid
        ' The border and header share this grid's single cell. The header's negative top margin
        ' lifts it over the border's top edge.
        Dim pnlG As New Grid() With {.Margin = New Thickness(2, 8, 2, 2)}

        ' Main border with solid background
        Dim bdr As New Border() With {
            .Background = New SolidColorBrush(MotorPartsColor),
            .BorderBrush = New SolidColorBrush(DarkBorder),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(12),
            .Padding = New Thickness(5, 14, 3, 3),
            .MinWidth = 210
        }
        ' The border is added before the header so the header paints over the border line.
        pnlG.Children.Add(bdr)

        ' Header box — sits on top of the border, with rounded corners and solid background
        Dim hdr As New Border() With {
            .Background = New SolidColorBrush(MotorPartsColor),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(12, -8, 0, 0),
            .Padding = New Thickness(3, 0, 3, 0),
            .CornerRadius = New CornerRadius(4, 4, 0, 0)
        }
        ' Header text uses the shared accent colour and header font size.
        Dim hdrTxt As New TextBlock() With {
            .Text = "Motor Parts",
            .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold,
            .FontSize = HEADER_FONT_SIZE,
            .Foreground = New SolidColorBrush(MotorPartsAccent)
        }
        hdr.Child = hdrTxt
        pnlG.Children.Add(hdr)

        ' ── Control fields ──
        Dim pnl As New StackPanel() With {
            .Margin = New Thickness(0)
        }

        ' Motor Geometry dropdown at the top
        AddInputRow(pnl, designData, "MotorGeometry", "Motor Geometry", "Standard", {"Standard", "TPole", "CYoke"}, True, False, False, False, False)

        ' One CupConfigHandler carries this design for the geometry, cup and washer handlers and
        ' the deferred setup below.
        Dim cupHandler As New CupConfigHandler(Nothing) With {.Owner = Me, .Config = designData}

        ' Refresh button after MotorGeometry dropdown
        Dim btnRefreshMotor As New Button() With {
            .Content = "⟳ Refresh",
            .Padding = New Thickness(10, 5, 10, 5),
            .Margin = New Thickness(6, 8, 6, 4),
            .FontSize = 11,
            .FontFamily = New FontFamily("Segoe UI"),
            .FontWeight = FontWeights.SemiBold,
            .Background = New SolidColorBrush(Color.FromRgb(&HE0, &HE0, &HF8)),
            .Foreground = Brushes.Black,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HA0, &HA0, &HC0)),
            .BorderThickness = New Thickness(1),
            .Cursor = System.Windows.Input.Cursors.Hand
        }
        ' The panel's refresh button re-runs the motor calculation, which redraws the schematic.
        AddHandler btnRefreshMotor.Click, Sub(s, e) cupHandler.CheckMotorEnough()
        FenneLioControls.SetInfoText(btnRefreshMotor, "Refresh Motor Configuration and Update Schematic (Ctrl+R / F5)")
        pnl.Children.Add(btnRefreshMotor)

        ' Motor Geometry dropdown handler
        If designData.Controls.ContainsKey("MotorGeometry") Then
            ' TryCast skips the handler if AddInputRow stored something other than a ComboBox
            ' under this key.
            Dim _motorGeometryCombo = TryCast(designData.Controls("MotorGeometry"), ComboBox)
            If _motorGeometryCombo IsNot Nothing Then
                Dim geometryBinding As New MotorGeometryBinding(Nothing) With {.MotorGeometryCombo = _motorGeometryCombo, .ParentHandlers = cupHandler}
                AddHandler _motorGeometryCombo.SelectionChanged, AddressOf geometryBinding.OnMotorGeometryChanged
            End If
        End If

        ' Defaults to the first steel material. ToArray passes a snapshot of the list as the
        ' dropdown options.
        AddInputRow(pnl, designData, "MetalMaterial", "Metal Material", If(_steelMaterials.Count > 0, _steelMaterials(0), ""), _steelMaterials.ToArray(), True, False, False, False, False)
        ' Section label with a saturation bar, keyed "FPSatBar" and "FPSatPct" in designData.
        AddSectionLabelWithBar(pnl, designData, "Frontplate", "FPSatBar", "FPSatPct", MotorPartsAccent)
        ' The front plate OD choices come from GetMotorPartODs; the "110.00" default is passed
        ' alongside them.
        Dim _fpODs = GetMotorPartODs("FrontPlate")
        AddInputRow(pnl, designData, "FPOD", "Outside Dia. (mm)", "110.00", _fpODs, True, False, False, True, False)
        AddInputRow(pnl, designData, "FPTH", "Thickness (mm)", "8", Nothing, True, False, False, True, False)
        AddInputRow(pnl, designData, "FPID", "Inside Dia. (mm)", "44.5", Nothing, True, False, False, True, False)
        AddSectionLabel(pnl, "Magnet", MotorPartsAccent, Nothing, Nothing)
        AddInputRow(pnl, designData, "MagnetType", "Magnet Material", If(_magnetMaterials.Count > 0, _magnetMaterials(0), ""), _magnetMaterials.ToArray(), True, False, False, False, False)
        ' Magnet OD choices come from the same lookup, keyed "MagnetPart".
        Dim _mgODs = GetMotorPartODs("MagnetPart")
        AddInputRow(pnl, designData, "MGOD", "Outside Dia. (mm)", "120.00", _mgODs, True, False, False, True, False)
        AddInputRow(pnl, designData, "MGTH", "Thickness (mm)", "24", Nothing, True, False, False, True, False)
        AddInputRow(pnl, designData, "MGID", "Inside Dia. (mm)", "60.00", Nothing, True, False, False, True, False)
        AddSectionLabelWithBar(pnl, designData, "Backplate", "BPSatBar", "BPSatPct", MotorPartsAccent)

        ' Back plate OD choices come from the "BackPlate" lookup.
        Dim _bpODs = GetMotorPartODs("BackPlate")
        AddInputRow(pnl, designData, "BPOD", "Outside Dia. (mm)", "110.00", _bpODs, True, False, False, True, False)

        ' Configuration dropdown
        Dim configOptions = {
            "1. Bare cup", "2. Incut", "3. Extension", "4. Incut + Ext",
            "5. Flange", "6. Incut + Flange", "7. Ext + Flange", "8. Incut + Ext + Flange"
        }
        ' The option strings carry the numeric prefixes that CreateMotor3DWindow tests to decide
        ' HasCup, so renaming them changes that result.
        AddInputRow(pnl, designData, "CupConfiguration", "Configuration", "1. Bare cup", configOptions, True, True, False, False, False)
        If designData.Controls.ContainsKey("CupConfiguration") Then
            Dim _cupCfgCombo = TryCast(designData.Controls("CupConfiguration"), ComboBox)
            If _cupCfgCombo IsNot Nothing Then
                AddHandler _cupCfgCombo.SelectionChanged, AddressOf cupHandler.OnCupSelectionChanged
            End If
        End If

        ' CYokeID: Inside Dia. for CYoke configuration
        AddInputRow(pnl, designData, "CyokeID", "Inside Dia. (mm)", "60", Nothing, True, False, False, True, False)

        ' Sits between the C-yoke diameter and wall rows. Its "_Row" entry is collapsed below
        ' along with them.
        AddInlineSatBar(pnl, designData, "PoleSatBarInline")

        ' WallTH: Wall Thickness for CYoke configuration
        AddInputRow(pnl, designData, "WallTH", "Wall Thickness (mm)", "10", Nothing, True, False, False, True, False)

        ' WasherID: Inside Dia. for Fenn configurations
        AddInputRow(pnl, designData, "WasherID", "Washer ID (mm)", "60", Nothing, True, False, False, True, False)

        ' Second inline bar, placed just before the back plate thickness row and hidden by the
        ' same loop.
        AddInlineSatBar(pnl, designData, "BPSatBarInline")
        AddInputRow(pnl, designData, "BPTH", "Thickness (mm)", "15", Nothing, True, False, False, True, False)

        ' Dished BP bump depth for back plate (only for individual BP design)
        AddInputRow(pnl, designData, "BPBD", "Bump Depth (mm)", "0", Nothing, True, False, False, True, False)
        ' Washer thickness and flange OD default to 0.
        AddInputRow(pnl, designData, "WasherTH", "Washer TH (mm)", "0", Nothing, True, False, False, True, False)
        AddInputRow(pnl, designData, "WasherOD", "Flange OD (mm)", "0", Nothing, True, False, False, True, False)

        ' Perimeter Vents subsection
        AddSectionLabel(pnl, "Perimeter Vents", MotorPartsAccent, Nothing, Nothing)
        AddInputRow(pnl, designData, "PVDIA", "Vent Dia. (mm)", "5", Nothing, True, False, False, True, False)
        ' PVNUM defaults to 0. CreateMotor3DWindow converts it with CInt, so a fractional entry is
        ' rounded.
        AddInputRow(pnl, designData, "PVNUM", "# Vents", "0", Nothing, True, False, False, True, False)

        ' Pole subsection
        AddSectionLabelWithBar(pnl, designData, "Pole", "PoleSatBar", "PoleSatPct", MotorPartsAccent)
        AddInputRow(pnl, designData, "PPOD", "Pole Dia. (mm)", "40", Nothing, True, False, False, True, False)
        AddInputRow(pnl, designData, "TPSD", "Shaft OD (mm)", "32", Nothing, True, False, False, True, False)
        ' TPSD is not in _motorRowKeys below. This block is its only row registration, and it
        ' collapses the row at once, separately from the _hiddenRows loop.
        If designData.Controls.ContainsKey("TPSD") Then
            Dim _tpsdCtrl As FrameworkElement = designData.Controls("TPSD")
            If TypeOf _tpsdCtrl Is FrameworkElement Then
                ' Assumes AddInputRow makes the control's direct parent the row panel, which is
                ' the element collapsed and stored.
                Dim _tpsdRowPanel As FrameworkElement = TryCast(_tpsdCtrl.Parent, FrameworkElement)
                If _tpsdRowPanel IsNot Nothing Then
                    _tpsdRowPanel.Visibility = Visibility.Collapsed
                    designData.Controls("TPSD_Row") = _tpsdRowPanel
                End If
            End If
        End If
        AddInputRow(pnl, designData, "PPEX", "Pole Ext. (mm)", "3", Nothing, True, False, False, True, True)
        AddInputRow(pnl, designData, "VHID", "Vent Hole ID (mm)", "0", Nothing, True, False, False, True, False)

        ' Store row panel references for dynamic configuration filtering
        Dim _motorRowKeys = {"FPID", "BPOD", "BPBD", "PPOD", "PPEX", "VHID", "CupConfiguration", "CyokeID", "WallTH", "WasherID", "WasherTH", "WasherOD"}
        For Each _rowKey In _motorRowKeys
            If designData.Controls.ContainsKey(_rowKey) Then
                Dim _rowCtrl As FrameworkElement = designData.Controls(_rowKey)
                If _rowCtrl IsNot Nothing AndAlso _rowCtrl.Parent IsNot Nothing Then
                    designData.Controls(_rowKey & "_Row") = TryCast(_rowCtrl.Parent, FrameworkElement)
                End If
            End If
        Next

        ' Initially hide CYoke and Fenn-only rows after all rows are registered
        Dim _hiddenRows = {"CupConfiguration", "CyokeID", "WallTH", "WasherID", "WasherTH", "WasherOD", "PoleSatBarInline", "BPSatBarInline"}
        For Each _hrKey In _hiddenRows
            If designData.Controls.ContainsKey(_hrKey & "_Row") Then
                CType(designData.Controls(_hrKey & "_Row"), FrameworkElement).Visibility = Visibility.Collapsed
            End If
        Next

        ' The finished stack is placed in the border only after every row is built and registered.
        bdr.Child = pnl

        ' Setup filter event handlers for material and part size dropdowns
        SetupMotorPartsCascadingFilters(designData)

        ' Setup event handlers for motor calculations based on dimension changes
        SetupMotorCalculationTrigger(designData)

        ' The C-yoke bore and wall set the cup OD, so their edits re-apply the cup configuration:
        ' at once on focus loss, deferred on a selection change.
        If designData.Controls.ContainsKey("CyokeID") Then
            ' The LostFocus and SelectionChanged sync handlers are attached only if the C-yoke
            ' diameter control is a ComboBox.
            Dim _cyokeCombo = TryCast(designData.Controls("CyokeID"), ComboBox)
            If _cyokeCombo IsNot Nothing Then
                AddHandler _cyokeCombo.LostFocus, AddressOf cupHandler.OnLayoutClick
                AddHandler _cyokeCombo.SelectionChanged, AddressOf cupHandler.OnCupTypeSelected
            End If
        End If

        ' Setup event handlers to re-apply the cup configuration on WallTH edits
        If designData.Controls.ContainsKey("WallTH") Then
            ' Same pattern for the wall thickness: no handlers unless it is a ComboBox.
            Dim _wallTHCombo = TryCast(designData.Controls("WallTH"), ComboBox)
            If _wallTHCombo IsNot Nothing Then
                AddHandler _wallTHCombo.LostFocus, AddressOf cupHandler.OnApplyClicked
                AddHandler _wallTHCombo.SelectionChanged, AddressOf cupHandler.OnCupSizeSelected
            End If
        End If

        ' Setup event handlers for the washer dimension combo boxes
        Dim _washerDimControls = {"WasherID", "WasherTH", "WasherOD"}
        ' All three washer fields share one pair of handlers, which re-check the washer highlights.
        For Each washerCtrlName In _washerDimControls
            If designData.Controls.ContainsKey(washerCtrlName) Then
                Dim washerCombo = TryCast(designData.Controls(washerCtrlName), ComboBox)
                If washerCombo IsNot Nothing Then
                    AddHandler washerCombo.LostFocus, AddressOf cupHandler.OnWasherFieldRouted
                    AddHandler washerCombo.SelectionChanged, AddressOf cupHandler.OnWasherSelectionChanged
                End If
            End If
        Next

        ' Set before the deferred work below is queued, so the initial filtering and calculation
        ' run while it is True. It is not reset in this method.
        designData.SuppressDirty = True

        ' Loaded priority defers the work until the group is in the visual tree. Same-priority
        ' dispatcher items run in queue order: filters and dimension checks first, then cup
        ' configuration setup, then the mass calculation.
        Dispatcher.BeginInvoke(New VoidAction(Sub()
                                                  ApplyMotorPartsFiltersWithDefaults(designData)
                                                  RegisterMotorPartsDimensionChecks(designData)
                                              End Sub), DispatcherPriority.Loaded)

        ' Ensure CupConfiguration ComboBox is initialized with default value after everything is set up
        Dispatcher.BeginInvoke(New VoidAction(Sub() InitializeCupConfigurationComboBox(designData)), DispatcherPriority.Loaded)

        ' Trigger motor parts calculation after all filters are initialized (SuppressDirty = True so no XML save)
        Dispatcher.BeginInvoke(New VoidAction(AddressOf cupHandler.CheckMotorEnough), DispatcherPriority.Loaded)

        ' The caller places this grid as column 1 of the Motor parts tab.
        Return pnlG
    End Function

    ' ────────────────────────────────────────────────────────────────────
    ' Setup event handlers for motor calculations when dimensions are changed
    ' ────────────────────────────────────────────────────────────────────
    Private Sub SetupMotorCalculationTrigger(designData As DesignTabData)
        Dim trigger As New CalculationTriggerContext(Nothing) With {.Owner = Me, .bof = designData}
        ' Names absent from designData.Controls, such as any key not created by
        ' CreateMotorPartsGroup, are skipped by the ContainsKey check.
        Dim motorTriggerFields = {"FPOD", "FPID", "FPTH", "MGOD", "MGID", "MGTH", "BPOD", "BPTH", "BPBD", "PVDIA", "PVNUM", "PPOD", "PPEX", "VHID", "TPSD", "VCID", "MagnetType", "MetalMaterial", "CupConfiguration", "CyokeID", "WallTH", "WasherID", "WasherTH", "WasherOD"}

        For Each fieldName In motorTriggerFields
            If designData.Controls.ContainsKey(fieldName) Then
                Dim ctrl = designData.Controls(fieldName)
                ' ComboBoxes recalculate on both SelectionChanged and LostFocus. TextBoxes only
                ' recalculate on LostFocus and Enter.
                If TypeOf ctrl Is ComboBox Then
                    Dim combo = DirectCast(ctrl, ComboBox)
                    AddHandler combo.SelectionChanged, AddressOf trigger.OnMotorSelectionChanged
                    AddHandler combo.LostFocus, AddressOf trigger.OnMotorClick

                    ' Add GotFocus handler to select text when dropdown box is clicked
                    AddHandler combo.GotFocus, Sub(s, e)
                                                   Dim cb = TryCast(s, ComboBox)
                                                   ' PART_EditableTextBox exists only in an editable
                                                   ' combo's applied template. For a non-editable
                                                   ' combo, or before the template is applied, the
                                                   ' lookup gives Nothing and nothing is selected.
                                                   Dim editableTB As TextBox = If(cb IsNot Nothing AndAlso cb.Template IsNot Nothing,
                                                                                  TryCast(cb.Template.FindName("PART_EditableTextBox", cb), TextBox),
                                                                                  Nothing)
                                                   If editableTB IsNot Nothing Then
                                                       editableTB.SelectAll()
                                                   End If
                                               End Sub

                    ' Add PreviewKeyDown handler to handle Enter key in combo boxes
                    AddHandler combo.PreviewKeyDown, AddressOf trigger.OnMotorKeyDown
                ElseIf TypeOf ctrl Is TextBox Then
                    ' TextBox fields get no change-by-change trigger, so typing alone never
                    ' recalculates.
                    Dim textBox = DirectCast(ctrl, TextBox)
                    AddHandler textBox.LostFocus, AddressOf trigger.OnMotorClick

                    ' Add GotFocus handler to select text when textbox is clicked
                    AddHandler textBox.GotFocus, Sub(s, e)
                                                     ' Selecting all on focus lets a new value overwrite
                                                     ' the old one without clearing it first.
                                                     DirectCast(s, TextBox).SelectAll()
                                                 End Sub

                    ' Add PreviewKeyDown handler to handle Enter key in text boxes
                    AddHandler textBox.PreviewKeyDown, AddressOf trigger.OnMotorKeyDown
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs each link of SetupMotorPartsCascadingFilters once on the default texts, in chain order,
    ''' so the dependent lists match the defaults before the first edit.
    ''' </summary>
    Private Sub ApplyMotorPartsFiltersWithDefaults(designData As DesignTabData)
        Dim fv As New FilterValueProviders With {.Owner = Me, .bot = designData}
        Dim apply = Sub(src As String, target As String, values As Func(Of String, String()))
                        Dim txt As String = GetComboValue(designData, src)
                        If txt <> "" Then UpdateFilteredCombo(designData, target, values(txt))
                    End Sub
        apply("FPOD", "FPTH", Function(od) GetFilteredValues("FrontPlate", "Thickness", od, Nothing))
        apply("FPTH", "FPID", AddressOf fv.GetFrontPlateInnerDiameters)
        apply("MGOD", "MGTH", Function(od) GetFilteredValues("MagnetPart", "Thickness", od, Nothing))
        apply("MGTH", "MGID", AddressOf fv.GetMagnetInnerDiameters)
        apply("BPOD", "BPTH", Function(od) GetFilteredValues("BackPlate", "Thickness", od, Nothing))
        apply("BPTH", "BPBD", AddressOf fv.GetBackPlateBumpDepths)
        apply("BPBD", "PPOD", AddressOf fv.GetBackPlatePoleValues)
        apply("PPOD", "VHID", AddressOf fv.GetBackPlateVentValues)
    End Sub

    ''' <summary>
    ''' The motor-part conflict markers come from Motor_Check_Enough on every trigger that
    ''' SetupMotorCalculationTrigger registered; the washer dimensions are checked against the cup
    ''' here, once the filtered defaults stand.
    ''' </summary>
    Private Sub RegisterMotorPartsDimensionChecks(designData As DesignTabData)
        UpdateWasherFieldHighlights(designData)
    End Sub

    ''' <summary>
    ''' Leaves a chosen configuration as it is; an empty one is inferred from the washer fields.
    ''' Then the configuration is applied to the washer fields.
    ''' </summary>
    Private Sub InitializeCupConfigurationComboBox(designData As DesignTabData)
        If Not designData.Controls.ContainsKey("CupConfiguration") Then Return
        Dim cb = TryCast(designData.Controls("CupConfiguration"), ComboBox)
        If cb Is Nothing Then Return
        If String.IsNullOrEmpty(cb.Text) Then cb.Text = InferCupConfigurationFromFields(designData)
        ApplyCupConfiguration(designData)
    End Sub

End Class

Friend Module FenneLioControls
    ''' <summary>Info text is shown as the element's tooltip.</summary>
    Friend Sub SetInfoText(element As FrameworkElement, text As String)
        element.ToolTip = text
    End Sub
End Module
