''' <summary>
''' Returns every row of the GetUsers procedure as a DataSet.
''' </summary>
Public Class Users
    Inherits DALBase

    Public Function GetUsers() As DataSet
        Return ExecuteDataset(CommandType.StoredProcedure, "GetUsers")
    End Function

End Class
