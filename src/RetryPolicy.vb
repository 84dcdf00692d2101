Public Class RetryPolicy
End Class
