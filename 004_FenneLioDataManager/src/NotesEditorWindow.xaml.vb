Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class NotesEditorWindow


#Region "Properties"

    ''' <summary>
    ''' The getter reads the live editor text. The setter also records the value as the baseline
    ''' that change tracking compares against.
    ''' </summary>
    Public Property Notes As String
        Get
            Return txtNotes.Text
        End Get
        Set(value As String)
            _originalNotes = value
            txtNotes.Text = value
        End Set
    End Property

    Public Property FileName As String
        Get
            ' Strips the label prefix back off, so a value set as "a.shk" shows as "Notes for:
            ' a.shk" and reads back as "a.shk".
            Return lblFileName.Text.Replace("Notes for: ", "")
        End Get
        Set(value As String)
            lblFileName.Text = $"Notes for: {value}"
        End Set
    End Property

    Private _originalNotes As String
    ''' <summary>
    ''' True while the text differs from the baseline. It decides whether Cancel and closing the
    ''' window ask the user first.
    ''' </summary>
    Private _hasChanges As Boolean = False

#End Region

#Region "Constructor"

    Public Sub New()
        InitializeComponent()
        AddHandler txtNotes.TextChanged, AddressOf Notes_TextChanged
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub Notes_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The text is compared on every edit, so typing it back to its original value clears the
        ' flag again.
        _hasChanges = (txtNotes.Text <> _originalNotes)
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = True
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        If _hasChanges Then
            Dim result = MessageBox.Show("Discard changes?", "Unsaved Changes",
                                         MessageBoxButton.YesNo, MessageBoxImage.Question)
            If result = MessageBoxResult.No Then Return
        End If

        DialogResult = False
        Close()
    End Sub

#End Region

#Region "Window Events"

    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        ' DialogResult is still unset only when the window is closed some way other than Save or
        ' Cancel, such as the title-bar button. Yes keeps the edits, No discards them, and Cancel
        ' keeps the editor open.
        If Not DialogResult.HasValue AndAlso _hasChanges Then
            Dim result = MessageBox.Show("Save changes before closing?", "Unsaved Changes",
                                         MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

            Select Case result
                Case MessageBoxResult.Yes
                    DialogResult = True
                Case MessageBoxResult.No
                    DialogResult = False
                Case MessageBoxResult.Cancel
                    e.Cancel = True
            End Select
        End If

        MyBase.OnClosing(e)
    End Sub

#End Region

End Class
