''' <summary>
''' Every property has a default, so a new instance works before any saved settings are loaded.
''' </summary>
Public Class PreferencesData
    Public Property FilterType As String = "Combined"
    Public Property ElevationMask As Double = 20
    ''' <summary>
    ''' Each mask is a string of nine comma-separated numbers that callers must parse themselves.
    ''' </summary>
    Public Property SnrMaskL1 As String = "4,2,0,0,0,0,0,0,0"
    Public Property SnrMaskL2 As String = "15,15,15,0,0,0,0,0,0"
    Public Property SnrMaskL5 As String = "0,0,0,0,0,0,0,0,0"
    Public Property GpsEnabled As Boolean = True
    Public Property GlonassEnabled As Boolean = True
    Public Property GalileoEnabled As Boolean = True
    Public Property BeiDouEnabled As Boolean = True
    Public Property QzssEnabled As Boolean = True
    Public Property EnableMultipassProcessing As Boolean = True
    Public Property TargetFixedRate As Double = 95  ' Target percentage of fixed solutions
    Public Property EnableOptimisationReport As Boolean = False ' Save parameter testing CSV report
End Class

''' <summary>
''' One processed output row; GpsTime stays a plain Double, so callers convert it.
''' </summary>
Public Class ProcessedPositionEpoch

    Public Property GpsTime As Double            ' GPST timestamp
    Public Property Latitude As Double           ' Degrees
    Public Property Longitude As Double          ' Degrees
    Public Property Height As Double             ' Meters above ellipsoid
    Public Property Q As Integer                 ' Quality flag: 1=Fixed, 2=Float etc
    Public Property Ns As Integer                ' Number of satellites
    Public Property Sdn As Double                ' Standard deviation in North

End Class
