Imports System.Windows
Imports System.Globalization
Imports System.Threading

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Runs before the StartupUri window is created, so anything stored in Properties here is ready
    ''' when that window opens.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As System.Windows.StartupEventArgs)
        MyBase.OnStartup(e)

        ' Forzar cultura InvariantCulture (punto decimal) en toda la aplicacion
        Dim culture As CultureInfo = CType(CultureInfo.CurrentCulture.Clone(), CultureInfo)
        ' Only the number format is replaced, so dates and text keep the user's culture while
        ' decimals use a dot.
        culture.NumberFormat = CultureInfo.InvariantCulture.NumberFormat
        ' The default covers threads created later, and the next line covers the thread that
        ' already exists.
        CultureInfo.DefaultThreadCurrentCulture = culture
        Thread.CurrentThread.CurrentCulture = culture

        ' Parse command line arguments: --database <path> --table <name>
        Dim args = e.Args
        Dim dbPath As String = Nothing
        Dim tblName As String = Nothing

        For i = 0 To args.Length - 1
            ' Flags match case-insensitively, a repeated flag keeps its last value, and a flag
            ' with no following value is ignored; "-D a.db -t X" gives a.db and X.
            Select Case args(i).ToLower()
                Case "--database", "-d"
                    If i + 1 < args.Length Then
                        dbPath = args(i + 1)
                        ' Moves past the consumed value, so a value such as "-t" is not read as a
                        ' flag.
                        i += 1
                    End If
                Case "--table", "-t"
                    If i + 1 < args.Length Then
                        tblName = args(i + 1)
                        i += 1
                    End If
            End Select
        Next

        ' Store in Application properties for the window to retrieve
        If Not String.IsNullOrEmpty(dbPath) Then
            ' Empty or absent values are never stored, so a missing key means no argument was
            ' given.
            Me.Properties("DatabasePath") = dbPath
        End If
        If Not String.IsNullOrEmpty(tblName) Then
            Me.Properties("InitialTable") = tblName
        End If
    End Sub
End Class
