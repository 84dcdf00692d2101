Public Class ElevationSnrEventArgs
    Inherits EventArgs
End Class

Public Class FrequencyBandEventArgs
    Inherits EventArgs
End Class
