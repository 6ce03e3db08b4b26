' Holds the name of a connection-string entry and runs commands against it in four ways:
' non-query, scalar, reader and DataSet. Each call builds a new SqlConnection from
' ConnectionString, attaches the parameters, and opens the connection just before it executes. The
' non-query, scalar and DataSet helpers close the connection themselves, while the reader helper
' hands the open connection to the reader it returns.
Imports System.Configuration
Imports System.Data.SqlClient

Public Class DALBase
    ''' <summary>
    ''' This is the name of a connectionStrings entry in the application configuration, not a
    ''' connection string.
    ''' </summary>
    Private _ConStrName As String = "defaultconstr"
    ''' <summary>
    ''' The setter replaces the entry name, while the getter looks that name up through
    ''' ConfigurationManager. Reading the property after setting it therefore returns the resolved
    ''' connection string, not the name that was stored.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return ConfigurationManager.ConnectionStrings(_ConStrName).ConnectionString
        End Get
        Set(ByVal value As String)
            _ConStrName = value
        End Set
    End Property

    Public Function ExecuteNoneQuery(ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using sqlConnection As New SqlConnection(ConnectionString)
            Dim sqlCommand As New SqlCommand
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = commandType
            sqlCommand.CommandText = commandText
            sqlCommand.Parameters.AddRange(commandParameters)
            sqlConnection.Open()
            ' The value is the row count that SQL Server reports for the command, or -1 when no
            ' count is reported.
            Dim result As Integer = sqlCommand.ExecuteNonQuery()
            sqlConnection.Close()
            Return result
        End Using
    End Function

    Public Function ExecuteScaler(ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using sqlConnection As New SqlConnection(ConnectionString)
            Dim sqlCommand As New SqlCommand
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = commandType
            sqlCommand.CommandText = commandText
            sqlCommand.Parameters.AddRange(commandParameters)
            sqlConnection.Open()
            ' ExecuteScalar returns the first column of the first row. It returns Nothing when
            ' there are no rows, and DBNull when that cell is NULL.
            Dim result As Object = sqlCommand.ExecuteScalar()
            sqlConnection.Close()
            Return result
        End Using
    End Function

    Public Function ExecuteReader(ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Dim sqlConnection As New SqlConnection(ConnectionString)
        Dim sqlCommand As New SqlCommand
        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandType = commandType
        sqlCommand.CommandText = commandText
        sqlCommand.Parameters.AddRange(commandParameters)
        Dim ShouldiCloseConnectionAfterReaderClose As Boolean = False
        Try
            If sqlConnection.State <> ConnectionState.Open Then
                ShouldiCloseConnectionAfterReaderClose = True
                sqlConnection.Open()
            Else
                ShouldiCloseConnectionAfterReaderClose = False
            End If
            ' CloseConnection ties the connection to the reader: the caller must close or dispose
            ' the reader, and doing so closes the connection.
            Return sqlCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            If ShouldiCloseConnectionAfterReaderClose = True Then sqlConnection.Close()
            Throw
        End Try
    End Function

    Public Function ExecuteDataset(ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
        Using sqlConnection As New SqlConnection(ConnectionString)
            Dim sqlCommand As New SqlCommand
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandType = commandType
            sqlCommand.CommandText = commandText
            sqlCommand.Parameters.AddRange(commandParameters)
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sqlCommand)
            sqlConnection.Open()
            da.Fill(ds)
            sqlConnection.Close()
            Return ds
        End Using
    End Function
End Class
