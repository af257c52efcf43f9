Imports System.IO
Imports Npgsql

''' <summary>
''' Makes the database auditdal_tests anew from the service's schema.sql. The server and role come
''' from AUDIT_DB_CONNECTION (default Host=127.0.0.1;Username=audit;Password=audit).
''' </summary>
Public Class TestDatabase

    ''' <summary>
    ''' Set once by the constructor. It points at the freshly created auditdal_tests database, and
    ''' every later connection uses it.
    ''' </summary>
    Public ReadOnly ConnectionString As String

    Public Sub New()
        ' The drop and create run from the postgres database because PostgreSQL cannot drop the
        ' database a session is connected to. Pooling is off so that no idle pooled connection
        ' keeps the old database open and blocks the drop.
        Dim oBuilder As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("AUDIT_DB_CONNECTION"),
                                                              "Host=127.0.0.1;Username=audit;Password=audit")) With {.Database = "postgres", .Pooling = False}
        Using oConnection As New NpgsqlConnection(oBuilder.ConnectionString)
            oConnection.Open()
            Execute(oConnection, "DROP DATABASE IF EXISTS auditdal_tests")
            Execute(oConnection, "CREATE DATABASE auditdal_tests")
        End Using
        ' The builder keeps the same server and credentials; only the target database changes.
        oBuilder.Database = "auditdal_tests"
        ConnectionString = oBuilder.ConnectionString
        Using oConnection As New NpgsqlConnection(ConnectionString)
            oConnection.Open()
            ' schema.sql is read from the test output directory and sent as one command, which may
            ' contain many statements.
            Execute(oConnection, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        End Using
    End Sub

    Public Function Scalar(sSql As String, ParamArray oValues() As Object) As Object
        Using oConnection As New NpgsqlConnection(ConnectionString)
            oConnection.Open()
            Using oCommand As New NpgsqlCommand(sSql, oConnection)
                For i = 0 To oValues.Length - 1
                    ' Values are bound as p0, p1 and so on in order, matching the @p0 placeholders
                    ' in the callers' SQL.
                    oCommand.Parameters.AddWithValue("p" & i, oValues(i))
                Next
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Sub Execute(oConnection As NpgsqlConnection, sSql As String)
        Using oCommand As New NpgsqlCommand(sSql, oConnection)
            oCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
