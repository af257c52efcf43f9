' Provides the common base for handlers that exchange data between a client and a service over
' HTTP. On the client side, the shared settings stored by InitInterchangers feed GetURI and
' GetNewWebClient, which build the request address from the client type, client version, user, a
' timestamp and the interchanger version. On the service side, ThrowExceptionOnInvalidBaseChecks
' parses those same query parameters back, rejects missing or invalid values, compares major.minor
' versions, checks clock skew and asks a database stored procedure whether the service is busy.
' Subclasses supply the action key, the content types, the duration and load estimates and the
' response handling. They share static folder paths and one database connection string.
Imports auditDAO.Records
Imports System.Security.Principal
Imports System.Net
Imports auditDAO.Queries
Imports ServiceInterchanger.Interchangers.Common
Imports auditDAL.Handlers
Imports Npgsql

''' <summary>
''' Abstract class as template for all Interchangers.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Interchanger

#Region "Members"
    ''' <summary>
    ''' File name suffixes and extensions that subclasses combine with IDs when they build file
    ''' names. They are instance fields, so a subclass may change them per handler.
    ''' </summary>
    Protected msAssessmentWCFileExtension As String = ".awc"
    Protected msHistoryZipFilePostfix As String = "_Historie.zip"
    Protected msHistoryWCFileExtension As String = ".awh"
    Protected msHistoryLogFileName As String = "Historie.log"
    Protected msArchivedValuesZipFilePostfix As String = "_Archiviert.zip"

    Private _MaxSecTimeDiff As Integer = ASCommon.ConfigSettings.MaxClSrvTimeDiff

#Region "Error Messages"
    Protected msErrMSG_ParameterMissing As String = "ERR_Parameter '{0}' fehlt beim Aufruf des Interchangers."
    Protected msErrMSG_InvalidParameter As String = "ERR_Parameter '{0}' enthält einen ungültigen Wert."
    Protected msErrMSG_IncompatibleIChanger As String = "ERR_Inkompatible Interchanger-Versionen: auditClient [V.{0}] - dorvitec auditService [V.{1}]"

    Protected msInfMSG_ServiceIsBusy As String = "INF_Der dorvitec auditService ist ausgelastet - Bitte versuchen Sie es zu einem späteren Zeitpunkt erneut."
    ' 0=Clientzeit, 1=Zeilenumbruch, 2=Serverzeit, 3-5=Zeilenumbrüche
    Protected msInfMsg_ClSrvTimeDiff As String = "INF_Die Systemzeit des Clients ('{0}') {1}und die des Servers ('{2}'){3}unterscheiden sich um mehr als 30 Sekunden.{4}Bitte kontaktieren Sie Ihren Systemadministrator{5}um die Systemzeiten syncronisieren zu lassen."
#End Region

    ''' <summary>
    ''' Divisor applied to RequestDuration before the busy check sends it to the database. A factor
    ''' of 2 turns an estimate of 10 into 5, so a larger factor makes requests look cheaper to the
    ''' busy check.
    ''' </summary>
    Public Shared PerformanceFactor As Double = 1

#End Region

#Region "Properties"
    ''' <summary>
    ''' Passed to every ExtendedWebClient created by GetNewWebClient. InitInterchangers only accepts
    ''' values above zero.
    ''' </summary>
    Public Shared Property RequestTimeout As Integer = 90

    Private Shared _WinUser As String
    ''' <summary>
    ''' Falls back to the account running the process when no non-blank user has been stored. That
    ''' fallback value is worked out again on every read and is not cached.
    ''' </summary>
    Public Shared Property WinUser As String
        Get
            If Not String.IsNullOrWhiteSpace(_WinUser) Then Return _WinUser
            Return GetCurrentWinUser()
        End Get
        Set(ByVal value As String)
            _WinUser = value
        End Set
    End Property

    Private Shared Property _ClientType As ClientTypes = ClientTypes.None
    Public Shared Property ClientType As ClientTypes
        Get
            Return _ClientType
        End Get
        Set(ByVal value As ClientTypes)
            _ClientType = value
        End Set
    End Property

    Private Shared _Prefix As String
    Public Shared Property Prefix As String
        Get
            Return _Prefix
        End Get
        Set(ByVal value As String)
            _Prefix = value
        End Set
    End Property

    Private Shared _ClientVersion As String
    Public Shared Property ClientVersion As String
        Get
            Return _ClientVersion
        End Get
        Set(ByVal value As String)
            _ClientVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Service directories returned by GetServerTargetPath. Nothing in this class assigns them, so
    ''' they must be set before that lookup is used, or it returns Nothing.
    ''' </summary>
    Public Shared ResourcesFolder As String
    Public Shared OfficeTemplatesFolder As String
    Public Shared ArchivesFolder As String
    Public Shared TemplatesFolder As String
    Public Shared DatasetsFolder As String
    Public Shared TempFolder As String
    Public Shared AssessmentsFolder As String
    Public Shared BackupsFolder As String

    ''' <summary>
    ''' Used both for the data handler queries and for the direct Npgsql connections in the busy
    ''' check and the queue deletion, so it must be valid for the database the Npgsql provider
    ''' connects to.
    ''' </summary>
    Public Shared MSSQLConnectionString As String

#Region "Abstract Properties"
    ''' <summary>
    ''' The action key and the request and response content types become the action, req and resp
    ''' query parameters in GetURI.
    ''' </summary>
    Public MustOverride ReadOnly Property ActionKey As String
    Public MustOverride ReadOnly Property RequestMethodType As Common.InterchangeRequestMethodType
    Public MustOverride ReadOnly Property RequestContentType As Common.InterchangeRequestContentType
    Public MustOverride ReadOnly Property ResponseContentType As Common.InterchangeResponseContentType
#End Region

    ''' <summary>
    ''' Passed with RequestTimeout into every ExtendedWebClient that GetNewWebClient creates. The
    ''' default of 2 applies per instance.
    ''' </summary>
    Private _ClientConnectionLimit As Integer = 2
    Public Property ClientConnectionLimit As Integer
        Get
            Return _ClientConnectionLimit
        End Get
        Set(value As Integer)
            _ClientConnectionLimit = value
        End Set
    End Property

#Region "Abstract Methods"
    ''' <summary>
    ''' SendResponse gets the maximum request duration that the busy check also receives.
    ''' RequestDuration and RequestLoad feed the stored procedure. CanThrowBusyInfo decides whether
    ''' the busy check runs at all for this handler.
    ''' </summary>
    Public MustOverride Sub SendResponse(ByVal poContext As HttpListenerContext, ByVal pdMaxRequestDuration As Double)
    Public MustOverride Function RequestDuration() As Double
    Public MustOverride Function RequestLoad() As Double
    Public MustOverride Function CanThrowBusyInfo() As Boolean
    Protected MustOverride ReadOnly Property moLogger As NLog.Logger
#End Region
#End Region

#Region "Constructors"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Subclasses that work with locks must override this. The base version always throws, so
    ''' calling it without an override fails at run time.
    ''' </summary>
    Protected Overridable Function GetLockChain() As ICLockChain
        Throw New Exception("Call GetLockChain overload method!")
    End Function

    Protected Function EncodeHTML(psPlainString As String) As String
        ' CrLf is replaced first so that a Windows line break yields one marker instead of two.
        ' Lone Cr and Lf are replaced after that, and the whole result is then HTML-encoded.
        Return WebUtility.HtmlEncode(psPlainString.Replace(ControlChars.CrLf, "<br>").Replace(ControlChars.Cr, "<br>").Replace(ControlChars.Lf, "<br>"))
    End Function

    Protected ReadOnly Property InterchangerDllVersion As String
        Get
            Dim loString As String
            loString = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Substring(0, InStrRev(Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString, ".") - 1)
            Return loString.Substring(0, InStrRev(loString, ".") - 1)
        End Get
    End Property

    Protected ReadOnly Property InterchangerDllVersionComplete As String
        Get
            Dim loString As String
            loString = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString.Substring(0, InStrRev(Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString, ".") - 1)
            Return loString
        End Get
    End Property

    Private Shared Function GetCurrentWinUser() As String
        Dim WindowsIdentityName As String = ""
        Dim loCurrent As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim loPrincipal As WindowsPrincipal = New WindowsPrincipal(loCurrent)
        Dim loIdentifier As String = loPrincipal.Identity.Name

        ' Keeps what follows the first backslash and upper-cases it, so DOMAIN\name becomes NAME.
        ' With no backslash, IndexOf returns -1, the substring starts at 0, and the whole name is
        ' upper-cased.
        WindowsIdentityName = loIdentifier.Substring(loIdentifier.IndexOf("\") + 1).ToUpper
        Return WindowsIdentityName
    End Function

    Public ReadOnly Property MaxClSrvTimeDiff() As Integer
        Get
            ' Read from configuration on every access. A value of -1 turns off the clock check in
            ' ClSrvTimeDiffIsValid.
            Return ASCommon.ConfigSettings.MaxClSrvTimeDiff
        End Get
    End Property

    ''' <summary>
    ''' Gets the list of the excisting processes.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function SelectReuestqueue() As List(Of RequestQueueRecord)
        ' Reads the request queue records inside a transaction, passing no query object. A failure
        ' rolls the transaction back and rethrows, so callers never receive a partial list.
        ASCommon.Logging.TraceEnterMethods(Me, "")
        Dim values As List(Of RequestQueueRecord)

        Dim moRDH As MSSQLDataHandler(Of RequestQueueRecord)
        moRDH = New MSSQLDataHandler(Of RequestQueueRecord)(MSSQLConnectionString)

        moRDH.BeginTransaction()
        Try
            values = moRDH.SelectObjects(Nothing)
            moRDH.CommitTransaction()
        Catch ex As Exception
            moRDH.RollbackTransaction()
            Throw
        Finally
            moRDH = Nothing
        End Try

        ASCommon.Logging.TraceLeaveMethods(Me, "")
        Return values
    End Function

    ''' <summary>
    ''' Creates the filename for the archive part.
    ''' </summary>
    ''' <param name="poArchivID"></param>
    ''' <param name="psArchiveFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetArchivFilename(poArchivID As Guid, psArchiveFilename As String, pbIsSystemFile As Boolean) As String
        Dim lsFilename As String
        If pbIsSystemFile Then
            ' Builds a relative path with backslash separators under the archive ID. A system file
            ' goes to {id}\system\{name} and any other file goes to {id}\customer\{name}.
            lsFilename = poArchivID.ToString() + "\system\" + psArchiveFilename
        Else
            lsFilename = poArchivID.ToString() + "\customer\" + psArchiveFilename
        End If
        Return lsFilename
    End Function

    ''' <summary>
    ''' Creates the filename for the dataset part.
    ''' </summary>
    ''' <param name="poDatasetID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetDatasetFilename(poDatasetID As Guid, psExtension As String) As String
        ' The extension is appended as given, so it must include its leading dot, for example
        ' ".awc".
        Return poDatasetID.ToString() + psExtension
    End Function

    ''' <summary>
    ''' Creates the filename for the assessment part.
    ''' </summary>
    ''' <param name="psAssessmentID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetAssessmentFilename(psAssessmentID As Guid) As String
        Return psAssessmentID.ToString() + ".aec"
    End Function

    ''' <summary>
    ''' Creates the filename for the template part.
    ''' </summary>
    ''' <param name="psTemplateID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetTemplateFilename(psTemplateID As Guid) As String
        Return psTemplateID.ToString() + ".aet"
    End Function

    ''' <summary>
    ''' Ermittelt anhand der TargetPathEnum die zugehörige Service-Verzeichnis-Info.
    ''' </summary>
    ''' <param name="peTarget"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetServerTargetPath(ByVal peTarget As TargetFolders) As String

        Dim lsTargetPath As String
        ' Maps each enum member to its shared folder field. A member without a case here throws,
        ' so a new TargetFolders member needs a matching case.
        Select Case peTarget
            Case TargetFolders.TemplatesFolder
                lsTargetPath = TemplatesFolder
            Case TargetFolders.ResourcesFolder
                lsTargetPath = ResourcesFolder
            Case TargetFolders.OfficeTemplatesFolder
                lsTargetPath = OfficeTemplatesFolder
            Case TargetFolders.ArchivesFolder
                lsTargetPath = ArchivesFolder
            Case TargetFolders.DatasetsFolder
                lsTargetPath = DatasetsFolder
            Case TargetFolders.TempFolder
                lsTargetPath = TempFolder
            Case TargetFolders.AssessmentsFolder
                lsTargetPath = AssessmentsFolder
            Case TargetFolders.BackupsFolder
                lsTargetPath = BackupsFolder
            Case Else
                Throw New Exception("TargetFolder nicht implementiert!")
        End Select

        Return lsTargetPath

    End Function

    Protected Sub ThrowExceptionOnMissingLocks(poLockChain As ICLockChain)
        ' Passes only if every lock in the chain is held by its owner. An empty chain passes,
        ' because TargetsLockedByOwner returns True when there is nothing to check.
        moLogger.Debug(Me.GetType().Name + ": Check locks")
        If Not poLockChain.TargetsLockedByOwner(MSSQLConnectionString) Then
            Throw New Exception("Elemente wurden nicht vom Ausführenden für die Bearbeitung gesperrt.")
        End If
    End Sub

    ''' <summary>
    ''' Überprüft, ob alle notwendigen Parameter übergeben wurden
    ''' </summary>
    ''' <remarks>Wirft Exception, falls Parameter fehlen.</remarks>
    Protected Sub ThrowExceptionOnInvalidBaseChecks(poContext As HttpListenerContext, poRequestID As Guid, pdMaxRequestDuration As Double)
        ' The order matters. Presence is checked first so that later checks find values. Parsing
        ' and the version and clock checks come next. The busy check, which opens a database
        ' connection, runs last and is reached only when all the parameter checks have passed.
        ThrowExceptionOnMissingURLParameters(poContext)
        ThrowExceptionOnInvalidParameters(poContext)
        ThrowExceptionOnIncompatibleInterchangers(poContext)
        ThrowExceptionOnInvalidClSrvTimeDiff(poContext)
        ThrowExceptionWhenServiceIsBusy(poRequestID, pdMaxRequestDuration)
    End Sub

    Private Sub ThrowExceptionOnInvalidParameters(poContext As HttpListenerContext)
        Dim loParamList As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

        Dim leClientType As ClientTypes = ClientTypes.None
        Try
            ' A clienttype that cannot be converted to an integer is swallowed and leaves None, so
            ' "abc" and "0" both end in the invalid-parameter exception below.
            leClientType = CInt(Web.HttpUtility.UrlDecode(loParamList.Item("clienttype")))
        Catch loEx As Exception
        End Try

        If leClientType = ClientTypes.None Then
            Throw New Exception(String.Format(msErrMSG_InvalidParameter, "clienttype"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("winuser")).Trim = "" Then
            Throw New Exception(String.Format(msErrMSG_InvalidParameter, "winuser"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("clientversion")).Trim = "" Then
            Throw New Exception(String.Format(msErrMSG_InvalidParameter, "clientversion"))
        End If
    End Sub

    Private Sub ThrowExceptionOnMissingURLParameters(poContext As HttpListenerContext)
        Dim loParamList As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)

        ' Each parameter is URL-decoded and compared with an empty string. The first missing one
        ' is reported, and the rest are not examined.
        If Web.HttpUtility.UrlDecode(loParamList.Item("icversion")) = "" Then
            Throw New Exception(String.Format(msErrMSG_ParameterMissing, "icversion"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("clientdatetime")) = "" Then
            Throw New Exception(String.Format(msErrMSG_ParameterMissing, "clientdatetime"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("clienttype")) = "" Then
            Throw New Exception(String.Format(msErrMSG_ParameterMissing, "clienttype"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("winuser")) = "" Then
            Throw New Exception(String.Format(msErrMSG_ParameterMissing, "winuser"))
        ElseIf Web.HttpUtility.UrlDecode(loParamList.Item("clientversion")) = "" Then
            Throw New Exception(String.Format(msErrMSG_ParameterMissing, "clientversion"))
        End If
    End Sub

    Private Sub ThrowExceptionOnIncompatibleInterchangers(poContext As HttpListenerContext)
        Dim loParamList As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
        Dim lsRemoteDLLVersion As String = Web.HttpUtility.UrlDecode(loParamList("icversion"))
        If Not GetIChangerCompatibility(lsRemoteDLLVersion) Then
            ' The message shows the client's version first and the service's major.minor version
            ' second.
            Throw New Exception(String.Format(msErrMSG_IncompatibleIChanger, lsRemoteDLLVersion, InterchangerDllVersion))
        End If
    End Sub

    Private Sub ThrowExceptionOnInvalidClSrvTimeDiff(poContext As HttpListenerContext)
        Dim loParamList As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query, System.Text.Encoding.UTF8)
        ' The format must match exactly the one GetURI uses for clientdatetime. Any other format
        ' makes ParseExact throw a FormatException before the skew is checked.
        Dim ldClientDateTime As DateTime = DateTime.ParseExact(loParamList("clientdatetime"), "dd.MM.yyyy HH:mm:ss", Nothing)
        If Not ClSrvTimeDiffIsValid(ldClientDateTime) Then
            ' Both timestamps are shown as a short date and a long time joined by a hyphen. The
            ' line breaks fill the placeholders described next to the message.
            Throw New Exception(String.Format(msInfMsg_ClSrvTimeDiff, ldClientDateTime.ToShortDateString & "-" & ldClientDateTime.ToLongTimeString, vbCrLf, DateTime.Now.ToShortDateString & "-" & DateTime.Now.ToLongTimeString, vbCrLf, vbCrLf & vbCrLf, vbCrLf))
        End If
    End Sub

    Private Sub ThrowExceptionWhenServiceIsBusy(poRequestID As System.Guid, pdMaxRequestDuration As Double)
        ' Short-circuits, so handlers whose CanThrowBusyInfo returns False never contact the
        ' database here.
        If CanThrowBusyInfo() AndAlso BusyOnInsertIntoRequestQueue(poRequestID, pdMaxRequestDuration) Then
            Throw New Exception(msInfMSG_ServiceIsBusy)
        End If
    End Sub

    ''' <summary>
    ''' Überprüft, ob RemoteDllVersion mit LocalDllVersion kompatibel ist (gleich)
    ''' </summary>
    ''' <param name="psRemoteDLLVersion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetIChangerCompatibility(ByVal psRemoteDLLVersion As String) As Boolean
        Return InterchangerDllVersion = psRemoteDLLVersion
    End Function

    ''' <summary>
    ''' Überprüft, ob die Zeitdifferenz zwischen Client und Server akzeptabel ist
    ''' </summary>
    ''' <param name="poClientDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ClSrvTimeDiffIsValid(poClientDateTime As Date) As Boolean
        If MaxClSrvTimeDiff = -1 Then Return True
        ' Takes the absolute difference in whole seconds, so a client clock that is ahead and one
        ' that is behind are treated alike. For example, with a limit of 30, a client 45 seconds
        ' behind gives 45, and the check fails.
        Return Math.Abs(DateDiff(DateInterval.Second, DateTime.Now, poClientDateTime)) <= MaxClSrvTimeDiff
    End Function

    Private Function BusyOnInsertIntoRequestQueue(poRequestID As Guid, pdMaxRequestDuration As Double) As Boolean

        Dim lbReturnValue As Boolean
        ' Opens its own connection for each call and calls the stored procedure spServiceIsBusy.
        Using loSQLConnection As NpgsqlConnection = New NpgsqlConnection(MSSQLConnectionString)
            loSQLConnection.Open()
            Using loSQLCommand As NpgsqlCommand = New NpgsqlCommand With {.Connection = loSQLConnection}
                loSQLCommand.CommandText = "spServiceIsBusy"
                loSQLCommand.CommandType = CommandType.StoredProcedure

                With loSQLCommand
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@poRequestId", .Direction = ParameterDirection.Input, .DbType = DbType.Guid})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@psRequestType", .Direction = ParameterDirection.Input, .DbType = DbType.String})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pfRequestDuration", .Direction = ParameterDirection.Input, .DbType = DbType.Double})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pfRequestLoad", .Direction = ParameterDirection.Input, .DbType = DbType.Double})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pfMaxRequestDuration", .Direction = ParameterDirection.Input, .DbType = DbType.Double})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pfDurationBeforeBusy", .Direction = ParameterDirection.Input, .DbType = DbType.Double})
                    .Parameters.Add(New NpgsqlParameter With {.ParameterName = "@pbReturnValue", .Direction = ParameterDirection.Output, .DbType = DbType.Boolean})

                    .Parameters("@poRequestId").Value = poRequestID
                    ' The full type name of the concrete subclass identifies the request kind to
                    ' the procedure.
                    .Parameters("@psRequestType").Value = Me.GetType.ToString
                    ' The estimate is scaled by the shared PerformanceFactor, while the load is
                    ' sent unscaled.
                    .Parameters("@pfRequestDuration").Value = RequestDuration() / PerformanceFactor
                    .Parameters("@pfRequestLoad").Value = RequestLoad()
                    .Parameters("@pfMaxRequestDuration").Value = pdMaxRequestDuration
                    ' Always four times the maximum duration. For example, 60 becomes 240.
                    .Parameters("@pfDurationBeforeBusy").Value = pdMaxRequestDuration * 4

                    .ExecuteNonQuery()
                    ' The function's result, which Npgsql hands out as an output value. True means the
                    ' service is busy and the request is refused.
                    lbReturnValue = CBool(.Parameters("@pbReturnValue").Value)
                End With
            End Using
        End Using

        Return lbReturnValue

    End Function

    ''' <summary>
    ''' Removes the row whose id equals the given request ID, using a parameterised command on a
    ''' fresh connection. The catch block only rethrows, so errors reach the caller unchanged.
    ''' </summary>
    Protected Sub DeleteFromRequestQueue(poRequestId As Guid)
        Try
            Using loSQLConnection As NpgsqlConnection = New NpgsqlConnection(MSSQLConnectionString)
                Using loSQLCommand As NpgsqlCommand = New NpgsqlCommand With {.Connection = loSQLConnection, .CommandType = CommandType.Text}
                    loSQLConnection.Open()
                    loSQLCommand.CommandText = "delete FROM requestqueue where id  = @poRequestId"
                    loSQLCommand.Parameters.Add(New NpgsqlParameter With {.ParameterName = "@poRequestId", .Direction = ParameterDirection.Input, .DbType = DbType.Guid, .Value = poRequestId})
                    loSQLCommand.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

#Region "Shared Methods"

    ''' <summary>
    ''' Initialisiert die gemeinsamen Einstellungen aller Interchanger.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub InitInterchangers(ByVal peClientType As ClientTypes, ByVal psClientVersion As String, ByVal psListenerPrefix As String, ByVal piRequestTimeout As Integer, ByVal psWinUser As String)

        ' Each value is checked and stored in turn. If a later value fails its check, the values
        ' already stored stay in place.
        If peClientType = ClientTypes.None Then Throw New Exception("ERR_ClientType muss gesetzt werden.")
        _ClientType = peClientType

        If psListenerPrefix.Trim = "" Then Throw New Exception("ERR_ListenerPrefix muss gesetzt werden.")
        _Prefix = psListenerPrefix

        If psWinUser.Trim = "" Then Throw New Exception("ERR_WinUser muss gesetzt werden.")
        _WinUser = psWinUser

        If psClientVersion.Trim = "" Then Throw New Exception("ERR_ClientVersion muss gesetzt werden.")
        _ClientVersion = psClientVersion

        If piRequestTimeout <= 0 Then Throw New Exception("ERR_RequestTimeout muss >0 gesetzt werden.")
        RequestTimeout = piRequestTimeout

    End Sub

#End Region

    Protected Function GetNewWebClient() As ExtendedWebClient
        ' Each call returns a new client with this instance's connection limit and the shared
        ' timeout.
        Return New ExtendedWebClient(ClientConnectionLimit, RequestTimeout)
    End Function

    Protected Function GetURI() As Uri

        ' Builds the query string that ThrowExceptionOnInvalidBaseChecks expects. Concatenating
        ' the ClientTypes enum with & inserts its number, which the service reads with CInt. The
        ' content types use their member names. clientdatetime uses the dd.MM.yyyy HH:mm:ss format
        ' that the service parses. The free-text values are URL-encoded as UTF-8.
        Return New Uri(Prefix &
                      "?req=" & RequestContentType.ToString &
                      "&resp=" & ResponseContentType.ToString &
                      "&action=" & ActionKey &
                      "&clienttype=" & ClientType &
                      "&clientversion=" & Web.HttpUtility.UrlEncode(ClientVersion, System.Text.Encoding.UTF8) &
                      "&clientdatetime=" & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") &
                      "&winuser=" & Web.HttpUtility.UrlEncode(WinUser, System.Text.Encoding.UTF8) &
                      "&icversion=" & Web.HttpUtility.UrlEncode(InterchangerDllVersion, System.Text.Encoding.UTF8))

    End Function

#End Region

#Region "Enumerations"
    Public Enum TargetFolders
        TemplatesFolder
        ResourcesFolder
        OfficeTemplatesFolder
        ArchivesFolder
        DatasetsFolder
        TempFolder
        AssessmentsFolder
        BackupsFolder
    End Enum

    Public Enum ClientTypes
        ''' <summary>
        ''' None is the unset value. InitInterchangers and the service parameter check both reject
        ''' it.
        ''' </summary>
        None
        AM
        AE
        FileServer
        WebServiceTest
        InterchangerTestingClient
    End Enum
#End Region

End Class
