' Runs SpiderGeometry.Calculate on the SpiderExamples presets and checks the stiffness, the roll
' layout and the curves. It then checks the validation messages and the limits of the baked range,
' the lead-wire figures from Design, a save and load of SpiderParams, and the CSV export. Last, it
' sets a measured Kms store on SpiderGeometry.KmsData, checks that it replaces the formula
' stiffness and sets the XC points, and resets it in Finally.
Imports System.Globalization

''' <summary>
''' Spider engine jobs. SpiderGeometry.KmsData is shared state, so every test that needs it sits in
''' this class (tests of one class never run in parallel).
''' </summary>
Public Class SpiderTests

    ''' <summary>
    ''' A fresh GUID in each name keeps the temporary files of different tests from colliding.
    ''' </summary>
    Private Shared Function TempFile(ext As String) As String
        Return Path.Combine(Path.GetTempPath(), $"phys-{Guid.NewGuid():N}{ext}")
    End Function

    <Theory>
    <InlineData(SpiderExample.COMSOLRubber7, 2, 0.0)>
    <InlineData(SpiderExample.COMSOLRubber7, 3, 0.0)>
    <InlineData(SpiderExample.Woofer10, 0, 0.0)>
    <InlineData(SpiderExample.Woofer10, 1, 30.0)>
    Public Sub CalculateOnPresetFillsStiffnessLayoutAndCurves(ex As SpiderExample, profileType As Integer, taperPct As Double)
        Dim p = SpiderExamples.Get(ex)
        ' The profile and taper are overridden per row, so one preset covers several profile
        ' shapes.
        p.ProfileType = profileType : p.TaperPct = taperPct
        Dim r = SpiderGeometry.Calculate(p)

        Assert.True(r.Valid)
        Assert.True(r.Kms > 0)
        Assert.Equal(1.0, r.Kms * r.Cms, 9)
        Assert.Equal(p.N, r.RollPitches.Length)
        ' The roll pitches add up to the radial span from the start of the first roll to the outer
        ' edge of the rolls.
        Assert.Equal(r.R_rolls_outer - r.R_roll_start, r.RollPitches.Sum(), 9)
        Assert.Equal(50, r.AutoTable.Count)
        Assert.Equal(120, r.ProfileTable.Nodes.Count)

        ' The formula Kms is linear in E.
        p.E *= 2
        Assert.Equal(2 * r.Kms, SpiderGeometry.Calculate(p).Kms, 9)
        p.E /= 2

        ' From −5 to 5 mm in 20 steps gives 21 points, and index 10 is x = 0.
        Dim kms = SpiderGeometry.Build_Kms_Curve(-5, 5, 20, r, p)
        Dim fx = SpiderGeometry.Build_Fx_Curve(-5, 5, 20, r, p)
        Assert.Equal(21, kms.Count)
        Assert.Equal(r.Kms, kms(10).Item2, 12)
        For i = 0 To 20
            Assert.Equal(kms(i).Item1, fx(i).Item1, 12)
            ' Every force is Kms(x)·x at the same x, so the Kms curve is force over displacement
            ' at each point.
            Assert.Equal(kms(i).Item2 * kms(i).Item1, fx(i).Item2, 9)
        Next
    End Sub

    <Fact>
    Public Sub CalculateRejectsBadInputAndGeometryOutsideTheBakedRange()
        Dim bad = SpiderExamples.Get(SpiderExample.Woofer10)
        ' OD equal to ID breaks the required OD > ID.
        bad.OD = bad.ID
        Dim r = SpiderGeometry.Calculate(bad)
        Assert.False(r.Valid)
        Assert.Contains("X  OD must be > ID", r.ValidationMessages)

        ' Midrange3 has a mean roll radius of 19.25 mm, below the baked 36 mm.
        Dim small = SpiderExamples.Get(SpiderExample.Midrange3)
        r = SpiderGeometry.Calculate(small)
        Assert.False(r.Valid)
        Assert.False(r.InValidatedRange)
        ' The check matches on "R_mean=19." so it does not depend on how many decimals follow.
        Assert.Contains(r.ValidationMessages, Function(m) m.Contains("Outside baked range") AndAlso m.Contains("R_mean=19."))
        ' For an invalid result both Kms_at and F_at give 0.
        Assert.Equal(0.0, SpiderGeometry.Kms_at(1.0, r, small))
        Assert.Equal(0.0, SpiderGeometry.F_at(1.0, r, small))

        ' Three rolls are below the baked 4-9.
        Dim few = SpiderExamples.Get(SpiderExample.Woofer10)
        few.N = 3
        Assert.Contains(SpiderGeometry.Calculate(few).ValidationMessages, Function(m) m.Contains("Outside baked range") AndAlso m.Contains("N=3"))
    End Sub

    <Fact>
    Public Sub DesignAddsLeadWireFigures()
        Dim p = SpiderExamples.Get(SpiderExample.Woofer10)
        ' The expected 600 mm is four lengths of 150 for two inputs. 0.6 m x 0.1 Ω/m = 0.06 Ω, and
        ' 0.6 m x 6.5 g/m = 3.9 g.
        p.LeadInputs = 2 : p.LeadLength_mm = 150 : p.LeadResOhm_m = 0.1 : p.LeadMass_g_m = 6.5

        Dim r = SpiderGeometry.Design(p)

        Assert.True(r.Valid)
        ' Design must give the same Kms as Calculate and add only the lead-wire figures.
        Assert.Equal(SpiderGeometry.Calculate(p).Kms, r.Kms, 12)
        Assert.Equal(600.0, r.LeadWireLength_mm, 9)
        Assert.Equal(0.06, r.LeadReOhm, 9)
        Assert.Equal(3.9, r.LeadWireMass_g, 9)
    End Sub

    <Fact>
    Public Sub SaveParamsThenLoadParamsGivesTheSameParameters()
        ' The values have fractional parts and one negative taper, so the text format must keep
        ' each one exactly.
        Dim p As New SpiderParams With {
            .ID = 58.5, .OD = 151.25, .N = 5, .FirstRollUp = False, .TaperPct = 12.5,
            .VariablePitch = True, .PitchTaperPct = -8, .LipWidth = 6.5, .NeckType = 2,
            .NeckAngle = 70, .TroughWidth = 1.75, .ProfileType = 3, .StraightLength = 2.25,
            .ConnectorAngle = 52.5, .LipNeckPos = 2, .CupHeight = 3.5, .CupAngle = 12,
            .T = 0.55, .E = 812.5, .Nu = 0.32, .Eta = 0.075, .SafetyPct = 80,
            .LeadInputs = 2, .LeadPlacement = 0, .LeadAttachment = 2, .LeadWireIndex = 4,
            .LeadResOhm_m = 0.0425, .LeadMass_g_m = 7.25, .LeadLength_mm = 95}
        Dim file = TempFile(".txt")
        Try
            SpiderGeometry.SaveParams(file, p)
            Dim back = SpiderGeometry.LoadParams(file)
            ' Every public property is compared, so a property that the save or the load leaves
            ' out fails under its own name.
            For Each prop In GetType(SpiderParams).GetProperties()
                Assert.True(Equals(prop.GetValue(p), prop.GetValue(back)), prop.Name)
            Next
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ExportCSVWritesInputsRollTableAndForceSweep()
        Dim p = SpiderExamples.Get(SpiderExample.Subwoofer12)
        Dim r = SpiderGeometry.Calculate(p)
        Dim file = TempFile(".csv")
        Try
            SpiderGeometry.ExportCSV(file, r, p, 6.0)
            Dim lines = IO.File.ReadAllLines(file)

            Assert.Contains(String.Format("Kms (N/mm),{0:F6}", r.Kms), lines)
            Dim rollHead = Array.IndexOf(lines, "Roll,R_mean,Pitch,H_eff,k_bend,K2_total,x_brk,K_mem,DecayRatio")
            Assert.True(rollHead > 0)
            For i = 1 To p.N
                ' The roll table has one row for each roll, numbered 1 to N, directly below its
                ' header.
                Assert.StartsWith($"{i},", lines(rollHead + i))
            Next
            Dim sweepHead = Array.IndexOf(lines, "x (mm),F_lin (N),F_3r (N),Kms (N/mm),eta")
            ' The force sweep has 401 lines after its header and ends at the 6.0 mm limit given to
            ' ExportCSV. Its third column is F_3r.
            Assert.Equal(401, lines.Length - sweepHead - 1)
            Dim last = lines(lines.Length - 1).Split(","c)
            Assert.Equal(6.0, Double.Parse(last(0)), 4)
            Assert.Equal(SpiderGeometry.F_at(6.0, r, p), Double.Parse(last(2)), 5)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub MeasuredStoreReplacesFormulaKmsAndSetsXC()
        Dim p = SpiderExamples.Get(SpiderExample.COMSOLRubber7)
        Dim store = TempFile(".csv")
        Dim head As New List(Of String) From {"Profile", "Dir", "A", "Hpp", "T", "N", "OD", "ID", "Tp", "Pt", "SL", "Verdict", "Xmax", "Xedge"}
        For k = 0 To 79 : head.Add("K" & k.ToString("000")) : Next
        Dim row = Function(dir As String, xmax As Double) As String
                      ' Hpp 3.13 mm is the height the preset solves to.
                      Dim f As New List(Of String) From {"Arc", dir, "", "3.13", "0.8", "7", "172", "67", "0", "0", "1", "good",
                                                         xmax.ToString(CultureInfo.InvariantCulture), ""}
                      ' K rises linearly from 2 to 6 N/mm over the 80 samples.
                      For k = 0 To 79 : f.Add((2.0 + 4.0 * k / 79).ToString("R", CultureInfo.InvariantCulture)) : Next
                      Return String.Join(",", f)
                  End Function
        ' As in the edge store, the row with an Xmax of 0 is expected to be dropped, which leaves
        ' 2 rows.
        IO.File.WriteAllLines(store, {String.Join(",", head), row("P", 8), row("N", 8), row("P", 0)})
        Try
            SpiderGeometry.KmsData = New SpiderKmsData(store)
            Assert.Equal(2, SpiderGeometry.KmsData.Count)
            ' 3 mm off in Hpp is 3 scaled units away.
            Assert.Equal(3.0, SpiderGeometry.KmsData.NearestDistance(p.ProfileType, True, 45, 6.13, 0.8, 7, 172, 67, 0, 0, 1), 9)

            Dim r = SpiderGeometry.Calculate(p)

            Assert.True(r.Valid)
            Assert.True(r.UsingData)
            Assert.True(r.Covered)
            Assert.Equal(2.0, r.Kms, 9)
            ' The samples span 0 to 8 mm, so K(x) = 2 + x/2, and at x = 3 it is 3.5.
            Assert.Equal(3.5, SpiderGeometry.Kms_at(3.0, r, p), 9)
            Assert.Equal("GOOD", r.SnapVerdict)
            ' K(x) = 2 + x/2 reaches 2/0.75 at x = 4/3 and 2/0.5 at x = 4.
            Assert.True(r.XC75_Bounded)
            Assert.Equal(4.0 / 3.0, r.XC75, 6)
            Assert.Equal(4.0, r.XC50, 6)
            ' When the store is used, Xmax is set to XC75.
            Assert.Equal(r.XC75, r.Xmax, 12)
            Dim bounded As Boolean
            Assert.Equal(4.0 / 3.0, SpiderGeometry.FindXC(0.75, r, p, bounded), 6)
            Assert.True(bounded)
        Finally
            SpiderGeometry.KmsData = Nothing
            IO.File.Delete(store)
        End Try

        ' Without the store the formula path runs.
        Assert.False(SpiderGeometry.Calculate(p).UsingData)
    End Sub

End Class
