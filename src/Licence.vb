Imports System.Globalization

' The licence as the licence server issues it (JSON).
Public Class Licence
    Public Property data As LicenceData
End Class

Public Class LicenceData
    Public Property serialNumber As String
    Public Property licenceType As Integer
    ' "yyyy-MM-ddTHH:mm:ss.fffZ"; empty when the licence does not expire.
    Public Property expiryDate As String
    Public Property restrictions As LicenceRestrictions()

    ' A limited perpetual licence whose 12 months of support and updates have passed.
    Public ReadOnly Property IsOutOfSupport As Boolean
        Get
            Return licenceType = Global.PhotoPPK.LicenceType.PerpetualLimited AndAlso ExpiryUtc() <= DateTime.UtcNow
        End Get
    End Property

    ' MaxValue without an expiry date; an unreadable date counts as already past.
    Public Function ExpiryUtc() As DateTime
        If String.IsNullOrWhiteSpace(expiryDate) Then Return DateTime.MaxValue
        Dim d As DateTime
        If DateTime.TryParse(expiryDate, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d) Then Return d
        Return DateTime.MinValue
    End Function
End Class
