Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace FileIO
''' <summary>
''' A project is a folder named with ProjectExtension, holding the manifest plus the Drivers and
''' Library subfolders. Of the in-memory state, only the name and tool list go into the manifest,
''' along with format version, program version and save time.
''' </summary>
Public Class FenneLioProject

    ' ── Constants ─────────────────────────────────────────────────────────

    Public Const ProjectExtension        As String = ".FenneLioProject"
    Public Const DesignExtension         As String = ".FenneLioDesign"
    Public Const SpiderExtension         As String = ".FenneLioSpider"
    Public Const DiaphragmExtension      As String = ".FenneLioDiaphragm"
    Public Const ReverseFenneLioSetExtension As String = ".ReverseFenneLioSet"
    Public Const DriversSubfolder        As String = "Drivers"
    Public Const LibrarySubfolder        As String = "Library"
    Public Const ManifestFileName        As String = "Project.json"
    Public Const DriversStateFileName    As String = "DriversState.json"
    ''' <summary>
    ''' Load rejects manifests with a higher number. Equal or lower versions are read as they are,
    ''' with no conversion step.
    ''' </summary>
    Public Const CurrentFormatVersion    As Integer = 1

    ' ── State ─────────────────────────────────────────────────────────────

    Public Property FolderPath      As String
    Public Property ProjectName     As String
    ''' <summary>
    ''' In this class it is set only by RegisterExternalTool and is cleared by Save and Load.
    ''' </summary>
    Public Property IsDirty         As Boolean
    Public Property ExternalTools   As List(Of String)

    Public Sub New()
        FolderPath    = ""
        ProjectName   = "Untitled"
        IsDirty       = False
        ExternalTools = New List(Of String)
    End Sub

    ''' <summary>
    ''' An empty FolderPath means the project was never saved. The path properties then return "",
    ''' and Save, EnsureFolders and WriteManifest throw.
    ''' </summary>
    Public ReadOnly Property IsUntitled As Boolean
        Get
            Return String.IsNullOrEmpty(FolderPath)
        End Get
    End Property

    Public ReadOnly Property DriversPath As String
        Get
            If IsUntitled Then Return ""
            Return Path.Combine(FolderPath, DriversSubfolder)
        End Get
    End Property

    Public ReadOnly Property LibraryPath As String
        Get
            If IsUntitled Then Return ""
            Return Path.Combine(FolderPath, LibrarySubfolder)
        End Get
    End Property

    ' ── Save / Load ───────────────────────────────────────────────────────

    Public Sub SaveAs(newFolderPath As String)
        If String.IsNullOrWhiteSpace(newFolderPath) Then
            Throw New ArgumentException("Folder path cannot be empty.", NameOf(newFolderPath))
        End If

        If Not newFolderPath.EndsWith(ProjectExtension, StringComparison.OrdinalIgnoreCase) Then
            ' The extension is appended only when missing, compared without regard to case: "Box"
            ' becomes "Box.FenneLioProject" and ProjectName becomes "Box".
            newFolderPath = newFolderPath & ProjectExtension
        End If

        FolderPath  = newFolderPath
        ProjectName = Path.GetFileNameWithoutExtension(newFolderPath)
        ' FolderPath and ProjectName are already switched before Save runs, so if Save throws, the
        ' object still points at the new folder.
        Save()
    End Sub

    Public Sub Save()
        ' Folders are created before the manifest is written because writing the file needs its
        ' directory to exist. IsDirty is cleared only when both steps succeed.
        EnsureFolders()
        WriteManifest()
        IsDirty = False
    End Sub

    Public Sub EnsureFolders()
        If IsUntitled Then
            Throw New InvalidOperationException("Project has no folder path. Use SaveAs first.")
        End If
        ' CreateDirectory does nothing for an existing folder and also creates missing parents, so
        ' repeated saves are harmless.
        Directory.CreateDirectory(FolderPath)
        Directory.CreateDirectory(DriversPath)
        Directory.CreateDirectory(LibraryPath)
    End Sub

    Public Sub WriteManifest()
        If IsUntitled Then
            Throw New InvalidOperationException("Project has no folder path. Use SaveAs first.")
        End If

        Dim manifest As New ProjectManifest With {
            .FormatVersion = CurrentFormatVersion,
            .FenneLioVersion = GetFenneLioVersion(),
            .ProjectName = ProjectName,
            .SaveTimestamp = DateTime.Now.ToString("s"),
            .ExternalTools = ExternalTools
        }

        Dim options As New JsonSerializerOptions With {
            .WriteIndented = True,
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
        }

        Dim json As String = JsonSerializer.Serialize(manifest, options)
        File.WriteAllText(Path.Combine(FolderPath, ManifestFileName), json)
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: blank argument, missing folder, missing manifest, malformed
    ''' JSON, null result and then too-new format version. Each failure throws its own exception
    ''' type. The folder name need not carry ProjectExtension.
    ''' </summary>
    Public Shared Function Load(folderPath As String) As FenneLioProject
        If String.IsNullOrWhiteSpace(folderPath) Then
            Throw New ArgumentException("Folder path cannot be empty.", NameOf(folderPath))
        End If

        If Not Directory.Exists(folderPath) Then
            Throw New DirectoryNotFoundException($"Project folder not found: {folderPath}")
        End If

        Dim manifestPath As String = Path.Combine(folderPath, ManifestFileName)
        If Not File.Exists(manifestPath) Then
            Throw New FileNotFoundException($"Not a FenneLio project — {ManifestFileName} missing at {folderPath}")
        End If

        Dim json As String = File.ReadAllText(manifestPath)

        Dim manifest As ProjectManifest
        Try
            ' Save writes property names exactly as declared, and case-insensitive reading also
            ' accepts other casings of the same names.
            manifest = JsonSerializer.Deserialize(Of ProjectManifest)(json,
                           New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        Catch ex As JsonException
            Throw New InvalidDataException($"{ManifestFileName} is malformed: {ex.Message}", ex)
        End Try

        ' A manifest containing the JSON literal null deserializes to Nothing without an
        ' exception.
        If manifest Is Nothing Then
            Throw New InvalidDataException($"{ManifestFileName} could not be parsed.")
        End If

        If manifest.FormatVersion > CurrentFormatVersion Then
            Throw New InvalidDataException(
                "Project was saved by a newer FenneLio build (format version " &
                $"{manifest.FormatVersion}; this build supports up to " &
                $"{CurrentFormatVersion}). Update FenneLio to open this project.")
        End If

        Dim project As New FenneLioProject With {
            .FolderPath = folderPath,
            .ProjectName = If(String.IsNullOrEmpty(manifest.ProjectName),
                               Path.GetFileNameWithoutExtension(folderPath),
                               manifest.ProjectName),
            .ExternalTools = If(manifest.ExternalTools, New List(Of String)),
            .IsDirty = False
        }

        Return project
    End Function

    Public Sub RegisterExternalTool(subfolderName As String)
        If String.IsNullOrWhiteSpace(subfolderName) Then Return
        ' List.Contains uses ordinary string equality, so names differing only in case are both
        ' kept. The change reaches disk only on the next Save.
        If ExternalTools.Contains(subfolderName) Then Return
        ExternalTools.Add(subfolderName)
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Performs the same existence checks as Load up to the manifest, but does not parse it and
    ''' returns False instead of throwing.
    ''' </summary>
    Public Shared Function IsProjectFolder(folderPath As String) As Boolean
        If String.IsNullOrWhiteSpace(folderPath) Then Return False
        If Not Directory.Exists(folderPath) Then Return False
        Return File.Exists(Path.Combine(folderPath, ManifestFileName))
    End Function

    Private Shared Function GetFenneLioVersion() As String
        Try
            ' Any exception or a null version falls through to the fixed string below.
            Dim version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            If version IsNot Nothing Then
                Return $"{version.Major}.{version.Minor}"
            End If
        Catch
        End Try
        Return "3.1"
    End Function

End Class

''' <summary>
''' Serialized shape of Project.json. FormatVersion defaults to 0 when absent, which Load accepts.
''' </summary>
Public Class ProjectManifest
    Public Property FormatVersion As Integer
    Public Property FenneLioVersion As String
    Public Property ProjectName As String
    Public Property SaveTimestamp As String
    Public Property ExternalTools As List(Of String)
End Class
End Namespace
