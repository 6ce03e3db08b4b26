''' <summary>
''' Keeps a class's items in ASP.NET's cache for CacheDuration minutes, each key under the class's
''' MasterCacheKey, so that the items of two classes never meet.
''' </summary>
Public MustInherit Class CLBase

  Protected Property CacheDuration As Integer
  Protected Property MasterCacheKey As String

  Protected Function GetCacheItem(ByVal Key As String) As Object
    Return System.Web.HttpRuntime.Cache(MasterCacheKey & "-" & Key)
  End Function

  Protected Sub AddCacheItem(ByVal Key As String, ByVal Value As Object)
    System.Web.HttpRuntime.Cache.Insert(MasterCacheKey & "-" & Key, Value, Nothing, Now.AddMinutes(CacheDuration), System.Web.Caching.Cache.NoSlidingExpiration)
  End Sub

End Class
