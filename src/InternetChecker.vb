' Checks whether the internet can be reached in three separate ways. The first is an ICMP ping to
' a public DNS address with a 3-second timeout. The second is an HTTP HEAD request to a public web
' page with a 5-second timeout. The third is the operating system's report of an available network
' interface.
Imports System.Net
Imports System.Net.NetworkInformation

Public Class InternetChecker
    Public Shared Function IsInternetAvailableByPing() As Boolean
        Try
            Using pingSender As Ping = New Ping()
                Dim reply As PingReply = pingSender.[Send]("8.8.8.8", 3000)
                Dim ok As Boolean = reply.Status = IPStatus.Success
                Return ok
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function IsInternetAvailableByWebRequest() As Boolean
        Try

            Dim request As WebRequest = WebRequest.Create("http://www.google.com")
            request.Timeout = 5000
            request.Method = "HEAD"

            Using response As WebResponse = request.GetResponse()
                ' Any response counts as success; HTTP error statuses make GetResponse throw a
                ' WebException, which lands in the Catch.
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function IsNetworkConnected() As Boolean
        Return NetworkInterface.GetIsNetworkAvailable()
    End Function

    Public Shared Function IsInternetAvailable() As Boolean
        ' The web request is tried first, and the ping runs only when it fails, so the worst case
        ' waits for both timeouts.
        Return (InternetChecker.IsInternetAvailableByWebRequest() OrElse InternetChecker.IsInternetAvailableByPing())
    End Function
End Class
