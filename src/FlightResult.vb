''' <summary>
''' Bundles a FlightSpan with its Winner ConfigResult and its PosFileStats.
''' </summary>
Public Class FlightResult
    Public Property Span As FlightSpan
    Public Property Winner As ConfigResult
    Public Property Stats As PosFileStats
End Class
