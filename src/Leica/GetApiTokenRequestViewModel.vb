' JSON shapes for the API token exchange: the payload received, then the payload, signature and
' certificate posted back.
Namespace Leica
Public Class GetApiTokenPayloadResponseViewModel
    Public Property Payload As String
End Class

Public Class GetApiTokenRequestViewModel

    Public Property Payload As String

    Public Property Signature As String
    Public Property Certificate As String

End Class
End Namespace
