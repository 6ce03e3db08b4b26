' Wraps the stored procedures for account activation codes. They create a code record for a user,
' read the code back, check a supplied code against a user, activate the user and delete the
' record. Each call goes through a helper inherited from DALBase, and its result is converted to
' the method's return type.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Public Class UserActivation
    Inherits DALBase

#Region "AddNewUserActivationRecord Function"
    Public Function AddNewUserActivationRecord(ByVal UserID As String) As String
        Return CStr(Me.ExecuteScaler(CommandType.StoredProcedure, "AddNewUserActivationRecord", _
               New SqlParameter("@UserID", UserID)))

    End Function

#End Region

#Region "CheckActiveCodeAndUserIDMatch Function"
    Public Function CheckActiveCodeAndUserIDMatch(ByVal UserID As String, ByVal ActiveCode As String) As Boolean
        ' CBool turns a numeric result of 0 into False and any nonzero value into True.
        Return CBool(Me.ExecuteScaler(CommandType.StoredProcedure, "CheckActiveCodeAndUserIDMatch", _
               New SqlParameter("@UserID", UserID), _
               New SqlParameter("@ActiveCode", ActiveCode)))

    End Function

#End Region

#Region "ActiveUserByUserID Function"
    Public Function ActiveUserByUserID(ByVal UserID As String) As Integer
        ' Activation uses the scalar helper rather than ExecuteNoneQuery, so the Integer returned
        ' is the procedure's first value, not a row count.
        Return CInt(Me.ExecuteScaler(CommandType.StoredProcedure, "ActiveUserByUserID", _
               New SqlParameter("@UserID", UserID)))

    End Function

#End Region

#Region "GetUserActivationCodeByUserID Function"
    Public Function GetUserActivationCodeByUserID(ByVal UserID As String) As String
        Return CStr(Me.ExecuteScaler(CommandType.StoredProcedure, "GetUserActivationCodeByUserID", _
               New SqlParameter("@UserID", UserID)))
    End Function
#End Region

#Region "DeleteActivationRecordByUserID Function"
    Public Function DeleteActivationRecordByUserID(ByVal UserID As String) As Boolean
        ' The helper's integer becomes a Boolean. For example, 0 gives False and 1 gives True, and
        ' so does any other nonzero value, including negatives.
        Return Me.ExecuteNoneQuery(CommandType.StoredProcedure, "DeleteActivationRecordByUserID", _
              New SqlParameter("@UserID", UserID)) <> 0
    End Function
#End Region
End Class
