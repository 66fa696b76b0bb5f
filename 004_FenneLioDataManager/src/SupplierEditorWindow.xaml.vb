Imports System.Windows
Imports FenneLio.Data.Models

Partial Public Class SupplierEditorWindow
    Inherits Window

    ' Public property to access the supplier data after dialog closes
    Public Property SupplierData As Supplier

    ''' <summary>
    ''' Create a new SupplierEditorWindow, optionally populated with existing supplier
    ''' </summary>
    ''' <param name="supplier">Existing supplier to edit, or Nothing for new supplier</param>
    Public Sub New(Optional supplier As Supplier = Nothing)
        InitializeComponent()

        ' An existing supplier is kept as the same instance and is only overwritten in OK_Click,
        ' so the caller's object changes only when the user confirms.
        If supplier IsNot Nothing Then
            ' Populate form fields with existing data
            SupplierData = supplier
            Title = $"Edit Supplier - {supplier.Name}"

            txtName.Text = supplier.Name
            txtShortName.Text = supplier.ShortName
            txtContactName.Text = supplier.ContactName
            txtEmail.Text = supplier.Email
            txtPhone.Text = supplier.Phone
            txtWebsite.Text = supplier.Website
            txtCountry.Text = supplier.Country
            txtAddress.Text = supplier.Address
            txtNotes.Text = supplier.Notes
        Else
            ' Initialize empty supplier for new record
            SupplierData = New Supplier()
            ' A new supplier starts empty; the caller reads it back from SupplierData after a True
            ' dialog result.
            Title = "New Supplier"
        End If

        ' Set focus after controls are loaded
        txtName.Focus()
        txtName.SelectAll()
    End Sub

    ''' <summary>
    ''' Handle OK button click - validate and save data
    ''' </summary>
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        ' Validate required fields
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            ' Validation fails before any field is copied, so SupplierData is left unchanged and
            ' the dialog stays open for correction.
            MessageBox.Show("Supplier name is required.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning)
            txtName.Focus()
            Return
        End If

        ' Update SupplierData from form fields
        SupplierData.Name = txtName.Text.Trim()
        ' Name is never Nothing because blank names are rejected above. The optional fields are
        ' trimmed, and blank or whitespace-only input is stored as Nothing rather than an empty
        ' string, so "  Acme  " becomes "Acme" and "   " becomes Nothing.
        SupplierData.ShortName = If(String.IsNullOrWhiteSpace(txtShortName.Text), Nothing, txtShortName.Text.Trim())
        SupplierData.ContactName = If(String.IsNullOrWhiteSpace(txtContactName.Text), Nothing, txtContactName.Text.Trim())
        SupplierData.Email = If(String.IsNullOrWhiteSpace(txtEmail.Text), Nothing, txtEmail.Text.Trim())
        SupplierData.Phone = If(String.IsNullOrWhiteSpace(txtPhone.Text), Nothing, txtPhone.Text.Trim())
        SupplierData.Website = If(String.IsNullOrWhiteSpace(txtWebsite.Text), Nothing, txtWebsite.Text.Trim())
        SupplierData.Country = If(String.IsNullOrWhiteSpace(txtCountry.Text), Nothing, txtCountry.Text.Trim())
        SupplierData.Address = If(String.IsNullOrWhiteSpace(txtAddress.Text), Nothing, txtAddress.Text.Trim())
        SupplierData.Notes = If(String.IsNullOrWhiteSpace(txtNotes.Text), Nothing, txtNotes.Text.Trim())

        ' A True result tells the caller that SupplierData now holds the edited values.
        DialogResult = True
        Close()
    End Sub

    ''' <summary>
    ''' Handle Cancel button click
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Cancelling skips the copy from the form, so an edited supplier keeps its original
        ' values.
        DialogResult = False
        Close()
    End Sub
End Class
