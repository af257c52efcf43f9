Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Xml.Linq
Imports ServiceInterchanger.Interchangers

''' <summary>
''' The auditService: reads SystemConfig.xml, sets the shared settings the interchangers read and
''' answers every request on the listener prefix with the interchanger whose ActionKey is the
''' request's "action" value (compared exactly, so "receivefile" and "fileexists" stay lowercase).
''' A request without an action gets the "website" page. Each request runs on its own pool thread
''' and is caught on its own, so one failure does not end the service.
''' </summary>
Public Class ServiceHost

    ''' <summary>
    ''' Shared by all hosts in the process; it records duplicate action keys, unknown actions and
    ''' per-request errors.
    ''' </summary>
    Private Shared ReadOnly moLogger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Private ReadOnly moListener As New HttpListener
    ''' <summary>
    ''' Maps each action key to an interchanger type. The ordinal comparer makes lookups
    ''' case-sensitive, so "Website" does not find "website". The map is written only in the
    ''' constructor and then read by HandleRequest on many pool threads.
    ''' </summary>
    Private ReadOnly moInterchangers As New Dictionary(Of String, Type)(StringComparer.Ordinal)
    ''' <summary>
    ''' Stays 30 unless &lt;MaxRequestDuration&gt; is present. The value is handed unchanged to
    ''' every SendResponse call.
    ''' </summary>
    Private ReadOnly mdMaxRequestDuration As Double = 30
    Private ReadOnly msServerRootPath As String
    Private moListenerThread As Thread
    ''' <summary>
    ''' Stop sets this flag before it closes the listener. The exception filter in Listen then
    ''' treats the resulting GetContext failure as shutdown and the loop ends.
    ''' </summary>
    Private mbStopping As Boolean

    Public ReadOnly Property Prefix As String

    ''' <summary>
    ''' Reads the settings from psConfigFile; relative folders are taken from the file's folder and
    ''' made when they are missing.
    ''' </summary>
    Public Sub New(psConfigFile As String)
        ' XDocument.Load throws on a missing or malformed file. That happens before any shared
        ' Interchanger setting is changed.
        Dim loConfig As XElement = XDocument.Load(psConfigFile).Root
        ' Relative folder entries are resolved against this folder. Path.Combine returns a rooted
        ' second path unchanged, so absolute entries stay as written.
        Dim lsConfigFolder As String = Path.GetDirectoryName(Path.GetFullPath(psConfigFile))

        ' Ab Server-Version 1.1.7490 steht der Prefix in <ServerListenerPrefix>, davor im ersten <Listener>.
        Prefix = loConfig.Elements("ServerListenerPrefix").Select(Function(e) e.Value).FirstOrDefault
        ' The fallback also applies when <ServerListenerPrefix> exists but is blank or whitespace.
        If String.IsNullOrWhiteSpace(Prefix) Then Prefix = loConfig.Elements("Listeners").Elements("Listener").Select(Function(e) e.Value).FirstOrDefault
        If String.IsNullOrWhiteSpace(Prefix) Then
            Throw New Exception(String.Format("Die Datei '{0}' enthält kein Tag '<ServerListenerPrefix>' bzw. '<Listener>'.", psConfigFile))
        End If

        ' <ConnectionString> is required: Element returns Nothing when it is absent, and reading
        ' .Value then throws NullReferenceException.
        Interchanger.MSSQLConnectionString = loConfig.Element("ConnectionString").Value
        ' Val reads only the leading number with a dot as decimal separator. For example, "45s"
        ' gives 45 and "abc" gives 0, so unreadable text silently becomes 0 rather than an error.
        If loConfig.Element("MaxRequestDuration") IsNot Nothing Then mdMaxRequestDuration = CDbl(Val(loConfig.Element("MaxRequestDuration").Value))
        If loConfig.Element("PerformanceFactor") IsNot Nothing Then Interchanger.PerformanceFactor = CDbl(Val(loConfig.Element("PerformanceFactor").Value))
        ' Unlike Val above, CInt and CBool throw on text they cannot convert, so a bad value stops
        ' construction.
        If loConfig.Element("MaxClSrvTimeDiff") IsNot Nothing Then ASCommon.ConfigSettings.MaxClSrvTimeDiff = CInt(loConfig.Element("MaxClSrvTimeDiff").Value)
        If loConfig.Element("ActivateMethodTrace") IsNot Nothing Then ASCommon.ConfigSettings.ActivateMethodTrace = CBool(loConfig.Element("ActivateMethodTrace").Value)

        Dim loFolders As XElement = loConfig.Element("Folders")
        ' Fails with NullReferenceException when <Folders> or the named child is missing.
        ' CreateDirectory does nothing for an existing folder and makes any missing parent
        ' folders.
        Dim GetFolder = Function(psName As String) As String
                            Dim lsFolder As String = Path.Combine(lsConfigFolder, loFolders.Element(psName).Value)
                            Directory.CreateDirectory(lsFolder)
                            Return lsFolder
                        End Function
        ' These are Shared members of Interchanger, so they hold for every interchanger in the
        ' process. A second ServiceHost would overwrite them.
        Interchanger.ResourcesFolder = GetFolder("ResourcesFolder")
        Interchanger.OfficeTemplatesFolder = GetFolder("OfficeTemplatesFolder")
        Interchanger.ArchivesFolder = GetFolder("ArchivesFolder")
        Interchanger.TemplatesFolder = GetFolder("TemplatesFolder")
        Interchanger.DatasetsFolder = GetFolder("DatasetsFolder")
        Interchanger.TempFolder = GetFolder("TempFolder")
        Interchanger.AssessmentsFolder = GetFolder("AssessmentsFolder")
        Interchanger.BackupsFolder = GetFolder("BackupsFolder")
        ' Kept on the host rather than shared; HandleRequest copies it into each new interchanger.
        msServerRootPath = GetFolder("ServerRootPath")

        ' Registers only concrete, non-generic subclasses that have a parameterless constructor.
        ' One throwaway instance of each is created just to read its ActionKey.
        For Each loType As Type In GetType(Interchanger).Assembly.GetTypes()
            If loType.IsSubclassOf(GetType(Interchanger)) AndAlso Not loType.IsAbstract AndAlso Not loType.ContainsGenericParameters AndAlso
               loType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                Dim lsActionKey As String = CType(Activator.CreateInstance(loType), Interchanger).ActionKey
                ' The first type registered for a key wins and the later ones are only logged.
                ' Which one is first depends on the order GetTypes returns, and that order is not
                ' defined.
                If moInterchangers.ContainsKey(lsActionKey) Then
                    moLogger.Warn("Action '{0}' of {1} is already answered by {2}", lsActionKey, loType.FullName, moInterchangers(lsActionKey).FullName)
                Else
                    moInterchangers.Add(lsActionKey, loType)
                End If
            End If
        Next

        ' HttpListener rejects a prefix that does not end in "/", so a malformed prefix throws
        ' here rather than in Start.
        moListener.Prefixes.Add(Prefix)
    End Sub

    ''' <summary>
    ''' The listener must be started before the thread runs, or GetContext fails at once. As a
    ''' background thread, the listener does not keep the process alive.
    ''' </summary>
    Public Sub Start()
        moListener.Start()
        moListenerThread = New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "auditService listener"}
        moListenerThread.Start()
        moLogger.Info("auditService listens on {0} ({1} actions)", Prefix, moInterchangers.Count)
    End Sub

    ''' <summary>
    ''' Closing the listener makes the blocking GetContext throw. Requests already handed to pool
    ''' threads are not waited for.
    ''' </summary>
    Public Sub [Stop]()
        mbStopping = True
        moListener.Close()
        moLogger.Info("auditService stopped")
    End Sub

    Private Sub Listen()
        While Not mbStopping
            Try
                ' Blocks until a request arrives. The context is passed to a pool thread so this
                ' loop returns to accepting at once. loContext is declared inside the loop, so
                ' each lambda captures its own request.
                Dim loContext As HttpListenerContext = moListener.GetContext()
                ThreadPool.QueueUserWorkItem(Sub() HandleRequest(loContext))
            Catch ex As Exception When mbStopping
                ' closed by Stop
            Catch ex As Exception
                moLogger.Error(ex, "Listen: {0}", ex.Message)
            End Try
        End While
    End Sub

    Private Sub HandleRequest(poContext As HttpListenerContext)
        ' The query is decoded as UTF-8. A repeated parameter is joined by commas, so
        ' "?action=a&action=b" gives "a,b", which matches no key.
        Dim lsAction As String = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, Text.Encoding.UTF8)("action")
        ' Both a missing parameter (Nothing) and an empty one fall back to the website page.
        If String.IsNullOrEmpty(lsAction) Then lsAction = "website"
        Try
            Dim loType As Type = Nothing
            If moInterchangers.TryGetValue(lsAction, loType) Then
                ' A new instance is made per request, so instance state is never shared between
                ' requests; only the Shared settings are.
                Dim loInterchanger As Interchanger = CType(Activator.CreateInstance(loType), Interchanger)
                ' GetProperty returns Nothing when the type has no ServerRootPath property, and
                ' the ?. then skips the assignment.
                loType.GetProperty("ServerRootPath")?.SetValue(loInterchanger, msServerRootPath)
                loInterchanger.SendResponse(poContext, mdMaxRequestDuration)
            Else
                moLogger.Warn("HandleRequest: unknown action '{0}'", lsAction)
                With poContext.Response
                    .StatusCode = HttpStatusCode.NotFound
                    ' HtmlEncode keeps the client-supplied action from putting markup into the
                    ' status line. For example, "<x>" becomes "&lt;x&gt;".
                    .StatusDescription = WebUtility.HtmlEncode(String.Format("ERR_Unbekannte Aktion '{0}'", lsAction))
                    ' Closes the response with an empty body and drops the connection.
                    .KeepAlive = False
                    .Close()
                End With
            End If
        Catch ex As ObjectDisposedException
            ' Under Mono, OutputStream.Dispose() closes the whole response once the reply is sent,
            ' so the interchangers' later settings of an already sent reply fail here.
            moLogger.Debug("HandleRequest '{0}': reply sent, response closed ({1})", lsAction, ex.Message)
        Catch ex As Exception
            ' After logging, a 500 is attempted. The inner Try swallows its own failure because
            ' the response may already be sent or closed.
            moLogger.Error(ex, "HandleRequest '{0}': {1}", lsAction, ex.Message)
            Try
                poContext.Response.StatusCode = HttpStatusCode.InternalServerError
                poContext.Response.Close()
            Catch
            End Try
        End Try
    End Sub

End Class
