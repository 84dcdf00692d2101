' Fetches the time from an SNTP server and sets the Windows clock. Ntp.GetNetworkTime sends one
' 48-byte request over UDP to the server named in My.Settings.NtpServer. It turns the reply's
' transmit timestamp into local time. SystemClock.SetTime takes such a local time, converts it
' back to UTC and hands it to the kernel32 SetSystemTime call. The two classes share no state, so
' a caller pairs them.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Public Class Ntp
    ' SNTP query to the NtpServer setting; returns local time.
    Public Shared Function GetNetworkTime(timeoutMs As Integer) As DateTime
        ' The same 48-byte buffer carries the request out, then is replaced by the array that
        ' Receive returns.
        Dim data(47) As Byte
        data(0) = &H1B
        Using udp As New UdpClient()
            ' With both timeouts set, a server that does not answer makes Receive throw a
            ' SocketException after timeoutMs instead of blocking forever.
            udp.Client.SendTimeout = timeoutMs
            udp.Client.ReceiveTimeout = timeoutMs
            ' Connect on UDP only fixes the default peer on port 123; no packet is exchanged until
            ' Send.
            udp.Connect(My.Settings.NtpServer, 123)
            udp.Send(data, data.Length)
            Dim remote As IPEndPoint = Nothing
            data = udp.Receive(remote)
        End Using
        ' Bytes 40 to 43 are the big-endian whole seconds of the transmit timestamp, counted from
        ' 1900.
        Dim seconds As ULong = (CULng(data(40)) << 24) Or (CULng(data(41)) << 16) Or (CULng(data(42)) << 8) Or data(43)
        Dim fraction As ULong = (CULng(data(44)) << 24) Or (CULng(data(45)) << 16) Or (CULng(data(46)) << 8) Or data(47)
        ' The low 32 bits are a binary fraction of a second: 0x80000000 gives 2147483648 × 1000 /
        ' 2^32 = 500 ms.
        Dim ms As Double = seconds * 1000.0 + fraction * 1000.0 / 4294967296.0
        ' The NTP era starts at 1900-01-01 UTC, so the sum is added to that instant before
        ' converting to local time.
        Return New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(ms).ToLocalTime()
    End Function
End Class

Public Class SystemClock
    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in the order the native SYSTEMTIME expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SYSTEMTIME
        Public wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds As UShort
    End Structure

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetSystemTime(ByRef st As SYSTEMTIME) As Boolean
    End Function

    ' False where the platform gives no way to set the clock (not Windows) or the call is refused.
    Public Shared Function SetTime(t As DateTime) As Boolean
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return False
        ' SetSystemTime takes UTC, so a local time is converted first.
        Dim u = t.ToUniversalTime()
        Dim st As New SYSTEMTIME With {.wYear = CUShort(u.Year), .wMonth = CUShort(u.Month), .wDay = CUShort(u.Day),
            .wHour = CUShort(u.Hour), .wMinute = CUShort(u.Minute), .wSecond = CUShort(u.Second), .wMilliseconds = CUShort(u.Millisecond)}
        Return SetSystemTime(st)
    End Function
End Class
