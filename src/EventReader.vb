''' <summary>
''' Abstract base: each subclass turns one file into a list of EventData.
''' </summary>
Public MustInherit Class EventReader
    Public MustOverride Function Read(fileName As String) As List(Of EventData)
End Class
