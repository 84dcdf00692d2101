' Declares a parameterless delegate type named u inside VerityCloud.
Partial Public Class VerityCloud
    Delegate Sub u()
End Class
