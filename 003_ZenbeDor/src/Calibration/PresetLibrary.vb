Namespace Calibration

    ''' <summary>
    ''' Built-in geometry presets for quick switching. Scaled presets treat PPOD as a
    ''' proportional scaling parameter: FPID = PPOD + 4.5 (2.25mm gap on each side),
    ''' MGID = PPOD + 20, MGOD = MGID × 2, FPOD = BPOD = MGOD - 10,
    ''' MGTH = PPOD × 0.6, FPTH = PPOD × 0.2, BPTH = PPOD × 0.375.
    ''' </summary>
    Public Module PresetLibrary

        ''' <summary>
        ''' Returns the full built-in preset library (base presets + sensitivity series).
        ''' </summary>
        Public Function GetBuiltInPresets() As List(Of GeometryPreset)
            ' The three base presets come first, then series A to J in fixed order, 110 presets in
            ' all. Every entry is a new object from a Create or MakeScaled call, so editing one
            ' returned preset never changes another or the result of a later call.
            Dim list = New List(Of GeometryPreset) From {
                CreateSmall(),
                CreateCanon15(),
                CreateLarge()
            }
            list.AddRange(BuildSeriesA_WindingHeight())
            list.AddRange(BuildSeriesB_PPODScale())
            list.AddRange(BuildSeriesC_FPTH())
            list.AddRange(BuildSeriesD_BPTH())
            list.AddRange(BuildSeriesE_MGTH())
            list.AddRange(BuildSeriesF_PPEX())
            list.AddRange(BuildSeriesG_VHID())
            list.AddRange(BuildSeriesH_PPODxFPTH())
            list.AddRange(BuildSeriesI_TPole())
            list.AddRange(BuildSeriesJ_TPoleFP())
            Return list
        End Function

        ''' <summary>Returns built-in steel material names.</summary>
        Public Function GetBuiltInSteelMaterials() As List(Of String)
            ' Returns a new list on each call, so callers may change it without affecting later
            ' calls.
            Return New List(Of String) From {"1006 Steel", "Vanadium Permedur"}
        End Function

        ''' <summary>
        ''' Small departs from the MakeScaled proportions: MakeScaled(30) would give MGTH 18 and
        ''' BPTH 11.25, while Small uses 20 and 12.
        ''' </summary>
        Public Function CreateSmall() As GeometryPreset
            Return New GeometryPreset With {
                .Name = "Small",
                .Description = "Compact motor (PPOD=30). All parts unsaturated.",
                .Topology = "Standard",
                .PPOD = 30, .PPEX = 3, .VHID = 0,
                .FPID = 34.5, .FPOD = 90, .FPTH = 6,
                .MGID = 50, .MGOD = 100, .MGTH = 20, .MagnetMaterial = "C1",
                .BPOD = 90, .BPTH = 12, .BumpDepth = 0,
                .PVDIA = 5, .PVNUM = 0,
                .VCID = 30.3, .VCOD = 32.38,
                .WindingHeight = 25, .Turns = 100, .Temperature = 20
            }
        End Function

        ''' <summary>
        ''' Its dimensions equal those of MakeScaled(40): FPID 44.5, MGID 60, MGOD 120, FPOD = BPOD
        ''' 110, FPTH 8, MGTH 24, BPTH 15 and VCID 40.3. Most sweep series start from a fresh copy
        ''' of it and change one field.
        ''' </summary>
        Public Function CreateCanon15() As GeometryPreset
            Return New GeometryPreset With {
                .Name = "Canon-15",
                .Description = "Canonical regression geometry (BPTH=15). Pole ~62%.",
                .Topology = "Standard",
                .PPOD = 40, .PPEX = 3, .VHID = 0,
                .FPID = 44.5, .FPOD = 110, .FPTH = 8,
                .MGID = 60, .MGOD = 120, .MGTH = 24, .MagnetMaterial = "C1",
                .BPOD = 110, .BPTH = 15, .BumpDepth = 0,
                .PVDIA = 5, .PVNUM = 0,
                .VCID = 40.3, .VCOD = 42.38,
                .WindingHeight = 25, .Turns = 100, .Temperature = 20
            }
        End Function

        ''' <summary>
        ''' Large is also not exactly proportional: MakeScaled(50) gives BPTH 18.75 where Large uses
        ''' 18, while its other dimensions agree.
        ''' </summary>
        Public Function CreateLarge() As GeometryPreset
            Return New GeometryPreset With {
                .Name = "Large",
                .Description = "Large motor (PPOD=50). All parts unsaturated.",
                .Topology = "Standard",
                .PPOD = 50, .PPEX = 3, .VHID = 0,
                .FPID = 54.5, .FPOD = 130, .FPTH = 10,
                .MGID = 70, .MGOD = 140, .MGTH = 30, .MagnetMaterial = "C1",
                .BPOD = 130, .BPTH = 18, .BumpDepth = 0,
                .PVDIA = 5, .PVNUM = 0,
                .VCID = 50.3, .VCOD = 52.38,
                .WindingHeight = 25, .Turns = 100, .Temperature = 20
            }
        End Function

        ''' <summary>
        ''' Creates a PPOD-scaled base preset (FPID = PPOD + 4.5, magnet and plate
        ''' diameters and thicknesses derived from PPOD).
        ''' </summary>
        Private Function MakeScaled(name As String, description As String, ppod As Double) As GeometryPreset
            ' Worked case, PPOD 26: MGID 46, MGOD 92, FPID 30.5 (a 2.25 mm gap), FPOD = BPOD 82,
            ' FPTH 5.2, MGTH 15.6, BPTH 9.75, VCID 26.3 and VCOD 28.38. VCID = PPOD + 0.3 always
            ' lies between PPOD and FPID = PPOD + 4.5, so the validator's ordering checks hold for
            ' any positive PPOD. VCOD = VCID + 2.08 matches the three base presets.
            Dim mgid As Double = ppod + 20
            Dim mgod As Double = mgid * 2
            Dim vcid As Double = ppod + 0.3
            Return New GeometryPreset With {
                .Name = name, .Description = description, .Topology = "Standard",
                .PPOD = ppod, .PPEX = 3, .VHID = 0,
                .FPID = ppod + 4.5, .FPOD = mgod - 10, .FPTH = Math.Round(ppod * 0.2, 2),
                .MGID = mgid, .MGOD = mgod, .MGTH = Math.Round(ppod * 0.6, 2), .MagnetMaterial = "C1",
                .BPOD = mgod - 10, .BPTH = Math.Round(ppod * 0.375, 2), .BumpDepth = 0,
                .PVDIA = 5, .PVNUM = 0,
                .VCID = vcid, .VCOD = vcid + 2.08,
                .WindingHeight = 25, .Turns = 100, .Temperature = 20
            }
        End Function

        ' ==============================================================
        '  Sensitivity sweep series
        ' ==============================================================

        ''' <summary>Series A: WindingHeight sweep at Canon-15.</summary>
        Private Function BuildSeriesA_WindingHeight() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Only WindingHeight changes. The value 25 is not in the list; Canon-15 itself already
            ' has it.
            Dim values As Double() = {12, 16, 20, 28, 32, 36, 40, 50}
            For Each v In values
                ' CreateCanon15 is called for each value, so every entry is a separate object.
                ' Reusing one instance would leave every list entry holding the last value.
                Dim p = CreateCanon15()
                p.Name = $"WindH-{v:F0}"
                p.Description = $"WindH sweep at Canon-15 (WindH={v} mm)"
                p.WindingHeight = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series B: PPOD scale sweep (proportional, gap preserved).</summary>
        Private Function BuildSeriesB_PPODScale() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' The list skips 40, where MakeScaled reproduces Canon-15's dimensions. Every
            ' dimension moves with PPOD while the 2.25 mm gap stays fixed.
            Dim values As Double() = {26, 32, 36, 44, 48, 54, 60}
            For Each v In values
                ' F0 formatting gives names such as "Scale-PPOD26".
                list.Add(MakeScaled($"Scale-PPOD{v:F0}", $"PPOD scale sweep (PPOD={v} mm, proportional)", v))
            Next
            Return list
        End Function

        ''' <summary>Series C: FPTH sweep at Canon-15.</summary>
        Private Function BuildSeriesC_FPTH() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Only FPTH changes; Canon-15's own 8 mm is not repeated.
            Dim values As Double() = {3, 5, 7, 11, 13, 15, 17, 20}
            For Each v In values
                Dim p = CreateCanon15()
                p.Name = $"FPTH-{v:F0}"
                p.Description = $"FPTH sweep at Canon-15 (FPTH={v} mm)"
                p.FPTH = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series D: BPTH sweep at Canon-15.</summary>
        Private Function BuildSeriesD_BPTH() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Only BPTH changes, skipping Canon-15's 15. With BumpDepth 0, even BPTH 5 passes the
            ' BumpDepth <= BPTH check.
            Dim values As Double() = {5, 8, 11, 18, 22, 26, 30, 40}
            For Each v In values
                Dim p = CreateCanon15()
                p.Name = $"BPTH-{v:F0}"
                p.Description = $"BPTH sweep at Canon-15 (BPTH={v} mm)"
                p.BPTH = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series E: MGTH sweep at Canon-15.</summary>
        Private Function BuildSeriesE_MGTH() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Only MGTH changes, skipping Canon-15's 24.
            Dim values As Double() = {12, 18, 22, 28, 32, 40}
            For Each v In values
                Dim p = CreateCanon15()
                p.Name = $"MGTH-{v:F0}"
                p.Description = $"MGTH sweep at Canon-15 (MGTH={v} mm)"
                p.MGTH = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series F: PPEX sweep at Canon-15.</summary>
        Private Function BuildSeriesF_PPEX() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Only PPEX changes, skipping Canon-15's 3. Validate has no rule on PPEX, so 0 passes.
            Dim values As Double() = {0, 2, 6, 9, 12, 15, 20}
            For Each v In values
                Dim p = CreateCanon15()
                p.Name = $"PPEX-{v:F0}"
                p.Description = $"PPEX sweep at Canon-15 (PPEX={v} mm)"
                p.PPEX = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series G: VHID sweep at Canon-15.</summary>
        Private Function BuildSeriesG_VHID() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Canon-15 has no vent, so each entry adds one. The largest, 30 mm, leaves a (40 -
            ' 30)/2 = 5 mm pole wall, which is above the validator's 2 mm floor.
            Dim values As Double() = {5, 10, 15, 20, 22, 25, 28, 30}
            For Each v In values
                Dim p = CreateCanon15()
                p.Name = $"VHID-{v:F0}"
                p.Description = $"VHID sweep at Canon-15 (VHID={v} mm)"
                p.VHID = v
                list.Add(p)
            Next
            Return list
        End Function

        ''' <summary>Series H: PPOD x FPTH cross grid (5x4 = 20 combos, proportional).</summary>
        Private Function BuildSeriesH_PPODxFPTH() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()
            ' Every PPOD is paired with every FPTH, with PPOD in the outer loop, giving 20 presets
            ' ordered by PPOD and then FPTH.
            Dim ppodVals As Double() = {28, 36, 44, 52, 60}
            Dim fpthVals As Double() = {5, 8, 12, 16}
            For Each pp In ppodVals
                For Each fp In fpthVals
                    ' MakeScaled builds the proportional body first, and the next line then
                    ' overwrites FPTH. Only the plate thickness therefore leaves the rule: PPOD 28
                    ' would give FPTH 5.6, but the grid uses 5, 8, 12 and 16, as in
                    ' "Grid-PPOD28-FPTH16".
                    Dim p = MakeScaled($"Grid-PPOD{pp:F0}-FPTH{fp:F0}", $"PPODxFPTH grid (PPOD={pp}, FPTH={fp})", pp)
                    p.FPTH = fp
                    list.Add(p)
                Next
            Next
            Return list
        End Function

        ''' <summary>Series I: TPole topology comparison at Small, Canon-15, and Large.</summary>
        Private Function BuildSeriesI_TPole() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()

            ' TPole at Small scale
            Dim s = CreateSmall()
            s.Name = "TPole-Small"
            s.Description = "TPole topology at Small scale"
            s.Topology = "TPole"
            s.TPSD = Math.Round(s.PPOD * 0.85, 2)
            list.Add(s)

            ' TPole at Canon-15
            Dim c = CreateCanon15()
            c.Name = "TPole-Canon"
            c.Description = "TPole topology at Canon-15 scale"
            c.Topology = "TPole"
            c.TPSD = Math.Round(c.PPOD * 0.85, 2)
            list.Add(c)

            ' TPole at Large scale
            Dim l = CreateLarge()
            l.Name = "TPole-Large"
            l.Description = "TPole topology at Large scale"
            l.Topology = "TPole"
            l.TPSD = Math.Round(l.PPOD * 0.85, 2)
            list.Add(l)

            Return list
        End Function

        ''' <summary>Series J: comprehensive TPole sweeps (FPTH, PPEX, TPSD, geometry variants).</summary>
        Private Function BuildSeriesJ_TPoleFP() As List(Of GeometryPreset)
            Dim list As New List(Of GeometryPreset)()

            ' ==============================================================
            '  TPole FPTH sweep at Canon-15 (TPSD=0.85*PPOD)
            ' ==============================================================
            Dim fpthVals As Double() = {3, 5, 7, 11, 13, 15, 17, 20}
            For Each fpth In fpthVals
                Dim p = CreateCanon15()
                p.Name = $"TPole-FPTH-{fpth:F0}"
                p.Description = $"TPole FPTH sweep at Canon (FPTH={fpth} mm)"
                p.Topology = "TPole"
                ' TPSD is computed from the fresh copy's PPOD of 40, so it is 34 for every entry.
                p.TPSD = Math.Round(p.PPOD * 0.85, 2)
                p.FPTH = fpth
                list.Add(p)
            Next

            ' ==============================================================
            '  TPole PPEX sweep at Canon-15 (TPSD=0.85*PPOD)
            ' ==============================================================
            Dim ppexVals As Double() = {0, 2, 6, 9, 12, 15, 20}
            For Each ppex In ppexVals
                Dim p = CreateCanon15()
                p.Name = $"TPole-PPEX-{ppex:F0}"
                p.Description = $"TPole PPEX sweep at Canon (PPEX={ppex} mm)"
                p.Topology = "TPole"
                p.TPSD = Math.Round(p.PPOD * 0.85, 2)
                p.PPEX = ppex
                list.Add(p)
            Next

            ' ==============================================================
            '  TPole TPSD ratio sweep at Canon-15 (TPSD=ratio*PPOD)
            ' ==============================================================
            Dim tpsdRatios As Double() = {0.55, 0.65, 0.7, 0.75, 0.8, 0.9, 0.95, 0.99}
            For Each ratio In tpsdRatios
                Dim p = CreateCanon15()
                p.Name = $"TPole-TPSD{ratio * 100:F0}"
                p.Description = $"TPole TPSD ratio sweep at Canon (TPSD/PPOD={ratio:F2})"
                p.Topology = "TPole"
                p.TPSD = Math.Round(p.PPOD * ratio, 2)
                list.Add(p)
            Next

            ' ==============================================================
            '  Small scale: TPole FPTH and TPSD variants
            ' ==============================================================
            Dim smallFpthVals As Double() = {4, 5, 8, 10}
            For Each fpth In smallFpthVals
                Dim p = CreateSmall()
                p.Name = $"TPole-Small-FPTH{fpth:F0}"
                p.Description = $"TPole at Small scale (FPTH={fpth} mm)"
                p.Topology = "TPole"
                p.TPSD = Math.Round(p.PPOD * 0.85, 2)
                p.FPTH = fpth
                list.Add(p)
            Next

            ' TPSD ratio 0.75 for Small
            Dim smallTilted = CreateSmall()
            smallTilted.Name = "TPole-Small-TPSD75"
            smallTilted.Description = "TPole at Small scale (TPSD/PPOD=0.75)"
            smallTilted.Topology = "TPole"
            smallTilted.TPSD = Math.Round(smallTilted.PPOD * 0.75, 2)
            list.Add(smallTilted)

            ' ==============================================================
            '  Large scale: TPole FPTH variants
            ' ==============================================================
            Dim largeFpthVals As Double() = {6, 8, 12, 14}
            For Each fpth In largeFpthVals
                Dim p = CreateLarge()
                p.Name = $"TPole-Large-FPTH{fpth:F0}"
                p.Description = $"TPole at Large scale (FPTH={fpth} mm)"
                p.Topology = "TPole"
                p.TPSD = Math.Round(p.PPOD * 0.85, 2)
                p.FPTH = fpth
                list.Add(p)
            Next

            ' The 32 presets come in this order: the Canon FPTH sweep, the PPEX sweep, the TPSD
            ' ratio sweep, the four Small FPTH variants, Small TPSD75 and the four Large FPTH
            ' variants.
            Return list
        End Function

    End Module

End Namespace
