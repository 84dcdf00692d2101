Public Class UpdateCheckResult
End Class

Public Class VersionInfo
End Class

Public Class UpdateEligibility
End Class
