' Maps one comment's fields onto stored-procedure parameters and runs comment queries through the
' DALBase helpers, each of which opens and closes its own connection. A caller sets the properties
' first and then calls AddNewComment, which reads them at call time. The lookup and delete methods
' take their key as an argument and do not use the properties.
Imports System.Data.SqlClient

Public Class Comments
    Inherits DALBase
    Private _ID As Integer
    Private _TopicID As Integer
    Private _Body As String
    Private _WriterName As String
    Private _WriterEmail As String
    Private _WriterUrl As String
    Private _UserID As String
    Private _WriterIsRegisteredUser As Boolean
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Public Property TopicID() As Integer
        Get
            Return _TopicID
        End Get
        Set(ByVal Value As Integer)
            _TopicID = Value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return _Body
        End Get
        Set(ByVal Value As String)
            _Body = Value
        End Set
    End Property
    Public Property WriterName() As String
        Get
            Return _WriterName
        End Get
        Set(ByVal Value As String)
            _WriterName = Value
        End Set
    End Property
    Public Property WriterEmail() As String
        Get
            Return _WriterEmail
        End Get
        Set(ByVal Value As String)
            _WriterEmail = Value
        End Set
    End Property
    Public Property WriterUrl() As String
        Get
            Return _WriterUrl
        End Get
        Set(ByVal Value As String)
            _WriterUrl = Value
        End Set
    End Property
    Public Property UserID() As String
        Get
            Return _UserID
        End Get
        Set(ByVal Value As String)
            _UserID = Value
        End Set
    End Property
    Public Property WriterIsRegisteredUser() As Boolean
        Get
            Return _WriterIsRegisteredUser
        End Get
        Set(ByVal Value As Boolean)
            _WriterIsRegisteredUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns what ExecuteNonQuery reports, a count of affected rows, not the new comment's id.
    ''' The seven properties are read when this runs, so any left unset are sent as their defaults:
    ''' zero, False, or Nothing for the strings.
    ''' </summary>
    Public Function AddNewComment() As Integer
        Return ExecuteNoneQuery(CommandType.StoredProcedure, "AddNewComment", _
            New SqlParameter("@CommentTopicID", TopicID), _
            New SqlParameter("@CommentBody", Body), _
            New SqlParameter("@CommentWriterName", WriterName), _
            New SqlParameter("@CommentWriterEmail", WriterEmail), _
            New SqlParameter("@CommentWriterUrl", WriterUrl), _
            New SqlParameter("@UserID", UserID), _
            New SqlParameter("@CommentWriterIsRegisteredUser", WriterIsRegisteredUser))
    End Function

    Public Function GetAllCommentByTopicID(ByVal TopicID As Integer) As DataSet
        Return ExecuteDataset(CommandType.StoredProcedure, "GetAllCommentByTopicID", _
              New SqlParameter("@TopicID", TopicID))
    End Function

    ''' <summary>
    ''' Returns the affected-row count reported by ExecuteNonQuery, as AddNewComment does.
    ''' </summary>
    Public Function DeleteCommentByCommentID(ByVal CommentID As Integer) As Integer
        Return ExecuteNoneQuery(CommandType.StoredProcedure, "DeleteCommentByCommentID", _
             New SqlParameter("@CommentID", CommentID))
    End Function
End Class
