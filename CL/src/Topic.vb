''' <summary>
''' Serves the active-topic DataSet from BLL.Topics through the cache helpers inherited from CLBase,
''' and offers filtered and sorted views and single-row lookups over its first table. GetTopics is
''' the one loading point, and every other method reads through it. A cache miss loads the data from
''' BLL once, and later calls reuse the stored DataSet. The view methods build a new DataView on
''' each call, so filtering and sorting do not change the cached table.
''' </summary>
Public Class Topic
  Inherits CLBase

  Public Property ID As Integer
  Public Property CategoryID As Integer
  Public Property AuthorUserID As String
  Public Property AuthorName As String
  Public Property Title As String
  Public Property Summary As String
  Public Property KeyWord As String
  Public Property Body As String
  Public Property AddDate As Date
  Public Property UpDate As Object
  Public Property ViewCounter As Integer
  Public Property TotalRate As Integer
  Public Property CountRate As Integer
  Public Property Status As Integer
  Public Property FinalRate As Integer

  Public Sub New()
    ' Both values are inherited. This class uses 720, while Users uses 60.
    CacheDuration = 720

    MasterCacheKey = "TopicsCache"
  End Sub

  Public Function GetTopics() As DataSet
    Dim Obj As New BLL.Topics
    Dim Key As String = "GetAllActiveTopic"
    ' TryCast gives Nothing both when the key is absent and when the cached entry is not a
    ' DataSet, so either case leads to a reload.
    Dim Topics = TryCast(GetCacheItem(Key), DataSet)
    If Topics Is Nothing Then
      Topics = Obj.GetAllAvtiveTopics()
      AddCacheItem(Key, Topics)
    End If
    Return Topics
  End Function

  Public Function GetAllAvtiveTopicsByCategoryID(ByVal CategoryID As Integer, ByVal SortBy As String, ByVal SortType As String) As DataView
    ' A fresh view per call means this filter and sort do not affect other callers viewing the
    ' same cached table.
    Dim Topics As New DataView(GetTopics.Tables(0))
    Topics.RowFilter = $"TopicCategoryID = {CategoryID}"
    ' SortBy and SortType are joined with a space, so "TopicAddDate" and "DESC" give "TopicAddDate
    ' DESC". An empty SortType leaves ascending order.
    Topics.Sort = $"{SortBy} {SortType}"
    Return Topics
  End Function

  Public Function GetAllTopicsByUserID(ByVal UserID As String, ByVal SortBy As String, ByVal SortType As String) As DataView
    Dim Topics As New DataView(GetTopics.Tables(0))
    ' Doubling single quotes keeps the filter literal closed, so O'Neil becomes 'O''Neil'.
    Topics.RowFilter = $"TopicAuthorUserID = '{Replace(UserID, "'", "''")}'"
    Topics.Sort = $"{SortBy} {SortType}"
    Return Topics
  End Function

  Public Function GetTopicByTopicID(ByVal TopicID As Integer) As BLL.Topics
    ' This scans the cached rows and returns the first row whose TopicID matches, or Nothing when
    ' no row matches.
    For Each DR As DataRow In GetTopics().Tables(0).Rows
      If DR("TopicID") = TopicID Then
        Dim Topic As New BLL.Topics
        Topic.ID = DR("TopicID")
        Topic.CategoryID = DR("TopicCategoryID")
        Topic.AuthorUserID = DR("TopicAuthorUserID")
        Topic.AuthorName = DR("TopicAuthorName")
        Topic.Title = DR("TopicTitle")
        Topic.Summary = DR("TopicSummary")
        Topic.KeyWord = DR("TopicKeyWord")
        Topic.Body = DR("TopicBody")
        Topic.AddDate = DR("TopicAddDate")
        Topic.UpDate = DR("TopicUpDate")
        Topic.ViewCounter = DR("TopicViewCounter")
        Topic.FinalRate = DR("TopicFinalRate")
        Return Topic
      End If
    Next
    Return Nothing
  End Function

  Public Function SearchTopics(ByVal KeyWord As String, ByVal SortBy As String, ByVal SortType As String) As DataView
    Dim Topics As New DataView(GetTopics.Tables(0))
    ' Quotes are doubled as above, and wildcards and brackets are bracketed to match as themselves;
    ' the keyword may match anywhere in the body.
    Topics.RowFilter = $"TopicBody LIKE '%{Text.RegularExpressions.Regex.Replace(Replace(KeyWord, "'", "''"), "[*%[\]]", "[$0]")}%'"
    Topics.Sort = $"{SortBy} {SortType}"
    Return Topics
  End Function

  Public Function TopicExist(ByVal TopicID As Integer) As Boolean
    ' Exit For stops at the first match, and an empty table leaves Exist False.
    Dim Exist As Boolean = False
    For Each DR As DataRow In GetTopics().Tables(0).Rows
      If DR("TopicID") = TopicID Then
        Exist = True
        Exit For
      End If
    Next
    Return Exist
  End Function

End Class
