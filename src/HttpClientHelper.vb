' Fetches a URL as a stream through one shared HttpClient and retries failed requests with a
' growing delay set by a RetryPolicy. The default policy allows three attempts, starting with a
' one-second wait.
Imports System.IO
Imports System.Net.Http
Imports System.Threading.Tasks

Public Class HttpClientHelper
    ' HttpClient should be a singleton to avoid socket exhaustion
    Private Shared ReadOnly httpClient As HttpClient = New HttpClient()
    Private Shared ReadOnly defaultRetryPolicy As New RetryPolicy With {
        .MaxRetries = 3,
        .InitialDelayMs = 1000,
        .BackoffFactor = 2.0
    }

    Shared Sub New()
        ' Set default headers, timeout, etc. if needed
        httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("ZaldeLin-UAV/1.0")
    End Sub

    Public Shared Async Function GetStreamWithRetryAsync(url As String) As Task(Of Stream)
        Return Await GetStreamWithRetryAsync(url, defaultRetryPolicy)
    End Function

    Public Shared Async Function GetStreamWithRetryAsync(url As String, retryPolicy As RetryPolicy) As Task(Of Stream)
        Dim delay = retryPolicy.InitialDelayMs

        ' MaxRetries counts all attempts, including the first.
        For currentRetry = 1 To retryPolicy.MaxRetries
            Dim shouldRetry = False
            Try
                Dim response = Await httpClient.GetAsync(url)
                If response.IsSuccessStatusCode Then
                    Return Await response.Content.ReadAsStreamAsync()
                Else
                    Dim errorMessage = $"Request to URL {url} failed with status code {response.StatusCode}"
                    Logging.Logger.Warn(errorMessage)
                    ' A non-success status is turned into HttpRequestException so it is retried
                    ' like a transport failure.
                    Throw New HttpRequestException()
                End If
            Catch ex As HttpRequestException When currentRetry < retryPolicy.MaxRetries
                Logging.Logger.Warn(ex, $"Attempt {currentRetry} failed. Will retry...")
                shouldRetry = True
            Catch ex As Exception
                Logging.Logger.[Error](ex, $"Non-retryable error on attempt {currentRetry}")
                Throw
            End Try

            If shouldRetry Then
                Await Task.Delay(delay)
                ' With the default policy the waits are 1000 ms and then 2000 ms.
                delay = CInt(delay * retryPolicy.BackoffFactor)
            End If
        Next

        ' Reached only when MaxRetries is below 1, because otherwise the loop either returns or
        ' rethrows.
        Throw New Exception($"Failed to GET {url} after {retryPolicy.MaxRetries} attempts.")
    End Function

End Class
