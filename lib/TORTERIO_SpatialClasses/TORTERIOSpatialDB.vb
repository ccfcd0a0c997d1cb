Imports System.Data.Common
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Connection to the spatial database (plain ADO.NET). The provider comes from the hosting
''' program's .config: "Oracle.ManagedDataAccess.Client" for Oracle, "Microsoft.Data.SqlClient"
''' for SQL Server. A failed connect leaves Connected False; a failed statement throws.
''' </summary>
Public MustInherit Class TORTERIOSpatialDB
    Public Enum eDBType
        Oracle
        SQLServer
    End Enum

    Public Connectionstring As String
    Public Connected As Boolean
    Private DBType As eDBType
    Private Conn As DbConnection

    ''' <summary>SQL Server when the string names a Database or Initial Catalog, else Oracle.</summary>
    Public Shared Function DBTypeFromConnstr(connstr As String) As eDBType
        Dim b As New DbConnectionStringBuilder
        b.ConnectionString = connstr
        Return If(b.ContainsKey("Database") OrElse b.ContainsKey("Initial Catalog"), eDBType.SQLServer, eDBType.Oracle)
    End Function

    ''' <summary>%USER% and %PWD% in connstr are replaced by user and pwd.</summary>
    Protected Sub New(connstr As String, user As String, pwd As String, type As eDBType)
        Connectionstring = connstr
        DBType = type
        Try
            Conn = DbProviderFactories.GetFactory(If(type = eDBType.Oracle, "Oracle.ManagedDataAccess.Client", "Microsoft.Data.SqlClient")).CreateConnection
            Conn.ConnectionString = connstr.Replace("%USER%", user).Replace("%PWD%", pwd)
            Conn.Open()
            Connected = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Keine Verbindung zur Datenbank.", "TORTERIOSpatialDB", ex, TORTERIOMessaging.MsgTypes.Excep, False, Nothing)
        End Try
    End Sub

    ''' <summary>The geometry as the database's text form.</summary>
    Protected MustOverride Function GeomText(g As Geo.TORTERIOSpatialGeom) As String

    Public Function GetDBType() As eDBType
        Return DBType
    End Function

    Private Function Cmd(sql As String) As DbCommand
        If Not Connected Then Throw New InvalidOperationException("Keine Verbindung zur Datenbank.")
        Dim c As DbCommand = Conn.CreateCommand
        c.CommandText = sql
        Return c
    End Function

    Public Sub RunNonQuery(sql As String)
        Cmd(sql).ExecuteNonQuery()
    End Sub

    Public Function RunQuerySkalar(sql As String) As Object
        Return Cmd(sql).ExecuteScalar
    End Function

    ''' <summary>Whether table DARSTELLUNG has that column (case-insensitive).</summary>
    Public Function CheckField(fieldname As String) As Boolean
        Using r As DbDataReader = Cmd("SELECT * FROM DARSTELLUNG WHERE 1=0").ExecuteReader(CommandBehavior.SchemaOnly)
            For i As Integer = 0 To r.FieldCount - 1
                If String.Equals(r.GetName(i), fieldname, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        End Using
        Return False
    End Function

    ''' <summary>Runs sql with every parameter bound by name; Nothing goes in as DBNull.</summary>
    Public Sub SaveGeom(sql As String, params As List(Of TORTERIOParameter))
        Dim c As DbCommand = Cmd(sql)
        For Each p As TORTERIOParameter In params
            Dim dp As DbParameter = c.CreateParameter
            dp.ParameterName = p.Name
            dp.Value = If(TypeOf p.Value Is Geo.TORTERIOSpatialGeom, GeomText(p.Value), If(p.Value, DBNull.Value))
            c.Parameters.Add(dp)
        Next
        c.ExecuteNonQuery()
    End Sub

    Public Sub close()
        Conn.Close()
        Connected = False
    End Sub
End Class
