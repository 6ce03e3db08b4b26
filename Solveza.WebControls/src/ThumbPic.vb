Imports System.Web
Imports System.Web.UI
Imports System.IO
Imports System.Drawing
Imports System.Web.UI.WebControls
Public Class ThumbPic
    Inherits System.Web.UI.WebControls.Image

#Region " Private Fields "

    ''' <summary>
    ''' Integer defaults convert to pixel units, so an unset control asks the handler for a 100x100
    ''' box.
    ''' </summary>
    Private _MyWidth As Unit = 100
    Private _MyHeight As Unit = 100
    Private _Thumb As Boolean = True


#End Region

#Region " Properties "


    ''' <summary>
    ''' Width and Height are held in these fields and used only as the w and h values of the handler
    ''' URL.
    ''' </summary>
    Public Overrides Property Width() As System.Web.UI.WebControls.Unit
        Get
            Return _MyWidth
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            _MyWidth = Value
        End Set
    End Property


    Public Overrides Property Height() As System.Web.UI.WebControls.Unit
        Get
            Return _MyHeight
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            _MyHeight = Value
        End Set
    End Property

    Public Overridable Property Thumb() As Boolean
        Get
            Return _Thumb
        End Get
        Set(ByVal Value As Boolean)
            _Thumb = Value
        End Set
    End Property
#End Region

#Region " Pages events "
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        If Me.ImageUrl IsNot Nothing And Me.ImageUrl <> "" Then
            If Me.Thumb = True Then

                ' Example: ImageUrl "~/pics/a b.jpg" gives p "a b.jpg", sent URL-encoded, and d
                ' "~\pics\" with a trailing backslash. The handler joins d and p to get the image
                ' path.
                Dim p As String = System.IO.Path.GetFileName(Me.ImageUrl)
                Dim d As String = System.IO.Path.GetDirectoryName(Me.ImageUrl) + "\"
                ' Thumb is always True here, so the query always carries thumb=True, and the
                ' rewritten ImageUrl is what the base control renders.
                Me.ImageUrl = String.Format("~/ThumbHandler.ashx?w={0}&h={1}&img={2}&path={3}&thumb={4}", Width.Value, Height.Value, HttpUtility.UrlEncode(p), d, Me.Thumb)
            End If
        End If
        MyBase.Render(writer)
    End Sub
#End Region

End Class
