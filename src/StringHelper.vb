' Trims text and collapses each whitespace run, including tabs and newlines, to one space; null or
' empty input comes back unchanged.
Imports System.Text.RegularExpressions

Public NotInheritable Class StringHelper

    Private Sub New()

    End Sub

    Public Shared Function ConvertWhitespaceToSingleSpace(inputString As String) As String
        If String.IsNullOrEmpty(inputString) Then
            Return inputString
        End If

        Return Regex.Replace(inputString.Trim(), "\s+", " ")
    End Function
End Class
