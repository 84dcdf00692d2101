''' <summary>
''' Plain record of one processing pass: its configuration and output files, processed epochs, event
''' counts split into fixed, float and other, quality averages, navigation files, run time, and
''' success or stop flags.
''' </summary>
Public Class ConfigResult
    Public Property PassNumber As Integer
    Public Property Description As String
    Public Property ConfigFile As String
    Public Property OutputFile As String
    Public Property ProcessedEpochs As IndexedPositionCollection
    ''' <summary>
    ''' Nothing here derives this rate from the event counts, so whoever fills the record must keep
    ''' them consistent.
    ''' </summary>
    Public Property FixedRatePercent As Double
    Public Property TotalEvents As Integer
    Public Property FixedEvents As Integer
    Public Property FloatEvents As Integer
    Public Property OtherEvents As Integer
    Public Property AverageSatelliteCount As Double
    Public Property MeanEventSd As Double
    Public Property NavFiles As String()
    Public Property ElapsedSeconds As Double
    Public Property Success As Boolean
    Public Property Stopped As Boolean
End Class
