' Runs EdgeGeometry.Calculate on the EdgeExamples presets and checks the formula stiffness, the
' three-piece Kms curve and the validation messages. It also tests the tri-radius solver, the
' curve diagnostics and two file-backed paths: a measured Kms store set on EdgeGeometry.KmsData,
' and a PF field store read from EdgePFStore.csv beside the test binaries. The tests that set
' KmsData reset it to Nothing in Finally so that the later calculations use the formula path.
Imports System.Globalization

''' <summary>
''' Edge (surround) engine jobs. EdgeGeometry.KmsData and the PF store are shared state, so every
''' test that needs them sits in this class (tests of one class never run in parallel).
''' </summary>
Public Class EdgeTests

    ''' <summary>
    ''' The preset is looked up by name through reflection so that InlineData can pass a plain
    ''' string; GetMethod gives Nothing for a name that does not exist.
    ''' </summary>
    Private Shared Function Preset(name As String) As EdgeParams
        Return CType(GetType(EdgeExamples).GetMethod(name).Invoke(Nothing, Nothing), EdgeParams)
    End Function

    ''' <summary>
    ''' "R" with the invariant culture writes a value that parses back exactly, with a '.' decimal
    ''' point that cannot clash with the CSV commas.
    ''' </summary>
    Private Shared Function Inv(v As Double) As String
        Return v.ToString("R", CultureInfo.InvariantCulture)
    End Function

    <Theory>
    <InlineData("HalfRollFoam_Woofer8")>
    <InlineData("InvertedRoll_Sub15")>
    <InlineData("ClothSurround_Tweeter")>
    <InlineData("Accordion_PA15")>
    <InlineData("TriRadius_Symmetric_Woofer8")>
    <InlineData("DoubleRoll_Woofer8")>
    <InlineData("NRoll_Arc3_Woofer8")>
    Public Sub CalculateOnPresetGivesKmsAndCurves(name As String)
        Dim p = Preset(name)
        Dim r = EdgeGeometry.Calculate(p)

        Assert.True(r.IsValid, r.ValidationMessage)
        Assert.True(r.Kms > 0)
        ' Cms is expected to be the reciprocal of Kms.
        Assert.Equal(1.0, r.Kms * r.Cms, 9)
        Assert.True(r.M_edge_total > 0)
        ' 2·X_steps + 1 points from −X_max_plot to +X_max_plot, x = 0 in the middle.
        Assert.Equal(2 * p.X_steps + 1, r.Kms_curve.Count)
        Assert.Equal(r.Kms_curve.Count, r.Fx_curve.Count)
        Assert.Equal(r.Kms_curve.Count, r.Eta_curve.Count)
        Assert.Equal(-p.X_max_plot, r.Kms_curve(0).X, 9)
        ' Index X_steps is the midpoint, x = 0, so the curve there must equal the small-signal
        ' Kms.
        Assert.Equal(r.Kms, r.Kms_curve(p.X_steps).Y, 12)
        Assert.Equal(0.0, r.Fx_curve(p.X_steps).Y)
        ' The force has the sign of the displacement: negative at −X_max_plot and positive at
        ' +X_max_plot.
        Assert.True(r.Fx_curve(0).Y < 0 AndAlso r.Fx_curve(2 * p.X_steps).Y > 0)
        Assert.Equal(p.Eta, r.Eta_curve(p.X_steps).Y)
        Assert.False(r.UsingData)
    End Sub

    <Fact>
    Public Sub HalfRollKmsFollowsTheArcFormula()
        ' 165/207 mm, H 10.5 mm: a semicircle of R = 10.5 mm, θ = π, about the mean radius 93 mm.
        Dim p = EdgeExamples.HalfRollFoam_Woofer8()
        Dim r = EdgeGeometry.Calculate(p)

        ' The mean radius is (82.5 + 103.5) / 2 = 93 mm. The compliance is 3·R³·θ /
        ' (E·T³·2π·Rmean), with R 10.5 mm and θ π.
        Dim cb = 3.0 * 10.5 ^ 3 * Math.PI / (p.E * p.T ^ 3 * 2 * Math.PI * 93.0)
        Assert.Equal(1.0 / cb, r.Kms, 9)
        ' 21 is 2 x 10.5, so K2_pos = Kms·(π/2R)².
        Assert.Equal(r.Kms * (Math.PI / 21.0) ^ 2, r.K2_pos, 12)
        Assert.Equal(0.73 * 10.5, r.X_break_pos, 12)
        Assert.Equal(0.59 * 10.5, r.X_break_neg, 12)
    End Sub

    <Theory>
    <InlineData("OD", 165.0, "OD must be greater than ID")>
    <InlineData("Nu", 0.5, "Nu must be in (0, 0.5)")>
    <InlineData("SafetyPct", 0.0, "SafetyPct must be in (0, 100]")>
    <InlineData("C_break_neg", 0.8, "C_break_neg > C_break_pos — only valid for Inverted Roll (Type 1)")>
    <InlineData("K2_scale", 0.0, "K2_scale must be > 0")>
    <InlineData("Type", 9, "Unknown edge type: 9")>
    Public Sub CalculateRejectsBadInput(field As String, value As Object, message As String)
        Dim p = EdgeExamples.HalfRollFoam_Woofer8()
        ' Reflection sets one field per row. For OD, 165 equals the preset's ID, and for Type the
        ' integer 9 is a type with no case.
        GetType(EdgeParams).GetProperty(field).SetValue(p, value)

        Dim r = EdgeGeometry.Calculate(p)

        Assert.False(r.IsValid)
        Assert.Equal(message, r.ValidationMessage)
        Assert.Empty(r.Kms_curve)
        ' An invalid result has an empty curve, and Kms_At returns 0 at any x.
        Assert.Equal(0.0, EdgeGeometry.Kms_At(r, 1.0))
    End Sub

    <Fact>
    Public Sub KmsAtFollowsTheThreePieceModelOnBothSides()
        Dim r = EdgeGeometry.Calculate(EdgeExamples.HalfRollRubber_Woofer6())

        Assert.Equal(r.Kms, EdgeGeometry.Kms_At(r, 0.0))
        Dim x = r.X_break_pos / 2
        ' Inside the break point the stiffness is the quadratic Kms + K2·x², on each side with its
        ' own K2 and X_break.
        Assert.Equal(r.Kms + r.K2_pos * x * x, EdgeGeometry.Kms_At(r, x), 12)
        x = r.X_break_neg / 2
        Assert.Equal(r.Kms + r.K2_neg * x * x, EdgeGeometry.Kms_At(r, -x), 12)
        ' Past X_break·1.35 the curve is a straight tail of slope 0.15·K2·X_break.
        Dim xb = r.X_break_pos, xb2 = xb * 1.35
        ' l2 is the stiffness at 1.35·X_break: the quadratic value at X_break plus a slope of
        ' 0.25·K2·X_break over the further 0.35·X_break.
        Dim l2 = r.Kms + r.K2_pos * xb * xb + 0.25 * r.K2_pos * xb * (xb2 - xb)
        ' The term (xb2 + 1 − xb2) is the 1 mm past the second break, so the tail adds
        ' 0.15·K2·X_break once.
        Assert.Equal(l2 + 0.15 * r.K2_pos * xb * (xb2 + 1 - xb2), EdgeGeometry.Kms_At(r, xb2 + 1), 12)
        ' The plotted curve is the same function.
        For Each pt In r.Kms_curve
            Assert.Equal(EdgeGeometry.Kms_At(r, pt.X), pt.Y, 12)
        Next
    End Sub

    <Fact>
    Public Sub SolveTriRadiusFindsTangentArcsOrReportsWhy()
        ' W = 30, R2 Ctr = 15, R2 = 4, H = 10 → R1 = R3 = 245/22 mm.
        Dim tr = EdgeGeometry.SolveTriRadius(100, 160, 3, 6, 10, 4, 15)

        Assert.True(tr.IsValid)
        ' 245/22 is about 11.14 mm. The crown centre sits at 15, the middle of the 30 mm width, so
        ' the inner and outer arcs come out equal.
        Assert.Equal(245.0 / 22.0, tr.R1, 9)
        Assert.Equal(245.0 / 22.0, tr.R3, 9)
        ' Inner arc and crown touch internally: |C1C2| = R1 − R2.
        Assert.Equal(tr.R1 - 4, Math.Sqrt((tr.C2x - tr.C1x) ^ 2 + (tr.C2y - tr.C1y) ^ 2), 9)
        Assert.True(tr.Theta_inner > 0 AndAlso tr.Theta_crown > 0 AndAlso tr.Theta_outer > 0)

        ' R2 Ctr is 3.5, less than the crown radius of 4, and the solver must return a message
        ' instead of arcs.
        Dim bad = EdgeGeometry.SolveTriRadius(100, 160, 3, 6, 10, 4, 3.5)
        Assert.False(bad.IsValid)
        Assert.StartsWith("R2 Ctr too close to inner edge", bad.ErrorMsg)
    End Sub

    <Fact>
    Public Sub CurveDiagnosticsReadHumpBasinAndRecovery()
        ' K: 10 flat, up to 12 at node 30, down to 8 at node 50, up to 14 at node 79.
        Dim c As New EdgeKmsCurve With {.Xmax = 7.9}
        ' With 80 nodes and an Xmax of 7.9, node i sits at x = 0.1·i mm.
        For i = 0 To 79
            c.K(i) = If(i <= 20, 10.0, If(i <= 30, 10.0 + 0.2 * (i - 20), If(i <= 50, 12.0 - 0.2 * (i - 30), 8.0 + 6.0 * (i - 50) / 29)))
        Next

        ' The hump drop is (12 − 8) / 12, from the peak at node 30 down to the basin at node 50.
        ' The basin depth is (10 − 8) / 10 = 0.2 against the flat start.
        Assert.Equal(4.0 / 12.0, EdgeGeometry.KmsHumpDrop(c), 9)
        Assert.Equal(0.2, EdgeGeometry.BasinDepth(c), 9)
        Assert.True(EdgeGeometry.Recovers(c))
        Dim bounded As Boolean
        ' The ratio 0.5 needs K = 20, which the curve never reaches, so the result is Xmax with
        ' bounded False.
        Assert.Equal(7.9, EdgeGeometry.XCfromCurve(c, 0.5, bounded))
        Assert.False(bounded)
        ' K reaches 10/0.75 on the last rise, between nodes 75 and 76.
        Dim xc = EdgeGeometry.XCfromCurve(c, 0.75, bounded)
        Assert.True(bounded)
        ' 10/0.75 = 13.33 is reached when 8 + 6·(i − 50)/29 = 13.33, at i ≈ 75.8, which is x ≈
        ' 7.58.
        Assert.InRange(xc, 7.5, 7.6)
    End Sub

    <Fact>
    Public Sub MeasuredStoreBlendReplacesAnalyticKms()
        Dim store = Path.Combine(Path.GetTempPath(), $"phys-{Guid.NewGuid():N}.csv")
        Dim head As New List(Of String) From {"Profile", "Dir", "Material", "Verdict", "Hpp", "T", "ID", "OD", "N", "R2", "Cx", "CF_eff", "Xmax", "Xedge"}
        For k = 0 To 79 : head.Add("K" & k.ToString("000")) : Next
        Dim row = Function(dir As String, xmax As Double) As String
                      Dim f As New List(Of String) From {"HalfRoll", dir, "NBR_SBR_Rubber_MR", "good", "7.5", "1.2", "133", "163", "1", "", "", "", Inv(xmax), ""}
                      ' K rises linearly from 2 to 6 N/mm over the 80 samples.
                      For k = 0 To 79 : f.Add(Inv(2.0 + 4.0 * k / 79)) : Next
                      Return String.Join(",", f)
                  End Function
        ' The third row has an Xmax of 0, and the store is expected to keep only two of the three
        ' rows.
        IO.File.WriteAllLines(store, {String.Join(",", head), row("P", 8), row("N", 8), row("N", 0)})
        Dim p = EdgeExamples.HalfRollRubber_Woofer6()
        p.MaterialCard = "NBR_SBR_Rubber_MR"
        Try
            EdgeGeometry.KmsData = New EdgeKmsData(store)
            Assert.Equal(2, EdgeGeometry.KmsData.Count)

            Dim r = EdgeGeometry.Calculate(p)

            Assert.True(r.IsValid)
            Assert.True(r.UsingData)
            Assert.True(r.Covered)
            Assert.Equal("DATA", r.EngineMode)
            ' Anchor K is scaled by the design E over the card's 12 MPa.
            Dim eRatio = p.E / 12.0
            Assert.Equal(2.0 * eRatio, r.Kms, 9)
            ' The 80 samples span 0 to 8 mm, so K(x) = 2 + x/2, and at ±3 mm K is 3.5 before
            ' scaling by E; the push and pull rows are equal.
            Assert.Equal(3.5 * eRatio, EdgeGeometry.Kms_At(r, 3.0), 9)
            Assert.Equal(3.5 * eRatio, EdgeGeometry.Kms_At(r, -3.0), 9)
            Assert.Equal("GOOD", r.SnapVerdict)
            ' Scaling K by eRatio cancels in the ratio, so XC75 stays at 4/3, where 2 + x/2 =
            ' 2/0.75.
            Assert.Equal(4.0 / 3.0, r.XC75, 6)
            Assert.True(r.XC75_Bounded)
            Assert.Equal(8.0, r.Xmax, 9)
        Finally
            EdgeGeometry.KmsData = Nothing
            IO.File.Delete(store)
        End Try
    End Sub

    <Fact>
    Public Sub PFStoreGivesTheSectionOfTheMatchingAnchor()
        ' One anchor row: 12 scalars, 11 levels, R/Z/S fields of 11 × 80, 11 snap values.
        Dim f As New List(Of String) From {"0", "1", "133", "163", "7.5", "1.2", "0", "0", "0", "1", "66.5", "81.5"}
        For i = 0 To 10 : f.Add(Inv(i)) : Next
        For i = 0 To 10 : For j = 0 To 79 : f.Add(Inv(66.5 + 15.0 * j / 79)) : Next : Next
        For i = 0 To 10 : For j = 0 To 79 : f.Add(Inv(0.5 * i)) : Next : Next
        For i = 0 To 10 : For j = 0 To 79 : f.Add(Inv(0.01 * i)) : Next : Next
        For i = 0 To 10 : f.Add(Inv(1.0 + i)) : Next
        ' The store is written beside the test binaries, where the PF store is expected to be
        ' looked up.
        Dim csv = Path.Combine(AppContext.BaseDirectory, "EdgePFStore.csv")
        IO.File.WriteAllLines(csv, {"# test store", String.Join(",", f)})
        ' The store is first read here, under a comma-decimal culture.
        Dim culture = CultureInfo.CurrentCulture
        ' CurrentCulture is set for this thread and restored in Finally, so later tests on the
        ' same thread parse as before.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim p = EdgeExamples.HalfRollRubber_Woofer6()
            Dim r = EdgeGeometry.Calculate(p)
            Assert.True(EdgeGeometry.HasFEAField(p, r))
            ' The information starts with the row count, 1.
            Assert.StartsWith("1 @ ", EdgeGeometry.PFStoreInfo)

            Dim rs As Double() = Nothing, zs As Double() = Nothing, ss As Double() = Nothing
            ' No pull anchor: −2.5 mm falls back to the push anchor.
            Assert.True(EdgeGeometry.Section_FEA(-2.5, r, p, rs, zs, ss))
            Assert.Equal(80, zs.Length)
            Assert.Equal(66.5, rs(0), 9)
            Assert.Equal(81.5, rs(79), 9)
            ' A displacement of 2.5 lies between levels 2 and 3, so Z is 0.5 x 2.5 = 1.25 and S is
            ' 0.01 x 2.5 = 0.025.
            Assert.All(zs, Sub(z) Assert.Equal(1.25, z, 9))
            Assert.All(ss, Sub(s) Assert.Equal(0.025, s, 9))
            ' The snap scale interpolates 1 + i at 2.5, which gives 3.5.
            Assert.Equal(3.5, EdgeGeometry.StressScale_FEA(2.5, r, p), 9)

            ' No anchor for a tri-radius design.
            Dim pt = EdgeExamples.TriRadius_Symmetric_Woofer8()
            Dim rt = EdgeGeometry.Calculate(pt)
            Assert.False(EdgeGeometry.HasFEAField(pt, rt))
            ' With no anchor the stress scale is NaN, not 0.
            Assert.True(Double.IsNaN(EdgeGeometry.StressScale_FEA(1.0, rt, pt)))
        Finally
            CultureInfo.CurrentCulture = culture
            IO.File.Delete(csv)
        End Try
    End Sub

End Class
