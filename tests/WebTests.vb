''' <summary>
''' Checks a thumbnail image control's rendered markup and, end to end, an example site that serves
''' resized images on local port 8080. Render writes a control into a string, and Picture downloads
''' bytes from that site and decodes them as an image. The second test starts the site, polls it
''' until it answers, then reads the sample image's address from the page. The shared WebClient
''' handles both the polling and the image downloads.
''' </summary>
Public Class WebTests

  Private ReadOnly Client As New Net.WebClient

  Private Function Render(ByVal Pic As Solveza.WebControls.ThumbPic) As String
    Dim Html As New IO.StringWriter
    Pic.RenderControl(New Web.UI.HtmlTextWriter(Html))
    Return Html.ToString()
  End Function

  Private Function Picture(ByVal Url As String) As Drawing.Image
    Return Drawing.Image.FromStream(New IO.MemoryStream(Client.DownloadData("http://127.0.0.1:8080/" & Url)))
  End Function

  <Fact>
  Public Sub ThumbPicPointsAtThumbHandler()
    Dim Pic As New Solveza.WebControls.ThumbPic With {.ImageUrl = "~/images/sample.png", .Width = 50, .Height = 40}
    ' With Thumb left unset, src points at the handler, carrying width, height, file name and
    ' folder as HTML-encoded query values.
    Assert.Contains("src=""~/ThumbHandler.ashx?w=50&amp;h=40&amp;img=sample.png&amp;path=~/images\&amp;thumb=True""", Render(Pic))
    Pic = New Solveza.WebControls.ThumbPic With {.ImageUrl = "~/images/sample.png", .Thumb = False}
    Assert.Contains("src=""~/images/sample.png""", Render(Pic))
  End Sub

  ''' <summary>
  ''' Runs the example site with its start script, as the README says, and stops it afterwards.
  ''' </summary>
  <Fact>
  Public Sub ExampleSiteServesThumbnails()
    Dim Start = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example/start"))
    ' Because of exec, bash becomes the script itself, so Site.Id identifies the process that the
    ' Finally block kills.
    Dim Site = Process.Start("bash", $"-c 'exec ""{Start}"" > /dev/null 2>&1'")
    Try
      Dim Page As String = Nothing
      Dim Waited = Stopwatch.StartNew()
      While Page Is Nothing
        Try
          Page = Client.DownloadString("http://127.0.0.1:8080/")
        Catch ex As Net.WebException When Waited.Elapsed.TotalMinutes < 5
          Threading.Thread.Sleep(1000)
        End Try
      End While
      Assert.Contains("<td>Welcome</td>", Page)
      ' Decoding &amp; turns the attribute into a URL that can be requested directly.
      Dim Src = Text.RegularExpressions.Regex.Match(Page, "<img id=""Sample"" src=""([^""]*)""").Groups(1).Value.Replace("&amp;", "&")
      Assert.Equal("ThumbHandler.ashx?w=50&h=40&img=sample.png&path=~/images/&thumb=True", Src)
      Using Thumb = Picture(Src), Full = Picture(Src.Replace("thumb=True", "thumb=False"))
        ' The full picture is 200x100, and a 50x40 bound keeps its 2:1 ratio at 50x25.
        Assert.Equal(New Drawing.Size(50, 25), Thumb.Size)
        ' Under a 100x10 bound the height limits instead, giving 20x10.
        Assert.Equal(New Drawing.Size(20, 10), Picture(Src.Replace("w=50&h=40", "w=100&h=10")).Size)
        Assert.Equal(New Drawing.Size(200, 100), Full.Size)
        Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg, Thumb.RawFormat)
        Assert.Equal(Drawing.Imaging.ImageFormat.Jpeg, Full.RawFormat)
      End Using
    Finally
      ' This sends a termination signal to the site and waits for kill to finish.
      Process.Start("kill", Site.Id.ToString()).WaitForExit()
      Site.WaitForExit()
    End Try
  End Sub

End Class
