Imports System.Net
Imports System.Net.NetworkInformation

Module NetCheck

    ' Run sequentially with a fresh WebRequest per attempt
    Private ReadOnly Probes() As String = {
        "http://www.msftconnecttest.com/connecttest.txt", ' Windows
        "https://www.gstatic.com/generate_204",           ' Google (if not blocked)
        "https://www.cloudflare.com/cdn-cgi/trace"        ' Cloudflare (if not blocked)
    }

    Private Function ProbeAny(timeoutMs As Integer) As Boolean
        EnableTls12()
        For Each u In Probes
            If ProbeOne(u, timeoutMs) Then Return True
        Next
        Return False
    End Function

    Private Function ProbeOne(url As String, timeoutMs As Integer) As Boolean
        Try
            Dim wr = CType(WebRequest.Create(url), HttpWebRequest)
            wr.Method = "GET"
            wr.Timeout = timeoutMs
            wr.ReadWriteTimeout = timeoutMs
            ' With redirects off, a 3xx answer is returned as-is. A captive portal answers so, and
            ' it counts as offline: only a 2xx answer is under 300.
            wr.AllowAutoRedirect = False
            wr.UserAgent = "PridaTor"

            Using resp = CType(wr.GetResponse(), HttpWebResponse)
                Return CInt(resp.StatusCode) < 300
            End Using
        Catch
            Return False
        End Try
    End Function

    Friend Sub EnableTls12()
        Try
            ' Or-ing adds TLS 1.2 for the https probes without dropping protocols already enabled;
            ' this setting is process-wide.
            ServicePointManager.SecurityProtocol =
            ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Catch
        End Try
    End Sub

    Public Async Function IsOnlineAsync(Optional timeoutMs As Integer = 3000) As Task(Of Boolean)
        ' Fast fail if OS thinks there's no network
        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then Return False
        Catch
        End Try
        ' The blocking probes run off the calling thread. Each probe has its own timeout, so a
        ' failing check can take several times timeoutMs.
        Return Await Task.Run(Function() ProbeAny(timeoutMs))
    End Function

End Module
