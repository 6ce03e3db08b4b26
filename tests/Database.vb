<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once for the whole run, with the schema in DAL/sql, on the port
''' that App.config names; puts rows in place with plain SQL, as the site's other parts would.
''' </summary>
Public Module Database

  Private Started As Boolean

  ''' <summary>
  ''' Starts System.Web first, as in a web site: from then on Mono reads the settings from
  ''' System.Web.dll.config, whichever test runs first.
  ''' </summary>
  Public Sub Start()
    If Started Then Return
    Dim Cache = Web.HttpRuntime.Cache
    SqlServer.Server.Start({"14330", "Site.sql", "Log.sql"})
    Started = True
  End Sub

  Public Sub Execute(ByVal Sql As String, Optional ByVal Name As String = "defaultconstr")
    Using Connection As New SqlConnection(ConfigurationManager.ConnectionStrings(Name).ConnectionString)
      Connection.Open()
      Call New SqlCommand(Sql, Connection).ExecuteNonQuery()
    End Using
  End Sub

  Public Function Column(ByVal Rows As IEnumerable, ByVal Name As String) As String()
    Return Rows.Cast(Of Object).Select(Function(Row) CStr(Row(Name))).ToArray()
  End Function

End Module
