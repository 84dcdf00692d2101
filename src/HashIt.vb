' Wraps a Hashids encoder built from one salt, turning a Long into a short string and back.
' Decoding needs an instance made with the same salt.
Imports HashidsNet

Public Class HashIt
    Private ReadOnly hasher As Hashids

    Public Sub New(salt As String)
        hasher = New Hashids(salt)
    End Sub

    Public Function EncodeString(n As Long) As String
        Return hasher.EncodeLong(n)
    End Function

    Public Function DecodeString(s As String) As Long()
        Return hasher.DecodeLong(s)
    End Function
End Class
