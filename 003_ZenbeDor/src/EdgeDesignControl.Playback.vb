Imports ZenbeDor.Physics
Imports FenneLio.Data.Models
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class EdgeDesignControl
    Inherits System.Windows.Controls.UserControl

#Region "Playback"

    ' Playback state

    ''' <summary>
    ''' Enable or disable material and pleat options based on the available K-anchor data.
    ''' </summary>
    Private Sub UpdateMaterialAvailability(t As Integer)
        ' Exits before the controls exist, so the method can be called early without touching
        ' Nothing.
        If cbMaterial Is Nothing Then Return

        ' ── K-anchor material availability ──────────────────
        Dim kms = EdgeGeometry.KmsData
        ' Chooses the index passed to EdgeKmsData.ProfileKey: edge type 3 with the second pleat
        ' profile selected maps to 7; every other case uses t itself, e.g. t=3 with profile 0
        ' gives 3 and t=5 gives 5.
        Dim pleatIdx = If(t = 3 AndAlso cbPleatProfile IsNot Nothing AndAlso cbPleatProfile.SelectedIndex = 1, 7, If(t = 0, 0, t))
        Dim profKey = EdgeKmsData.ProfileKey(pleatIdx)
        ' True when there is no anchor data, the data is empty, or the profile has no key; in
        ' those cases every material stays enabled rather than being filtered.
        Dim kLoaded = kms Is Nothing OrElse kms.Count = 0 OrElse profKey = ""
        Dim canRubber = kLoaded OrElse kms.HasAnchors(profKey, "NBR_SBR_Rubber_MR")
        ' One flag covers every material that is not Rubber, and it is set when the profile has
        ' either foam or treated-cloth anchors.
        Dim canFoam = kLoaded OrElse kms.HasAnchors(profKey, "SURROUND_FOAM_POLYETHER_PU") _
            OrElse kms.HasAnchors(profKey, "SURROUND_CLOTH_TREATED")
        For i = 0 To cbMaterial.Items.Count - 1
            Dim mcb = TryCast(cbMaterial.Items(i), ComboBoxItem)
            If mcb Is Nothing Then Continue For
            Dim mm = TryCast(mcb.Tag, SurroundMaterial)
            If mm Is Nothing Then Continue For
            ' CardFamily sorts each material by its Nu and E values; a Rubber result is enabled by
            ' the rubber flag and any other result by the foam flag. Entries that are not
            ' ComboBoxItems, or that have no SurroundMaterial tag, are left unchanged.
            mcb.IsEnabled = If(CardFamily(mm.Nu, mm.E) = "Rubber", canRubber, canFoam)
        Next
        If cbPleatProfile IsNot Nothing AndAlso cbPleatProfile.Items.Count >= 2 Then
            Dim arcItem = TryCast(cbPleatProfile.Items(1), ComboBoxItem)
            If arcItem IsNot Nothing Then
                ' Unlike the material check, the arc pleat entry is disabled when anchor data is
                ' missing or empty; it needs AccordionArc anchors for at least one of the three
                ' materials.
                Dim arcOk = kms IsNot Nothing AndAlso kms.Count > 0 AndAlso
                    (kms.HasAnchors("AccordionArc", "SURROUND_CLOTH_TREATED") OrElse
                     kms.HasAnchors("AccordionArc", "SURROUND_FOAM_POLYETHER_PU") OrElse
                     kms.HasAnchors("AccordionArc", "NBR_SBR_Rubber_MR"))
                arcItem.IsEnabled = arcOk
                ' Moves a selection away from a disabled arc entry to the first entry, so the
                ' combo never keeps an option it no longer offers.
                If Not arcOk AndAlso cbPleatProfile.SelectedIndex = 1 Then cbPleatProfile.SelectedIndex = 0
            End If
        End If
        ' Runs only for edge type 3, and only when the pleat-count list has at least six entries,
        ' so reading Items(0) is within range.
        If t = 3 AndAlso cbNPleats IsNot Nothing AndAlso cbNPleats.Items.Count >= 6 Then
            Dim npArcItem = TryCast(cbNPleats.Items(0), ComboBoxItem)
            If npArcItem IsNot Nothing Then
                ' The first pleat count is allowed only with the arc profile (pleatIdx 7) and
                ' treated-cloth arc anchors; because those anchors also pass the check above, the
                ' arc profile has not been reset by then.
                Dim arcOk = (pleatIdx = 7) AndAlso kms IsNot Nothing AndAlso kms.HasAnchors("AccordionArc", "SURROUND_CLOTH_TREATED")
                npArcItem.IsEnabled = arcOk
                ' Falls back to the second pleat count when the first is not allowed.
                If Not arcOk AndAlso cbNPleats.SelectedIndex = 0 Then cbNPleats.SelectedIndex = 1
            End If
        End If
        ' Runs after the enabling pass so it sees the new IsEnabled states; it keeps the current
        ' material unless that material is missing, disabled, or an untagged entry.
        Dim curMat = TryCast(cbMaterial.SelectedItem, ComboBoxItem)
        If curMat Is Nothing OrElse Not curMat.IsEnabled OrElse curMat.Tag Is Nothing Then
            For i = 0 To cbMaterial.Items.Count - 1
                Dim mcb = TryCast(cbMaterial.Items(i), ComboBoxItem)
                If mcb IsNot Nothing AndAlso mcb.Tag IsNot Nothing AndAlso mcb.IsEnabled Then
                    cbMaterial.SelectedIndex = i
                    ' Chooses the first enabled, tagged material and applies its properties right
                    ' away; if no entry qualifies, the selection is left as it was.
                    ApplyMaterial(TryCast(mcb.Tag, SurroundMaterial))
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub btnRewind_Click(s As Object, e As RoutedEventArgs)
        ' Stops the timer, puts the sweep, the slider, the drawing and the readout back at zero
        ' displacement, and keeps all four in step with one another.
        _animTimer.Stop() : _animX = 0 : slDisplacement.Value = 0 : DrawAll(0) : UpdateDisplReadout(0)
    End Sub

    Private Sub btnPlay_Click(s As Object, e As RoutedEventArgs)
        ' Starts the timer without resetting _animX, so after a pause the animation picks up at
        ' its last position.
        _animTimer.Start()
    End Sub

    Private Sub btnPause_Click(s As Object, e As RoutedEventArgs)
        ' Stopping the timer freezes the sweep at its current _animX and slider value; nothing is
        ' redrawn.
        _animTimer.Stop()
    End Sub

#End Region

End Class
