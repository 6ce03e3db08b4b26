Public Class WebTests

  Private Function Render(ByVal Pic As Solveza.WebControls.ThumbPic) As String
    Dim Html As New IO.StringWriter
    Pic.RenderControl(New Web.UI.HtmlTextWriter(Html))
    Return Html.ToString()
  End Function

  <Fact>
  Public Sub ThumbPicPointsAtThumbHandler()
    Dim Pic As New Solveza.WebControls.ThumbPic With {.ImageUrl = "~/images/sample.png", .Width = 50, .Height = 40}
    Assert.Contains("src=""~/ThumbHandler.ashx?w=50&amp;h=40&amp;img=sample.png&amp;path=~/images\&amp;thumb=True""", Render(Pic))
    Pic = New Solveza.WebControls.ThumbPic With {.ImageUrl = "~/images/sample.png", .Thumb = False}
    Assert.Contains("src=""~/images/sample.png""", Render(Pic))
  End Sub

End Class
