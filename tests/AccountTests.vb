''' <summary>
''' Checks the password-recovery and account-activation calls of DAL against the in-memory server
''' that Database.Start brings up once per run. Each code must match only the user it was made for.
''' Recovery codes are also tied to the expiry that the configuration gives. Activation is checked
''' end to end, from making the code to the user's active flag and the removal of the record.
''' </summary>
Public Class AccountTests

  Public Sub New()
    Database.Start()
  End Sub

  <Fact>
  Public Sub RecoveryCodeMatchesItsOwnUserUntilItExpires()
    Dim Recovery As New DAL.PasswordRecovery
    Dim AnnCode = Recovery.AddNewPasswordRecoveryCode("u9a")
    ' Two users get codes at once, so the cross check below shows that a code belongs to one user
    ' and not to the latest call.
    Dim BobCode = Recovery.AddNewPasswordRecoveryCode("u9b")
    Assert.True(Recovery.CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch("u9a", AnnCode))
    Assert.True(Recovery.CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch("u9b", BobCode))
    Assert.False(Recovery.CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch("u9a", BobCode))
    Assert.False(Recovery.CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch("u9a", "wrong"))

    ' With an expiry of zero hours, a new code is already expired, so its check must fail. The
    ' Finally puts the setting back, so that later tests get codes that last.
    ConfigurationManager.AppSettings("HourToExpirePasswordRecoveryCode") = "0"
    Try
      Dim Expired = Recovery.AddNewPasswordRecoveryCode("u9a")
      Assert.False(Recovery.CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch("u9a", Expired))
    Finally
      ConfigurationManager.AppSettings("HourToExpirePasswordRecoveryCode") = "24"
    End Try
  End Sub

  <Fact>
  Public Sub AccountIsActivatedByItsCode()
    Database.Execute("INSERT INTO Users (UserID, UserName, UserIsActive) VALUES ('u10', 'Gus', 0)")
    Dim Activation As New DAL.UserActivation
    Dim Code = Activation.AddNewUserActivationRecord("u10")
    Assert.Equal(Code, Activation.GetUserActivationCodeByUserID("u10"))
    Assert.True(Activation.CheckActiveCodeAndUserIDMatch("u10", Code))
    Assert.False(Activation.CheckActiveCodeAndUserIDMatch("u10", "wrong"))
    ' The 1 is the one user row changed, and the next line reads the flag back through GetUsers to
    ' see it set.
    Assert.Equal(1, Activation.ActiveUserByUserID("u10"))
    Assert.True(New DAL.Users().GetUsers().Tables(0).Select("UserID = 'u10'")(0)("UserIsActive"))
    Assert.True(Activation.DeleteActivationRecordByUserID("u10"))
    ' A second delete finds no record, so the result is true only when an activation record
    ' existed.
    Assert.False(Activation.DeleteActivationRecordByUserID("u10"))
  End Sub

End Class
