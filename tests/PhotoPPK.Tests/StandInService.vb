' Finds a free loopback port, starts StandIn.exe under mono with the data folder and that port,
' and waits for its first line of output before going on. All service settings in
' My.MySettings.Default are then set to that address. Dispose kills the process and deletes the
' folder.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' Starts the stand-in service (stubs/StandIn) on 127.0.0.1 with a fresh data folder and points the program's
' service addresses at it. Use as a class fixture: IClassFixture(Of StandInService).
Public Class StandInService
    Implements IDisposable
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly proc As Process

    Public Sub New()
        Directory.CreateDirectory(Data)
        ' Port 0 lets the system pick a free port; the listener is stopped at once so StandIn.exe
        ' can bind that port.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Url = $"http://127.0.0.1:{port}"
        proc = Process.Start(New ProcessStartInfo("mono", $"StandIn.exe ""{Data}"" {port}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        ' Blocks until the process writes its first line, which the code takes as the sign that it
        ' is ready.
        proc.StandardOutput.ReadLine()
        Dim s = My.MySettings.Default
        s.LicenceServer = Url
        s.UpdateServer = Url
        s.PortalServer = Url
        s.AllDayRtkApi = Url
        s.FourDMapperApi = Url : s.FourDMapperApp = Url : s.AutodeskApi = Url : s.FourDMapperCdn = Url & "/4dmapper/uploads"
        s.NtpServer = "127.0.0.1"
        s.GeoidUrl = Url & "/geoids/"
        s.EphemerisUrl = Url & "/brdc/{yyyy}/{ddd}/BRDC00IGS_R_{yyyy}{ddd}0000_01D_MN.rnx.gz"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proc.HasExited Then proc.Kill()
        Directory.Delete(Data, True)
    End Sub
End Class
