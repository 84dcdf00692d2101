' JSON body posted to the login endpoint, filled from the configured user name and password.
Namespace Leica
Public Class LoginInputViewModel
    Public Property UserName As String
    Public Property Password As String
End Class
End Namespace
