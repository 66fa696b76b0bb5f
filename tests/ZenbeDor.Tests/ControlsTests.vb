' Checks EdgeFile's round trip through ToLines and Parse, and its handling of junk lines. Then
' checks FEARunner's displacement sweep and how it reports a run with no solved frame. SaveAndOpen
' is the round trip both edge tests use.
Imports ZenbeDor.Physics

Public Class ControlsTests

    Private Shared Function SaveAndOpen(ep As EdgeParams) As EdgeParams
        Return EdgeFile.Parse(EdgeFile.ToLines(ep))
    End Function

    <Fact>
    Public Sub EdgFileKeepsTriRadiusAndNRollDesignsThroughTheEngine()
        Dim nRoll = EdgeExamples.NRoll_Arc3_Woofer8()
        ' A non-zero centre flat shows the round trip keeps the value rather than a default.
        nRoll.CenterFlat = 1.0
        For Each ep In {EdgeExamples.TriRadius_Asymmetric_Woofer10(), nRoll}
            Dim back = SaveAndOpen(ep)
            Assert.Equal(ep.Type, back.Type)
            Assert.Equal(ep.H_pp, back.H_pp)
            Assert.Equal(ep.N_rolls, back.N_rolls)
            Assert.Equal(ep.CenterFlat, back.CenterFlat)
            ' Both Kms and Kms_At at 2.0 must match, so the reloaded parameters drive the geometry
            ' engine to the same numbers.
            Dim r0 = EdgeGeometry.Calculate(ep), r1 = EdgeGeometry.Calculate(back)
            Assert.True(r0.IsValid, r0.ValidationMessage)
            Assert.Equal(r0.Kms, r1.Kms)
            Assert.Equal(EdgeGeometry.Kms_At(r0, 2.0), EdgeGeometry.Kms_At(r1, 2.0))
        Next
    End Sub

    <Fact>
    Public Sub EdgFileSkipsJunkKeepsDefaultsAndShiftsCentreMeasuredR2()
        Dim fresh As New EdgeParams()
        ' Blank, comment, equals-less and unknown-key lines are skipped. E=abc fails to parse and
        ' leaves the default, and FirstRollUp=yes is not taken as true.
        Dim ep = EdgeFile.Parse({"# EdgeDesigner parameters v1.0", "", "no equals sign", "Type=4",
                                 "ID=100", "OD=160", "R2Ctr=65", "E=abc", "Unknown=1", "FirstRollUp=yes"})
        Assert.Equal(4, ep.Type)
        ' R2Ctr 65 minus half of ID 100 gives 15.
        Assert.Equal(15.0, ep.R2Ctr, 6)
        Assert.Equal(fresh.E, ep.E)
        Assert.False(ep.FirstRollUp)
        ' A centre already measured from the inner edge is not shifted again.
        Assert.Equal(15.0, EdgeFile.Parse(EdgeFile.ToLines(ep)).R2Ctr, 6)
    End Sub

    <Fact>
    Public Sub FeaRunnerSweepsSymmetricallyAndReportsUnsolvedFrames()
        Dim p As New SpiderParams()
        Dim r As New SpiderResult()
        ' A half-range of 6 with 30 steps per side gives 2 × 30 + 1 = 61 points from -6 to +6 in
        ' steps of 0.2, with 0 at index 30.
        Dim d = FEARunner.SweepDisp(p, r, 6.0, 30)
        Assert.Equal(61, d.Length)
        Assert.Equal(-6.0, d(0), 9)
        Assert.Equal(0.0, d(30), 9)
        Assert.Equal(6.0, d(60), 9)

        Dim cache As FEAAnimCache = Nothing
        Dim valid As Boolean = True
        ' The cache and the flag are filled in by the call; the flag starts True, so the assertion
        ' below shows the call clears it.
        Dim curve = FEARunner.RunFEACurveWithAnim(p, r, d, cache, valid)
        ' The project's solver returns no solved frame, so neither the curve nor the animation
        ' cache may be offered as valid, and the cache yields no frame.
        Assert.False(valid)
        Assert.False(curve.Valid)
        Assert.NotEqual("", curve.ErrorMessage)
        ' The curve still holds one point per displacement even though none was solved.
        Assert.Equal(61, curve.Count)
        Assert.Same(cache, curve.AnimCache)
        Assert.Null(cache.NearestFrame(0.0))
    End Sub

End Class
