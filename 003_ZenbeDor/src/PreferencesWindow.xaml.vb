Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports FenneLio.Data.Data
Imports FenneLio.Data.Repositories

''' <summary>
''' Application Preferences. Backed by
''' PreferencesRepository so values persist across sessions.
''' </summary>
Partial Public Class PreferencesWindow
    Inherits Window

    ''' <summary>
    ''' Created once per window from the caller's context; LoadValues reads through it and OnSave
    ''' writes through it, so both sides use the same keys.
    ''' </summary>
    Private ReadOnly _repo As PreferencesRepository

    ''' <summary>
    ''' InitializeComponent must run first so that the named controls exist before LoadValues fills
    ''' them.
    ''' </summary>
    Public Sub New(context As DatabaseContext)
        InitializeComponent()
        _repo = New PreferencesRepository(context)
        LoadValues()
        AddHandler btnSave.Click, AddressOf OnSave
        ' Closing without setting DialogResult makes ShowDialog return False, so only a successful
        ' OnSave reports True to the caller.
        AddHandler btnCancel.Click, Sub(s, e) Me.Close()
        AddHandler btnBrowseLogo.Click, AddressOf OnBrowseLogo
    End Sub

    Private Sub LoadValues()
        Try
            txtDeltaT.Text = _repo.GetValue("Clearance_DeltaT_C", "150")
            Dim schedule = _repo.GetClearanceSchedule()
            Dim dia() As TextBox = {txtDia1, txtDia2, txtDia3, txtDia4}
            Dim clr() As TextBox = {txtClr1, txtClr2, txtClr3, txtClr4}
            Dim defaults = PreferencesRepository.DefaultClearanceSchedule()
            For i = 0 To 3
                ' When the stored schedule has fewer than four rows, the missing rows come from
                ' the defaults; Math.Min clamps the index, so with only two defaults, rows 3 and 4
                ' both take defaults(1). Stored rows past the fourth are never shown.
                Dim row = If(i < schedule.Count, schedule(i),
                              defaults(Math.Min(i, defaults.Count - 1)))
                ' Diameters show at most two decimals and clearances at most three, with trailing
                ' zeros dropped: 0.150 shows as "0.15" and a 12.345 diameter shows as "12.35".
                ' Saving then writes the rounded text back.
                dia(i).Text = row(0).ToString("0.##")
                clr(i).Text = row(1).ToString("0.###")
            Next
            ' Select the stored Sd unit in the combo box
            Dim sdUnit = _repo.GetValue("Sd_DisplayUnit", "cm2")
            ' The Tag match ignores case, so a stored "CM2" still selects cm².
            For Each obj As Object In cboSdUnit.Items
                Dim item = TryCast(obj, ComboBoxItem)
                If item IsNot Nothing AndAlso String.Equals(TryCast(item.Tag, String), sdUnit, StringComparison.OrdinalIgnoreCase) Then
                    cboSdUnit.SelectedItem = item
                    Exit For
                End If
            Next
            ' When no Tag matches, the last item is selected, which in this window is cm², the
            ' same unit OnSave falls back to.
            If cboSdUnit.SelectedItem Is Nothing AndAlso cboSdUnit.Items.Count > 0 Then
                cboSdUnit.SelectedIndex = cboSdUnit.Items.Count - 1
            End If
            txtDesigner.Text = _repo.GetValue("Identity_DesignerName", "")
            txtCompany.Text = _repo.GetValue("Identity_CompanyName", "")
            txtContact.Text = _repo.GetValue("Identity_ContactInfo", "")
            txtLogoPath.Text = _repo.GetValue("Identity_LogoPath", "")
        Catch ex As Exception
            ' A load failure only warns. The window still opens, and fields filled before the
            ' exception keep their loaded text.
            MessageBox.Show($"Could not load preferences: {ex.Message}", "Preferences",
                            MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    Private Sub OnBrowseLogo(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog() With {
            .Title = "Select logo image",
            .Filter = "Image files (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif|All files (*.*)|*.*"
        }
        ' ShowDialog returns a nullable Boolean, so both Nothing and False leave the current path
        ' untouched.
        If dlg.ShowDialog(Me) = True Then
            txtLogoPath.Text = dlg.FileName
        End If
    End Sub

    Private Sub OnSave(sender As Object, e As RoutedEventArgs)
        ' ── Validate ────────────────────────────────────────────────────────
        Dim deltaT As Double
        ' TryParse uses the current culture, so the decimal separator follows the user's locale.
        ' Zero passes but negative values do not.
        If Not Double.TryParse(txtDeltaT.Text.Trim(), deltaT) OrElse deltaT < 0 Then
            MessageBox.Show("Design temperature rise must be a number ≥ 0.", "Preferences",
                            MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim dia() As TextBox = {txtDia1, txtDia2, txtDia3, txtDia4}
        Dim clr() As TextBox = {txtClr1, txtClr2, txtClr3, txtClr4}
        Dim schedule As New List(Of Double())
        For i = 0 To 3
            Dim d As Double, c As Double
            ' OrElse short-circuits, so the clearance is parsed only after the diameter passes.
            ' The first bad row aborts the save before anything is written.
            If Not Double.TryParse(dia(i).Text.Trim(), d) OrElse d <= 0 OrElse
               Not Double.TryParse(clr(i).Text.Trim(), c) OrElse c < 0 Then
                MessageBox.Show($"Schedule row {i + 1}: diameter must be > 0 and clearance ≥ 0.",
                                "Preferences", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
            schedule.Add(New Double() {d, c})
        Next
        ' Diameters must strictly increase, so equal neighbours are rejected: 10, 20, 20, 30 fails
        ' at the third row.
        For i = 1 To 3
            If schedule(i)(0) <= schedule(i - 1)(0) Then
                MessageBox.Show("Schedule diameters must increase down the table.",
                                "Preferences", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        Next

        ' ── Persist ──────────────────────────────────────────────────────────
        Try
            ' Writing deltaT with the current culture matches how it was parsed above. Validation
            ' finished before any write, so a bad input never leaves partial changes.
            _repo.SetValue("Clearance_DeltaT_C", deltaT.ToString(), "Clearances")
            _repo.SetClearanceSchedule(schedule)
            _repo.SetValue("Identity_DesignerName", txtDesigner.Text.Trim(), "Identity")
            _repo.SetValue("Identity_CompanyName", txtCompany.Text.Trim(), "Identity")
            _repo.SetValue("Identity_ContactInfo", txtContact.Text.Trim(), "Identity")
            _repo.SetValue("Identity_LogoPath", txtLogoPath.Text.Trim(), "Identity")
            ' This fallback is used only when nothing is selected or the selected item's Tag is
            ' not a string.
            Dim sdUnit = "cm2"
            Dim sdItem = TryCast(cboSdUnit.SelectedItem, ComboBoxItem)
            If sdItem IsNot Nothing AndAlso TypeOf sdItem.Tag Is String Then
                sdUnit = CStr(sdItem.Tag)
            End If
            _repo.SetValue("Sd_DisplayUnit", sdUnit, "Units")
            ' This flag is written on every successful save, even when the unit is unchanged.
            _repo.SetValue("Sd_DisplayUnit_UserChosen", "1", "Units")
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            MessageBox.Show($"Could not save preferences: {ex.Message}", "Preferences",
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
