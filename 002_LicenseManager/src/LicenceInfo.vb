Imports System.Collections.Generic
Imports Newtonsoft.Json

''' <summary>
''' Represents a single stored licence.
''' </summary>
Public Class LicenceInfo
    ''' <summary>
    ''' Features starts as an empty list, so a licence created without any features reports a Count
    ''' of zero instead of Nothing.
    ''' </summary>
    Public Property ProductCode As String
    Public Property LicenceKey As String
    Public Property CustomerName As String
    Public Property Features As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' Nothing means the licence never expires: IsExpired stays False and ExpiryDisplay shows the
    ''' perpetual text.
    ''' </summary>
    Public Property ExpiryDate As DateTime?
    Public Property ActivationsUsed As Integer
    Public Property MaxActivations As Integer
    Public Property JwtToken As String
    Public Property ActivatedDate As DateTime
    Public Property MachineHash As String

    ''' <summary>
    ''' JsonIgnore keeps these computed properties out of the stored JSON; they are worked out again
    ''' from ExpiryDate on every read.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property IsExpired As Boolean
        Get
            ' The comparison is against UtcNow, so ExpiryDate is taken as UTC; because < is
            ' strict, the exact expiry instant itself does not yet count as expired.
            Return ExpiryDate.HasValue AndAlso ExpiryDate.Value < DateTime.UtcNow
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property ExpiryDisplay As String
        Get
            If Not ExpiryDate.HasValue Then
                Return "Perpetual licence"
            End If

            If IsExpired Then
                ' ToLocalTime is applied only for display, so near midnight the shown date can
                ' differ from the UTC calendar date.
                Return "Expired " & ExpiryDate.Value.ToLocalTime().ToString("MMM d, yyyy")
            Else
                Return "Expires " & ExpiryDate.Value.ToLocalTime().ToString("MMM d, yyyy")
            End If
        End Get
    End Property
End Class
