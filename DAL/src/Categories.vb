''' <summary>
''' Maps one category row to four properties and runs the category stored procedures through
''' DALBase, and each call opens and closes its own connection. AddNewCategory reads Title, Detail
''' and Position, and UpdateCategory reads ID as well, so set those properties before either call.
''' The count, delete and list methods take the category ID as an argument, or nothing, and ignore
''' the properties. Adds and updates return the affected-row count from ExecuteNoneQuery. Counts and
''' deletes return the procedure's scalar, passed through CInt.
''' </summary>
Public Class Categories
    Inherits DALBase

    Private _ID As Integer
    Private _Title As String
    Private _Detail As String
    Private _Position As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property
    Public Property Detail() As String
        Get
            Return _Detail
        End Get
        Set(ByVal Value As String)
            _Detail = Value
        End Set
    End Property
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal Value As Integer)
            _Position = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the affected-row count, not the new category's ID.
    ''' </summary>
    Public Function AddNewCategory() As Integer
        Return ExecuteNoneQuery(CommandType.StoredProcedure, "AddNewCategory", _
                New SqlParameter("@CategoryTitle", Title), _
                New SqlParameter("@CategoryDetail", Detail), _
                New SqlParameter("@CategoryPosition", Position))
    End Function


    Public Function GetTopicCountByCategoryID(ByVal CategoryID As Integer) As Integer
        ' CInt turns a missing result (Nothing) into 0, but a DBNull result throws
        ' InvalidCastException.
        Return CInt(ExecuteScaler(CommandType.StoredProcedure, "GetTopicCountByCategoryID", _
                  New SqlParameter("@CategoryID", CategoryID)))

    End Function


    Public Function GetCategoryCountByCategoryID(ByVal CategoryID As Integer) As Integer
        Return CInt(ExecuteScaler(CommandType.StoredProcedure, "GetCategoryCountByCategoryID", _
             New SqlParameter("@CategoryID", CategoryID)))

    End Function
    Public Function DeleteCategoryByCategoryID(ByVal CategoryID As Integer) As Integer
        ' Reads the procedure's scalar result rather than the affected-row count, so the value
        ' depends on what the procedure selects. With no row it is 0.
        Return CInt(ExecuteScaler(CommandType.StoredProcedure, "DeleteCategoryByCategoryID", _
             New SqlParameter("@CategoryID", CategoryID)))

    End Function


    Public Function UpdateCategory() As Integer
        Return ExecuteNoneQuery(CommandType.StoredProcedure, "UpdateCategory", _
               New SqlParameter("@CategoryID", ID), _
               New SqlParameter("@CategoryTitle", Title), _
               New SqlParameter("@CategoryDetail", Detail), _
               New SqlParameter("@CategoryPosition", Position))
    End Function

    Public Function GetAllCotegories() As DataSet
        Return ExecuteDataset(CommandType.StoredProcedure, "GetAllCotegories")
    End Function

End Class
