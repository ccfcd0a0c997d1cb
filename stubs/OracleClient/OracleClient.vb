' Stand-in for the Oracle data provider (its .NET Framework package is not served here). Register
' OracleClientFactory in the host's .config under invariant "Oracle.ManagedDataAccess.Client".
' "Data Source=<alias>;User Id=<u>;Password=<p>" is resolved through the host's <connectionStrings>
' entry named <alias> (this machine's tnsnames.ora), which names a PostgreSQL database for Npgsql.
Imports System.Configuration
Imports System.Data.Common
Imports Npgsql

Public NotInheritable Class OracleClientFactory
    Inherits DbProviderFactory
    Public Shared ReadOnly Instance As New OracleClientFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New OracleConnection
    End Function
End Class

Public Class OracleConnection
    Inherits DbConnection
    Private pg As New NpgsqlConnection
    Public Overrides Property ConnectionString As String

    Public Overrides Sub Open()
        Dim b As New DbConnectionStringBuilder
        b.ConnectionString = ConnectionString
        Dim n As New NpgsqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings(CStr(b("Data Source"))).ConnectionString)
        n.Username = b("User Id")
        n.Password = b("Password")
        pg.ConnectionString = n.ConnectionString
        pg.Open()
    End Sub

    Public Overrides Sub Close()
        pg.Close()
    End Sub

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return pg.CreateCommand
    End Function

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return pg.BeginTransaction(isolationLevel)
    End Function

    Public Overrides Sub ChangeDatabase(databaseName As String)
        pg.ChangeDatabase(databaseName)
    End Sub

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return pg.State
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return pg.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return pg.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return pg.ServerVersion
        End Get
    End Property
End Class
