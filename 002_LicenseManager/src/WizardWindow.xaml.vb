Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Runs a five-panel licence setup wizard in which one Next button does something different at each
''' step. BtnNext_Click dispatches on _currentStep to a handler that validates the inputs and calls
''' the licence API. On success the handler calls ShowStep to advance; on failure it shows the
''' returned message in that step's error text and stays put. The token from registration is sent
''' with verification, replaced by the token verification returns, and that one is sent with
''' activation, so the steps must run in order. The activated licence is saved through _store, and
''' the last step hands control back to the main window.
''' </summary>
Public Class WizardWindow
    Inherits Window

    ' ── Services ──────────────────────────────────────────────────────
    Private ReadOnly _api   As New LicenceApiService()
    Private ReadOnly _store As New CredentialStore()

    ' ── State ─────────────────────────────────────────────────────────
    Private ReadOnly _mainWindow As MainWindow
    ''' <summary>
    ''' Ranges from 1 to 5, where 1 is the welcome panel and 5 the completion panel.
    ''' </summary>
    Private _currentStep As Integer = 1
    ''' <summary>
    ''' Stays empty until registration succeeds.
    ''' </summary>
    Private _registrationToken As String = String.Empty
    ''' <summary>
    ''' Computed once per window, so the activation request and the saved licence carry the same
    ''' hash.
    ''' </summary>
    Private _machineHash As String = MachineFingerprint.GetMachineHash()
    ''' <summary>
    ''' Holds the caption for the current step so the Finally block in BtnNext_Click can restore it
    ''' after a handler has swapped in a progress text such as "Sending code...".
    ''' </summary>
    Private _nextLabel As String = "Get Started"

    ' ── Constructor ───────────────────────────────────────────────────
    Public Sub New(mainWindow As MainWindow)
        InitializeComponent()
        _mainWindow = mainWindow
    End Sub

    ' ── Navigation ────────────────────────────────────────────────────
    Private Sub ShowStep(stepNum As Integer)
        _currentStep = stepNum

        ' Exactly one panel is visible at a time.
        Step1.Visibility = If(stepNum = 1, Visibility.Visible, Visibility.Collapsed)
        Step2.Visibility = If(stepNum = 2, Visibility.Visible, Visibility.Collapsed)
        Step3.Visibility = If(stepNum = 3, Visibility.Visible, Visibility.Collapsed)
        Step4.Visibility = If(stepNum = 4, Visibility.Visible, Visibility.Collapsed)
        Step5.Visibility = If(stepNum = 5, Visibility.Visible, Visibility.Collapsed)

        ' Back is hidden on the welcome and completion panels, so once activation succeeds the
        ' user cannot step back into the form.
        BtnBack.Visibility = If(stepNum > 1 AndAlso stepNum < 5, Visibility.Visible, Visibility.Collapsed)

        ' The shown numbering lags the panel number from panel 2 on. For example, panel 3 shows
        ' "Step 2 of 4", and panels 1 and 2 both show "Step 1 of 4".
        Select Case stepNum
            Case 1
                _nextLabel      = "Get Started"
                StepTitle.Text  = "Software Licence Setup"
                StepIndicator.Text = "Step 1 of 4"
            Case 2
                _nextLabel      = "Continue"
                StepTitle.Text  = "Step 1 - Contact Information"
                StepIndicator.Text = "Step 1 of 4"
            Case 3
                _nextLabel      = "Verify"
                StepTitle.Text  = "Step 2 - Verify Email"
                StepIndicator.Text = "Step 2 of 4"
            Case 4
                _nextLabel      = "Activate"
                StepTitle.Text  = "Step 3 - Enter Licence Key"
                StepIndicator.Text = "Step 3 of 4"
            Case 5
                _nextLabel      = "Open Licence Manager"
                StepTitle.Text  = "Step 4 - Complete"
                StepIndicator.Text = "Step 4 of 4"
        End Select

        BtnNext.Content = _nextLabel
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As RoutedEventArgs)
        ' Going back keeps the token and the typed fields, so submitting panel 2 again sends a
        ' fresh registration and stores whatever token it returns.
        If _currentStep > 1 Then ShowStep(_currentStep - 1)
    End Sub

    Private Sub OpenMainWindow()
        ' The main window is refreshed before this one closes, so it can show the licence that was
        ' just saved.
        _mainWindow.RefreshAndShow()
        Close()
    End Sub

    ' ── Next button ───────────────────────────────────────────────────
    Private Async Sub BtnNext_Click(sender As Object, e As RoutedEventArgs)
        ' Both buttons stay disabled while a handler is awaited, so a second click cannot start a
        ' duplicate request.
        BtnNext.IsEnabled = False
        BtnBack.IsEnabled = False
        Try
            Select Case _currentStep
                Case 1 : ShowStep(2)
                Case 2 : Await HandleStep2()
                Case 3 : Await HandleStep3()
                Case 4 : Await HandleStep4()
                Case 5 : OpenMainWindow()
            End Select
        Catch ex As Exception
            ' Any exception keeps the wizard on its current step and shows the message with its
            ' stack trace.
            MessageBox.Show("Error: " & ex.Message & Environment.NewLine & Environment.NewLine & ex.StackTrace,
                            "Unexpected Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            BtnNext.IsEnabled = True
            BtnBack.IsEnabled = True
            BtnNext.Content   = _nextLabel
        End Try
    End Sub

    ' ── Step handlers ─────────────────────────────────────────────────
    Private Async Function HandleStep2() As Task
        ' Company, phone and state/province are optional and may be sent as empty strings.
        If String.IsNullOrWhiteSpace(TxtFirstName.Text) OrElse
           String.IsNullOrWhiteSpace(TxtLastName.Text)  OrElse
           String.IsNullOrWhiteSpace(TxtEmail.Text)     OrElse
           String.IsNullOrWhiteSpace(TxtCountry.Text) Then
            ShowError(Step2Error, "Please fill in all required fields (marked with *).")
            Return
        End If
        ' The only format check here is that the text contains '@'. For example, "a@" passes.
        If Not TxtEmail.Text.Contains("@") Then
            ShowError(Step2Error, "Please enter a valid email address.")
            Return
        End If

        Step2Error.Visibility = Visibility.Collapsed
        BtnNext.Content       = "Sending code..."

        Dim req As New RegisterRequest With {
            .FirstName     = TxtFirstName.Text.Trim(),
            .LastName      = TxtLastName.Text.Trim(),
            .Email         = TxtEmail.Text.Trim(),
            .CompanyName   = TxtCompany.Text.Trim(),
            .Phone         = TxtPhone.Text.Trim(),
            .Country       = TxtCountry.Text.Trim(),
            .StateProvince = TxtState.Text.Trim()
        }

        Dim result = Await _api.RegisterAsync(req)
        ' The result is a tuple: Item1 is the success flag, Item2 is the response and Item3 is the
        ' error text.
        If result.Item1 Then
            _registrationToken = result.Item2.RegistrationToken
            TxtVerifyMsg.Text  = "A 6-digit verification code has been sent to " & result.Item2.EmailMasked & ". Please check your inbox."
            ShowStep(3)
        Else
            ShowError(Step2Error, result.Item3)
        End If
    End Function

    Private Async Function HandleStep3() As Task
        ' Together with the box's MaxLength of 6, this accepts exactly six characters. Whether
        ' they are digits is not checked.
        If String.IsNullOrWhiteSpace(TxtVerifyCode.Text) OrElse
           TxtVerifyCode.Text.Length < 6 Then
            ShowError(Step3Error, "Please enter the 6-digit verification code.")
            Return
        End If

        Step3Error.Visibility = Visibility.Collapsed
        BtnNext.Content       = "Verifying..."

        Dim req As New VerifyEmailRequest With {
            .RegistrationToken = _registrationToken,
            .VerificationCode  = TxtVerifyCode.Text.Trim()
        }

        Dim result = Await _api.VerifyEmailAsync(req)
        If result.Item1 Then
            ' The token returned here is the one sent with activation.
            _registrationToken = result.Item2.RegistrationToken
            ShowStep(4)
        Else
            ShowError(Step3Error, result.Item3)
        End If
    End Function

    Private Async Function HandleStep4() As Task
        Dim licenceKey As String = TxtLicenceKey.Text.Trim()
        ' With MaxLength 19 on the box, only a trimmed key of exactly 19 characters passes, the
        ' length of XXXX-XXXX-XXXX-XXXX. The positions of the hyphens are not checked.
        If String.IsNullOrWhiteSpace(licenceKey) OrElse licenceKey.Length < 19 Then
            ShowError(Step4Error, "Please enter a valid licence key (format: XXXX-XXXX-XXXX-XXXX).")
            Return
        End If
        Dim selected As ComboBoxItem = TryCast(CmbProduct.SelectedItem, ComboBoxItem)
        If selected Is Nothing Then
            ShowError(Step4Error, "Please select a product.")
            Return
        End If
        ' The item's Tag holds the product code, for example "FENNELIO" for the preselected item.
        Dim productCode As String = selected.Tag.ToString()

        Step4Error.Visibility = Visibility.Collapsed
        BtnNext.Content       = "Activating..."

        Dim req As New ActivateRequest With {
            .LicenceKey        = licenceKey,
            .MachineHash       = _machineHash,
            .ProductCode       = productCode,
            .AppVersion        = "1.0",
            .OsInfo            = Environment.OSVersion.ToString() & " - " & Environment.MachineName,
            .RegistrationToken = _registrationToken
        }

        Dim result = Await _api.ActivateAsync(req)
        If result.Item1 Then
            ' Combines the locally known key, product and machine hash with the fields the server
            ' returned. ActivatedDate is this machine's UTC clock.
            Dim info As New LicenceInfo With {
                .LicenceKey     = licenceKey,
                .ProductCode    = productCode,
                .CustomerName   = result.Item2.CustomerName,
                .Features       = result.Item2.Features,
                .ExpiryDate     = result.Item2.ExpiryDate,
                .ActivationsUsed= result.Item2.ActivationsUsed,
                .MaxActivations = result.Item2.MaxActivations,
                .JwtToken       = result.Item2.Jwt,
                .ActivatedDate  = DateTime.UtcNow,
                .MachineHash    = _machineHash
            }
            ' The licence is saved before the completion panel appears, so OpenMainWindow later
            ' refreshes from stored data.
            _store.SaveLicence(info)
            ' The product's display text, not its code, is used in the message.
            TxtSuccessMsg.Text = selected.Content.ToString() & " has been activated successfully for " & result.Item2.CustomerName & "." & Environment.NewLine & Environment.NewLine & "Your licence is stored securely on this computer."
            ShowStep(5)
        Else
            ShowError(Step4Error, result.Item3)
        End If
    End Function


    ' ── Helper ────────────────────────────────────────────────────────
    Private Shared Sub ShowError(el As TextBlock, msg As String)
        ' The error stays visible until the same step next passes validation, because each handler
        ' collapses its error text only at that point.
        el.Text       = msg
        el.Visibility = Visibility.Visible
    End Sub

End Class
