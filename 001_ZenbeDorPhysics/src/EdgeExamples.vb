''' <summary>
''' Catalogue of preset surround (edge) profiles: half-roll, inverted-roll,
''' cloth, accordion, tri-radius, double-roll and N-roll examples.
''' </summary>
Public NotInheritable Class EdgeExamples

    ''' <summary>
    ''' Private constructor, so the presets are reached only through the shared factory functions
    ''' below.
    ''' </summary>
    Private Sub New()
        ' Namespace-style holder; not instantiable.
    End Sub

    ''' <summary>
    ''' 8″ woofer half-roll foam surround (ID 165 &#215; OD 207 &#215; IW 3 &#215;
    ''' OW 6 &#215; H 10.5 mm).
    ''' </summary>
    Public Shared Function HalfRollFoam_Woofer8() As EdgeParams
        ' Each factory builds a new EdgeParams on every call, so a caller can edit the returned
        ' preset without changing what later calls return. Here the lip-to-lip half-width is (207
        ' − 165) / 2 = 21 mm. Any property not listed keeps whatever default EdgeParams declares.
        Return New EdgeParams With {
            .Type = EdgeType.HalfRoll,
            .ID = 165.0, .OD = 207.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 10.5, .SafetyPct = 100.0, .FirstRollUp = True,
            .T = 1.6, .E = 1.2, .Eta = 0.28, .Nu = 0.46, .Rho = 80.0,
            .C_break_pos = 0.73, .C_break_neg = 0.59,
            .X_max_plot = 18.0
        }
    End Function

    ''' <summary>
    ''' 6″ woofer rubber half-roll surround (ID 133 &#215; OD 163 mm).
    ''' </summary>
    Public Shared Function HalfRollRubber_Woofer6() As EdgeParams
        ' Same half-roll layout as the 8″ foam preset, but on a 15 mm half-width ((163 − 133) /
        ' 2). The material block differs: Rho is 1200 against 80, and E is higher.
        Return New EdgeParams With {
            .Type = EdgeType.HalfRoll,
            .ID = 133.0, .OD = 163.0, .InnerLip = 2.0, .OuterLip = 5.0,
            .H_pp = 7.5, .SafetyPct = 100.0, .FirstRollUp = True,
            .T = 1.2, .E = 5.0, .Eta = 0.2, .Nu = 0.49, .Rho = 1200.0,
            .C_break_pos = 0.75, .C_break_neg = 0.62,
            .X_max_plot = 14.0
        }
    End Function

    ''' <summary>
    ''' 15″ subwoofer with down-roll inverted surround.
    ''' </summary>
    Public Shared Function InvertedRoll_Sub15() As EdgeParams
        ' The inverted roll is the only preset that sets FirstRollUp to False. Its break ratios
        ' are reversed from the half-roll presets: C_break_neg (0.74) exceeds C_break_pos (0.6).
        ' The half-width is 18 mm.
        Return New EdgeParams With {
            .Type = EdgeType.InvRoll,
            .ID = 300.0, .OD = 336.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 9.0, .SafetyPct = 100.0, .FirstRollUp = False,
            .T = 2.0, .E = 4.0, .Eta = 0.22, .Nu = 0.49, .Rho = 1200.0,
            .C_break_pos = 0.6, .C_break_neg = 0.74,
            .X_max_plot = 25.0
        }
    End Function

    ''' <summary>
    ''' Cloth surround on a soft-dome tweeter. No rolls — a thin fabric
    ''' annulus (H_pp = 0).
    ''' </summary>
    Public Shared Function ClothSurround_Tweeter() As EdgeParams
        ' H_pp is zero and FirstRollUp is not assigned, so the roll direction stays at the
        ' EdgeParams default. Push and pull break ratios are equal at 0.68, and X_max_plot is 2 mm
        ' against a 3.3 mm half-width.
        Return New EdgeParams With {
            .Type = EdgeType.Cloth,
            .ID = 19.4, .OD = 26.0, .InnerLip = 0.5, .OuterLip = 1.5,
            .H_pp = 0.0, .SafetyPct = 75.0,
            .T = 0.4, .E = 1800.0, .Eta = 0.07, .Nu = 0.3, .Rho = 300.0,
            .C_break_pos = 0.68, .C_break_neg = 0.68,
            .X_max_plot = 2.0
        }
    End Function

    ''' <summary>
    ''' 15″ accordion surround with three pleats (ID 320 &#215; OD 364 mm).
    ''' </summary>
    Public Shared Function Accordion_PA15() As EdgeParams
        ' Only this preset sets N_pleats; the other presets leave it at its default. The
        ' half-width is 22 mm.
        Return New EdgeParams With {
            .Type = EdgeType.Accordion,
            .ID = 320.0, .OD = 364.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 5.5, .SafetyPct = 75.0, .N_pleats = 3,
            .T = 0.5, .E = 2200.0, .Eta = 0.08, .Nu = 0.28, .Rho = 300.0,
            .C_break_pos = 0.7, .C_break_neg = 0.7,
            .X_max_plot = 12.0
        }
    End Function

    ''' <summary>
    ''' Symmetric triple-radius surround for an 8″ woofer.
    ''' </summary>
    Public Shared Function TriRadius_Symmetric_Woofer8() As EdgeParams
        ' R2Ctr of 14.75 is exactly half of the 29.5 mm half-width ((207 − 148) / 2), which agrees
        ' with the symmetric label.
        Return New EdgeParams With {
            .Type = EdgeType.TriRadius,
            .ID = 148.0, .OD = 207.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 20.0, .SafetyPct = 100.0,
            .R2Rad = 10.0, .R2Ctr = 14.75,
            .T = 1.6, .E = 12.0, .Eta = 0.01, .Nu = 0.47, .Rho = 1100.0,
            .C_break_pos = 0.72, .C_break_neg = 0.58,
            .X_max_plot = 18.0
        }
    End Function

    ''' <summary>
    ''' Asymmetric triple-radius surround for a 10″ woofer.
    ''' </summary>
    Public Shared Function TriRadius_Asymmetric_Woofer10() As EdgeParams
        ' The half-width is 30 mm and R2Ctr is 18 rather than the midpoint 15, which is consistent
        ' with the asymmetric label. The material is lighter, with Rho 200 and Nu 0.2.
        Return New EdgeParams With {
            .Type = EdgeType.TriRadius,
            .ID = 200.0, .OD = 260.0, .InnerLip = 4.5, .OuterLip = 7.0,
            .H_pp = 22.0, .SafetyPct = 100.0,
            .R2Rad = 11.0, .R2Ctr = 18.0,
            .T = 1.8, .E = 3.0, .Eta = 0.01, .Nu = 0.2, .Rho = 200.0,
            .C_break_pos = 0.73, .C_break_neg = 0.57,
            .X_max_plot = 22.0
        }
    End Function

    ''' <summary>
    ''' Symmetric double-roll surround.
    ''' </summary>
    Public Shared Function DoubleRoll_Woofer8() As EdgeParams
        ' Shares ID, OD, lips, H_pp and material with the next N-roll preset; only the type and
        ' roll fields differ.
        Return New EdgeParams With {
            .Type = EdgeType.DoubleRoll,
            .ID = 148.0, .OD = 207.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 4.42, .SafetyPct = 90.0,
            .T = 1.2, .E = 12.0, .Eta = 0.01, .Nu = 0.47, .Rho = 1100.0,
            .C_break_pos = 0.72, .C_break_neg = 0.58,
            .X_max_plot = 15.0
        }
    End Function

    ''' <summary>N-roll surround with three rolls and roll profile 0.</summary>
    Public Shared Function NRoll_Arc3_Woofer8() As EdgeParams
        ' Identical to the double-roll preset apart from Type, N_rolls = 3 and NRollProfile = 0,
        ' so the two can be compared with everything else held fixed.
        Return New EdgeParams With {
            .Type = EdgeType.NRoll,
            .ID = 148.0, .OD = 207.0, .InnerLip = 3.0, .OuterLip = 6.0,
            .H_pp = 4.42, .SafetyPct = 90.0, .N_rolls = 3, .NRollProfile = 0,
            .T = 1.2, .E = 12.0, .Eta = 0.01, .Nu = 0.47, .Rho = 1100.0,
            .C_break_pos = 0.72, .C_break_neg = 0.58,
            .X_max_plot = 15.0
        }
    End Function

    ''' <summary>N-roll surround with five rolls and roll profile 1.</summary>
    Public Shared Function NRoll_Tri5_Sub12() As EdgeParams
        ' This preset has the shallowest roll depth of the N-roll presets (H_pp 3 mm), spread over
        ' five rolls on a 35 mm half-width ((330 − 260) / 2).
        Return New EdgeParams With {
            .Type = EdgeType.NRoll,
            .ID = 260.0, .OD = 330.0, .InnerLip = 4.0, .OuterLip = 7.0,
            .H_pp = 3.0, .SafetyPct = 85.0, .N_rolls = 5, .NRollProfile = 1,
            .T = 1.0, .E = 12.0, .Eta = 0.01, .Nu = 0.47, .Rho = 1100.0,
            .C_break_pos = 0.7, .C_break_neg = 0.6,
            .X_max_plot = 16.0
        }
    End Function

End Class
