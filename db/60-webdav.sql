-- File storage: storage servers, the folder names of projects (tProject.WebDavProjectNumber/WebDavProjectName:
-- the names a project's folder was made with, when they differ), attachments, file history, per-folder view
-- rights and short links.

CREATE TABLE tWebDavServer (
    WebDavServerKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    URL VARCHAR(1000) NULL,
    ClientFolder VARCHAR(10) NULL,
    ClientSep VARCHAR(10) NULL,
    ProjectFolder VARCHAR(10) NULL,
    ProjectSep VARCHAR(10) NULL,
    Type INT NOT NULL DEFAULT 0,
    UserID VARCHAR(200) NULL,
    Password VARCHAR(500) NULL,
    RootPath VARCHAR(1000) NULL,
    AuthToken VARCHAR(2000) NULL
);

-- One row a file of a project's storage: Path is the folder under the project's folder, times are UTC.
CREATE TABLE tWebDavFile (
    FileKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    ProjectKey INT NOT NULL,
    Path VARCHAR(2000) NOT NULL DEFAULT '',
    FileName VARCHAR(300) NOT NULL,
    Description VARCHAR(4000) NULL,
    UploadDate DATETIME NULL,
    UploadedByKey INT NULL,
    LastModified DATETIME NULL,
    LastModifiedByKey INT NULL
);

-- A folder's view right for one user, or for everyone when UserKey is null (the user's own row wins). Path is
-- under the project's folder (ProjectKey > 0) or under the server's root (ProjectKey 0); what lies below a
-- hidden folder is hidden too, unless a row on it says otherwise.
CREATE TABLE tWebDavSecurity (
    WebDavSecurityKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ProjectKey INT NOT NULL DEFAULT 0,
    Path VARCHAR(2000) NOT NULL,
    UserKey INT NULL,
    ViewFolder TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tUrl (
    UrlKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    UserKey INT NULL,
    DestinationUrl VARCHAR(8000) NOT NULL,
    DateExpires DATETIME NULL,
    DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

DELIMITER //

CREATE PROCEDURE sptWebDavServerGet(IN WebDavServerKey INT)
BEGIN
    SELECT * FROM tWebDavServer s WHERE s.WebDavServerKey = WebDavServerKey;
END//

CREATE PROCEDURE sptWebDavServerGetList(IN CompanyKey INT)
BEGIN
    SELECT * FROM tWebDavServer s WHERE s.CompanyKey = CompanyKey ORDER BY s.WebDavServerKey;
END//

CREATE PROCEDURE sptOfficeGet(IN OfficeKey INT)
BEGIN
    SELECT * FROM tOffice o WHERE o.OfficeKey = OfficeKey;
END//

CREATE PROCEDURE sptProjectGetWebDavFolderNames(IN ProjectKey INT)
BEGIN
    SELECT p.ProjectKey, p.OfficeKey, p.ProjectNumber, p.ProjectName, p.WebDavProjectNumber, p.WebDavProjectName,
        p.FilesArchived, c.CustomerID, c.CompanyName, c.WebDavClientID, c.WebDavCompanyName
    FROM tProject p LEFT JOIN tCompany c ON c.CompanyKey = p.ClientKey
    WHERE p.ProjectKey = ProjectKey;
END//

-- A campaign's folder is named like a project's, after its ID and name.
CREATE PROCEDURE sptCampaignGetWebDavFolderNames(IN CampaignKey INT)
BEGIN
    SELECT NULL AS OfficeKey, m.CampaignID AS ProjectNumber, m.CampaignName AS ProjectName, NULL AS WebDavProjectNumber,
        NULL AS WebDavProjectName, 0 AS FilesArchived, c.CustomerID, c.CompanyName, c.WebDavClientID, c.WebDavCompanyName
    FROM tCampaign m LEFT JOIN tCompany c ON c.CompanyKey = m.ClientKey
    WHERE m.CampaignKey = CampaignKey;
END//

CREATE PROCEDURE sptProjectGetByNumber(IN CompanyKey INT, IN UserKey INT, IN ProjectNumber VARCHAR(50))
BEGIN
    SELECT p.* FROM tProject p WHERE p.CompanyKey = CompanyKey AND p.ProjectNumber = ProjectNumber;
END//

CREATE PROCEDURE sptAttachmentGet(IN AttachmentKey INT)
BEGIN
    SELECT * FROM tAttachment a WHERE a.AttachmentKey = AttachmentKey;
END//

CREATE PROCEDURE sptAttachmentDelete(IN AttachmentKey INT)
BEGIN
    DELETE FROM tAttachment WHERE tAttachment.AttachmentKey = AttachmentKey;
END//

CREATE PROCEDURE sptAttachmentInsertWebDav(IN CompanyKey INT, IN AssociatedEntity VARCHAR(50), IN EntityKey INT, IN AddedBy INT,
    IN FileName VARCHAR(300), IN Comments VARCHAR(4000), IN Path VARCHAR(2000), IN FileID VARCHAR(200), IN Size BIGINT, IN SafeFileName TINYINT)
BEGIN
    INSERT INTO tAttachment (CompanyKey, AssociatedEntity, EntityKey, AddedBy, DateAdded, FileName, Comments, Path, FileID, Size, SafeFileName)
    VALUES (CompanyKey, AssociatedEntity, EntityKey, AddedBy, NOW(), FileName, Comments, Path, FileID, IFNULL(Size, 0), IFNULL(SafeFileName, 0));
END//

-- Adds a row for each file of the storage's attachment folders (#attList, filled by the caller on the same
-- connection) that has none yet.
CREATE PROCEDURE sptWebDavAttachmentSync(IN CompanyKey INT, IN UserKey INT)
BEGIN
    UPDATE `#attList` l SET l.AddAttachment = 1
    WHERE NOT EXISTS (SELECT 1 FROM tAttachment a WHERE a.CompanyKey = CompanyKey AND a.Path = l.Path AND a.FileName = l.FileName);
    INSERT INTO tAttachment (CompanyKey, AssociatedEntity, EntityKey, AddedBy, DateAdded, FileName, Path)
    SELECT CompanyKey, l.AssociatedEntity, l.EntityKey, UserKey, NOW(), l.FileName, l.Path FROM `#attList` l WHERE l.AddAttachment = 1;
END//

-- The files of a folder (with Recursive, also those below it), with the names of who uploaded and changed them.
CREATE PROCEDURE sptWebDavFileGetList(IN ProjectKey INT, IN Path VARCHAR(2000), IN `Recursive` TINYINT)
BEGIN
    SELECT f.FileKey, f.Path, f.FileName, f.Description, f.UploadDate, f.LastModified,
        TRIM(CONCAT(IFNULL(up.FirstName, ''), ' ', IFNULL(up.LastName, ''))) AS UploadedBy,
        TRIM(CONCAT(IFNULL(lm.FirstName, ''), ' ', IFNULL(lm.LastName, ''))) AS LastModifiedName
    FROM tWebDavFile f
    LEFT JOIN tUser up ON up.UserKey = f.UploadedByKey
    LEFT JOIN tUser lm ON lm.UserKey = f.LastModifiedByKey
    WHERE f.ProjectKey = ProjectKey
        AND (f.Path = IFNULL(Path, '') OR (IFNULL(`Recursive`, 0) = 1 AND f.Path LIKE CONCAT(IFNULL(Path, ''), '/%')));
END//

-- One file, or without FileName a folder with all below it.
CREATE PROCEDURE sptWebDavFileDelete(IN ProjectKey INT, IN Path VARCHAR(2000), IN FileName VARCHAR(300))
BEGIN
    DELETE FROM tWebDavFile
    WHERE tWebDavFile.ProjectKey = ProjectKey AND (
        (FileName IS NOT NULL AND tWebDavFile.Path = IFNULL(Path, '') AND tWebDavFile.FileName = FileName)
        OR (FileName IS NULL AND (tWebDavFile.Path = Path OR tWebDavFile.Path LIKE CONCAT(Path, '/%'))));
END//

-- Mode: 0 move, 1 copy, 2 rename. A move or rename carries the file's row along (a file with none gets one);
-- a copy gets a row of its own with the source's description. Either way the user is the last to change it.
CREATE PROCEDURE sptWebDavMoveCopyFile(IN CompanyKey INT, IN Mode INT, IN ProjectKey INT, IN SrcPath VARCHAR(2000),
    IN SrcFileName VARCHAR(300), IN DestPath VARCHAR(2000), IN DestFileName VARCHAR(300), IN UserKey INT)
BEGIN
    DELETE FROM tWebDavFile WHERE tWebDavFile.ProjectKey = ProjectKey AND tWebDavFile.Path = IFNULL(DestPath, '') AND tWebDavFile.FileName = DestFileName;
    IF Mode = 1 OR NOT EXISTS (SELECT 1 FROM tWebDavFile f WHERE f.ProjectKey = ProjectKey AND f.Path = IFNULL(SrcPath, '') AND f.FileName = SrcFileName) THEN
        INSERT INTO tWebDavFile (CompanyKey, ProjectKey, Path, FileName, Description, UploadDate, UploadedByKey)
        SELECT CompanyKey, ProjectKey, IFNULL(DestPath, ''), DestFileName, MAX(f.Description), MAX(f.UploadDate), MAX(f.UploadedByKey)
        FROM (SELECT 1) one LEFT JOIN tWebDavFile f ON f.ProjectKey = ProjectKey AND f.Path = IFNULL(SrcPath, '') AND f.FileName = SrcFileName;
    ELSE
        UPDATE tWebDavFile f SET f.Path = IFNULL(DestPath, ''), f.FileName = DestFileName
        WHERE f.ProjectKey = ProjectKey AND f.Path = IFNULL(SrcPath, '') AND f.FileName = SrcFileName;
    END IF;
    UPDATE tWebDavFile f SET f.LastModified = UTC_TIMESTAMP(), f.LastModifiedByKey = UserKey
    WHERE f.ProjectKey = ProjectKey AND f.Path = IFNULL(DestPath, '') AND f.FileName = DestFileName;
END//

CREATE PROCEDURE sptWebDavSecurityGetList(IN CompanyKey INT, IN UserKey INT, IN ProjectKey INT)
BEGIN
    SELECT s.WebDavSecurityKey, s.ProjectKey, s.Path, s.UserKey, s.ViewFolder FROM tWebDavSecurity s
    WHERE s.CompanyKey = CompanyKey AND s.ProjectKey = IFNULL(ProjectKey, 0) AND (s.UserKey = UserKey OR s.UserKey IS NULL)
    ORDER BY s.Path, s.UserKey IS NULL;
END//

-- ReturnValue: the new link's key.
CREATE PROCEDURE sptUrlInsert(IN CompanyKey INT, IN UserKey INT, IN DestinationUrl VARCHAR(8000), IN DateExpires DATETIME, OUT ReturnValue INT)
BEGIN
    INSERT INTO tUrl (CompanyKey, UserKey, DestinationUrl, DateExpires) VALUES (CompanyKey, UserKey, DestinationUrl, DateExpires);
    SET ReturnValue = LAST_INSERT_ID();
END//

DELIMITER ;
