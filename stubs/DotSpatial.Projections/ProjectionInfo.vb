' Stand-in for the DotSpatial.Projections library (not served by any registry here).
Namespace DotSpatial.Projections
    Public Class ProjectionInfo
    End Class
End Namespace
