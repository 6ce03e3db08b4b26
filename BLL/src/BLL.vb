Imports System.Data
Public Class Categories

#Region "Properties"

  ''' <summary>
  ''' Each instance owns one DAL.Categories object, and the public properties are copied onto it
  ''' just before an add or update call.
  ''' </summary>
  Private Category As New DAL.Categories

  Public Property ID As Integer
  Public Property Title As String
  Public Property Detail As String
  Public Property Position As Integer

#End Region

#Region "Methods"

  ''' <summary>
  ''' ID is not copied here, so only Title, Detail and Position reach the data layer; the return
  ''' value is whatever DAL.Categories.AddNewCategory reports.
  ''' </summary>
  Public Function AddNewCategory() As Integer
    Category.Title = Title
    Category.Detail = Detail
    Category.Position = Position

    Return Category.AddNewCategory()
  End Function
  Public Function GetTopicCountByCategoryID(ByVal CategoryID As Integer) As Integer
    Return Category.GetTopicCountByCategoryID(CategoryID)
  End Function

  ''' <summary>
  ''' Unlike AddNewCategory, ID is copied first so the data layer knows which existing row to
  ''' change.
  ''' </summary>
  Public Function UpdateCategory() As Boolean
    Category.ID = ID
    Category.Title = Title
    Category.Detail = Detail
    Category.Position = Position

    Return Category.UpdateCategory()
  End Function
  Public Function GetAllCotegories() As DataSet
    Return Category.GetAllCotegories()
  End Function

  Public Function DeleteCategoryByCategoryID(ByVal CategoryID As Integer) As Integer
    Return Category.DeleteCategoryByCategoryID(CategoryID)
  End Function
  ''' <summary>
  ''' The DAL result is converted implicitly to Boolean; for a numeric count, 0 gives False and any
  ''' other value gives True.
  ''' </summary>
  Public Function CategoryExist(CategoryID As Integer) As Boolean
    Return Category.GetCategoryCountByCategoryID(CategoryID)
  End Function

#End Region

End Class

Public Class Comments

#Region "Properties"

  ''' <summary>
  ''' Holds the DAL.Comments object that AddNewComment fills from this instance's properties.
  ''' </summary>
  Private Comment As New DAL.Comments

  Public Property ID As Integer
  Public Property TopicID As Integer
  Public Property Body As String
  Public Property WriterName As String
  Public Property WriterEmail As String
  Public Property WriterUrl As String
  Public Property UserID As String
  Public Property WriterIsRegisteredUser As Boolean

#End Region

#Region "Methods"

  ''' <summary>
  ''' Every property except ID is copied onto the DAL object before the insert.
  ''' </summary>
  Public Function AddNewComment() As Boolean
    Comment.TopicID = TopicID
    Comment.Body = Body
    Comment.WriterName = WriterName
    Comment.WriterEmail = WriterEmail
    Comment.WriterUrl = WriterUrl
    Comment.UserID = UserID
    Comment.WriterIsRegisteredUser = WriterIsRegisteredUser

    Return Comment.AddNewComment()
  End Function
  Public Function GetAllCommentByTopicID(TopicID As Integer) As DataSet
    Return Comment.GetAllCommentByTopicID(TopicID)
  End Function
  Public Function DeleteCommentByCommentID(ByVal CommentID As Integer) As Integer
    Return Comment.DeleteCommentByCommentID(CommentID)
  End Function

#End Region

End Class

Public Class Logs

  Dim Log As New DAL.Logs

  ''' <summary>
  ''' Returns an open SqlDataReader, which keeps its connection busy until the caller closes it.
  ''' </summary>
  Public Function GetLogs() As SqlClient.SqlDataReader
    Return Log.GetLogs
  End Function

End Class

Public Class Topics

#Region "Properties"

  Private Topic As New DAL.Topics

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
  Public Property FinalRate As Integer

#End Region

#Region "Methods"

  ''' <summary>
  ''' No property of this instance is passed on here; the DAL object is queried as it stands.
  ''' </summary>
  Public Function GetAllAvtiveTopics() As DataSet
    Return Topic.GetAllAvtiveTopics()
  End Function

#End Region

End Class

Public Class Users

  Dim User As New DAL.Users

  Public Function GetUsers() As DataSet
    Return User.GetUsers
  End Function

End Class
