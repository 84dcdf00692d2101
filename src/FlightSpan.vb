''' <summary>
''' Carries one flight's time window, event epochs and observation path, plus a short label that is
''' derived from Label until a value is assigned.
''' </summary>
Public Class FlightSpan
    Public Property Label As String
    Public Property StartTime As Date
    Public Property EndTime As Date
    Public Property EventEpochs As List(Of Double)

    ''' <summary>
    ''' Path to this flight's observation file.
    ''' </summary>
    Public Property ObsPath As String

    ''' <summary>
    ''' Short label for display.
    ''' </summary>
    Public Property ShortLabel As String
        Get
            ' Assigning Nothing brings back the derived label.
            Return If(_shortLabel, ShortLabelFor(Label))
        End Get
        Set(value As String)
            _shortLabel = value
        End Set
    End Property
    Private _shortLabel As String

    Public Shared Function ShortLabelFor(label As String) As String
        ' Names starting with DJI keep their third underscore part, e.g. DJI_ab_0005 gives 0005;
        ' any other label, or Nothing, comes back unchanged.
        Dim parts = label?.Split("_"c)
        If parts IsNot Nothing AndAlso parts.Length >= 3 AndAlso parts(0).Equals("DJI", StringComparison.OrdinalIgnoreCase) Then
            Return parts(2)
        End If
        Return label
    End Function

    Public ReadOnly Property DurationSeconds As Double
        Get
            Return (EndTime - StartTime).TotalSeconds
        End Get
    End Property
End Class
