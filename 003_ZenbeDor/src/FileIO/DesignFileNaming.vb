Namespace FileIO
''' <summary>
''' File stems for design files, through ReverseFileIO.SafeFileStem, which does both steps
''' (illegal characters to underscores, then a " (n)" suffix against the stems in use).
''' </summary>
Public NotInheritable Class DesignFileNaming

    Public Shared Function SafeFileStem(name As String) As String
        Return ReverseFileIO.SafeFileStem(If(name, ""), New HashSet(Of String))
    End Function

    ''' <summary>
    ''' Case is ignored, as file names are on Windows; the caller adds the result to its list.
    ''' </summary>
    Public Shared Function UniqueStem(stem As String, used As IEnumerable(Of String)) As String
        Return ReverseFileIO.SafeFileStem(stem, New HashSet(Of String)(used, StringComparer.OrdinalIgnoreCase))
    End Function

End Class
End Namespace
