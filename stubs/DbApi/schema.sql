-- Schema and seed of the database behind the database web API's stand-in (stubs/DbApi), written
-- from the SQL that Server.vb and FTPService.vb send. Loaded afresh on each run.
DROP DATABASE IF EXISTS elnotix;
CREATE DATABASE elnotix;
USE elnotix;

CREATE TABLE tblCustomers (
    CustomerID INT PRIMARY KEY,
    Name VARCHAR(100) NOT NULL,
    FTPServer VARCHAR(100) NOT NULL,
    FTPUsername VARCHAR(100) NOT NULL,
    FTPPassword VARCHAR(100) NOT NULL,
    FTPPath VARCHAR(255) NOT NULL
);

CREATE TABLE tblPlayers (
    PlayerID INT PRIMARY KEY,
    CustomerID INT NOT NULL REFERENCES tblCustomers (CustomerID),
    ConnectionID VARCHAR(64) NOT NULL UNIQUE,
    PlayerPath VARCHAR(255) NOT NULL,
    Instruction VARCHAR(10) NOT NULL DEFAULT '',
    Status INT NOT NULL DEFAULT 0,
    BackGroundColor VARCHAR(20) NOT NULL DEFAULT 'Black',
    IntervalKeepAlive INT NOT NULL DEFAULT 60,
    IntervalThumbnailUpload INT NOT NULL DEFAULT 300,
    IntervalLicenseCheck INT NOT NULL DEFAULT 3600,
    IsDebugging TINYINT NOT NULL DEFAULT 0,
    SoftwareVersion VARCHAR(50) NULL,
    Platform VARCHAR(10) NULL,
    ScreenWidth INT NULL,
    ScreenHeight INT NULL,
    Playlist VARCHAR(255) NULL
);

-- What each procedure did, one row a call.
CREATE TABLE tblPlayerActivity (
    ActivityID INT AUTO_INCREMENT PRIMARY KEY,
    ConnectionID VARCHAR(64) NOT NULL,
    Activity VARCHAR(30) NOT NULL,
    Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- EventType 1 event, 2 error, 9 audit.
CREATE TABLE tblPlayerEvents (
    EventID INT AUTO_INCREMENT PRIMARY KEY,
    ConnectionID VARCHAR(64) NOT NULL,
    EventType INT NOT NULL,
    Message TEXT NOT NULL,
    Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE tblMediaLog (
    MediaLoggingID INT AUTO_INCREMENT PRIMARY KEY,
    ConnectionID VARCHAR(64) NOT NULL,
    FileName VARCHAR(255) NOT NULL,
    Started DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Stopped DATETIME NULL
);

CREATE VIEW vw_GetPlayers AS
    SELECT p.ConnectionID, p.CustomerID, p.PlayerID, c.FTPServer, c.FTPUsername, c.FTPPassword,
           c.FTPPath, p.PlayerPath
    FROM tblPlayers p JOIN tblCustomers c ON c.CustomerID = p.CustomerID;

DELIMITER //

CREATE PROCEDURE PlayerLogOn(IN pConnectionID VARCHAR(64), IN pSoftwareVersion VARCHAR(50),
    IN pPlatform VARCHAR(10), IN pWidth INT, IN pHeight INT, OUT pBackGround VARCHAR(20),
    OUT pIntKeepAlive INT, OUT pIntThumbnailUpload INT, OUT pIntLicenseCheck INT, OUT pIsDebug TINYINT)
BEGIN
    UPDATE tblPlayers SET SoftwareVersion = pSoftwareVersion, Platform = pPlatform,
        ScreenWidth = pWidth, ScreenHeight = pHeight WHERE ConnectionID = pConnectionID;
    SELECT BackGroundColor, IntervalKeepAlive, IntervalThumbnailUpload, IntervalLicenseCheck, IsDebugging
        INTO pBackGround, pIntKeepAlive, pIntThumbnailUpload, pIntLicenseCheck, pIsDebug
        FROM tblPlayers WHERE ConnectionID = pConnectionID;
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'LogOn');
END //

CREATE PROCEDURE PlayerLogOff(IN pConnectionID VARCHAR(64))
BEGIN
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'LogOff');
END //

CREATE PROCEDURE PlayerKeepAlive(IN pConnectionID VARCHAR(64))
BEGIN
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'KeepAlive');
END //

CREATE PROCEDURE PlayerStartSync(IN pConnectionID VARCHAR(64))
BEGIN
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'StartSync');
END //

CREATE PROCEDURE PlayerStopSync(IN pConnectionID VARCHAR(64))
BEGIN
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'StopSync');
END //

CREATE PROCEDURE PlayerStartPlaylist(IN pConnectionID VARCHAR(64), IN pPlaylist VARCHAR(255))
BEGIN
    UPDATE tblPlayers SET Playlist = pPlaylist WHERE ConnectionID = pConnectionID;
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'StartPlaylist');
END //

CREATE PROCEDURE PlayerLogEvent(IN pConnectionID VARCHAR(64), IN pEventType INT, IN pMessage TEXT)
BEGIN
    INSERT INTO tblPlayerEvents (ConnectionID, EventType, Message) VALUES (pConnectionID, pEventType, pMessage);
END //

CREATE PROCEDURE PlayerStartMedia(IN pConnectionID VARCHAR(64), IN pFileName VARCHAR(255), OUT pMediaLoggingID INT)
BEGIN
    INSERT INTO tblMediaLog (ConnectionID, FileName) VALUES (pConnectionID, pFileName);
    SET pMediaLoggingID = LAST_INSERT_ID();
END //

CREATE PROCEDURE PlayerStopMedia(IN pMediaLoggingID INT)
BEGIN
    UPDATE tblMediaLog SET Stopped = NOW() WHERE MediaLoggingID = pMediaLoggingID AND Stopped IS NULL;
END //

-- Stands for the licence server: it always refuses.
CREATE PROCEDURE PlayerCheckLicense(IN pConnectionID VARCHAR(64))
BEGIN
    INSERT INTO tblPlayerActivity (ConnectionID, Activity) VALUES (pConnectionID, 'CheckLicense');
    SET @p1 = 0;
END //

DELIMITER ;

INSERT INTO tblCustomers VALUES (1, 'Test customer', '127.0.0.1', 'elnotix', 'elnotix', '/public_html');
INSERT INTO tblPlayers (PlayerID, CustomerID, ConnectionID, PlayerPath, BackGroundColor,
    IntervalKeepAlive, IntervalThumbnailUpload, IntervalLicenseCheck, IsDebugging)
    VALUES (1, 1, '1', '/players', '#203040', 3, 4, 30, 1);

CREATE USER IF NOT EXISTS 'elnotix'@'localhost' IDENTIFIED BY 'elnotix';
CREATE USER IF NOT EXISTS 'elnotix'@'127.0.0.1' IDENTIFIED BY 'elnotix';
GRANT ALL ON elnotix.* TO 'elnotix'@'localhost';
GRANT ALL ON elnotix.* TO 'elnotix'@'127.0.0.1';
