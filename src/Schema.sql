-- The tables that the price list reads. SQL Server and SQLite both take this script.
CREATE TABLE tblIMS_GroupComponentProduct (
    iId INT NOT NULL PRIMARY KEY,
    iParentID INT NOT NULL,
    iTreeId INT NOT NULL,
    iType INT NOT NULL,
    chName NVARCHAR(200) NOT NULL,
    chNote NVARCHAR(500) NULL,
    iPrice BIGINT NULL,
    bwebshow BIT NOT NULL
);
CREATE TABLE tblIMS_UserAccess (
    iPId INT NOT NULL,
    iUserId INT NOT NULL
);
