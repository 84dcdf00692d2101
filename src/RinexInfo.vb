''' <summary>
''' What Rinex.Read takes from an observation file. FirstEpoch/LastEpoch are the epoch times as
''' written (GPS time); the Utc times have the header's leap seconds (18 if absent) removed.
''' MinValue means no epoch could be read.
''' </summary>
Public Class RinexInfo
    Public Datum As String
    Public PositionXYZ As Nullable(Of PositionXYZ)
    Public FirstEpoch, LastEpoch, UtcStartTime, UtcEndTime As DateTime
    Public LeapSeconds As Integer = 18
    ''' <summary>Observation interval in seconds (smallest epoch step, else the INTERVAL record), 0 if unknown.</summary>
    Public Interval As Double
    Public AntennaType As String = ""
    ''' <summary>ANTENNA: DELTA H/E/N height and the ANTENNA: PHASECENTER up component, in metres.</summary>
    Public AntennaHeight, PhaseCenterUp As Double
End Class
