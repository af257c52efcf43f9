Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Linq
Imports auditDAO.Records
Imports Npgsql
Imports ServiceInterchanger.Interchangers
Imports Xunit

''' <summary>
''' Runs the auditService host on a free 127.0.0.1 port against its own database, made anew from
''' the service's schema.sql (server and role from AUDIT_DB_CONNECTION, default
''' Host=127.0.0.1;Username=audit;Password=audit), with its folders in a temp folder. The test data
''' are two users, TESTER (the client's login) and OTHER; the client side is set up as the manager
''' sets it up, through Interchanger.InitInterchangers.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public Const WinUser As String = "TESTER"
    Public ReadOnly ConnectionString As String
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "interchangers_tests_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Prefix As String
    Public ReadOnly Host As auditService.ServiceHost

    Public Sub New()
        ' The first connection goes to the postgres database because a database cannot be dropped
        ' while connected to it. Pooling is off so that connection is really closed afterwards
        ' instead of being kept in a pool.
        Dim oBuilder As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("AUDIT_DB_CONNECTION"),
                                                              "Host=127.0.0.1;Username=audit;Password=audit")) With {.Database = "postgres", .Pooling = False}
        ' Each run starts from an empty database. Both statements run in order on one connection,
        ' each as its own command.
        Execute(oBuilder.ConnectionString, "DROP DATABASE IF EXISTS interchangers_tests", "CREATE DATABASE interchangers_tests")
        oBuilder.Database = "interchangers_tests"
        ConnectionString = oBuilder.ConnectionString
        ' schema.sql is read from the test output folder and sent as a single command.
        Execute(ConnectionString, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        ' Two user rows whose Identity strings carry the logins TESTER and OTHER; the lock tests
        ' act under both logins.
        Dim oUsers As New auditDAL.Handlers.MSSQLDataHandler(Of UsersRecord)(ConnectionString)
        oUsers.BeginTransaction()
        oUsers.InsertObjects({New UsersRecord With {.ID = Guid.NewGuid, .Name = "Tester", .Identity = "1|TESTER|ME2"},
                              New UsersRecord With {.ID = Guid.NewGuid, .Name = "Other", .Identity = "1|OTHER|ME2"}})
        oUsers.CommitTransaction()

        ' Sets the registry's static state in this process, which the host shares because it runs
        ' in the same process.
        BehindChecks.VendorKeyListLoaded()

        ' Binds port 0 to get a free port from the system, then releases it so the host can listen
        ' on it.
        Dim oPort As New TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        Prefix = String.Format("http://127.0.0.1:{0}/auditServer/", CType(oPort.LocalEndpoint, IPEndPoint).Port)
        oPort.Stop()

        Directory.CreateDirectory(Folder)
        Dim sConfig As String = Path.Combine(Folder, "SystemConfig.xml")
        Dim oConfig = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SystemConfig.xml"))
        ' The shipped config is copied with the listener prefix and the connection string
        ' replaced, so the host listens on the chosen port and uses the fresh database.
        oConfig.Root.Element("ServerListenerPrefix").Value = Prefix
        oConfig.Root.Element("ConnectionString").Value = ConnectionString
        oConfig.Save(sConfig)
        Host = New auditService.ServiceHost(sConfig)
        Host.Start()

        ' The client side is given the same prefix and the login TESTER, so every request in the
        ' tests is sent as that user.
        Interchanger.InitInterchangers(Interchanger.ClientTypes.AM, "1.0", Prefix, 30, WinUser)
    End Sub

    ''' <summary>
    ''' Opens no transaction, because PostgreSQL refuses DROP DATABASE and CREATE DATABASE inside
    ''' one. Each statement runs as its own command, in the given order.
    ''' </summary>
    Public Shared Sub Execute(sConnectionString As String, ParamArray asSql() As String)
        Using oConnection As New NpgsqlConnection(sConnectionString)
            oConnection.Open()
            For Each sSql As String In asSql
                Using oCommand As New NpgsqlCommand(sSql, oConnection)
                    oCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Stops the host before deleting its folder. The database stays and is dropped at the start of
    ''' the next run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Stop()
        Directory.Delete(Folder, True)
    End Sub

End Class

''' <summary>
''' Every test class marked Collection("service") shares one fixture, so the database and host are
''' made once and those tests do not run in parallel.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
