-- RENVOLIN database: request rows, stored XMLs, response-code descriptions and the sender
-- reference counter, with the procedures the service calls. Runs on MariaDB; the parameter
-- names are those the service passes (without the @).
CREATE DATABASE IF NOT EXISTS renvolin;
CREATE USER IF NOT EXISTS 'renvolin'@'localhost' IDENTIFIED BY 'renvolin';
CREATE USER IF NOT EXISTS 'renvolin'@'127.0.0.1' IDENTIFIED BY 'renvolin';
GRANT ALL ON renvolin.* TO 'renvolin'@'localhost';
GRANT ALL ON renvolin.* TO 'renvolin'@'127.0.0.1';
USE renvolin;

-- Request_Status: 1 pending, 2 started, 3 complete.
CREATE TABLE IF NOT EXISTS tblRequest (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Request_XML LONGTEXT NOT NULL,
    Interface_Mode INT NOT NULL,
    Request_CreatedFrom VARCHAR(50) NOT NULL DEFAULT '',
    Request_Status INT NOT NULL DEFAULT 1,
    Request_CreateTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    Request_ProcessTime DATETIME NULL,
    Request_CompleteTime DATETIME NULL
);

-- Request_XML_Type: 1 answer, 2 host request, 3 host reply, 4 bank request of mode 0.
CREATE TABLE IF NOT EXISTS tblRequestXML (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Request_ID INT NOT NULL,
    Request_XML_Type INT NOT NULL,
    Request_XML LONGTEXT NOT NULL,
    Created_Time DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS tblResponseCode (
    RespCode VARCHAR(50) PRIMARY KEY,
    RespDesc VARCHAR(500) NOT NULL
);

INSERT IGNORE INTO tblResponseCode (RespCode, RespDesc) VALUES
    ('COMMUNICATIONFAILED', 'Communication with the host failed'),
    ('XMLTRANSFORMATION', 'The host reply could not be transformed'),
    ('000', 'Success'),
    ('E001', 'Request rejected by the host');

CREATE TABLE IF NOT EXISTS tblSenderRefNo (
    UserCode VARCHAR(50) PRIMARY KEY,
    LastRefNo INT NOT NULL
);

DELIMITER //

CREATE OR REPLACE PROCEDURE UspGetPendingRequest()
BEGIN
    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        GET DIAGNOSTICS CONDITION 1 @ErrorNumber = MYSQL_ERRNO, @ErrorMessage = MESSAGE_TEXT;
        SELECT @ErrorNumber AS ErrorNumber, @ErrorMessage AS ErrorMessage;
    END;
    SELECT ID, Request_XML, Interface_Mode, Request_CreatedFrom FROM tblRequest WHERE Request_Status = 1 ORDER BY ID;
    SELECT DISTINCT Request_CreatedFrom FROM tblRequest WHERE Request_Status = 1;
END //

CREATE OR REPLACE PROCEDURE UspInserXMlResponse(IN Request_ID INT, IN Request_XML_Type INT, IN Request_XML LONGTEXT)
BEGIN
    INSERT INTO tblRequestXML (Request_ID, Request_XML_Type, Request_XML) VALUES (Request_ID, Request_XML_Type, Request_XML);
END //

CREATE OR REPLACE PROCEDURE UspUpdateRequestStatus(IN Request_ID INT, IN Request_Status INT, IN TimeColumnName VARCHAR(50))
BEGIN
    UPDATE tblRequest SET tblRequest.Request_Status = Request_Status,
        tblRequest.Request_ProcessTime = IF(TimeColumnName = 'Request_ProcessTime', NOW(), tblRequest.Request_ProcessTime),
        tblRequest.Request_CompleteTime = IF(TimeColumnName = 'Request_CompleteTime', NOW(), tblRequest.Request_CompleteTime)
    WHERE tblRequest.ID = Request_ID;
END //

CREATE OR REPLACE PROCEDURE UspGetErrorDesc(IN RespCode VARCHAR(50))
BEGIN
    SELECT RespDesc FROM tblResponseCode WHERE tblResponseCode.RespCode = RespCode;
END //

-- The mode-1 bank request of a mode-0 request: stored as started, so the poll never picks it up.
CREATE OR REPLACE PROCEDURE UspCreateBankRequestL3Creation()
BEGIN
    INSERT INTO tblRequest (Request_XML, Interface_Mode, Request_CreatedFrom, Request_Status, Request_ProcessTime)
    VALUES ('', 1, 'L3Creation', 2, NOW());
    SELECT LAST_INSERT_ID() AS ID;
END //

CREATE OR REPLACE PROCEDURE usp_GetSenderRefnoforSwiftMesg(IN UserCode VARCHAR(50))
BEGIN
    INSERT INTO tblSenderRefNo (UserCode, LastRefNo) VALUES (UserCode, 1)
        ON DUPLICATE KEY UPDATE LastRefNo = LastRefNo + 1;
    SELECT LastRefNo FROM tblSenderRefNo WHERE tblSenderRefNo.UserCode = UserCode;
END //

DELIMITER ;
