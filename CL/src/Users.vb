''' <summary>
''' Caches the DataSet from BLL.Users under one fixed key and reloads it only when the cache lookup
''' returns nothing.
''' </summary>
Public Class Users
  Inherits CLBase

  Public Sub New()
    CacheDuration = 60
    MasterCacheKey = "UsersCache"
  End Sub

  Public Function GetUsers() As DataSet
    Dim Obj As New BLL.Users
    Dim Key As String = "UserByUserID-" & "Users"
    Dim Users = TryCast(GetCacheItem(Key), DataSet)
    If Users Is Nothing Then
      Users = Obj.GetUsers
      AddCacheItem(Key, Users)
    End If
    Return Users
  End Function

End Class
