Public Class TruncatedLabel
    Inherits Label
End Class
