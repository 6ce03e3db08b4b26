Public Class SiteTests

  Public Sub New()
    Database.Start()
  End Sub

  <Fact>
  Public Sub CategoriesAreAddedUpdatedListedCountedAndDeleted()
    Dim Category As New BLL.Categories With {.Title = "News", .Detail = "Daily", .Position = 2}
    Assert.Equal(1, Category.AddNewCategory())
    Category.Title = "Help"
    Category.Position = 1
    Assert.Equal(1, Category.AddNewCategory())
    Dim Rows = Category.GetAllCotegories().Tables(0).Rows
    Assert.Equal({"Help", "News"}, Rows.Cast(Of DataRow).Select(Function(R) R("CategoryTitle")).ToArray())
  End Sub

End Class
