' Reads log rows through the base reader helper, using the log connection entry.
Imports System.Data.SqlClient

Public Class Logs
    Inherits DALBase
    Public Function GetLogs() As SqlDataReader
        ConnectionString = "defaultconstr_log"
        Return ExecuteReader(CommandType.StoredProcedure, "GetLogs")
    End Function

End Class
