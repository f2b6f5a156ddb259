-- CalDAV and calendar sync: calendars by name with the user's rights on them, sequence numbers of what clients
-- send, and the activity service with its e-mail recipients (sptActivityGet and sptUserGetByEmail are in 76-functions2.sql).

-- The users an activity is sent to.
CREATE TABLE tActivityEmail (
    ActivityEmailKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ActivityKey INT NOT NULL,
    UserKey INT NULL,
    UserLeadKey INT NULL,
    KEY (ActivityKey)
);

DELIMITER //

-- A calendar of the company by name: the user's own first, then a public one.
CREATE PROCEDURE sptCMFolderGetByName(IN CompanyKey INT, IN UserKey INT, IN Entity VARCHAR(50), IN FolderName VARCHAR(200))
BEGIN
    SELECT f.* FROM tCMFolder f
    WHERE f.CompanyKey = CompanyKey AND f.Entity = IFNULL(Entity, 'tCalendar') AND f.FolderName = FolderName AND (f.UserKey = UserKey OR f.UserKey IS NULL)
    ORDER BY f.UserKey IS NULL;
END//

-- View: any calendar of the user's company. Edit: the user's own.
CREATE PROCEDURE spCalendarManagerGetCalendarRights(IN CMFolderKey INT, IN UserKey INT, OUT CanView TINYINT, OUT CanEdit TINYINT,
    OUT DefaultCalendarColor VARCHAR(50), OUT FolderIsPublic TINYINT)
BEGIN
    SELECT 1, IF(f.UserKey = UserKey, 1, 0), f.Color, IF(f.UserKey IS NULL, 1, 0)
    INTO CanView, CanEdit, DefaultCalendarColor, FolderIsPublic
    FROM tCMFolder f JOIN tUser u ON u.UserKey = UserKey AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = f.CompanyKey
    WHERE f.CMFolderKey = CMFolderKey;
END//

-- Another user's activities: seen within the same company, changed by their own user only.
CREATE PROCEDURE spCalendarManagerGetActivityFolderRights(IN UserKey INT, IN FolderUserKey INT, OUT CanView TINYINT, OUT CanEdit TINYINT)
BEGIN
    SELECT 1, 0 INTO CanView, CanEdit
    FROM tUser u JOIN tUser f ON f.UserKey = FolderUserKey AND IFNULL(f.OwnerCompanyKey, f.CompanyKey) = IFNULL(u.OwnerCompanyKey, u.CompanyKey)
    WHERE u.UserKey = UserKey;
END//

CREATE PROCEDURE sptFormGet(IN FormKey INT)
BEGIN
    SELECT f.* FROM tForm f WHERE f.FormKey = FormKey;
END//

CREATE PROCEDURE sptCalendarUpdateSequence(IN CalendarKey INT, IN Sequence INT)
BEGIN
    UPDATE tCalendar c SET c.Sequence = IFNULL(Sequence, 0) WHERE c.CalendarKey = CalendarKey;
END//

CREATE PROCEDURE sptActivityUpdateSequence(IN ActivityKey INT, IN Sequence INT)
BEGIN
    UPDATE tActivity a SET a.Sequence = IFNULL(Sequence, 0) WHERE a.ActivityKey = ActivityKey;
END//

-- Inserts (no ActivityKey) or updates an activity; ReturnValue is its key.
CREATE PROCEDURE sptActivityUpdate(IN ActivityKey INT, IN CompanyKey INT, IN Subject VARCHAR(200), IN Notes TEXT, IN ActivityDate DATETIME,
    IN StartTime DATETIME, IN EndTime DATETIME, IN ReminderMinutes INT, IN OriginatorUserKey INT, IN AssignedUserKey INT, IN UID VARCHAR(500),
    OUT ReturnValue INT)
BEGIN
    IF IFNULL(ActivityKey, 0) = 0 THEN
        INSERT INTO tActivity (CompanyKey, OriginatorUserKey, DateAdded) VALUES (CompanyKey, OriginatorUserKey, UTC_TIMESTAMP());
        SET ReturnValue = LAST_INSERT_ID();
    ELSE
        SET ReturnValue = ActivityKey;
    END IF;
    UPDATE tActivity a SET a.Subject = Subject, a.Notes = Notes, a.ActivityDate = ActivityDate, a.StartTime = StartTime, a.EndTime = EndTime,
        a.ReminderMinutes = ReminderMinutes, a.AssignedUserKey = AssignedUserKey, a.UID = IFNULL(NULLIF(UID, ''), a.UID), a.LastModified = UTC_TIMESTAMP()
    WHERE a.ActivityKey = ReturnValue;
END//

CREATE PROCEDURE sptActivityDelete(IN ActivityKey INT)
BEGIN
    DELETE FROM tActivityEmail WHERE tActivityEmail.ActivityKey = ActivityKey;
    DELETE FROM tActivity WHERE tActivity.ActivityKey = ActivityKey;
END//

-- Action 'insert' adds the user (or lead) once; any other removes it.
CREATE PROCEDURE sptActivityEmailUpdate(IN ActivityKey INT, IN UserKey INT, IN UserLeadKey INT, IN Action VARCHAR(10))
BEGIN
    DELETE FROM tActivityEmail WHERE tActivityEmail.ActivityKey = ActivityKey
        AND IFNULL(tActivityEmail.UserKey, 0) = IFNULL(UserKey, 0) AND IFNULL(tActivityEmail.UserLeadKey, 0) = IFNULL(UserLeadKey, 0);
    IF Action = 'insert' THEN
        INSERT INTO tActivityEmail (ActivityKey, UserKey, UserLeadKey) VALUES (ActivityKey, UserKey, UserLeadKey);
    END IF;
END//

CREATE PROCEDURE sptActivityEmailGetList(IN ActivityKey INT)
BEGIN
    SELECT e.UserKey, v.UserName, v.Email FROM tActivityEmail e JOIN vUserName v ON v.UserKey = e.UserKey WHERE e.ActivityKey = ActivityKey;
END//

DELIMITER ;
