Imports System.Data.Common
Imports System.Configuration

''' <summary>
''' Calls the DORLEMEX database's stored procedures. The provider and connection string come
''' from the "DORLEMEX" connection string entry in Web.config; its providerName picks the
''' factory (System.Data.SqlClient for SQL Server, MySqlConnector for MariaDB/MySQL).
''' Parameters stay on the instance until RemoveParameters, so every call begins with it, and
''' output parameters can be read with GetParameterValue after ExecNonQuery.
''' A connection is opened and closed for each call.
''' </summary>
Public Class DAL
    Private factory As DbProviderFactory
    Private connectionString As String
    Private parameters As New List(Of DbParameter)

    Public Sub New()
        Dim entry As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("DORLEMEX")
        If entry Is Nothing Then Throw New ConfigurationErrorsException("The connection string DORLEMEX is missing.")
        Dim providerName As String = entry.ProviderName
        If String.IsNullOrEmpty(providerName) Then providerName = "System.Data.SqlClient"
        factory = DbProviderFactories.GetFactory(providerName)
        connectionString = entry.ConnectionString
    End Sub

    Public Sub RemoveParameters()
        parameters = New List(Of DbParameter)
    End Sub

    Public Sub AddParameter(name As String, value As Object)
        Dim p As DbParameter = factory.CreateParameter()
        p.ParameterName = name
        p.Value = IIf(value Is Nothing, DBNull.Value, value)
        parameters.Add(p)
    End Sub

    Public Sub AddParameter(name As String, type As SqlDbType, direction As ParameterDirection)
        Dim p As DbParameter = factory.CreateParameter()
        p.ParameterName = name
        p.DbType = toDbType(type)
        p.Direction = direction
        If p.DbType = DbType.Guid Then p.Size = 36
        parameters.Add(p)
    End Sub

    Public Sub AddParameter(name As String, type As SqlDbType, value As Object)
        AddParameter(name, value)
        parameters(parameters.Count - 1).DbType = toDbType(type)
    End Sub

    Public Function ExecNonQuery(proc As String) As Integer
        Using conn As DbConnection = openConnection()
            Using cmd As DbCommand = createCommand(conn, proc)
                Try
                    Return cmd.ExecuteNonQuery()
                Finally
                    cmd.Parameters.Clear()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The first row of the procedure's first result, or Nothing when it returns no row.
    ''' </summary>
    Public Function ExecuteDataRow(proc As String) As DataRow
        Dim dt As DataTable = ExecuteDataTable(proc)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    Public Function ExecuteDataTable(proc As String) As DataTable
        Dim dt As New DataTable
        Using conn As DbConnection = openConnection()
            Using cmd As DbCommand = createCommand(conn, proc)
                Try
                    Using da As DbDataAdapter = factory.CreateDataAdapter()
                        da.SelectCommand = cmd
                        da.Fill(dt)
                    End Using
                Finally
                    cmd.Parameters.Clear()
                End Try
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The value of a parameter added since the last RemoveParameters, by the name it was added
    ''' with (compared case-insensitively); Nothing when there is no such parameter.
    ''' </summary>
    Public Function GetParameterValue(name As String) As Object
        For Each p As DbParameter In parameters
            If String.Equals(p.ParameterName, name, StringComparison.OrdinalIgnoreCase) Then Return p.Value
        Next
        Return Nothing
    End Function

    Private Function openConnection() As DbConnection
        Dim conn As DbConnection = factory.CreateConnection()
        conn.ConnectionString = connectionString
        Try
            conn.Open()
        Catch
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    Private Function createCommand(conn As DbConnection, proc As String) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandText = proc
        cmd.CommandType = CommandType.StoredProcedure
        For Each p As DbParameter In parameters
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    Private Function toDbType(type As SqlDbType) As DbType
        Select Case type
            Case SqlDbType.UniqueIdentifier
                Return DbType.Guid
            Case SqlDbType.Int
                Return DbType.Int32
            Case SqlDbType.BigInt
                Return DbType.Int64
            Case SqlDbType.Bit
                Return DbType.Boolean
            Case SqlDbType.NVarChar, SqlDbType.VarChar
                Return DbType.String
            Case SqlDbType.DateTime
                Return DbType.DateTime
            Case Else
                Return DbType.Object
        End Select
    End Function
End Class
