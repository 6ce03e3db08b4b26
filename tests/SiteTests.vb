''' <summary>
''' Checks the category, comment and log calls of BLL end to end against the shared in-memory
''' server. The categories, comments and logs that each test writes stay for the rest of the run, so
''' each test uses its own topic ID or keys its checks to rows it made itself. Ordering is part of
''' each expected list.
''' </summary>
Public Class SiteTests

  Public Sub New()
    Database.Start()
  End Sub

  <Fact>
  Public Sub CategoriesAreAddedUpdatedListedCheckedAndDeleted()
    Dim Category As New BLL.Categories With {.Title = "News", .Detail = "Daily", .Position = 2}
    Assert.Equal(1, Category.AddNewCategory())
    Category.Title = "Help"
    Category.Position = 1
    ' Each add reports one affected row, not an ID, so the IDs are read back from the list below.
    Assert.Equal(1, Category.AddNewCategory())
    Dim Rows = Category.GetAllCotegories().Tables(0).Rows
    ' Help comes first with Position 1 and News follows with Position 2, so the list runs by
    ' Position and not by insertion order.
    Assert.Equal({"Help", "News"}, Column(Rows, "CategoryTitle"))
    Dim Help As Integer = Rows(0)("CategoryID")
    Dim News As Integer = Rows(1)("CategoryID")

    Category.ID = Help
    Category.Title = "FAQ"
    Category.Position = 3
    Assert.True(Category.UpdateCategory())
    ' Moving Help, now FAQ, to Position 3 puts it after News, which keeps Position 2.
    Assert.Equal({"News", "FAQ"}, Column(Category.GetAllCotegories().Tables(0).Rows, "CategoryTitle"))

    ' One topic under News gives it a count of 1, while FAQ stays at 0.
    Call New DAL.Topics With {.CategoryID = News, .AuthorUserID = "u1", .Title = "Opening", .Summary = "", .KeyWord = "", .Body = "Hello"}.AddNewTopic()
    Assert.Equal(1, Category.GetTopicCountByCategoryID(News))
    Assert.Equal(0, Category.GetTopicCountByCategoryID(Help))
    Assert.True(Category.CategoryExist(Help))
    Assert.Equal(1, Category.DeleteCategoryByCategoryID(Help))
    Assert.False(Category.CategoryExist(Help))
    ' A second delete of the same ID gives 0, so the first 1 counts a row that really went.
    Assert.Equal(0, Category.DeleteCategoryByCategoryID(Help))
    Assert.Equal({"News"}, Column(Category.GetAllCotegories().Tables(0).Rows, "CategoryTitle"))
  End Sub

  <Fact>
  Public Sub CommentsAreAddedListedAndDeleted()
    Dim Comment As New BLL.Comments With {.TopicID = 201, .Body = "First", .WriterName = "Ann", .WriterEmail = "ann@example.com", .UserID = "u2", .WriterIsRegisteredUser = True}
    Assert.True(Comment.AddNewComment())
    ' WriterUrl and UserID left as Nothing take the procedure's defaults.
    Comment = New BLL.Comments With {.TopicID = 201, .Body = "Second", .WriterName = "Guest"}
    Assert.True(Comment.AddNewComment())
    Dim Rows = Comment.GetAllCommentByTopicID(201).Tables(0).Rows
    Assert.Equal({"First", "Second"}, Column(Rows, "CommentBody"))
    Assert.True(Rows(0)("CommentWriterIsRegisteredUser"))
    ' The guest comment's UserID comes back as DBNull, not as an empty string.
    Assert.True(IsDBNull(Rows(1)("UserID")))

    Assert.Equal(1, Comment.DeleteCommentByCommentID(Rows(0)("CommentID")))
    Assert.Equal({"Second"}, Column(Comment.GetAllCommentByTopicID(201).Tables(0).Rows, "CommentBody"))
  End Sub

  <Fact>
  Public Sub LogsAreReadFromTheLogDatabase()
    ' These rows go to the log database through the second connection name, and GetLogs must read
    ' them from there.
    Database.Execute("INSERT INTO Logs (LogDate, LogMessage) VALUES ('2026-01-01 10:00:00', 'Started');
      INSERT INTO Logs (LogDate, LogMessage) VALUES ('2026-01-01 10:05:00', 'Stopped')", "defaultconstr_log")
    Dim Messages As New List(Of String)
    Using Reader = New BLL.Logs().GetLogs()
      While Reader.Read()
        Messages.Add(Reader("LogMessage"))
      End While
    End Using
    ' The later entry comes first, so the logs run newest first.
    Assert.Equal({"Stopped", "Started"}, Messages)
  End Sub

End Class
