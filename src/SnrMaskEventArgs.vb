''' <summary>
''' Two read-only event payloads: one pairs an integer elevation with a double SNR, the other holds
''' one SnrMaskControl.FrequencyBand; only their constructors set them.
''' </summary>
Public Class ElevationSnrEventArgs
    Inherits EventArgs
    Public ReadOnly Property Elevation As Integer
    Public ReadOnly Property Snr As Double

    Public Sub New(elevation As Integer, snr As Double)
        Me.Elevation = elevation
        Me.Snr = snr
    End Sub
End Class

Public Class FrequencyBandEventArgs
    Inherits EventArgs
    Public ReadOnly Property Band As SnrMaskControl.FrequencyBand

    Public Sub New(band As SnrMaskControl.FrequencyBand)
        Me.Band = band
    End Sub
End Class
