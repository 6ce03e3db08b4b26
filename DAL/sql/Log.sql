-- The log database, on the connection string defaultconstr_log.
CREATE TABLE Logs (
  LogID INT IDENTITY(1,1) PRIMARY KEY,
  LogDate DATETIME NOT NULL,
  LogMessage NVARCHAR(MAX) NOT NULL
);
GO
CREATE PROCEDURE GetLogs
AS
SELECT * FROM Logs ORDER BY LogID DESC;
GO
