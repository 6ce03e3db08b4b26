' Wraps two password-recovery stored procedures through the scalar helper inherited from DALBase.
' One issues a recovery code for a user, with an expiry in hours read from configuration. The
' other checks whether a code belongs to a given user.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.Oledb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Configuration

Public Class PasswordRecovery
    Inherits DALBase

    Public Function AddNewPasswordRecoveryCode(ByVal UserID As String) As String
        ' The setting is read on every call. A missing key gives CInt(Nothing), which is 0, and a
        ' non-numeric value throws.
        Dim HourToExpirePasswordRecoveryCode As Integer = CInt(ConfigurationManager.AppSettings("HourToExpirePasswordRecoveryCode"))
        Return CStr(Me.ExecuteScaler(CommandType.StoredProcedure, "AddNewPasswordRecoveryCode", _
               New SqlParameter("@UserID", UserID), _
               New SqlParameter("@HourToExpirePasswordRecoveryCode", HourToExpirePasswordRecoveryCode)))
    End Function

    Public Function CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch(ByVal PasswordRecoveryUserID As String, ByVal PasswordRecoveryCode As String) As Boolean
        Return CBool(Me.ExecuteScaler(CommandType.StoredProcedure, "CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch", _
               New SqlParameter("@PasswordRecoveryUserID", PasswordRecoveryUserID), _
               New SqlParameter("@PasswordRecoveryCode", PasswordRecoveryCode)))
    End Function

End Class
