''' <summary>
''' Metadata for a saved cabinet document — used in the drawing header block.
''' </summary>
Public Class FenneLioDocumentInfo
    Public Property Customer As String = ""
    Public Property CustomerContact As String = ""
    Public Property Project As String = ""
    Public Property PartNumber As String = ""
    Public Property Description As String = ""
    ''' <summary>
    ''' New instances start with DrawnBy set to FenneLio and Revision set to A, while RevisionDate
    ''' stays empty.
    ''' </summary>
    Public Property DrawnBy As String = "FenneLio"
    ''' <summary>
    ''' The date is taken from the local clock when the instance is created and stored as
    ''' yyyy-MM-dd text.
    ''' </summary>
    Public Property DrawingDate As String = DateTime.Now.ToString("yyyy-MM-dd")
    Public Property Revision As String = "A"
    Public Property RevisionDate As String = ""
End Class
