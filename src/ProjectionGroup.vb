''' <summary>
''' A fixed Name paired with an initially empty list of string Items that callers fill.
''' </summary>
Public Class ProjectionGroup
    Public ReadOnly Name As String
    Public ReadOnly Items As New List(Of String)

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class
