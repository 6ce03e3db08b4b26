Imports System.Web
Imports System.Drawing


Public Class ThumbHandler
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Reads the target box from w and h, loads the image named by path and img from the site's
    ''' folder, and writes it out as JPEG, either scaled to fit the box (thumb true) or at its own
    ''' size.
    ''' </summary>
    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim response As System.Web.HttpResponse = context.Response
        Dim request As System.Web.HttpRequest = context.Request

        Dim w As String = request.QueryString("w")
        Dim h As String = request.QueryString("h")
        Dim thumb As Boolean = request.QueryString("thumb")
        ' GetFileName strips any directory part from img, so only path picks the folder; the
        ' result is resolved with MapPath.
        Dim path As String = request.QueryString("path") + "/" + System.IO.Path.GetFileName(request.QueryString("img"))
        Dim importedImage As System.Drawing.Image = System.Drawing.Image.FromFile(context.Server.MapPath(path))
        Dim imageHeight As Integer = importedImage.Height
        Dim imageWidth As Integer = importedImage.Width

        'thumb image
        If thumb Then

            ' w and h arrive as strings and are converted to numbers for these comparisons. Images
            ' already inside the box on both sides keep their original size.
            If imageWidth > w Or imageHeight > h Then
                Dim hImg As Integer
                Dim wImg As Integer
                Dim dRatio As Double

                ' Cross-multiplying compares the image's aspect ratio with the box's without
                ' dividing: hImg > wImg means the image is relatively taller, so its height limits
                ' the scale. Example: 400x200 into 100x100 gives wImg 40000 and hImg 20000, so the
                ' width limits and dRatio = 100/400 = 0.25.
                wImg = imageWidth * h
                hImg = imageHeight * w

                If hImg > wImg Then
                    dRatio = h / imageHeight
                Else
                    dRatio = w / imageWidth
                End If
                ' Assigning the Double products back to Integer rounds them; in the example the
                ' output is 100x50, and one side stays at most its box bound.
                imageWidth = imageWidth * dRatio
                imageHeight = imageHeight * dRatio
            End If

            ' The target bitmap has the computed size and no alpha channel; DrawImage below scales
            ' the whole source into it.
            Dim thumbnailBitmap As System.Drawing.Bitmap = New System.Drawing.Bitmap(imageWidth, imageHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            thumbnailBitmap.SetResolution(72, 72)
            Dim thumbnailGraph As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(thumbnailBitmap)
            thumbnailGraph.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            thumbnailGraph.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            thumbnailGraph.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            thumbnailGraph.DrawImage(importedImage, New System.Drawing.Rectangle(0, 0, imageWidth, imageHeight), 0, 0, importedImage.Width, importedImage.Height, System.Drawing.GraphicsUnit.Pixel)
            Dim imageStream As System.IO.MemoryStream = New System.IO.MemoryStream
            thumbnailBitmap.Save(imageStream, System.Drawing.Imaging.ImageFormat.Jpeg)

            response.ContentType = "image/jpeg"
            response.Cache.SetCacheability(System.Web.HttpCacheability.Public)
            response.BufferOutput = False
            ' GetBuffer can return more bytes than were written, so only Length bytes are sent.
            ' With BufferOutput off they go straight to the client.
            response.OutputStream.Write(imageStream.GetBuffer, 0, imageStream.Length)
            imageStream.Dispose()
            thumbnailGraph.Dispose()
            thumbnailBitmap.Dispose()
        Else
            ' Same drawing and encoding as the thumb branch, but at the original dimensions, so
            ' the image is only re-encoded as JPEG.
            Dim thumbnailBitmap As System.Drawing.Bitmap = New System.Drawing.Bitmap(imageWidth, imageHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            thumbnailBitmap.SetResolution(72, 72)
            Dim thumbnailGraph As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(thumbnailBitmap)
            thumbnailGraph.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            thumbnailGraph.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            thumbnailGraph.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            thumbnailGraph.DrawImage(importedImage, New System.Drawing.Rectangle(0, 0, imageWidth, imageHeight), 0, 0, importedImage.Width, importedImage.Height, System.Drawing.GraphicsUnit.Pixel)
            Dim imageStream As System.IO.MemoryStream = New System.IO.MemoryStream
            thumbnailBitmap.Save(imageStream, System.Drawing.Imaging.ImageFormat.Jpeg)

            response.ContentType = "image/jpeg"
            response.Cache.SetCacheability(System.Web.HttpCacheability.Public)
            response.BufferOutput = False
            response.OutputStream.Write(imageStream.GetBuffer, 0, imageStream.Length)
            imageStream.Dispose()
            thumbnailGraph.Dispose()
            thumbnailBitmap.Dispose()
        End If
        ' Disposed only after either branch has drawn from it, which also releases the file that
        ' FromFile opened.
        importedImage.Dispose()
    End Sub

    Public Function ThumbnailCallback() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' False makes ASP.NET use a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property


End Class
