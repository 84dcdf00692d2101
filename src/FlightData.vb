Public Class FlightData
    Public Property SelectedLogPath As String
    Public Property ObsPath As String

    Public ReadOnly Property FolderPath As String
        Get
            ' ObsPath wins when set; otherwise the log's folder is used. If both are Nothing, the
            ' result is Nothing.
            Return System.IO.Path.GetDirectoryName(If(ObsPath, SelectedLogPath))
        End Get
    End Property

    ''' <summary>
    ''' Folder name used as the flight's display label.
    ''' </summary>
    Public ReadOnly Property Label As String
        Get
            Return System.IO.Path.GetFileName(FolderPath)
        End Get
    End Property
    ''' <summary>
    ''' The photos are logged in the flight's own folder. Nothing when no path is set.
    ''' </summary>
    Public ReadOnly Property PhotoFolder As System.IO.DirectoryInfo
        Get
            Return If(FolderPath Is Nothing, Nothing, New System.IO.DirectoryInfo(FolderPath))
        End Get
    End Property
    Public Property EventFilePath As String
    Public Property Events As New List(Of EventData)
    Public Property StartTime As Date
    Public Property EndTime As Date

    ''' <summary>
    ''' Built fresh on every read, so changes to the returned list don't touch Events.
    ''' </summary>
    Public ReadOnly Property EventEpochs As List(Of Double)
        Get
            Return Events.Select(Function(e) e.GpsTimeInSeconds).ToList
        End Get
    End Property
End Class
