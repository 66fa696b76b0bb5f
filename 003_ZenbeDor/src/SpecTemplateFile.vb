''' <summary>
''' Property names are lowercase, unlike the PascalCase properties in SpeakerDesign.
''' </summary>
Public Class SpecTemplateFile
    Public Property name As String
    Public Property version As Integer
    ''' <summary>
    ''' This has no initializer, so it stays Nothing until something assigns it.
    ''' </summary>
    Public Property keys As List(Of String)
End Class
