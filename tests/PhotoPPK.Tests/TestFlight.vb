' Runs the Python script named by the GNSS_SIM environment variable to write a flight into a new
' temporary folder, and exposes the fixed paths of its output. The default is 120 s with 8 photos.
' The constructor waits for the script to exit and throws on a non-zero code, and Dispose deletes
' the whole folder.
Imports System.IO

' A consistent test flight made by shared/gnss-sim (rover and base RINEX, nav, MRK, photos, truth) in a temporary folder.
Public Class TestFlight
    Implements IDisposable
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "flight-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Me.New("--seconds 120 --photos 8")
    End Sub

    Public Sub New(args As String)
        ' Folder and the script path are quoted; args is appended as it is, so several options fit
        ' in one string.
        Dim p = Process.Start(New ProcessStartInfo("python3", $"""{Environment.GetEnvironmentVariable("GNSS_SIM")}"" ""{Folder}"" {args}") With {.UseShellExecute = False})
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("gnss-sim failed")
    End Sub

    Public ReadOnly Property RoverObs As String
        Get
            Return Path.Combine(Folder, "100_0001", "100_0001_Rinex.obs")
        End Get
    End Property

    Public ReadOnly Property Mrk As String
        Get
            Return Path.Combine(Folder, "100_0001", "100_0001_Timestamp.MRK")
        End Get
    End Property

    Public ReadOnly Property BaseObs As String
        Get
            Return Path.Combine(Folder, "base", "base.obs")
        End Get
    End Property

    ' truth_events.csv as rows of named columns.
    Public Function Truth() As List(Of Dictionary(Of String, String))
        Dim lines = File.ReadAllLines(Path.Combine(Folder, "truth_events.csv"))
        Dim head = lines(0).Split(","c)
        ' Each data line is zipped with the header, so a short line leaves out its missing
        ' columns, and a repeated header name makes ToDictionary throw.
        Return lines.Skip(1).Select(Function(l) head.Zip(l.Split(","c), Function(k, v) New KeyValuePair(Of String, String)(k, v)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
