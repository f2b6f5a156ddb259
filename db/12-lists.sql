-- Rights, access checks, the call log, start-up counts and standard lists, field sets, time periods and the
-- company calendars whose block-out events the lists show (tables of 40-lookups, 50-calendar, 75-functions).

CREATE TABLE tDBLog (
    DBLogKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserKey INT NOT NULL,
    Method VARCHAR(200) NULL,
    Parameters TEXT NULL,
    StartTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    EndTime DATETIME NULL
);

DELIMITER //

-- A right is allowed when the user's security group holds it or the user is an administrator.
CREATE PROCEDURE sptRightsLoadAll(IN UserKey INT, IN SetGroup VARCHAR(100))
BEGIN
    SELECT r.RightID, IF(u.Administrator = 1 OR ra.RightKey IS NOT NULL, 1, 0) AS Allowed
    FROM tRight r
    INNER JOIN tUser u ON u.UserKey = UserKey
    LEFT JOIN tRightAssigned ra ON ra.RightKey = r.RightKey AND ra.EntityType = 'Security Group' AND ra.EntityKey = u.SecurityGroupKey
    WHERE IFNULL(SetGroup, 'all') = 'all' OR r.SetGroup = SetGroup;
END//

CREATE PROCEDURE sptRightAssignedGet(IN UserKey INT, IN RightID VARCHAR(100), OUT ReturnValue INT)
BEGIN
    SELECT IF(COUNT(*) > 0, 1, 0) INTO ReturnValue
    FROM tRight r
    INNER JOIN tUser u ON u.UserKey = UserKey
    LEFT JOIN tRightAssigned ra ON ra.RightKey = r.RightKey AND ra.EntityType = 'Security Group' AND ra.EntityKey = u.SecurityGroupKey
    WHERE r.RightID = RightID AND (u.Administrator = 1 OR ra.RightKey IS NOT NULL);
END//

-- ReturnValue 1 when the record (table Entity up to any "_", key <Entity without the t>Key) stands in the
-- company, or the table has no CompanyKey; a client or vendor login needs ClientVendorLogin = 1.
CREATE PROCEDURE spCheckAccess(IN UserKey INT, IN CompanyKey INT, IN Entity VARCHAR(100), IN EntityKey INT,
    IN Guest TINYINT, IN ClientVendorLogin TINYINT, OUT ReturnValue INT)
BEGIN
    DECLARE tbl VARCHAR(100) DEFAULT SUBSTRING_INDEX(Entity, '_', 1);
    SET ReturnValue = 0;
    IF NOT EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey AND u.ClientVendorLogin = 1) OR IFNULL(ClientVendorLogin, 0) = 1 THEN
        SET @checkKey = EntityKey, @checkCompany = CompanyKey, @found = 0;
        IF EXISTS (SELECT 1 FROM information_schema.COLUMNS c WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = tbl AND c.COLUMN_NAME = 'CompanyKey') THEN
            -- A client company or contact belongs to its OwnerCompanyKey where the table carries one.
            SET @sql = CONCAT('SELECT COUNT(*) INTO @found FROM `', tbl, '` WHERE `', SUBSTRING(tbl, 2), 'Key` = ? AND ',
                IF(EXISTS (SELECT 1 FROM information_schema.COLUMNS c WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = tbl AND c.COLUMN_NAME = 'OwnerCompanyKey'),
                    'IFNULL(OwnerCompanyKey, CompanyKey)', 'CompanyKey'), ' = ?');
            PREPARE st FROM @sql;
            EXECUTE st USING @checkKey, @checkCompany;
        ELSE
            SET @sql = CONCAT('SELECT COUNT(*) INTO @found FROM `', tbl, '` WHERE `', SUBSTRING(tbl, 2), 'Key` = ?');
            PREPARE st FROM @sql;
            EXECUTE st USING @checkKey;
        END IF;
        DEALLOCATE PREPARE st;
        SET ReturnValue = IF(@found > 0, 1, 0);
    END IF;
END//

CREATE PROCEDURE sptDBLogInsert(IN UserKey INT, IN Method VARCHAR(200), IN Parameters TEXT, OUT ReturnValue INT)
BEGIN
    INSERT INTO tDBLog (UserKey, Method, Parameters) VALUES (UserKey, Method, Parameters);
    SET ReturnValue = LAST_INSERT_ID();
END//

CREATE PROCEDURE sptDBLogUpdateComplete(IN DBLogKey INT)
BEGIN
    UPDATE tDBLog l SET l.EndTime = NOW() WHERE l.DBLogKey = DBLogKey;
END//

-- Gives a contact without a security group the company's default contact group; ReturnValue -1 when none is set.
CREATE PROCEDURE sptUserDefaultContactSecurityGroup(IN UserKey INT, OUT ReturnValue INT)
BEGIN
    DECLARE groupKey INT;
    SELECT p.DefaultContactSecurityGroupKey INTO groupKey
    FROM tUser u INNER JOIN tPreference p ON p.CompanyKey = IFNULL(u.OwnerCompanyKey, u.CompanyKey)
    WHERE u.UserKey = UserKey;
    IF groupKey IS NULL THEN
        SET ReturnValue = -1;
    ELSE
        UPDATE tUser u SET u.SecurityGroupKey = groupKey WHERE u.UserKey = UserKey;
        SET ReturnValue = 0;
    END IF;
END//

-- How many items a start-up list holds for the company or user.
CREATE PROCEDURE spInitCountLoad(IN List VARCHAR(100), IN CompanyKey INT, IN UserKey INT)
BEGIN
    SELECT CASE List
        WHEN 'offices' THEN (SELECT COUNT(*) FROM tOffice o WHERE o.CompanyKey = CompanyKey AND o.Active = 1)
        WHEN 'cfFieldSets' THEN (SELECT COUNT(*) FROM tFieldSet f WHERE f.OwnerEntityKey = CompanyKey)
        WHEN 'timesheets' THEN (SELECT COUNT(*) FROM tTimeSheet t WHERE t.UserKey = UserKey)
        ELSE 0 END AS SelectedCount;
END//

-- A standard list, or no result at all when nothing in it changed since CheckTime (the client keeps its copy).
CREATE PROCEDURE spInitLoad(IN List VARCHAR(100), IN CheckTime DATETIME, IN CompanyKey INT, IN UserKey INT)
BEGIN
    IF List = 'preferences' THEN
        SELECT p.*, CAST(NULL AS CHAR(4000)) AS WebDAVServerOptions FROM tPreference p
        WHERE p.CompanyKey = CompanyKey AND (CheckTime IS NULL OR p.LastModified > CheckTime);
    ELSEIF List = 'offices' AND (CheckTime IS NULL OR EXISTS (SELECT 1 FROM tOffice o WHERE o.CompanyKey = CompanyKey AND o.LastModified > CheckTime)) THEN
        SELECT o.OfficeKey, o.OfficeID, o.OfficeName, o.Active FROM tOffice o WHERE o.CompanyKey = CompanyKey ORDER BY o.OfficeName;
    END IF;
END//

CREATE PROCEDURE spCF_InitLoadFieldSets(IN CompanyKey INT)
BEGIN
    SELECT f.FieldSetKey, f.FieldSetName, f.AssociatedEntity FROM tFieldSet f WHERE f.OwnerEntityKey = CompanyKey ORDER BY f.FieldSetName;
END//

-- Fills #TimePeriods (made by the caller on this connection) with the weeks, Sunday to Saturday, from six
-- weeks back to next week, marks those the user has a time sheet for, and returns them, latest first.
CREATE PROCEDURE spLoadTimePeriods(IN CompanyKey INT, IN UserKey INT)
BEGIN
    DECLARE weekStart DATE DEFAULT DATE_SUB(CURDATE(), INTERVAL DAYOFWEEK(CURDATE()) - 1 + 42 DAY);
    DECLARE i INT DEFAULT 0;
    DELETE FROM `#TimePeriods`;
    WHILE i < 8 DO
        INSERT INTO `#TimePeriods` (BeginPeriod, EndPeriod) VALUES (DATE_ADD(weekStart, INTERVAL i * 7 DAY), DATE_ADD(weekStart, INTERVAL i * 7 + 6 DAY));
        SET i = i + 1;
    END WHILE;
    UPDATE `#TimePeriods` tp SET tp.AlreadyCreated = 'YES'
    WHERE EXISTS (SELECT 1 FROM tTimeSheet t WHERE t.UserKey = UserKey AND DATE(t.StartDate) = DATE(tp.BeginPeriod));
    SELECT tp.BeginPeriod, tp.EndPeriod, tp.AlreadyCreated FROM `#TimePeriods` tp ORDER BY tp.BeginPeriod DESC;
END//

CREATE PROCEDURE spCalendarManagerGetAllCompanyCalendars(IN CompanyKey INT, IN CompanyOnly TINYINT)
BEGIN
    SELECT f.CMFolderKey, f.FolderName, f.UserKey, f.CompanyKey FROM tCMFolder f
    WHERE f.CompanyKey = CompanyKey AND f.Entity = 'tCalendar' AND (IFNULL(CompanyOnly, 1) = 0 OR f.UserKey IS NULL)
    ORDER BY f.FolderName;
END//

DELIMITER ;
