''' <summary>
''' Carries a URL, a status code and a response text along with the message and inner exception, all
''' fixed when it is constructed.
''' </summary>
Public Class SmartNetException : Inherits Exception
    Public ReadOnly Property Url As String
    Public ReadOnly Property StatusCode As Integer
    Public ReadOnly Property Response As String

    Public Sub New(message As String, inner As Exception, url As String, statusCode As Integer, response As String)
        MyBase.New(message, inner)
        Me.Url = url
        Me.StatusCode = statusCode
        Me.Response = response
    End Sub
End Class
