''' <summary>
''' Retry settings: maximum retries, first delay in milliseconds, backoff multiplier.
''' </summary>
Public Class RetryPolicy
    Public Property MaxRetries As Integer
    Public Property InitialDelayMs As Integer
    Public Property BackoffFactor As Double
End Class
