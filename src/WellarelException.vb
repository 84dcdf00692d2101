''' <summary>
''' Exception that GetSessionToken throws when the server answers the login with 401 or 403.
''' </summary>
Public Class WellarelException : Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
