''' <summary>
''' Points LocalApplicationData (XDG_DATA_HOME on Linux, LOCALAPPDATA on Windows) at a fresh
''' temporary folder for each test and restores it afterwards. Shared by the licence tests.
''' </summary>
Public MustInherit Class TempLocalAppData
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "licence-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _oldXdg As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
    Private ReadOnly _oldLocal As String = Environment.GetEnvironmentVariable("LOCALAPPDATA")

    Protected Sub New()
        Directory.CreateDirectory(_root)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _root)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _oldXdg)
        Environment.SetEnvironmentVariable("LOCALAPPDATA", _oldLocal)
        Directory.Delete(_root, True)
    End Sub
End Class
