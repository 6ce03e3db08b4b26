''' <summary>
''' Checks the topic calls of DAL and the cached topic and user lists of CL against the shared
''' in-memory server. Each test uses its own category IDs and user IDs, because rows from other
''' tests stay for the whole run. The helper Add fills the one DAL.Topics instance and returns the
''' new topic's ID, which it finds as the author's latest topic in that category. That instance
''' keeps the values of the last Add, so an update sends them back unless they are changed first.
''' </summary>
Public Class TopicTests

  ''' <summary>
  ''' The methods below change this instance's properties before they call it, so each call sees the
  ''' values of the latest Add or assignment.
  ''' </summary>
  Private ReadOnly Topic As New DAL.Topics

  Public Sub New()
    Database.Start()
  End Sub

  Private Function Add(ByVal CategoryID As Integer, ByVal AuthorUserID As String, ByVal Title As String) As Integer
    Topic.CategoryID = CategoryID
    Topic.AuthorUserID = AuthorUserID
    Topic.Title = Title
    Topic.Summary = Title & " summary"
    Topic.KeyWord = Title
    Topic.Body = Title & " body"
    Assert.Equal(1, Topic.AddNewTopic())
    ' The new ID is found as the author's latest topic in the category, because AddNewTopic
    ' returns only the affected-row count.
    Return Topic.GetLastTopicByCategoryIDAndAuthoruserID(CategoryID, AuthorUserID)
  End Function

  <Fact>
  Public Sub TopicIsWrittenUpdatedHiddenAndDeleted()
    Topic.ID = Add(41, "u4", "Draft")
    ' An author with no topic in the category gives 0, not an error.
    Assert.Equal(0, Topic.GetLastTopicByCategoryIDAndAuthoruserID(41, "nobody"))
    Topic.CategoryID = 42
    Topic.Title = "Final"
    ' Summary, KeyWord and Body are sent again from the Draft values that Add left, and only
    ' CategoryID and Title change.
    Assert.Equal(1, Topic.UpdateTopic())
    Using Reader = Topic.GetTopicByTopicID(Topic.ID)
      Assert.True(Reader.Read())
      Assert.Equal("Final", Reader("TopicTitle"))
      Assert.Equal(42, Reader("TopicCategoryID"))
      Assert.False(IsDBNull(Reader("TopicUpDate")))
    End Using
    Assert.Equal(1, Topic.GetAllAvtiveTopicsByCategoryID(42, 10, "TopicID", "ASC").Tables(0).Rows.Count)
    Assert.Equal(1, Topic.UpdateTopicStatus(Topic.ID, 0))
    ' Status 0 takes the topic out of the active list while the row itself stays, and the delete
    ' that follows removes it.
    Assert.Equal(0, Topic.GetAllAvtiveTopicsByCategoryID(42, 10, "TopicID", "ASC").Tables(0).Rows.Count)
    Assert.Equal(1, Topic.DeleteTopicByTopicID(Topic.ID))
    Assert.Equal(0, Topic.GetTopicCountByTopicID(Topic.ID))
  End Sub

  <Fact>
  Public Sub ViewsAndRatesAreCounted()
    Dim ID = Add(51, "u5", "Read me")
    ' Before any rate is given, the final rate is 0, not null.
    Assert.Equal(0, Topic.GetAllAvtiveTopicsByCategoryID(51, 1, "TopicID", "ASC").Tables(0).Rows(0)("TopicFinalRate"))
    Assert.Equal(1, Topic.AddTopicViewCounter(ID))
    Topic.AddTopicViewCounter(ID)
    Assert.Equal(1, Topic.AddTopicRate(ID, 5))
    Topic.AddTopicRate(ID, 2)
    Dim Row = Topic.GetAllAvtiveTopicsByCategoryID(51, 1, "TopicID", "ASC").Tables(0).Rows(0)
    Assert.Equal(2, Row("TopicViewCounter"))
    ' Two views count 2, and the rates 5 and 2 are expected to give a final rate of 3.
    Assert.Equal(3, Row("TopicFinalRate"))
  End Sub

  <Fact>
  Public Sub TopicsAreQueriedAndSorted()
    ' The user rows let GetTopicByTopicID below find the author's name.
    Database.Execute("INSERT INTO Users (UserID, UserName, UserIsActive) VALUES ('u6a', 'Ann', 1), ('u6b', 'Bob', 1)")
    Dim Gamma = Add(61, "u6a", "Gamma")
    Add(61, "u6b", "Alpha")
    Add(61, "u6a", "Beta")
    Add(62, "u6a", "Delta")
    Assert.Equal({"Alpha", "Beta", "Gamma"}, Column(Topic.GetAllAvtiveTopicsByCategoryID(61, 10, "TopicTitle", "ASC").Tables(0).Rows, "TopicTitle"))
    ' Sorted by title descending as Gamma, Beta, Alpha, and the limit of 2 keeps the first two.
    ' Delta in category 62 never shows.
    Assert.Equal({"Gamma", "Beta"}, Column(Topic.GetAllAvtiveTopicsByCategoryID(61, 2, "TopicTitle", "DESC").Tables(0).Rows, "TopicTitle"))
    ' All three of u6a's topics appear across both categories, newest ID first.
    Assert.Equal({"Delta", "Beta", "Gamma"}, Column(Topic.GetAllTopicsByUserID("u6a", "TopicID", "DESC").Tables(0).Rows, "TopicTitle"))
    ' A superset check, because topics from the other tests are active too.
    Assert.Superset(New HashSet(Of String) From {"Alpha", "Beta", "Gamma", "Delta"}, Column(Topic.GetAllAvtiveTopics().Tables(0).Rows, "TopicTitle").ToHashSet())
    Using Reader = Topic.GetTopicByTopicID(Gamma)
      Assert.True(Reader.Read())
      Assert.Equal("Ann", Reader("TopicAuthorName"))
    End Using
    Assert.Equal(1, Topic.GetTopicCountByTopicID(Gamma))
    ' Beta's body also holds "body", so only Gamma, which holds both words without regard to case,
    ' matches.
    Assert.Equal({"Gamma"}, Column(Topic.SearchTopics("gamma BODY").Tables(0).Rows, "TopicTitle"))
    Assert.Empty(Topic.SearchTopics("no such words").Tables(0).Rows)
  End Sub

  <Fact>
  Public Sub CachedTopicsAreFilteredAndSorted()
    ' Without these user rows the cached topic below would have no author name to match.
    Database.Execute("INSERT INTO Users (UserID, UserName, UserIsActive) VALUES ('u7a', 'Cleo', 1), ('u7b', 'Dan', 1)")
    Dim Kiwi = Add(71, "u7a", "Kiwi")
    Add(71, "u7b", "Fig")
    Add(72, "u7a", "Lime")
    Add(73, "u7b", "Half [50%] off")
    Topic.AddTopicRate(Kiwi, 4)
    Dim Cache As New CL.Topic
    ' Each call gets a view of its own, which a later call does not change.
    Dim ByCategory = Cache.GetAllAvtiveTopicsByCategoryID(71, "TopicTitle", "ASC")
    ' Only u7a's topics, Lime from category 72 and Kiwi from 71, by title descending.
    Assert.Equal({"Lime", "Kiwi"}, Column(Cache.GetAllTopicsByUserID("u7a", "TopicTitle", "DESC"), "TopicTitle"))
    Assert.Equal({"Fig", "Kiwi"}, Column(ByCategory, "TopicTitle"))
    Assert.Equal({"Lime"}, Column(Cache.SearchTopics("lime BODY", "TopicID", ""), "TopicTitle"))
    ' The brackets and the percent sign match as plain characters, not as a pattern.
    Assert.Equal({"Half [50%] off"}, Column(Cache.SearchTopics("[50%]", "TopicID", ""), "TopicTitle"))

    Dim Found = Cache.GetTopicByTopicID(Kiwi)
    ' FinalRate is 4 after Kiwi's single rate of 4.
    Assert.Equal(New Object() {"Kiwi", "Cleo", "u7a", 71, 4}, {Found.Title, Found.AuthorName, Found.AuthorUserID, Found.CategoryID, Found.FinalRate})
    Assert.True(Cache.TopicExist(Kiwi))
    ' An unknown ID gives Nothing, not an exception.
    Assert.Null(Cache.GetTopicByTopicID(-1))
    Assert.False(Cache.TopicExist(-1))

    ' The active topics stay cached: one added now is not seen.
    Add(71, "u7b", "Apple")
    ' A new CL.Topic instance still sees only the two earlier topics, so the cached list outlives
    ' the instance that filled it.
    Assert.Equal(2, New CL.Topic().GetAllAvtiveTopicsByCategoryID(71, "TopicTitle", "ASC").Count)
  End Sub

  <Fact>
  Public Sub CachedUsersAreListed()
    Database.Execute("INSERT INTO Users (UserID, UserName, UserIsActive) VALUES ('u8a', 'Eve', 0), ('u8b', 'Finn', 1)")
    Dim Names = Column(New CL.Users().GetUsers().Tables(0).Rows, "UserName")
    ' Eve is listed though inactive, and Contains is used because other tests' users are listed
    ' too.
    Assert.Contains("Eve", Names)
    Assert.Contains("Finn", Names)
  End Sub

End Class
