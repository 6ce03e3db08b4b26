''' <summary>
''' Starts the SQL Server stand-in once for the whole run, with the schema of 003_DAL, on the port
''' that App.config names; puts rows in place with plain SQL, as the site's other parts would.
''' </summary>
Public Module Database

  Private Started As Boolean

  Public Sub Start()
    SyncLock GetType(Database)
      If Not Started Then SqlServer.Server.Start({"14330", "Site.sql", "Log.sql"})
      Started = True
    End SyncLock
  End Sub

  Public Sub Execute(ByVal Sql As String, Optional ByVal Name As String = "defaultconstr")
    Start()
    Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings(Name).ConnectionString)
      Connection.Open()
      Call New SqlCommand(Sql, Connection).ExecuteNonQuery()
    End Using
  End Sub

End Module
