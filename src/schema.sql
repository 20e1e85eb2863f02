-- The user log-in records of the site and the stored procedures that bradatroUtiltiyLog calls (SQL Server).
CREATE TABLE userLogInfo (
    userID decimal(18, 0) IDENTITY(1, 1) PRIMARY KEY,
    userLogName varchar(50) NOT NULL,
    userPassword varchar(50) NOT NULL,
    userName varchar(50) NOT NULL,
    userType char(1) NOT NULL,
    userActive char(1) NOT NULL,
    userCreatedOn datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE PROCEDURE bigSelectLogInfo AS
    SELECT userID, userLogName, userPassword, userName, userType, userActive, userCreatedOn FROM userLogInfo
GO
CREATE PROCEDURE spInsertUserLogInfo @userLogName varchar(50), @userPassword varchar(50), @userName varchar(50),
    @userType char(1), @userActive char(1) AS
    INSERT INTO userLogInfo (userLogName, userPassword, userName, userType, userActive)
    VALUES (@userLogName, @userPassword, @userName, @userType, @userActive)
GO
CREATE PROCEDURE spUpdateUserLogInfo @userLogName varchar(50), @userPassword varchar(50), @userName varchar(50),
    @userType char(1), @userActive char(1), @userID decimal(18, 0) AS
    UPDATE userLogInfo SET userLogName = @userLogName, userPassword = @userPassword, userName = @userName,
        userType = @userType, userActive = @userActive
    WHERE userID = @userID
GO
CREATE PROCEDURE spDeleteUserByID @userID decimal(18, 0) AS
    DELETE FROM userLogInfo WHERE userID = @userID
GO
CREATE PROCEDURE spSelectUserByUserID @userID decimal(18, 0) AS
    SELECT userID, userLogName, userPassword, userName, userType, userActive, userCreatedOn FROM userLogInfo
    WHERE userID = @userID
GO
CREATE PROCEDURE spSelectAuthenticateUser @name varchar(50), @password varchar(50), @myCount decimal(18, 0) OUTPUT AS
    SELECT @myCount = COUNT(*) FROM userLogInfo WHERE userLogName = @name AND userPassword = @password
GO
CREATE PROCEDURE spSelectUserLogID @name varchar(50), @password varchar(50), @myCount decimal(18, 0) OUTPUT AS
    SELECT @myCount = userID FROM userLogInfo WHERE userLogName = @name AND userPassword = @password
GO
CREATE PROCEDURE spSelectPasswordByEmail @userName varchar(50), @password varchar(50) OUTPUT AS
    SELECT @password = userPassword FROM userLogInfo WHERE userName = @userName
GO
