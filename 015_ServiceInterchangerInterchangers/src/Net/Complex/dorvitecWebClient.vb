' Sends a synchronous form-encoded POST of the given query string to a URI and returns the whole
' response body as text. Non-success statuses and timeouts are not caught here and surface as
' exceptions from GetResponse.
Imports System.Net
Imports System.IO
Imports System.Text

Namespace Net.Complex
    Public Class dorvitecWebClient
        Public Shared Function SendRequest(psUri As String, psQueryString As String) As String
            Dim lsResult As String = Nothing
            Dim loRequest As HttpWebRequest = CType(WebRequest.Create(psUri), HttpWebRequest)

            ' Timeout is in milliseconds, so 10,000 allows 10 seconds.
            loRequest.Timeout = 10000
            loRequest.KeepAlive = False
            ' Sends the body at once instead of waiting for a 100-Continue reply.
            loRequest.ServicePoint.Expect100Continue = False
            loRequest.Method = "POST"
            loRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.3; WOW64; rv:49.0) Gecko/20100101 Firefox/49.0"
            loRequest.ContentType = "application/x-www-form-urlencoded"

            Dim lbyPostBuffer As Byte() = Encoding.UTF8.GetBytes(psQueryString)

            ' The length counts UTF-8 bytes, not characters; "ä" adds 2.
            loRequest.ContentLength = lbyPostBuffer.Length

            ' The request stream must be closed before GetResponse is called, which the Finally
            ' below ensures.
            Dim loStream As Stream = loRequest.GetRequestStream()

            Try
                loStream.Write(lbyPostBuffer, 0, lbyPostBuffer.Length)
            Finally
                loStream.Close()
            End Try

            Dim loResponse As HttpWebResponse = CType(loRequest.GetResponse(), HttpWebResponse)

            Try
                loStream = loResponse.GetResponseStream()

                Dim loReader As New StreamReader(loStream)
                Try
                    lsResult = loReader.ReadToEnd()
                Finally
                    loReader.Dispose()
                    loReader.Close()
                    loStream.Dispose()
                    loStream.Close()
                End Try
            Finally
                loResponse.Dispose()
                loResponse.Close()
            End Try

            Return lsResult
        End Function
    End Class
End Namespace
