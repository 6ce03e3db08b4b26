-- The site's database, on the connection string defaultconstr: tables, views and the stored
-- procedures that the DAL calls, with the parameter names it sends.
CREATE TABLE Categories (
  CategoryID INT IDENTITY(1,1) PRIMARY KEY,
  CategoryTitle NVARCHAR(100) NOT NULL,
  CategoryDetail NVARCHAR(500) NULL,
  CategoryPosition INT NOT NULL
);
CREATE TABLE Users (
  UserID NVARCHAR(128) PRIMARY KEY,
  UserName NVARCHAR(100) NOT NULL,
  UserIsActive BIT NOT NULL DEFAULT 0
);
CREATE TABLE Topics (
  TopicID INT IDENTITY(1,1) PRIMARY KEY,
  TopicCategoryID INT NOT NULL,
  TopicAuthorUserID NVARCHAR(128) NOT NULL,
  TopicTitle NVARCHAR(200) NOT NULL,
  TopicSummary NVARCHAR(1000) NOT NULL,
  TopicKeyWord NVARCHAR(200) NOT NULL,
  TopicBody NVARCHAR(MAX) NOT NULL,
  TopicAddDate DATETIME NOT NULL,
  TopicUpDate DATETIME NULL,
  TopicViewCounter INT NOT NULL,
  TopicTotalRate INT NOT NULL,
  TopicCountRate INT NOT NULL,
  TopicStatus INT NOT NULL
);
CREATE TABLE Comments (
  CommentID INT IDENTITY(1,1) PRIMARY KEY,
  CommentTopicID INT NOT NULL,
  CommentBody NVARCHAR(MAX) NOT NULL,
  CommentWriterName NVARCHAR(100) NULL,
  CommentWriterEmail NVARCHAR(200) NULL,
  CommentWriterUrl NVARCHAR(200) NULL,
  UserID NVARCHAR(128) NULL,
  CommentWriterIsRegisteredUser BIT NOT NULL,
  CommentAddDate DATETIME NOT NULL
);
CREATE TABLE PasswordRecovery (
  PasswordRecoveryID INT IDENTITY(1,1) PRIMARY KEY,
  PasswordRecoveryUserID NVARCHAR(128) NOT NULL,
  PasswordRecoveryCode NVARCHAR(50) NOT NULL,
  PasswordRecoveryExpireDate DATETIME NOT NULL
);
CREATE TABLE UserActivation (
  UserActivationID INT IDENTITY(1,1) PRIMARY KEY,
  UserID NVARCHAR(128) NOT NULL,
  ActiveCode NVARCHAR(50) NOT NULL
);
GO
-- A topic with its author's name and its final rate: the rates' total over their count.
CREATE VIEW TopicsView AS
SELECT Topics.TopicID, Topics.TopicCategoryID, Topics.TopicAuthorUserID, Users.UserName AS TopicAuthorName,
  Topics.TopicTitle, Topics.TopicSummary, Topics.TopicKeyWord, Topics.TopicBody, Topics.TopicAddDate,
  Topics.TopicUpDate, Topics.TopicViewCounter,
  CASE WHEN Topics.TopicCountRate = 0 THEN 0 ELSE Topics.TopicTotalRate / Topics.TopicCountRate END AS TopicFinalRate,
  Topics.TopicStatus
FROM Topics LEFT JOIN Users ON Users.UserID = Topics.TopicAuthorUserID;
GO

CREATE PROCEDURE AddNewCategory @CategoryTitle NVARCHAR(100), @CategoryDetail NVARCHAR(500), @CategoryPosition INT
AS
INSERT INTO Categories (CategoryTitle, CategoryDetail, CategoryPosition)
VALUES (@CategoryTitle, @CategoryDetail, @CategoryPosition);
GO
CREATE PROCEDURE UpdateCategory @CategoryID INT, @CategoryTitle NVARCHAR(100), @CategoryDetail NVARCHAR(500), @CategoryPosition INT
AS
UPDATE Categories SET CategoryTitle = @CategoryTitle, CategoryDetail = @CategoryDetail, CategoryPosition = @CategoryPosition
WHERE CategoryID = @CategoryID;
GO
CREATE PROCEDURE GetAllCotegories
AS
SELECT * FROM Categories ORDER BY CategoryPosition, CategoryID;
GO
CREATE PROCEDURE DeleteCategoryByCategoryID @CategoryID INT
AS
DELETE FROM Categories WHERE CategoryID = @CategoryID;
SELECT @@ROWCOUNT;
GO
CREATE PROCEDURE GetCategoryCountByCategoryID @CategoryID INT
AS
SELECT COUNT(*) FROM Categories WHERE CategoryID = @CategoryID;
GO
CREATE PROCEDURE GetTopicCountByCategoryID @CategoryID INT
AS
SELECT COUNT(*) FROM Topics WHERE TopicCategoryID = @CategoryID;
GO

CREATE PROCEDURE AddNewComment @CommentTopicID INT, @CommentBody NVARCHAR(MAX), @CommentWriterName NVARCHAR(100) = NULL,
  @CommentWriterEmail NVARCHAR(200) = NULL, @CommentWriterUrl NVARCHAR(200) = NULL, @UserID NVARCHAR(128) = NULL,
  @CommentWriterIsRegisteredUser BIT
AS
INSERT INTO Comments (CommentTopicID, CommentBody, CommentWriterName, CommentWriterEmail, CommentWriterUrl, UserID,
  CommentWriterIsRegisteredUser, CommentAddDate)
VALUES (@CommentTopicID, @CommentBody, @CommentWriterName, @CommentWriterEmail, @CommentWriterUrl, @UserID,
  @CommentWriterIsRegisteredUser, GETDATE());
GO
CREATE PROCEDURE GetAllCommentByTopicID @TopicID INT
AS
SELECT * FROM Comments WHERE CommentTopicID = @TopicID ORDER BY CommentID;
GO
CREATE PROCEDURE DeleteCommentByCommentID @CommentID INT
AS
DELETE FROM Comments WHERE CommentID = @CommentID;
GO

-- A new topic is active (TopicStatus 1) from the start; UpdateTopicStatus with 0 hides it.
CREATE PROCEDURE AddNewTopic @TopicCategoryID INT, @TopicAuthorUserID NVARCHAR(128), @TopicTitle NVARCHAR(200),
  @TopicSummary NVARCHAR(1000), @TopicKeyWord NVARCHAR(200), @TopicBody NVARCHAR(MAX)
AS
INSERT INTO Topics (TopicCategoryID, TopicAuthorUserID, TopicTitle, TopicSummary, TopicKeyWord, TopicBody,
  TopicAddDate, TopicViewCounter, TopicTotalRate, TopicCountRate, TopicStatus)
VALUES (@TopicCategoryID, @TopicAuthorUserID, @TopicTitle, @TopicSummary, @TopicKeyWord, @TopicBody, GETDATE(), 0, 0, 0, 1);
GO
CREATE PROCEDURE AddTopicRate @TopicID INT, @RateValue INT
AS
UPDATE Topics SET TopicTotalRate = TopicTotalRate + @RateValue, TopicCountRate = TopicCountRate + 1
WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE AddTopicViewCounter @TopicID INT
AS
UPDATE Topics SET TopicViewCounter = TopicViewCounter + 1 WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE UpdateTopic @TopicID INT, @TopicCategoryID INT, @TopicTitle NVARCHAR(200),
  @TopicSummary NVARCHAR(1000), @TopicKeyWord NVARCHAR(200), @TopicBody NVARCHAR(MAX)
AS
UPDATE Topics SET TopicCategoryID = @TopicCategoryID, TopicTitle = @TopicTitle, TopicSummary = @TopicSummary,
  TopicKeyWord = @TopicKeyWord, TopicBody = @TopicBody, TopicUpDate = GETDATE()
WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE UpdateTopicStatus @TopicID INT, @TopicStatus INT
AS
UPDATE Topics SET TopicStatus = @TopicStatus WHERE TopicID = @TopicID;
GO
-- @SortBy names a column and @SortType is ASC or DESC; one CASE a type of column and direction.
CREATE PROCEDURE GetAllActiveTopicsByCategoryID @TopicCategoryID INT, @RowReturnCount INT, @SortBy NVARCHAR(50), @SortType NVARCHAR(4)
AS
SELECT TOP (@RowReturnCount) * FROM TopicsView WHERE TopicCategoryID = @TopicCategoryID AND TopicStatus = 1
ORDER BY
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicTitle' THEN TopicTitle WHEN 'TopicAuthorName' THEN TopicAuthorName END END,
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicAddDate' THEN TopicAddDate WHEN 'TopicUpDate' THEN TopicUpDate END END,
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicID' THEN TopicID WHEN 'TopicViewCounter' THEN TopicViewCounter WHEN 'TopicFinalRate' THEN TopicFinalRate END END,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicTitle' THEN TopicTitle WHEN 'TopicAuthorName' THEN TopicAuthorName END END DESC,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicAddDate' THEN TopicAddDate WHEN 'TopicUpDate' THEN TopicUpDate END END DESC,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicID' THEN TopicID WHEN 'TopicViewCounter' THEN TopicViewCounter WHEN 'TopicFinalRate' THEN TopicFinalRate END END DESC;
GO
CREATE PROCEDURE GetAllTopicsByUserID @UserID NVARCHAR(128), @SortBy NVARCHAR(50), @SortType NVARCHAR(4)
AS
SELECT * FROM TopicsView WHERE TopicAuthorUserID = @UserID
ORDER BY
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicTitle' THEN TopicTitle WHEN 'TopicAuthorName' THEN TopicAuthorName END END,
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicAddDate' THEN TopicAddDate WHEN 'TopicUpDate' THEN TopicUpDate END END,
  CASE WHEN @SortType = 'DESC' THEN NULL ELSE CASE @SortBy WHEN 'TopicID' THEN TopicID WHEN 'TopicViewCounter' THEN TopicViewCounter WHEN 'TopicFinalRate' THEN TopicFinalRate END END,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicTitle' THEN TopicTitle WHEN 'TopicAuthorName' THEN TopicAuthorName END END DESC,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicAddDate' THEN TopicAddDate WHEN 'TopicUpDate' THEN TopicUpDate END END DESC,
  CASE WHEN @SortType = 'DESC' THEN CASE @SortBy WHEN 'TopicID' THEN TopicID WHEN 'TopicViewCounter' THEN TopicViewCounter WHEN 'TopicFinalRate' THEN TopicFinalRate END END DESC;
GO
CREATE PROCEDURE GetAllActiveTopics
AS
SELECT * FROM TopicsView WHERE TopicStatus = 1 ORDER BY TopicID DESC;
GO
CREATE PROCEDURE GetTopicByTopicID @TopicID INT
AS
SELECT * FROM TopicsView WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE GetLastTopicByCategoryIDAndAuthoruserID @CategoryID INT, @AuthorUserID NVARCHAR(128)
AS
SELECT TOP 1 TopicID FROM Topics WHERE TopicCategoryID = @CategoryID AND TopicAuthorUserID = @AuthorUserID
ORDER BY TopicID DESC;
GO
CREATE PROCEDURE DeleteTopicByTopicID @TopicID INT
AS
DELETE FROM Topics WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE GetTopicCountByTopicID @TopicID INT
AS
SELECT COUNT(*) FROM Topics WHERE TopicID = @TopicID;
GO
CREATE PROCEDURE SearchTopics @Keyword NVARCHAR(200)
AS
SELECT * FROM TopicsView
WHERE TopicStatus = 1 AND (CHARINDEX(@Keyword, TopicTitle) > 0 OR CHARINDEX(@Keyword, TopicBody) > 0)
ORDER BY TopicID DESC;
GO

CREATE PROCEDURE GetUsers
AS
SELECT UserID, UserName, UserIsActive FROM Users ORDER BY UserName;
GO

-- A password recovery code is the user's until @HourToExpirePasswordRecoveryCode hours after it is made.
CREATE PROCEDURE AddNewPasswordRecoveryCode @UserID NVARCHAR(128), @HourToExpirePasswordRecoveryCode INT
AS
INSERT INTO PasswordRecovery (PasswordRecoveryUserID, PasswordRecoveryCode, PasswordRecoveryExpireDate)
VALUES (@UserID, NEWID(), DATEADD(HOUR, @HourToExpirePasswordRecoveryCode, GETDATE()));
SELECT TOP 1 PasswordRecoveryCode FROM PasswordRecovery WHERE PasswordRecoveryUserID = @UserID
ORDER BY PasswordRecoveryID DESC;
GO
CREATE PROCEDURE CheckPasswordRecoveryCodeAndPasswordRecoveryUserIDMatch @PasswordRecoveryUserID NVARCHAR(128), @PasswordRecoveryCode NVARCHAR(50)
AS
SELECT COUNT(*) FROM PasswordRecovery WHERE PasswordRecoveryUserID = @PasswordRecoveryUserID
AND PasswordRecoveryCode = @PasswordRecoveryCode AND PasswordRecoveryExpireDate > GETDATE();
GO

CREATE PROCEDURE AddNewUserActivationRecord @UserID NVARCHAR(128)
AS
INSERT INTO UserActivation (UserID, ActiveCode) VALUES (@UserID, NEWID());
SELECT TOP 1 ActiveCode FROM UserActivation WHERE UserID = @UserID ORDER BY UserActivationID DESC;
GO
CREATE PROCEDURE GetUserActivationCodeByUserID @UserID NVARCHAR(128)
AS
SELECT TOP 1 ActiveCode FROM UserActivation WHERE UserID = @UserID ORDER BY UserActivationID DESC;
GO
CREATE PROCEDURE CheckActiveCodeAndUserIDMatch @UserID NVARCHAR(128), @ActiveCode NVARCHAR(50)
AS
SELECT COUNT(*) FROM UserActivation WHERE UserID = @UserID AND ActiveCode = @ActiveCode;
GO
CREATE PROCEDURE ActiveUserByUserID @UserID NVARCHAR(128)
AS
UPDATE Users SET UserIsActive = 1 WHERE UserID = @UserID;
SELECT @@ROWCOUNT;
GO
CREATE PROCEDURE DeleteActivationRecordByUserID @UserID NVARCHAR(128)
AS
DELETE FROM UserActivation WHERE UserID = @UserID;
GO
