' Runs each enclosure type's reverse calculation on one shared set of new-design targets: F3 45
' Hz, a 1.5 box volume, Re 6 and Sd 0.034. For each type it checks a relation that the result must
' keep. It also round-trips the design, set and state JSON files, imports a legacy design file
' that holds one value per line, and reads a token-per-line SPD motor file with its inch groups
' converted to millimetres. The Sealed, Vented and Bandpass builders return a new inputs object on
' every call, so one case cannot change the inputs another case sees.
Imports ZenbeDor.FileIO

Public Class ReverseTests

    ' The targets a new design holds (NewDesign) and the loss defaults, as the control passes them.
    Private Shared Function Sealed() As ReverseCalcs.SealedInputs
        ' ExcursionScale 0 and AutoLoss True are passed to every type, so the sealed family, the
        ' vented family and the bandpass cases differ only in the fields of their own inputs type.
        Return New ReverseCalcs.SealedInputs With {.F3 = 45, .Vab = 1.5, .Re = 6, .Sd = 0.034, .Qms = 4.5, .Mmd = 50,
            .Xmax = 8, .Qtc = 0.707, .Ql = 7, .Qmc = 4.5, .Pfill = 0, .AutoLoss = True, .Eg = 2.83, .ExcursionScale = 0}
    End Function

    ' The vent diameter UpdateEnclosureUI suggests for this Sd, and the PR area it suggests (1.5 x Sd).
    Private Shared ReadOnly VentIn As Double = Math.Round(0.8 * Math.Sqrt(0.034 / Math.PI) * 39.3701, 1)

    ''' <summary>
    ''' With pr the vent diameter is 0 and SdPR is 0.051 (1.5 x 0.034). Without pr, SdPR is 0 and
    ''' VentIn is used, which is 0.8 x sqrt(0.034/π) m converted to inches: 0.8 x 0.10403 x 39.3701
    ''' = 3.277, rounded to 3.3.
    ''' </summary>
    Private Shared Function Vented(pr As Boolean) As ReverseCalcs.VentedInputs
        Return New ReverseCalcs.VentedInputs With {.F3 = 45, .Vab = 1.5, .Re = 6, .Sd = 0.034, .Qms = 4.5, .Mmd = 50,
            .Xmax = 8, .Ql = 7, .AutoLoss = True, .Alignment = 0, .IsPR = pr, .SdPR = If(pr, 0.051, 0),
            .VentDiaIn = If(pr, 0, VentIn), .ExcursionScale = 0}
    End Function

    ''' <summary>
    ''' The rear vent diameter is 0 for one vent, and the FbRear assertion below depends on that.
    ''' </summary>
    Private Shared Function Bandpass(two As Boolean) As ReverseCalcs.BandpassInputs
        Return New ReverseCalcs.BandpassInputs With {.F3 = 45, .F3High = 200, .Vab = 1.5, .Re = 6, .Sd = 0.034,
            .Qms = 4.5, .Mmd = 50, .Xmax = 8, .Qrip = 0.707, .Ql = 7, .Qmc = 4.5, .AutoLoss = True, .TwoVents = two,
            .VentDiaFrontIn = VentIn, .VentDiaRearIn = If(two, VentIn, 0), .ExcursionScale = 0}
    End Function

    ' AugmentedPR is calculated exactly as PassiveRadiator (CalculateVented with IsPR), so its row
    ' would repeat that one.
    Public Shared ReadOnly Property AllTypes As IEnumerable(Of Object())
        Get
            ' Every remaining enum name becomes a one-element object array, the row shape
            ' MemberData passes to the theory's typeName parameter.
            Return [Enum].GetNames(GetType(EnclosureType)).Where(Function(t) t <> NameOf(EnclosureType.AugmentedPR)).
                Select(Function(t) New Object() {t})
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(AllTypes))>
    Public Sub EachEnclosureTypeSolvesTheNewDesignTargets(typeName As String)
        Dim et = [Enum].Parse(Of EnclosureType)(typeName)
        Select Case et
            Case EnclosureType.InfiniteBaffle
                Dim r = ReverseCalcs.CalculateInfiniteBaffle(Sealed())
                Assert.True(r.IsValid, r.ErrorMsg)
                ' A Butterworth (Qts 0.707) driver on a baffle has its F3 at Fo.
                Assert.Equal(0.707, r.Qts, 6)
                Assert.Equal(45.0, r.Fo, 0)
            Case EnclosureType.Sealed
                Dim r = ReverseCalcs.CalculateSealed(Sealed())
                Assert.True(r.IsValid, r.ErrorMsg)
                ' Vas = alpha x box volume (1.5 ft³ = 42.45 L).
                Assert.Equal(r.Alpha * 1.5 * 28.3, r.VasL, 1)
                Assert.True(r.Qts < r.Qms)
            Case EnclosureType.SealedActiveEQ
                ' The second argument is given only here, for the Linkwitz transform case.
                Dim r = ReverseCalcs.CalculateSealedActiveEQ(Sealed(), 6)
                Assert.True(r.IsValid, r.ErrorMsg)
                ' The Linkwitz transform moves the pole to the F3 target at Q 0.707.
                Assert.Equal(45.0, r.LTfp, 6)
                Assert.Equal(0.707, r.LTQp, 6)
            Case EnclosureType.HighBL
                Dim r = ReverseCalcs.CalculateHighBL(Sealed())
                Assert.True(r.IsValid, r.ErrorMsg)
                Assert.True(r.LTPeakBoost > 0)
                Assert.True(r.BLTarget > 0)
            Case EnclosureType.CurrentOptBW
                Dim plain = ReverseCalcs.CalculateSealed(Sealed())
                ' 2.0 is the amplifier's minimum load, so the target Re is 0.75 x 2.0 = 1.5.
                Dim r = ReverseCalcs.CalculateCurrentOptBW(Sealed(), 2.0)
                Assert.True(r.IsValid, r.ErrorMsg)
                ' Re becomes 75 % of the amplifier's minimum load while BL²/Re stays.
                Assert.Equal(1.5, r.ReTarget, 6)
                Assert.Equal(r.ReTarget, r.Re)
                ' The plain sealed solve uses Re 6, so its BL² divided by 6 must equal the new BL²
                ' divided by 1.5, to 6 places.
                Assert.Equal(plain.BL ^ 2 / 6, r.BL ^ 2 / r.Re, 6)
            Case EnclosureType.TransmissionLine
                Dim r = ReverseCalcs.CalculateTransmissionLine(Sealed())
                Assert.True(r.IsValid, r.ErrorMsg)
                ' The volume box holds the line length (1.5 m): quarter wave c / 4L.
                Assert.Equal(345 / (4 * 1.5), r.Fq, 6)
            Case EnclosureType.TappedHorn
                Dim r = ReverseCalcs.CalculateTappedHorn(Sealed())
                Assert.True(r.IsValid, r.ErrorMsg)
                Assert.Equal(345 / (4 * 1.5), r.Fq, 6)
            Case EnclosureType.Vented
                Dim r = ReverseCalcs.CalculateVented(Vented(False))
                Assert.True(r.IsValid, r.ErrorMsg)
                Assert.True(r.Fb > 0)
                ' The vent diameter passed in (3.3) must come back unchanged; only its length is
                ' solved.
                Assert.Equal(VentIn, r.VentDiaIn, 6)
                Assert.True(r.VentLenIn > 0)
                ' The B3 ripple is in decibels (base-10 log), as for the other alignments.
                Dim h = r.Fb / r.Fo
                Dim s = (2 * h ^ 2 + Math.Sqrt(4 * h ^ 4 - 2 * h ^ 2)) / h
                Assert.Equal(Math.Max(0, 20 * Math.Log10((4 + 4 * s ^ 2 + s ^ 4) / (-12 * s ^ 2 + 3 * s ^ 4 - 4))), r.Ripple, 6)
            Case EnclosureType.PassiveRadiator
                Dim r = ReverseCalcs.CalculateVented(Vented(True))
                Assert.True(r.IsValid, r.ErrorMsg)
                Assert.True(r.PRMassG > 0)
                ' With IsPR the result carries a radiator mass and a vent length of exactly 0.
                Assert.Equal(0.0, r.VentLenIn)
            Case EnclosureType.Bandpass1Vent, EnclosureType.Bandpass2Vents
                Dim two = (et = EnclosureType.Bandpass2Vents)
                Dim r = ReverseCalcs.CalculateBandpass(Bandpass(two))
                Assert.True(r.IsValid, r.ErrorMsg)
                ' The two chambers share the total volume.
                Assert.Equal(1.5, r.FrontVol + r.RearVol, 6)
                ' A positive rear tuning is expected exactly when there are two vents; with one
                ' vent the rear diameter is 0 and FbRear must not be positive.
                Assert.Equal(two, r.FbRear > 0)
            Case Else
                ' A new EnclosureType member with no branch here makes its own theory row fail,
                ' because AllTypes lists every name except AugmentedPR.
                Assert.Fail($"{et} has no calculation")
        End Select
    End Sub

    <Fact>
    Public Sub DesignSetAndStateFilesRoundTrip()
        Dim dir = Path.Combine(Path.GetTempPath(), "zd-rs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            ' TargetRe, TargetSd and ConeSize are strings, so the round trip must keep their text
            ' exactly, including the trailing inch mark in 18".
            Dim d As New DesignSlotData With {.DesignName = "Horn 18", .EncType = EnclosureType.TappedHorn, .TargetRe = "5.2",
                .TargetSd = "0.1225", .ConeSize = "18""", .VentedAlignmentIndex = 2, .InputVoltage = 4, .HasInformation = True}
            Dim p = Path.Combine(dir, "Horn 18.ReverseFenneLio")
            ReverseFileIO.SaveDesign(New RSDesignFile With {.Design = d, .Losses = New RSLossSettings With {.Ql = 12, .AutoLoss = False},
                                                            .Graph = New RSGraphSettings With {.FreqHighIndex = 3, .PowerMode = 2}}, p)
            Dim back = ReverseFileIO.LoadDesign(p)
            Assert.Equal("Horn 18", back.Design.DesignName)
            Assert.Equal(EnclosureType.TappedHorn, back.Design.EncType)
            Assert.Equal("0.1225", back.Design.TargetSd)
            Assert.Equal("18""", back.Design.ConeSize)
            Assert.Equal(2, back.Design.VentedAlignmentIndex)
            Assert.Equal(4.0, back.Design.InputVoltage)
            Assert.Equal(12.0, back.Losses.Ql)
            Assert.False(back.Losses.AutoLoss)
            Assert.Equal(3, back.Graph.FreqHighIndex)
            Assert.Equal(2, back.Graph.PowerMode)

            ' Slot 0 is a default DesignSlotData, which checks that an empty slot comes back with
            ' HasInformation False while slot 1 keeps its enclosure type.
            Dim setJson = ReverseFileIO.SetToJson(New RSSetFile With {.ActiveSlot = 2, .Designs = New List(Of DesignSlotData) From {New DesignSlotData(), d}})
            Dim setBack = ReverseFileIO.SetFromJson(setJson)
            Assert.Equal(2, setBack.ActiveSlot)
            Assert.Equal(EnclosureType.TappedHorn, setBack.Designs(1).EncType)
            Assert.False(setBack.Designs(0).HasInformation)

            Dim state As New RSStateFile With {.ActiveSlot = 3}
            ' Slots is added to without being assigned, so an RSStateFile must create its own
            ' list.
            state.Slots.Add(New RSStateSlot With {.Slot = 3, .File = "Horn 18.ReverseFenneLio"})
            Dim stateBack = ReverseFileIO.StateFromJson(ReverseFileIO.StateToJson(state))
            Assert.Equal(3, stateBack.ActiveSlot)
            Assert.Equal("Horn 18.ReverseFenneLio", stateBack.Slots.Single().File)

            ' A set folder gets one file per design: illegal characters go, repeats are numbered.
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' The used set ignores case, so "a/b" on the next line becomes "a_b", which clashes
            ' with "A_B", and gets the suffix " (2)".
            Assert.Equal("A_B", ReverseFileIO.SafeFileStem("A/B", used))
            Assert.Equal("a_b (2)", ReverseFileIO.SafeFileStem("a/b", used))
            ' A name that is only blanks falls back to the stem "Design".
            Assert.Equal("Design", ReverseFileIO.SafeFileStem("  ", used))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LegacyRsdImportReadsItsLines()
        ' GetTempFileName creates the file, so the Finally block can always delete it.
        Dim p = Path.GetTempFileName()
        Try
            ' There are 53 blank lines, indexes 0 to 52, and only the indexes the import reads are
            ' filled in.
            Dim lines = Enumerable.Repeat("", 53).ToArray()
            ' The line holds the quoted field "Tower ""A""" with doubled quotes, which the import
            ' must unescape to Tower "A".
            lines(1) = """Tower """"A"""""""
            lines(36) = """Passive Radiator"""
            lines(37) = "25"
            lines(38) = "3.6"
            ' The cone size is written as a bare 6.5, and the import is expected to add the inch
            ' mark.
            lines(39) = "6.5"
            lines(40) = "0.0132"
            lines(44) = """SBB4"""
            lines(49) = "8.5"
            ' #FALSE# is how the VB Write # statement writes a Boolean, and it must read as
            ' AutoLoss False.
            lines(52) = "#FALSE#"
            File.WriteAllLines(p, lines)

            Dim imp = ReverseFileIO.ImportLegacySynth(p)
            Assert.Equal("Tower ""A""", imp.Design.DesignName)
            Assert.Equal(EnclosureType.PassiveRadiator, imp.Design.EncType)
            Assert.Equal("Passive Radiator", imp.LegacyTypeName)
            Assert.Equal("3.6", imp.Design.TargetRe)
            Assert.Equal("6.5""", imp.Design.ConeSize)
            Assert.Equal("0.0132", imp.Design.TargetSd)
            Assert.Equal(3, imp.Design.VentedAlignmentIndex)
            Assert.Equal(8.5, imp.Ql)
            Assert.Equal(25.0, imp.PFill)
            ' No filled line carries Qb, so it is expected to come out as 0 from the blank input.
            Assert.Equal(0.0, imp.Qb)
            Assert.False(imp.AutoLoss)

            File.WriteAllLines(p, lines.Take(40))
            Assert.ThrowsAny(Of Exception)(Sub() ReverseFileIO.ImportLegacySynth(p))
        Finally
            File.Delete(p)
        End Try
    End Sub

    <Fact>
    Public Sub SpdFileReaderReadsInchFileAsMetric()
        Dim p = Path.Combine(Path.GetTempPath(), "zd-" & Guid.NewGuid().ToString("N") & ".SPD")
        Try
            ' One token a line, as the VB6 program wrote them.
            Dim tok = Enumerable.Repeat("0", 58).ToArray()
            ' The import must strip the quotes from the title and turn T-Pole into the name TPole.
            tok(1) = """Woofer 12""" : tok(4) = "T-Pole"
            tok(7) = "1.5" : tok(12) = "AWG Round.wir" : tok(14) = "30" : tok(17) = "0.5"
            ' Each dimension group starts with a unit token. In the inch groups every value is
            ' multiplied by 25.4, so 4 becomes 101.6 for the frontplate and 4.5 becomes 114.3 for
            ' the magnet, while the (mm) group's 110 and 8 are kept as they are.
            tok(20) = "(in)" : tok(21) = "4" : tok(22) = "0.25" : tok(23) = "1.5"
            tok(26) = "(in)" : tok(27) = "4.5" : tok(28) = "0.75" : tok(29) = "2"
            tok(32) = "(mm)" : tok(33) = "110" : tok(34) = "6" : tok(35) = "2" : tok(36) = "8"
            ' Cone Tk37-45 and spider Tk46-51; the spider deflection in its group's inches.
            tok(37) = "Cones" : tok(38) = "PC-12" : tok(39) = "(in)" : tok(40) = "12" : tok(41) = "0.0531"
            tok(44) = "28.5" : tok(45) = "42.5" : tok(46) = "Spiders" : tok(47) = "SP-6" : tok(48) = "(in)"
            ' The spider deflection of 0.02 in becomes 0.02 x 25.4 = 0.508 mm, and the weight of
            ' 120 is not scaled.
            tok(49) = "0.02" : tok(50) = "120" : tok(51) = "3.5"
            ' The magnet and metal material names are mapped to the program's names, C8B and 1010
            ' Steel, and an unknown name passes through unchanged.
            tok(53) = "C-8B" : tok(54) = "SAE 1010"
            File.WriteAllLines(p, tok)
            Dim d = SPDFileReader.ReadFile(p)
            ' AWG 30 is 0.2546 mm bare.
            Assert.Equal(0.2546, d.WireSize, 4)
            Assert.Equal("PC-12", d.ConePartNumber)
            Assert.Equal("12", d.ConeSize)
            Assert.Equal(0.0531, d.ConeSd, 6)
            Assert.Equal(28.5, d.ConeFo, 6)
            Assert.Equal(42.5, d.ConeEdgeWeight, 6)
            Assert.Equal("SP-6", d.SpiderPartNumber)
            Assert.Equal(0.508, d.SpiderDeflection, 6)
            Assert.Equal(120.0, d.SpiderDeflectionWeight, 6)
            Assert.Equal(3.5, d.MiscWeight, 6)
            Assert.Equal("Woofer 12", d.PrintTitle)
            Assert.Equal("TPole", d.MotorGeometry)
            Assert.Equal(101.6, d.FrontplateOuterDiameter, 6)
            Assert.Equal(38.1, d.VCID, 6)
            Assert.Equal(12.7, d.WindingHeight, 6)
            Assert.Equal(114.3, d.MagnetOuterDiameter, 6)
            Assert.Equal(110.0, d.BackplateOuterDiameter, 6)
            Assert.Equal(8.0, d.VentHoleDiameter, 6)
            ' Every inch group is converted during the read, so the design no longer needs
            ' converting.
            Assert.False(d.NeedsConversion)
            Assert.Equal("C8B", SPDFileReader.MapMagnetMaterial(d.MagnetMaterial))
            Assert.Equal("1010 Steel", SPDFileReader.MapSteelMaterial(d.MetalMaterial))
            Assert.Equal("Unobtainium", SPDFileReader.MapMagnetMaterial("Unobtainium"))

            ' Already metric: converting again changes nothing.
            SPDFileReader.ConvertToMetric(d)
            Assert.Equal(101.6, d.FrontplateOuterDiameter, 6)

            ' A group still in inches is converted; the others are left.
            Dim m As New SPDDesign With {.MG_Unit = "(in)", .MagnetOuterDiameter = 4, .FrontplateOuterDiameter = 100, .IsMetric = False}
            ' The magnet group alone is in inches, so it is the only one ConvertToMetric scales (4
            ' to 101.6). The frontplate value of 100 is left as it is.
            Assert.True(m.NeedsConversion)
            SPDFileReader.ConvertToMetric(m)
            Assert.Equal(101.6, m.MagnetOuterDiameter, 6)
            Assert.Equal(100.0, m.FrontplateOuterDiameter)
            Assert.False(m.NeedsConversion)
            Assert.True(m.IsMetric)

            ' A wire size of 0 (none given) is not AWG 0: it stays 0.
            tok(14) = "0" : File.WriteAllLines(p, tok)
            ' The rewritten file sets the gauge token to 0.
            Assert.Equal(0.0, SPDFileReader.ReadFile(p).WireSize)

            ' A missing file is reported as InvalidDataException, not as FileNotFoundException.
            Assert.Throws(Of InvalidDataException)(Function() SPDFileReader.ReadFile(p & ".missing"))
        Finally
            File.Delete(p)
        End Try
    End Sub

End Class
