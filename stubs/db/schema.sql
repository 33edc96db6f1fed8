-- MariaDB stand-in for the DORLEMEX application's SQL Server database: the tables and stored procedures ObtaVia calls in DB mode.
-- Load with: mysql < stubs/db/schema.sql   (re-runnable; inserts no rows)
-- Inside the procedures every column is qualified with a table alias, because an unqualified
-- name that matches a parameter (UserKey, Path, ...) means the parameter, not the column.
-- Paths are '/'-separated, relative to the project root ('' = the root), and are compared
-- with leading and trailing '/' trimmed and case-insensitively.

CREATE DATABASE IF NOT EXISTS dorlemex CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE dorlemex;

CREATE TABLE IF NOT EXISTS Users (
    UserID VARCHAR(100) NOT NULL PRIMARY KEY,
    Password VARCHAR(500) NULL,          -- stored encrypted; the app decrypts it
    UserKey BIGINT NOT NULL,
    CompanyKey BIGINT NOT NULL
);

CREATE TABLE IF NOT EXISTS WebDavLog (
    WebDavLogKey CHAR(36) NOT NULL PRIMARY KEY,
    CompanyKey BIGINT NULL,
    UserKey BIGINT NULL,
    Method VARCHAR(20) NULL,
    URL VARCHAR(2000) NULL,
    ResponseCode INT NULL,
    Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS WebDavSecurity (
    SecurityKey BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey BIGINT NOT NULL,
    UserKey BIGINT NOT NULL,
    ProjectNumber VARCHAR(100) NOT NULL,
    Path VARCHAR(1000) NOT NULL DEFAULT '',
    ViewFolder TINYINT NOT NULL DEFAULT 0,
    AddFolder TINYINT NOT NULL DEFAULT 0,
    AddFile TINYINT NOT NULL DEFAULT 0,
    UpdateFile TINYINT NOT NULL DEFAULT 0,
    DeleteFile TINYINT NOT NULL DEFAULT 0,
    DeleteFolder TINYINT NOT NULL DEFAULT 0,
    RenameMoveFolder TINYINT NOT NULL DEFAULT 0,
    RenameMoveFile TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Attachments (
    AttachmentKey BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey BIGINT NOT NULL,
    AssociatedEntity VARCHAR(100) NOT NULL,
    EntityKey BIGINT NOT NULL,
    AddedBy BIGINT NULL,
    FileName VARCHAR(500) NOT NULL,
    Comments TEXT NULL,
    Path VARCHAR(1000) NULL,
    Size BIGINT NULL,
    Created DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

DROP PROCEDURE IF EXISTS sptUserGetByID;
DROP PROCEDURE IF EXISTS sptWebDavLogInsert;
DROP PROCEDURE IF EXISTS sptWebDavLogUpdateResponse;
DROP PROCEDURE IF EXISTS sptWebDavLogUpdateUser;
DROP PROCEDURE IF EXISTS sptWebDavSecurityGet;
DROP PROCEDURE IF EXISTS sptWebDavSecurityUpdatePath;
DROP PROCEDURE IF EXISTS sptWebDavSecurityDeletePath;
DROP PROCEDURE IF EXISTS sptAttachmentInsertWebDav;

DELIMITER $$

CREATE PROCEDURE sptUserGetByID(IN UserID VARCHAR(100))
BEGIN
    SELECT u.UserID, u.Password, u.UserKey, u.CompanyKey
    FROM Users u
    WHERE u.UserID = UserID;
END$$

CREATE PROCEDURE sptWebDavLogInsert(IN CompanyKey BIGINT, IN UserKey BIGINT, IN Method VARCHAR(20),
                                    IN URL VARCHAR(2000), OUT WebDavLogKey CHAR(36))
BEGIN
    DECLARE newKey CHAR(36) DEFAULT UUID();
    INSERT INTO WebDavLog (WebDavLogKey, CompanyKey, UserKey, Method, URL, Created)
    VALUES (newKey, CompanyKey, UserKey, Method, URL, NOW());
    SET WebDavLogKey = newKey;
END$$

CREATE PROCEDURE sptWebDavLogUpdateResponse(IN WebDavLogKey CHAR(36), IN ResponseCode INT)
BEGIN
    UPDATE WebDavLog l SET l.ResponseCode = ResponseCode
    WHERE l.WebDavLogKey = WebDavLogKey;
END$$

CREATE PROCEDURE sptWebDavLogUpdateUser(IN WebDavLogKey CHAR(36), IN CompanyKey BIGINT, IN UserKey BIGINT)
BEGIN
    UPDATE WebDavLog l SET l.CompanyKey = CompanyKey, l.UserKey = UserKey
    WHERE l.WebDavLogKey = WebDavLogKey;
END$$

-- Path NULL: every row of the user in the project. Otherwise the one row whose path is the
-- requested path or its nearest ancestor ('' is the ancestor of every path).
CREATE PROCEDURE sptWebDavSecurityGet(IN UserKey BIGINT, IN ProjectNumber VARCHAR(100), IN Path VARCHAR(1000))
BEGIN
    DECLARE req VARCHAR(1000);
    IF Path IS NULL THEN
        SELECT s.Path, s.ViewFolder, s.AddFolder, s.AddFile, s.UpdateFile, s.DeleteFile,
               s.DeleteFolder, s.RenameMoveFolder, s.RenameMoveFile, s.ProjectNumber, s.UserKey
        FROM WebDavSecurity s
        WHERE s.UserKey = UserKey AND s.ProjectNumber = ProjectNumber
        ORDER BY s.Path;
    ELSE
        SET req = LOWER(TRIM(BOTH '/' FROM Path));
        SELECT s.Path, s.ViewFolder, s.AddFolder, s.AddFile, s.UpdateFile, s.DeleteFile,
               s.DeleteFolder, s.RenameMoveFolder, s.RenameMoveFile, s.ProjectNumber, s.UserKey
        FROM WebDavSecurity s
        WHERE s.UserKey = UserKey AND s.ProjectNumber = ProjectNumber
          AND (LOWER(TRIM(BOTH '/' FROM s.Path)) = ''
               OR LOWER(TRIM(BOTH '/' FROM s.Path)) = req
               OR LEFT(req, CHAR_LENGTH(TRIM(BOTH '/' FROM s.Path)) + 1) = CONCAT(LOWER(TRIM(BOTH '/' FROM s.Path)), '/'))
        ORDER BY CHAR_LENGTH(TRIM(BOTH '/' FROM s.Path)) DESC, s.SecurityKey
        LIMIT 1;
    END IF;
END$$

-- Rows of the company and project at OriginalPath or below it get that prefix replaced by
-- NewPath. IsCopy = 1 inserts the renamed rows as copies and keeps the originals.
CREATE PROCEDURE sptWebDavSecurityUpdatePath(IN CompanyKey BIGINT, IN ProjectNumber VARCHAR(100),
                                             IN OriginalPath VARCHAR(1000), IN NewPath VARCHAR(1000),
                                             IN IsCopy TINYINT)
BEGIN
    DECLARE o VARCHAR(1000) DEFAULT LOWER(TRIM(BOTH '/' FROM IFNULL(OriginalPath, '')));
    DECLARE n VARCHAR(1000) DEFAULT TRIM(BOTH '/' FROM IFNULL(NewPath, ''));

    DROP TEMPORARY TABLE IF EXISTS tmpSecurityMove;
    CREATE TEMPORARY TABLE tmpSecurityMove AS
    SELECT s.SecurityKey, s.CompanyKey, s.UserKey, s.ProjectNumber,
           TRIM(BOTH '/' FROM CONCAT(n, IF(o = '', CONCAT('/', TRIM(BOTH '/' FROM s.Path)),
                                              SUBSTRING(TRIM(BOTH '/' FROM s.Path), CHAR_LENGTH(o) + 1)))) AS MovedPath,
           s.ViewFolder, s.AddFolder, s.AddFile, s.UpdateFile, s.DeleteFile,
           s.DeleteFolder, s.RenameMoveFolder, s.RenameMoveFile
    FROM WebDavSecurity s
    WHERE s.CompanyKey = CompanyKey AND s.ProjectNumber = ProjectNumber
      AND (o = ''
           OR LOWER(TRIM(BOTH '/' FROM s.Path)) = o
           OR LEFT(LOWER(TRIM(BOTH '/' FROM s.Path)), CHAR_LENGTH(o) + 1) = CONCAT(o, '/'));

    IF IFNULL(IsCopy, 0) <> 0 THEN
        INSERT INTO WebDavSecurity (CompanyKey, UserKey, ProjectNumber, Path, ViewFolder, AddFolder, AddFile,
                                    UpdateFile, DeleteFile, DeleteFolder, RenameMoveFolder, RenameMoveFile)
        SELECT t.CompanyKey, t.UserKey, t.ProjectNumber, t.MovedPath, t.ViewFolder, t.AddFolder, t.AddFile,
               t.UpdateFile, t.DeleteFile, t.DeleteFolder, t.RenameMoveFolder, t.RenameMoveFile
        FROM tmpSecurityMove t;
    ELSE
        UPDATE WebDavSecurity s JOIN tmpSecurityMove t ON t.SecurityKey = s.SecurityKey
        SET s.Path = t.MovedPath;
    END IF;

    DROP TEMPORARY TABLE IF EXISTS tmpSecurityMove;
END$$

-- Removes the rows of the company and project at Path or below it ('' = the whole project).
CREATE PROCEDURE sptWebDavSecurityDeletePath(IN CompanyKey BIGINT, IN ProjectNumber VARCHAR(100), IN Path VARCHAR(1000))
BEGIN
    DECLARE p VARCHAR(1000) DEFAULT LOWER(TRIM(BOTH '/' FROM IFNULL(Path, '')));
    DELETE s FROM WebDavSecurity s
    WHERE s.CompanyKey = CompanyKey AND s.ProjectNumber = ProjectNumber
      AND (p = ''
           OR LOWER(TRIM(BOTH '/' FROM s.Path)) = p
           OR LEFT(LOWER(TRIM(BOTH '/' FROM s.Path)), CHAR_LENGTH(p) + 1) = CONCAT(p, '/'));
END$$

CREATE PROCEDURE sptAttachmentInsertWebDav(IN CompanyKey BIGINT, IN AssociatedEntity VARCHAR(100), IN EntityKey BIGINT,
                                           IN AddedBy BIGINT, IN FileName VARCHAR(500), IN Comments TEXT,
                                           IN Path VARCHAR(1000), IN Size BIGINT)
BEGIN
    INSERT INTO Attachments (CompanyKey, AssociatedEntity, EntityKey, AddedBy, FileName, Comments, Path, Size, Created)
    VALUES (CompanyKey, AssociatedEntity, EntityKey, AddedBy, FileName, Comments, Path, Size, NOW());
END$$

DELIMITER ;

CREATE USER IF NOT EXISTS 'obtavia'@'localhost' IDENTIFIED BY 'obtavia';
CREATE USER IF NOT EXISTS 'obtavia'@'127.0.0.1' IDENTIFIED BY 'obtavia';
GRANT ALL ON dorlemex.* TO 'obtavia'@'localhost', 'obtavia'@'127.0.0.1';
FLUSH PRIVILEGES;
