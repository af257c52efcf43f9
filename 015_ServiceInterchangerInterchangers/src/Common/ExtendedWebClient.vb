Imports System
Imports System.Net

Namespace Common
    ''' <summary>
    ''' Subclasses WebClient so that every request it creates gets the configured connection limit,
    ''' timeout and keep-alive. It also keeps the status of the last successful response, which can
    ''' be read after a call.
    ''' </summary>
    Public Class ExtendedWebClient
        Inherits WebClient

        ''' <summary>
        ''' Holds the request most recently built by GetWebRequest and is overwritten on each new
        ''' request.
        ''' </summary>
        Public moRequest As HttpWebRequest
        Private miConnectionLimit As Integer = 2
        Private miTimeout As Integer = 90 * 1000
        Private _Response As WebResponse = Nothing
        Private _ResponseStatusCode As HttpStatusCode
        Private _ResponseStatusDescription As String

        ''' <summary>
        ''' piTimeout is in seconds and replaces the 90-second default only when it is positive. For
        ''' example, 30 gives 30000 ms, while 0 or -5 keep 90000 ms. piConnectionLimit is taken as
        ''' given, with no check.
        ''' </summary>
        Public Sub New(piConnectionLimit As Integer, piTimeout As Integer)
            miConnectionLimit = piConnectionLimit

            If piTimeout > 0 Then
                miTimeout = piTimeout * 1000
            End If
        End Sub

        Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
            ' Because of DirectCast, an address that does not produce an HttpWebRequest, such as a
            ' file URI, fails here with InvalidCastException.
            moRequest = DirectCast(MyBase.GetWebRequest(address), HttpWebRequest)
            ' A ServicePoint is shared per host, so this limit also applies to other requests from
            ' the process to the same host.
            moRequest.ServicePoint.ConnectionLimit = miConnectionLimit
            moRequest.Timeout = miTimeout
            moRequest.KeepAlive = True

            Return moRequest
        End Function

        ''' <summary>
        ''' Used for asynchronous calls. The base method throws WebException for 4xx and 5xx
        ''' statuses before the fields below are set. So the three properties describe the last
        ''' successful response only.
        ''' </summary>
        Protected Overrides Function GetWebResponse(ByVal Req As WebRequest, ByVal ar As IAsyncResult) As WebResponse
            Dim vResponse As HttpWebResponse = MyBase.GetWebResponse(Req, ar)
            _ResponseStatusCode = vResponse.StatusCode
            _ResponseStatusDescription = vResponse.StatusDescription
            _Response = vResponse
            Return vResponse
        End Function

        ''' <summary>
        ''' Same capture as the asynchronous overload, for synchronous calls such as DownloadFile
        ''' and DownloadString.
        ''' </summary>
        Protected Overrides Function GetWebResponse(ByVal Req As WebRequest) As WebResponse
            Dim vResponse As HttpWebResponse = MyBase.GetWebResponse(Req)
            _ResponseStatusCode = vResponse.StatusCode
            _ResponseStatusDescription = vResponse.StatusDescription
            _Response = vResponse
            Return vResponse
        End Function

        ''' <summary>
        ''' Nothing until the first successful response has been received.
        ''' </summary>
        Public ReadOnly Property Response() As WebResponse
            Get
                Return _Response
            End Get
        End Property

        Public ReadOnly Property ResponseStatusCode() As HttpStatusCode
            Get
                Return _ResponseStatusCode
            End Get
        End Property

        Public ReadOnly Property ResponseStatusDescription() As String
            Get
                Return _ResponseStatusDescription
            End Get
        End Property

    End Class

End Namespace
