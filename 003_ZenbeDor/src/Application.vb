Imports System.Threading
Imports System.Globalization
Imports System.Windows

Partial Public Class Application

    ''' <summary>
    ''' Assigned only after the licence check passes, so it stays Nothing when startup exits early,
    ''' which OnExit depends on.
    ''' </summary>
    Private _appSettings As AppSettings

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)

        ' Use invariant decimal separator ('.') for all number formatting so
        ' that parse/format round-trips are safe regardless of the system
        ' locale. Applied globally so every control honours the same format.
        Dim culture = CType(CultureInfo.CurrentCulture.Clone(), CultureInfo)
        ' Only the number format is replaced; dates, names and other culture parts still follow
        ' the user's locale.
        culture.NumberFormat = CultureInfo.InvariantCulture.NumberFormat
        ' The default covers threads created later, while the already-running UI thread needs its
        ' culture set on the next line as well.
        CultureInfo.DefaultThreadCurrentCulture = culture
        Thread.CurrentThread.CurrentCulture = culture

        ' ── Licence check — shuts down before window is shown ────────────────
        Dim licResult = GalneLia.LicenceClient.CheckLicence("FENNELIO")
        If Not licResult.IsLicensed Then
            MessageBox.Show(
                $"No valid FenneLio licence found on this computer.{Environment.NewLine}{Environment.NewLine}" &
                $"Please run the LorroNex Acoustics Licence Manager to activate FenneLio.{Environment.NewLine}{Environment.NewLine}" &
                $"Reason: {licResult.FailReason}",
                "FenneLio — Licence Required",
                MessageBoxButton.OK,
                MessageBoxImage.Warning)
            ' Shutdown ends the application once startup returns, and the Return keeps settings
            ' from loading and the main window from being created.
            Shutdown()
            Return
        End If
        ' ─────────────────────────────────────────────────────────────────────

        _appSettings = AppSettings.Load()

        ' The window receives the same settings instance that OnExit saves, so any change made to
        ' it is what gets written on exit.
        Dim mainWin As New MainWindow(_appSettings)
        mainWin.Show()
        Me.MainWindow = mainWin
    End Sub

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        ' The null-conditional call skips saving when startup stopped at the licence check, so no
        ' settings file is written then.
        _appSettings?.Save()
        MyBase.OnExit(e)
    End Sub

End Class
