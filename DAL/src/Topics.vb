' Maps topic records to stored procedures through the command helpers inherited from DALBase.
' AddNewTopic and UpdateTopic read the instance's properties, so a caller fills those properties
' first and then calls the method. Every other method takes its inputs as arguments and ignores
' the properties. Lookups return a DataSet, an open SqlDataReader or a scalar converted with CInt,
' while writes return the helper's integer result unchanged.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class Topics
    Inherits DALBase

#Region "Property"
    ''' <summary>
    ''' This is the topic key. UpdateTopic sends it but AddNewTopic does not, so it only matters for
    ''' updates.
    ''' </summary>
    Public Property ID As Integer
    Public Property CategoryID As Integer
    Public Property AuthorUserID As String
    Public Property Title As String
    Public Property Summary As String
    Public Property KeyWord As String
    Public Property Body As String
    ''' <summary>
    ''' Neither write method sends AddDate through Status. These properties only hold whatever
    ''' values the caller assigns.
    ''' </summary>
    Public Property AddDate As DateTime
    Public Property UpDate As Object
    Public Property ViewCounter As Integer
    Public Property TotalRate As Integer
    Public Property CountRate As Integer
    Public Property Status As Integer

#End Region

#Region "AddNewTopic Function"
    ''' <summary>
    ''' Sends category, author, title, summary, keywords and body. The new topic's ID is not
    ''' returned here, because the result is whatever ExecuteNoneQuery yields.
    ''' </summary>
    Public Function AddNewTopic() As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "AddNewTopic", _
               New SqlParameter("@TopicCategoryID", CategoryID), _
               New SqlParameter("@TopicAuthorUserID", AuthorUserID), _
               New SqlParameter("@TopicTitle", Title), _
               New SqlParameter("@TopicSummary", Summary), _
               New SqlParameter("@TopicKeyWord", KeyWord), _
               New SqlParameter("@TopicBody", Body))
    End Function
#End Region

#Region "AddTopicRate"
    ''' <summary>
    ''' Passes a single rating value for one topic. The TotalRate and CountRate properties of this
    ''' instance are neither read nor updated.
    ''' </summary>
    Public Function AddTopicRate(TopicID As Integer, RateValue As Integer) As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "AddTopicRate", _
               New SqlParameter("@TopicID", TopicID), _
               New SqlParameter("@RateValue", RateValue))

    End Function
#End Region

#Region "AddTopicViewCounter"
    Public Function AddTopicViewCounter(TopicID As Integer) As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "AddTopicViewCounter", _
        New SqlParameter("@TopicID", TopicID))
    End Function
#End Region

#Region "Function UpdateTopic"

    ''' <summary>
    ''' Unlike AddNewTopic, this sends ID and leaves out AuthorUserID, so the author is never
    ''' changed through this method. ID must be set before calling.
    ''' </summary>
    Public Function UpdateTopic() As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "UpdateTopic", _
               New SqlParameter("@TopicID", ID), _
               New SqlParameter("@TopicCategoryID", CategoryID), _
               New SqlParameter("@TopicTitle", Title), _
               New SqlParameter("@TopicSummary", Summary), _
               New SqlParameter("@TopicKeyWord", KeyWord), _
               New SqlParameter("@TopicBody", Body))
    End Function
#End Region

#Region "Function UpdateTopicStatus"
    Public Function UpdateTopicStatus(ByVal TopicID As Integer, ByVal TopicStatus As Integer) As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "UpdateTopicStatus", _
           New SqlParameter("@TopicID", TopicID), _
           New SqlParameter("@TopicStatus", TopicStatus))
    End Function
#End Region

#Region "Function GetAllAvtiveTopicsByCategoryID"
    ''' <summary>
    ''' The CategoryID argument shadows the property of the same name, so the property is ignored.
    ''' The procedure called is GetAllActiveTopicsByCategoryID, which is spelled differently from
    ''' this method. SortBy and SortType go through as plain strings for the procedure to interpret.
    ''' </summary>
    Public Function GetAllAvtiveTopicsByCategoryID(ByVal CategoryID As Integer, ByVal RowReturnCount As Integer, ByVal SortBy As String, ByVal SortType As String) As DataSet
        Return Me.ExecuteDataset(CommandType.StoredProcedure, "GetAllActiveTopicsByCategoryID", _
               New SqlParameter("@TopicCategoryID", CategoryID), _
               New SqlParameter("@RowReturnCount", RowReturnCount), _
               New SqlParameter("@SortBy", SortBy), _
               New SqlParameter("@SortType", SortType))
    End Function
#End Region

#Region "Function GetAllTopicsByUserID"
    Public Function GetAllTopicsByUserID(ByVal UserID As String, ByVal SortBy As String, ByVal SortType As String) As DataSet
        Return Me.ExecuteDataset(CommandType.StoredProcedure, "GetAllTopicsByUserID", _
               New SqlParameter("@UserID", UserID), _
               New SqlParameter("@SortBy", SortBy), _
               New SqlParameter("@SortType", SortType))
    End Function
#End Region

#Region "Function GetAllAvtiveTopics"
    Public Function GetAllAvtiveTopics() As DataSet
        Return Me.ExecuteDataset(CommandType.StoredProcedure, "GetAllActiveTopics")
    End Function
#End Region

#Region "Function GetTopicByTopicID"
    ''' <summary>
    ''' Returns an open reader rather than a filled DataSet. The caller owns the reader and should
    ''' close it when done reading.
    ''' </summary>
    Public Function GetTopicByTopicID(ByVal TopicID As Integer) As SqlDataReader
        Return Me.ExecuteReader(CommandType.StoredProcedure, "GetTopicByTopicID", _
               New SqlParameter("@TopicID", TopicID))
    End Function
#End Region

#Region "Function GetLastTopicByCategoryIDAndAuthoruserID"
    Public Function GetLastTopicByCategoryIDAndAuthoruserID(ByVal CategoryID As Integer, _
                                                            ByVal AuthorUserID As String) As Integer
        ' The first value the procedure returns is converted with CInt, so it must be numeric or
        ' convertible to a number.
        Return CInt(Me.ExecuteScaler(CommandType.StoredProcedure, _
        "GetLastTopicByCategoryIDAndAuthoruserID", _
               New SqlParameter("@CategoryID", CategoryID), _
               New SqlParameter("@AuthorUserID", AuthorUserID)))
    End Function
#End Region

#Region "Function DeleteTopicByTopicID"
    Public Function DeleteTopicByTopicID(ByVal TopicID As Integer) As Integer
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "DeleteTopicByTopicID", _
               New SqlParameter("@TopicID", TopicID))
    End Function
#End Region

#Region "Function GetTopicCountByTopicID"
    Public Function GetTopicCountByTopicID(ByVal TopicID As Integer) As Integer
        Return CInt(Me.ExecuteScaler(CommandType.StoredProcedure, "GetTopicCountByTopicID", _
               New SqlParameter("@TopicID", TopicID)))
    End Function
#End Region

#Region "Function SearchTopics"
    ''' <summary>
    ''' The KeyWord argument shadows the KeyWord property, so the search uses only the value passed
    ''' in.
    ''' </summary>
    Public Function SearchTopics(ByVal KeyWord As String) As DataSet
        Return Me.ExecuteDataset(CommandType.StoredProcedure, "SearchTopics", _
               New SqlParameter("@Keyword", KeyWord))
    End Function
#End Region

End Class
