-- Calendar screen: calendar folders, events with their attendees and links, the sync queue, and the
-- activities, forms and time entries that the calendar shows beside events (projects, tasks, leads,
-- addresses and vUserName are in 40-lookups.sql).
-- Events are stored in UTC. An event's folder is its organizer row's CMFolderKey; each attendee's row
-- holds the folder the event shows in for that attendee. Attendee Status: 1 tentative, 2 accepted, 3 declined.

-- Calendar (and other record) folders; UserKey NULL is a public calendar of the company.
CREATE TABLE tCMFolder (
    CMFolderKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    UserKey INT NULL,
    Entity VARCHAR(50) NOT NULL DEFAULT 'tCalendar',
    FolderName VARCHAR(200) NULL,
    Color VARCHAR(50) NULL,
    BlockoutAttendees TINYINT NOT NULL DEFAULT 0,
    GoogleSyncFolderKey INT NULL
);

-- A user's settings for a folder.
CREATE TABLE tCMFolderUser (
    CMFolderKey INT NOT NULL,
    UserKey INT NOT NULL,
    IncludeInSync TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (CMFolderKey, UserKey)
);

CREATE TABLE tCalendarType (
    CalendarTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    TypeName VARCHAR(200) NULL,
    TypeColor VARCHAR(50) NULL
);

CREATE TABLE tCalendarResource (
    CalendarResourceKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ResourceName VARCHAR(200) NULL
);

CREATE TABLE tCalendar (
    CalendarKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    ParentKey INT NULL,
    EventLevel INT NULL,
    Subject VARCHAR(200) NULL,
    Description TEXT NULL,
    Location VARCHAR(200) NULL,
    EventStart DATETIME NULL,
    EventEnd DATETIME NULL,
    AllDayEvent TINYINT NOT NULL DEFAULT 0,
    ProjectKey INT NULL,
    TaskKey INT NULL,
    ContactCompanyKey INT NULL,
    ContactUserKey INT NULL,
    ContactLeadKey INT NULL,
    CalendarTypeKey INT NULL,
    ShowTimeAs INT NULL,
    Visibility INT NULL,
    Private TINYINT NOT NULL DEFAULT 0,
    BlockOutOnSchedule TINYINT NOT NULL DEFAULT 0,
    ReminderTime INT NULL,
    Recurring TINYINT NOT NULL DEFAULT 0,
    Pattern INT NULL,
    Freq VARCHAR(20) NULL,
    `Interval` INT NULL,
    BySetPos INT NULL,
    ByMonthDay INT NULL,
    ByMonth INT NULL,
    Su TINYINT NULL, Mo TINYINT NULL, Tu TINYINT NULL, We TINYINT NULL, Th TINYINT NULL, Fr TINYINT NULL, Sa TINYINT NULL,
    RecurringEndType VARCHAR(20) NULL,
    RecurringCount INT NULL,
    RecurringEndDate DATETIME NULL,
    OriginalStart DATETIME NULL,
    OriginalEnd DATETIME NULL,
    Deleted TINYINT NOT NULL DEFAULT 0,
    UID VARCHAR(500) NULL,
    Exchange2010UID VARCHAR(500) NULL,
    GoogleUID VARCHAR(500) NULL,
    Sequence INT NOT NULL DEFAULT 0,
    Application VARCHAR(100) NULL,
    ReportOptions TEXT NULL,
    DaysToKeep INT NULL,
    ExportType INT NULL,
    CreatedBy INT NULL,
    DateCreated DATETIME NULL,
    LastModified DATETIME NULL,
    KEY (ParentKey),
    KEY (UID)
);

CREATE TABLE tCalendarAttendee (
    CalendarAttendeeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CalendarKey INT NOT NULL,
    Entity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    Status SMALLINT NULL,
    Comments VARCHAR(500) NULL,
    Optional TINYINT NOT NULL DEFAULT 0,
    NoticeSent TINYINT NULL,
    CMFolderKey INT NULL,
    KEY (CalendarKey)
);

CREATE TABLE tCalendarLink (
    CalendarKey INT NOT NULL,
    Entity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    PRIMARY KEY (CalendarKey, Entity, EntityKey)
);

-- Changes made in the application that the outside calendars linked to a folder have to learn.
CREATE TABLE tSyncCalendar (
    SyncCalendarKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CalendarKey INT NOT NULL,
    Action CHAR(1) NOT NULL DEFAULT 'U',
    DateAdded DATETIME NOT NULL,
    Processed TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tSyncCalendarAttendee (
    SyncCalendarAttendeeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CalendarKey INT NOT NULL,
    Entity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    Status SMALLINT NULL,
    CMFolderKey INT NULL,
    AttendanceUpdate TINYINT NOT NULL DEFAULT 0,
    DateAdded DATETIME NOT NULL
);

CREATE TABLE tDistributionGroup (
    DistributionGroupKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    GroupName VARCHAR(200) NULL
);

CREATE TABLE tDistributionGroupUser (
    DistributionGroupKey INT NOT NULL,
    UserKey INT NOT NULL,
    PRIMARY KEY (DistributionGroupKey, UserKey)
);

CREATE TABLE tActivity (
    ActivityKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    AssignedUserKey INT NULL,
    Subject VARCHAR(200) NULL,
    ActivityDate DATETIME NULL,
    StartTime DATETIME NULL,
    EndTime DATETIME NULL,
    Completed TINYINT NOT NULL DEFAULT 0,
    UID VARCHAR(500) NULL,
    LastModified DATETIME NULL,
    Notes TEXT NULL,
    ReminderMinutes INT NULL,
    OriginatorUserKey INT NULL,
    Sequence INT NOT NULL DEFAULT 0,
    DateAdded DATETIME NULL
);

-- Lag in working days, or in weeks when InWeeks is 1.
CREATE TABLE tTaskPredecessor (
    TaskKey INT NOT NULL,
    PredecessorKey INT NOT NULL,
    Lag INT NOT NULL DEFAULT 0,
    InWeeks TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (TaskKey, PredecessorKey)
);

CREATE TABLE tForm (
    FormKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    AssignedTo INT NULL,
    FormDefKey INT NULL,
    Subject VARCHAR(200) NULL,
    DueDate DATETIME NULL,
    DateClosed DATETIME NULL
);

-- Time sheets: Status 1 open, 2 submitted, 4 approved.
CREATE TABLE tTimeSheet (
    TimeSheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserKey INT NOT NULL,
    StartDate DATETIME NOT NULL,
    EndDate DATETIME NOT NULL,
    Status SMALLINT NOT NULL DEFAULT 1
);

CREATE TABLE tTime (
    TimeKey CHAR(36) NOT NULL PRIMARY KEY,
    UserKey INT NOT NULL,
    ProjectKey INT NULL,
    WorkDate DATETIME NULL,
    StartTime DATETIME NULL,
    EndTime DATETIME NULL,
    ActualHours DECIMAL(24,4) NULL,
    Verified TINYINT NOT NULL DEFAULT 0,
    Comments VARCHAR(500) NULL,
    TaskKey INT NULL,
    ActualRate DECIMAL(24,4) NOT NULL DEFAULT 0,
    -- Rolled up per project: Status 4 approved, 5 posted; billed once InvoiceLineKey is set.
    Status SMALLINT NOT NULL DEFAULT 1,
    InvoiceLineKey INT NULL,
    WriteOff TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tAttachment (
    AttachmentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    AssociatedEntity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    FileName VARCHAR(300) NULL,
    Path VARCHAR(1000) NULL,
    AddedBy INT NULL,
    DateAdded DATETIME NULL,
    Comments VARCHAR(4000) NULL,
    FileID VARCHAR(200) NULL,
    Size BIGINT NULL,
    SafeFileName TINYINT NOT NULL DEFAULT 0
);

DELIMITER //

-- ---------------------------------------------------------------- calendar folders

-- The user's default calendar, made (and set) when the user has none.
CREATE PROCEDURE spCalendarManagerEnsureUserDefaultCalendar(IN UserKey INT, OUT ReturnValue INT)
BEGIN
    SELECT f.CMFolderKey INTO ReturnValue FROM tUser u JOIN tCMFolder f ON f.CMFolderKey = u.DefaultCMFolderKey WHERE u.UserKey = UserKey;
    IF ReturnValue IS NULL THEN
        SELECT MIN(f.CMFolderKey) INTO ReturnValue FROM tCMFolder f WHERE f.UserKey = UserKey AND f.Entity = 'tCalendar';
    END IF;
    IF ReturnValue IS NULL AND EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey) THEN
        INSERT INTO tCMFolder (CompanyKey, UserKey, FolderName)
        SELECT IFNULL(u.OwnerCompanyKey, u.CompanyKey), u.UserKey, 'Calendar' FROM tUser u WHERE u.UserKey = UserKey;
        SET ReturnValue = LAST_INSERT_ID();
    END IF;
    UPDATE tUser u SET u.DefaultCMFolderKey = ReturnValue WHERE u.UserKey = UserKey;
END//

-- Fills the caller's #tAvailableCalendars with the calendars the user may show, and returns them.
CREATE PROCEDURE spCalendarManagerGetAvailableCalendars(IN UserKey INT, IN IncludeOtherUserCalendars INT, IN IncludePersonalCalendars INT,
    IN IncludePublicCalendars INT, IN IncludePublicBlockoutAttendeeCalendars INT)
BEGIN
    INSERT INTO `#tAvailableCalendars` (Section, UserName, CMFolderKey, FolderName, UserKey, UserID, Color, IsDefault, IncludeInSync, CanAdd,
        BlockoutAttendees, GoogleSyncFolderKey)
    SELECT CASE WHEN f.UserKey IS NULL THEN 'Public Calendars' WHEN f.UserKey = UserKey THEN 'My Calendars' ELSE 'Other Calendars' END,
        v.UserName, f.CMFolderKey, f.FolderName, f.UserKey, v.UserID, f.Color, IF(f.CMFolderKey = me.DefaultCMFolderKey, 1, 0),
        IFNULL(fu.IncludeInSync, 0), IF(f.UserKey = UserKey, 1, 0), f.BlockoutAttendees, f.GoogleSyncFolderKey
    FROM tUser me
    JOIN tCMFolder f ON f.CompanyKey = IFNULL(me.OwnerCompanyKey, me.CompanyKey) AND f.Entity = 'tCalendar'
    LEFT JOIN vUserName v ON v.UserKey = f.UserKey
    LEFT JOIN tCMFolderUser fu ON fu.CMFolderKey = f.CMFolderKey AND fu.UserKey = UserKey
    WHERE me.UserKey = UserKey
        AND ((f.UserKey = UserKey AND IFNULL(IncludePersonalCalendars, 1) <> 0)
          OR (f.UserKey <> UserKey AND IFNULL(IncludeOtherUserCalendars, 1) <> 0)
          OR (f.UserKey IS NULL AND (IFNULL(IncludePublicCalendars, 1) <> 0 OR (f.BlockoutAttendees = 1 AND IFNULL(IncludePublicBlockoutAttendeeCalendars, 1) <> 0))));
    SELECT * FROM `#tAvailableCalendars` ORDER BY Section, UserName, FolderName;
END//

-- The default calendars of a distribution group's members, through the caller's #tAvailableCalendars.
CREATE PROCEDURE spCalendarManagerGetGroupCalendar(IN DistributionGroupKey INT)
BEGIN
    INSERT INTO `#tAvailableCalendars` (Section, UserName, CMFolderKey, FolderName, UserKey, UserID, Color, GroupKey, GroupName)
    SELECT 'Group', v.UserName, f.CMFolderKey, f.FolderName, v.UserKey, v.UserID, f.Color, g.DistributionGroupKey, g.GroupName
    FROM tDistributionGroup g
    JOIN tDistributionGroupUser gu ON gu.DistributionGroupKey = g.DistributionGroupKey
    JOIN tUser u ON u.UserKey = gu.UserKey
    JOIN vUserName v ON v.UserKey = u.UserKey
    JOIN tCMFolder f ON f.CMFolderKey = u.DefaultCMFolderKey
    WHERE g.DistributionGroupKey = DistributionGroupKey;
    SELECT * FROM `#tAvailableCalendars` ORDER BY UserName;
END//

-- A resource shown as a calendar: its folder key is the resource key negated.
CREATE PROCEDURE spCalendarManagerGetResourceCalendar(IN CalendarResourceKey INT)
BEGIN
    SELECT 'Resources' AS Section, -r.CalendarResourceKey AS CMFolderKey, r.ResourceName AS FolderName, r.CalendarResourceKey
    FROM tCalendarResource r WHERE r.CalendarResourceKey = CalendarResourceKey;
END//

CREATE PROCEDURE spCalendarManagerGetUserCalendars(IN UserKey INT)
BEGIN
    SELECT f.CMFolderKey, f.FolderName, f.Color, IF(f.CMFolderKey = u.DefaultCMFolderKey, 1, 0) AS IsDefault
    FROM tCMFolder f JOIN tUser u ON u.UserKey = f.UserKey
    WHERE f.UserKey = UserKey AND f.Entity = 'tCalendar' ORDER BY f.FolderName;
END//

-- The calendars an event of the organizer can be put in: the organizer's own and the company's public ones.
CREATE PROCEDURE spCalendarManagerGetOrganizerCalendars(IN OrganizerKey INT, IN UserKey INT)
BEGIN
    SELECT f.CMFolderKey, f.FolderName, f.Color, f.UserKey
    FROM tUser o JOIN tCMFolder f ON f.CompanyKey = IFNULL(o.OwnerCompanyKey, o.CompanyKey) AND f.Entity = 'tCalendar'
    WHERE o.UserKey = IFNULL(NULLIF(OrganizerKey, 0), UserKey) AND (f.UserKey = o.UserKey OR f.UserKey IS NULL)
    ORDER BY f.UserKey IS NULL, f.FolderName;
END//

CREATE PROCEDURE sptCMFolderGet(IN CMFolderKey INT, IN CompanyKey INT)
BEGIN
    SELECT f.* FROM tCMFolder f WHERE f.CMFolderKey = CMFolderKey AND f.CompanyKey = IFNULL(CompanyKey, f.CompanyKey);
END//

CREATE PROCEDURE sptCMFolderIncludeInSyncUpdate(IN CMFolderKey INT, IN UserKey INT, IN IncludeInSync INT)
BEGIN
    INSERT INTO tCMFolderUser (CMFolderKey, UserKey, IncludeInSync) VALUES (CMFolderKey, UserKey, IFNULL(IncludeInSync, 0))
        ON DUPLICATE KEY UPDATE IncludeInSync = VALUES(IncludeInSync);
END//

-- ---------------------------------------------------------------- calendar view

-- The events of one calendar folder (or, with Resources, of the resource CMFolderKey) over a date range; with LastModified
-- only those changed after it.
CREATE PROCEDURE spCalendarManagerGetEvents(IN UserKey INT, IN CompanyKey INT, IN CMFolderKey INT, IN StartDate DATETIME, IN EndDate DATETIME,
    IN IncludeAddresses INT, IN CheckTime DATETIME, IN BlockOutOnly INT, IN AllowPartialDayBlockouts INT, IN Resources INT, IN LastModified DATETIME)
BEGIN
    SELECT c.*, o.EntityKey AS OrganizerKey, ou.TimeZoneIndex, t.TypeColor, IF(IFNULL(ua.Status, 3) = 3, 0, 1) AS IsAttendee,
        ua.Status AS AttendeeStatus, ad.Address1, ad.City, ad.State, ad.PostalCode,
        (SELECT MAX(s.UID) FROM tSyncItem s WHERE s.ApplicationItemKey = c.CalendarKey AND s.ApplicationFolderKey = CMFolderKey) AS tSyncItemUID
    FROM tCalendar c
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tUser ou ON ou.UserKey = o.EntityKey
    LEFT JOIN tCalendarType t ON t.CalendarTypeKey = c.CalendarTypeKey
    LEFT JOIN tCalendarAttendee ua ON ua.CalendarKey = c.CalendarKey AND ua.EntityKey = UserKey AND ua.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCompany cc ON cc.CompanyKey = c.ContactCompanyKey AND IncludeAddresses = 1
    LEFT JOIN tAddress ad ON ad.AddressKey = cc.DefaultAddressKey
    WHERE EXISTS (SELECT 1 FROM tCalendarAttendee f WHERE f.CalendarKey = c.CalendarKey
                  AND IF(Resources = 1, f.Entity = 'Resource' AND f.EntityKey = CMFolderKey, f.Entity IN ('Organizer', 'Attendee') AND f.CMFolderKey = CMFolderKey))
        AND c.EventStart < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY)
        AND (c.EventEnd >= StartDate OR (c.Recurring = 1 AND (c.RecurringEndDate IS NULL OR c.RecurringEndDate >= StartDate)))
        AND (CheckTime IS NULL OR c.LastModified > CheckTime) AND (LastModified IS NULL OR c.LastModified > LastModified)
        AND (IFNULL(BlockOutOnly, 0) = 0 OR (c.BlockOutOnSchedule = 1 AND (c.AllDayEvent = 1 OR AllowPartialDayBlockouts = 1)))
    ORDER BY c.EventStart;
END//

-- Block-out events of a folder, latest changed first.
CREATE PROCEDURE spCalendarManagerGetEventsForBlockout(IN CompanyKey INT, IN CMFolderKey INT, IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
    SELECT c.* FROM tCalendar c
    WHERE c.CompanyKey = CompanyKey AND c.BlockOutOnSchedule = 1 AND c.Deleted = 0
        AND EXISTS (SELECT 1 FROM tCalendarAttendee f WHERE f.CalendarKey = c.CalendarKey AND f.CMFolderKey = CMFolderKey)
        AND c.EventStart < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY)
        AND (c.EventEnd >= StartDate OR (c.Recurring = 1 AND (c.RecurringEndDate IS NULL OR c.RecurringEndDate >= StartDate)))
    ORDER BY c.LastModified DESC;
END//

CREATE PROCEDURE spCalendarManagerGetActivities(IN UserKey INT, IN StartDate DATETIME, IN EndDate DATETIME, IN ExcludeCompletedActivities INT)
BEGIN
    SELECT a.*, a.ActivityKey AS CalendarKey, a.StartTime AS EventStart, a.EndTime AS EventEnd
    FROM tActivity a
    WHERE a.AssignedUserKey = UserKey AND a.ActivityDate >= DATE(StartDate) AND a.ActivityDate < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY)
        AND (IFNULL(ExcludeCompletedActivities, 0) = 0 OR a.Completed = 0)
    ORDER BY a.ActivityDate, a.StartTime;
END//

-- The user's tasks planned over the range; PredecessorsComplete keeps those whose predecessors are done.
CREATE PROCEDURE spCalendarManagerGetTasks(IN UserKey INT, IN StartDate DATETIME, IN EndDate DATETIME, IN ExcludeCompletedTasks INT, IN PredecessorsComplete INT)
BEGIN
    SELECT t.*, p.ProjectNumber, p.ProjectName, t.TaskKey AS CalendarKey, t.TaskName AS Subject, t.PlanStart AS EventStart, t.PlanComplete AS EventEnd
    FROM tTask t
    JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE EXISTS (SELECT 1 FROM tTaskUser tu WHERE tu.TaskKey = t.TaskKey AND tu.UserKey = UserKey)
        AND t.PlanStart < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY) AND t.PlanComplete >= DATE(StartDate)
        AND (IFNULL(ExcludeCompletedTasks, 0) = 0 OR IFNULL(t.PercComp, 0) < 100)
        AND (IFNULL(PredecessorsComplete, 0) = 0 OR NOT EXISTS (SELECT 1 FROM tTaskPredecessor tp JOIN tTask pt ON pt.TaskKey = tp.PredecessorKey
                                                               WHERE tp.TaskKey = t.TaskKey AND IFNULL(pt.PercComp, 0) < 100))
    ORDER BY t.PlanStart;
END//

CREATE PROCEDURE spCalendarManagerGetForms(IN UserKey INT, IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
    SELECT f.*, f.FormKey AS CalendarKey, f.DueDate AS EventStart, f.DueDate AS EventEnd
    FROM tForm f
    WHERE f.AssignedTo = UserKey AND f.DateClosed IS NULL AND f.DueDate >= DATE(StartDate) AND f.DueDate < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY)
    ORDER BY f.DueDate;
END//

-- One time entry by TimeKey, or the user's entries over the range.
CREATE PROCEDURE spCalendarManagerGetTime(IN UserKey INT, IN StartDate DATETIME, IN EndDate DATETIME, IN TimeKey CHAR(36))
BEGIN
    SELECT t.*, p.ProjectNumber, p.ProjectName
    FROM tTime t LEFT JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE (TimeKey IS NOT NULL AND t.TimeKey = TimeKey)
       OR (TimeKey IS NULL AND t.UserKey = UserKey AND t.WorkDate >= DATE(StartDate) AND t.WorkDate < DATE_ADD(DATE(EndDate), INTERVAL 1 DAY))
    ORDER BY t.WorkDate, t.StartTime;
END//

-- The user's events whose reminder time has not passed yet.
CREATE PROCEDURE sptCalendarReminderGetForUser(IN UserKey INT)
BEGIN
    SELECT c.CalendarKey, c.Subject, c.Location, c.EventStart, c.EventEnd, c.ReminderTime,
        DATE_SUB(c.EventStart, INTERVAL c.ReminderTime MINUTE) AS ReminderDate
    FROM tCalendar c JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee')
    WHERE c.ReminderTime > 0 AND c.Deleted = 0 AND IFNULL(a.Status, 0) <> 3 AND c.EventStart >= UTC_TIMESTAMP()
    ORDER BY c.EventStart;
END//

-- ---------------------------------------------------------------- one event

CREATE PROCEDURE spCalendarManagerGetEvent(IN CalendarKey INT, IN UID VARCHAR(500), IN CMFolderKey INT, IN ParentOnly INT)
BEGIN
    SELECT c.*, c.EventStart AS DBEventStart, c.EventEnd AS DBEventEnd, o.EntityKey AS OrganizerKey, o.CMFolderKey AS ActualFolderKey,
        ou.TimeZoneIndex, CONCAT_WS(' ', ou.FirstName, ou.LastName) AS OrganizerName, t.TypeColor
    FROM tCalendar c
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tUser ou ON ou.UserKey = o.EntityKey
    LEFT JOIN tCalendarType t ON t.CalendarTypeKey = c.CalendarTypeKey
    WHERE IF(IFNULL(UID, '') = '', c.CalendarKey = CalendarKey,
             c.UID = UID AND (IFNULL(ParentOnly, 0) = 0 OR IFNULL(c.ParentKey, 0) = 0)
             AND (IFNULL(CMFolderKey, -1) = -1 OR EXISTS (SELECT 1 FROM tCalendarAttendee f WHERE f.CalendarKey = c.CalendarKey AND f.CMFolderKey = CMFolderKey)))
    ORDER BY c.ParentKey IS NOT NULL, c.CalendarKey;
END//

CREATE PROCEDURE spCalendarManagerGetEventAttendees(IN CompanyKey INT, IN CalendarKey INT)
BEGIN
    SELECT a.CalendarAttendeeKey, a.CalendarKey, a.Entity, a.EntityKey, a.Status, a.Comments, a.Optional, a.NoticeSent, a.CMFolderKey,
        CASE a.Entity WHEN 'Resource' THEN r.ResourceName WHEN 'Group' THEN g.GroupName ELSE v.UserName END AS Name, v.Email, v.CompanyName
    FROM tCalendarAttendee a
    LEFT JOIN vUserName v ON v.UserKey = a.EntityKey AND a.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCalendarResource r ON r.CalendarResourceKey = a.EntityKey AND a.Entity = 'Resource'
    LEFT JOIN tDistributionGroup g ON g.DistributionGroupKey = a.EntityKey AND a.Entity = 'Group'
    WHERE a.CalendarKey = CalendarKey
    ORDER BY a.Entity <> 'Organizer', Name;
END//

-- The attendees to mail, with what the mail needs to know of each.
CREATE PROCEDURE sptCalendarGetAttendees(IN CalendarKey INT)
BEGIN
    SELECT a.Entity, a.EntityKey, a.Status, a.NoticeSent, v.UserKey, IFNULL(v.UserName, r.ResourceName) AS ContactName, v.Email, v.TimeZoneIndex,
        v.OwnerCompanyKey, v.UserID, v.ClientVendorLogin
    FROM tCalendarAttendee a
    LEFT JOIN vUserName v ON v.UserKey = a.EntityKey AND a.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCalendarResource r ON r.CalendarResourceKey = a.EntityKey AND a.Entity = 'Resource'
    WHERE a.CalendarKey = CalendarKey;
END//

CREATE PROCEDURE sptCalendarAttendeeGetList(IN CalendarKey INT, IN Entity VARCHAR(50))
BEGIN
    SELECT a.EntityKey, a.Status, a.Optional, IFNULL(v.UserName, r.ResourceName) AS AttendeeName, v.UserName AS AttendeeName2, v.Email AS AttendeeEmail
    FROM tCalendarAttendee a
    LEFT JOIN vUserName v ON v.UserKey = a.EntityKey AND a.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCalendarResource r ON r.CalendarResourceKey = a.EntityKey AND a.Entity = 'Resource'
    WHERE a.CalendarKey = CalendarKey AND a.Entity = Entity;
END//

-- The users on the event whose answers the user may manage: all of them for the organizer, else the user alone.
CREATE PROCEDURE spCalendarManagerGetManageUsers(IN UserKey INT, IN CalendarKey INT)
BEGIN
    SELECT a.EntityKey AS UserKey, v.UserName, a.Entity, a.Status
    FROM tCalendarAttendee a JOIN vUserName v ON v.UserKey = a.EntityKey
    WHERE a.CalendarKey = CalendarKey AND a.Entity IN ('Organizer', 'Attendee')
        AND (a.EntityKey = UserKey OR EXISTS (SELECT 1 FROM tCalendarAttendee o WHERE o.CalendarKey = CalendarKey AND o.Entity = 'Organizer' AND o.EntityKey = UserKey))
    ORDER BY v.UserName;
END//

CREATE PROCEDURE spCalendarManagerGetEventLinks(IN CalendarKey INT)
BEGIN
    SELECT l.Entity, l.EntityKey,
        CASE l.Entity WHEN 'tProject' THEN 'Project' WHEN 'tCompany' THEN 'Company' WHEN 'tLead' THEN 'Opportunity' END AS Type,
        CASE l.Entity WHEN 'tProject' THEN CONCAT_WS(' ', p.ProjectNumber, p.ProjectName) WHEN 'tCompany' THEN c.CompanyName WHEN 'tLead' THEN ld.Subject END AS LinkDescription
    FROM tCalendarLink l
    LEFT JOIN tProject p ON p.ProjectKey = l.EntityKey AND l.Entity = 'tProject'
    LEFT JOIN tCompany c ON c.CompanyKey = l.EntityKey AND l.Entity = 'tCompany'
    LEFT JOIN tLead ld ON ld.LeadKey = l.EntityKey AND l.Entity = 'tLead'
    WHERE l.CalendarKey = CalendarKey;
END//

CREATE PROCEDURE sptAttachmentGetEntityList(IN AssociatedEntity VARCHAR(50), IN EntityKey INT)
BEGIN
    SELECT a.* FROM tAttachment a WHERE a.AssociatedEntity = AssociatedEntity AND a.EntityKey = EntityKey ORDER BY a.FileName;
END//

-- Edit: organizer, creator or owner of the event's calendar. View: also attendees, public calendars and events not private.
CREATE PROCEDURE spCalendarManagerGetEventRights(IN CalendarKey INT, IN UserKey INT, OUT CanView TINYINT, OUT CanEdit TINYINT, OUT IsPublic TINYINT,
    OUT ActualFolderName VARCHAR(200), OUT UserCMFolderKey INT, OUT UserFolderName VARCHAR(200), OUT OrganizerKey INT, OUT AttendeeStatus SMALLINT,
    OUT AttendeeComments VARCHAR(500), OUT OrganizerFolderKey INT)
BEGIN
    SELECT o.EntityKey, o.CMFolderKey, f.FolderName, IF(f.CMFolderKey IS NOT NULL AND f.UserKey IS NULL, 1, 0),
        IF(o.EntityKey = UserKey OR c.CreatedBy = UserKey OR f.UserKey = UserKey, 1, 0),
        IF(o.EntityKey = UserKey OR c.CreatedBy = UserKey OR f.UserKey = UserKey OR ua.CalendarAttendeeKey IS NOT NULL
           OR (f.CMFolderKey IS NOT NULL AND f.UserKey IS NULL) OR c.Private = 0, 1, 0),
        ua.CMFolderKey, uf.FolderName, ua.Status, ua.Comments
    INTO OrganizerKey, OrganizerFolderKey, ActualFolderName, IsPublic, CanEdit, CanView, UserCMFolderKey, UserFolderName, AttendeeStatus, AttendeeComments
    FROM tCalendar c
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tCMFolder f ON f.CMFolderKey = o.CMFolderKey
    LEFT JOIN tCalendarAttendee ua ON ua.CalendarKey = c.CalendarKey AND ua.EntityKey = UserKey AND ua.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCMFolder uf ON uf.CMFolderKey = ua.CMFolderKey
    WHERE c.CalendarKey = CalendarKey
    LIMIT 1;
END//

CREATE PROCEDURE spCalendarManagerGetEventFolders(IN CalendarKey INT)
BEGIN
    SELECT a.Entity, a.EntityKey, a.CMFolderKey, f.FolderName, f.Color
    FROM tCalendarAttendee a LEFT JOIN tCMFolder f ON f.CMFolderKey = a.CMFolderKey
    WHERE a.CalendarKey = CalendarKey AND a.Entity IN ('Organizer', 'Attendee');
END//

-- ---------------------------------------------------------------- saving events

-- Inserts (CalendarKey 0) or updates an event; ReturnValue is its key. A new exception of a series keeps the series' UID.
CREATE PROCEDURE spCalendarManagerUpdate(IN CalendarKey INT, IN EventLevel INT, IN Subject VARCHAR(200), IN Description TEXT, IN Location VARCHAR(200),
    IN EventStart DATETIME, IN EventEnd DATETIME, IN ProjectKey INT, IN CompanyKey INT, IN ShowTimeAs INT, IN Visibility INT, IN Recurring INT,
    IN RecurringEndType VARCHAR(20), IN RecurringCount INT, IN RecurringEndDate DATETIME, IN ReminderTime INT, IN ContactCompanyKey INT,
    IN ContactUserKey INT, IN ContactLeadKey INT, IN CalendarTypeKey INT, IN OrganizerKey INT, IN AllDayEvent INT, IN BlockOutOnSchedule INT,
    IN Freq VARCHAR(20), IN `Interval` INT, IN BySetPos INT, IN ByMonthDay INT, IN ByMonth INT,
    IN Su INT, IN Mo INT, IN Tu INT, IN We INT, IN Th INT, IN Fr INT, IN Sa INT, IN Private INT, IN ParentKey INT,
    IN OriginalStart DATETIME, IN OriginalEnd DATETIME, IN Deleted INT, IN CreatedBy INT, IN Application VARCHAR(100), IN UID VARCHAR(500),
    IN TaskKey INT, OUT TypeColor VARCHAR(50), IN ReportOptions TEXT, IN DaysToKeep INT, IN ExportType INT, OUT ReturnValue INT)
BEGIN
    IF IFNULL(CalendarKey, 0) = 0 THEN
        INSERT INTO tCalendar (CompanyKey, ParentKey, UID, CreatedBy, DateCreated, Sequence)
        SELECT IFNULL(NULLIF(CompanyKey, 0), IFNULL(u.OwnerCompanyKey, u.CompanyKey)), NULLIF(ParentKey, 0),
            COALESCE(NULLIF(UID, ''), (SELECT p.UID FROM tCalendar p WHERE p.CalendarKey = ParentKey), CONCAT(UUID(), '@calendar')),
            CreatedBy, UTC_TIMESTAMP(), 0
        FROM (SELECT 1 AS One) x LEFT JOIN tUser u ON u.UserKey = CreatedBy;
        SET ReturnValue = LAST_INSERT_ID();
        INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, Status)
            VALUES (ReturnValue, 'Organizer', IFNULL(NULLIF(OrganizerKey, 0), CreatedBy), 2);
    ELSE
        SET ReturnValue = CalendarKey;
        UPDATE tCalendar c SET c.Sequence = c.Sequence + 1, c.UID = IFNULL(NULLIF(UID, ''), c.UID) WHERE c.CalendarKey = CalendarKey;
        UPDATE tCalendarAttendee a SET a.EntityKey = OrganizerKey
            WHERE a.CalendarKey = CalendarKey AND a.Entity = 'Organizer' AND IFNULL(OrganizerKey, 0) > 0;
    END IF;
    UPDATE tCalendar c SET c.EventLevel = EventLevel, c.Subject = Subject, c.Description = Description, c.Location = Location,
        c.EventStart = EventStart, c.EventEnd = EventEnd, c.ProjectKey = NULLIF(ProjectKey, 0), c.TaskKey = NULLIF(TaskKey, 0),
        c.ShowTimeAs = ShowTimeAs, c.Visibility = Visibility, c.Recurring = IFNULL(Recurring, 0), c.RecurringEndType = NULLIF(RecurringEndType, ''),
        c.RecurringCount = RecurringCount, c.RecurringEndDate = RecurringEndDate, c.ReminderTime = ReminderTime,
        c.ContactCompanyKey = NULLIF(ContactCompanyKey, 0), c.ContactUserKey = NULLIF(ContactUserKey, 0), c.ContactLeadKey = NULLIF(ContactLeadKey, 0),
        c.CalendarTypeKey = NULLIF(CalendarTypeKey, 0), c.AllDayEvent = IFNULL(AllDayEvent, 0), c.BlockOutOnSchedule = IFNULL(BlockOutOnSchedule, 0),
        c.Freq = NULLIF(Freq, ''), c.`Interval` = `Interval`, c.BySetPos = BySetPos, c.ByMonthDay = ByMonthDay, c.ByMonth = ByMonth,
        c.Su = Su, c.Mo = Mo, c.Tu = Tu, c.We = We, c.Th = Th, c.Fr = Fr, c.Sa = Sa, c.Private = IFNULL(Private, 0),
        c.OriginalStart = OriginalStart, c.OriginalEnd = OriginalEnd, c.Deleted = IFNULL(Deleted, 0), c.Application = Application,
        c.ReportOptions = ReportOptions, c.DaysToKeep = DaysToKeep, c.ExportType = ExportType, c.LastModified = UTC_TIMESTAMP()
    WHERE c.CalendarKey = ReturnValue;
    SELECT t.TypeColor INTO TypeColor FROM tCalendarType t WHERE t.CalendarTypeKey = CalendarTypeKey;
END//

CREATE PROCEDURE spCalendarManagerUpdateRecurrence(IN CalendarKey INT, IN Recurring INT, IN RecurringEndType VARCHAR(20), IN RecurringCount INT,
    IN RecurringEndDate DATETIME, IN Freq VARCHAR(20), IN `Interval` INT, IN BySetPos INT, IN ByMonthDay INT, IN ByMonth INT,
    IN Su INT, IN Mo INT, IN Tu INT, IN We INT, IN Th INT, IN Fr INT, IN Sa INT, IN Application VARCHAR(100))
BEGIN
    UPDATE tCalendar c SET c.Recurring = IFNULL(Recurring, 0), c.RecurringEndType = NULLIF(RecurringEndType, ''), c.RecurringCount = RecurringCount,
        c.RecurringEndDate = RecurringEndDate, c.Freq = NULLIF(Freq, ''), c.`Interval` = `Interval`, c.BySetPos = BySetPos, c.ByMonthDay = ByMonthDay,
        c.ByMonth = ByMonth, c.Su = Su, c.Mo = Mo, c.Tu = Tu, c.We = We, c.Th = Th, c.Fr = Fr, c.Sa = Sa, c.Application = Application,
        c.Sequence = c.Sequence + 1, c.LastModified = UTC_TIMESTAMP()
    WHERE c.CalendarKey = CalendarKey;
END//

-- Adds an attendee, or updates the status of the one there; a user stays one row, and an organizer is not turned into an attendee.
CREATE PROCEDURE sptCalendarAttendeeInsert(IN CalendarKey INT, IN EntityKey INT, IN Entity VARCHAR(50), IN Status SMALLINT)
BEGIN
    IF EXISTS (SELECT 1 FROM tCalendarAttendee a WHERE a.CalendarKey = CalendarKey AND a.EntityKey = EntityKey
               AND (a.Entity = Entity OR (a.Entity IN ('Organizer', 'Attendee') AND Entity IN ('Organizer', 'Attendee')))) THEN
        UPDATE tCalendarAttendee a SET a.Status = IFNULL(Status, a.Status), a.Entity = IF(Entity = 'Organizer', Entity, a.Entity)
        WHERE a.CalendarKey = CalendarKey AND a.EntityKey = EntityKey
            AND (a.Entity = Entity OR (a.Entity IN ('Organizer', 'Attendee') AND Entity IN ('Organizer', 'Attendee')));
    ELSE
        INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, Status) VALUES (CalendarKey, Entity, EntityKey, Status);
    END IF;
END//

-- Removes the attendees of an entity whose keys are not in the comma-separated EntityKeys.
CREATE PROCEDURE sptCalendarAttendeeInsertCleanup(IN CalendarKey INT, IN Entity VARCHAR(50), IN EntityKeys VARCHAR(8000))
BEGIN
    DELETE FROM tCalendarAttendee WHERE tCalendarAttendee.CalendarKey = CalendarKey AND tCalendarAttendee.Entity = Entity
        AND FIND_IN_SET(tCalendarAttendee.EntityKey, REPLACE(EntityKeys, ' ', '')) = 0;
END//

-- Puts the organizer's row in the event's calendar (when it has none, or FolderChanged), the logged user's row in UserFolderKey,
-- and every other user without one in the user's default calendar.
CREATE PROCEDURE spCalendarManagerUpdateAttendeeFolders(IN CalendarKey INT, IN CMFolderKey INT, IN UserFolderKey INT, IN LoggedUserKey INT, IN FolderChanged INT)
BEGIN
    UPDATE tCalendarAttendee a SET a.CMFolderKey = CMFolderKey
    WHERE a.CalendarKey = CalendarKey AND a.Entity = 'Organizer' AND IFNULL(CMFolderKey, 0) > 0 AND (a.CMFolderKey IS NULL OR FolderChanged = 1);
    UPDATE tCalendarAttendee a SET a.CMFolderKey = UserFolderKey
    WHERE a.CalendarKey = CalendarKey AND a.Entity = 'Attendee' AND a.EntityKey = LoggedUserKey AND IFNULL(UserFolderKey, 0) > 0;
    UPDATE tCalendarAttendee a JOIN tUser u ON u.UserKey = a.EntityKey SET a.CMFolderKey = u.DefaultCMFolderKey
    WHERE a.CalendarKey = CalendarKey AND a.Entity IN ('Organizer', 'Attendee') AND a.CMFolderKey IS NULL;
END//

-- A new exception of a series: its attendees (when it has none) and their calendars come from the series.
CREATE PROCEDURE spCalendarManagerCopyAttendeeFoldersFromParent(IN CalendarKey INT)
BEGIN
    DECLARE parent INT;
    SELECT c.ParentKey INTO parent FROM tCalendar c WHERE c.CalendarKey = CalendarKey;
    IF NOT EXISTS (SELECT 1 FROM tCalendarAttendee a WHERE a.CalendarKey = CalendarKey AND a.Entity <> 'Organizer') THEN
        INSERT INTO tCalendarAttendee (CalendarKey, Entity, EntityKey, Status, Optional, NoticeSent, CMFolderKey)
        SELECT CalendarKey, p.Entity, p.EntityKey, p.Status, p.Optional, p.NoticeSent, p.CMFolderKey
        FROM tCalendarAttendee p WHERE p.CalendarKey = parent AND p.Entity <> 'Organizer';
    END IF;
    UPDATE tCalendarAttendee a JOIN tCalendarAttendee p ON p.CalendarKey = parent AND p.Entity = a.Entity AND p.EntityKey = a.EntityKey
    SET a.CMFolderKey = p.CMFolderKey
    WHERE a.CalendarKey = CalendarKey;
END//

CREATE PROCEDURE sptCalendarLinkUpdate(IN CalendarKey INT, IN Entity VARCHAR(50), IN EntityKey INT, IN Action VARCHAR(10))
BEGIN
    IF Action = 'insert' THEN
        INSERT IGNORE INTO tCalendarLink (CalendarKey, Entity, EntityKey) VALUES (CalendarKey, Entity, EntityKey);
    ELSE
        DELETE FROM tCalendarLink WHERE tCalendarLink.CalendarKey = CalendarKey AND tCalendarLink.Entity = Entity AND tCalendarLink.EntityKey = EntityKey;
    END IF;
END//

CREATE PROCEDURE sptCalendarLinkCopy(IN OriginalCalendarKey INT, IN NewCalendarKey INT)
BEGIN
    INSERT IGNORE INTO tCalendarLink (CalendarKey, Entity, EntityKey)
    SELECT NewCalendarKey, l.Entity, l.EntityKey FROM tCalendarLink l WHERE l.CalendarKey = OriginalCalendarKey;
END//

-- The projects of the event's attendees are re-planned when it blocks out their time.
CREATE PROCEDURE spCalendarManagerSetRecalcRequired(IN CalendarKey INT, IN CompanyKey INT)
BEGIN
    UPDATE tProject p SET p.RecalcRequired = 1
    WHERE p.CompanyKey = CompanyKey AND p.ProjectKey IN (
        SELECT s.ProjectKey FROM tAssignment s
        JOIN tCalendarAttendee a ON a.EntityKey = s.UserKey AND a.Entity IN ('Organizer', 'Attendee')
        JOIN tCalendar c ON c.CalendarKey = a.CalendarKey
        WHERE c.CalendarKey = CalendarKey AND c.BlockOutOnSchedule = 1);
END//

-- "This and following": the series ends the day before RecurSaveDate; returns its exceptions from that date on, to be deleted.
CREATE PROCEDURE spCalendarManagerRecurrenceCleanup(IN OldCalendarKey INT, IN RecurSaveDate DATETIME, IN Application VARCHAR(100))
BEGIN
    UPDATE tCalendar c SET c.RecurringEndType = 'Date', c.RecurringEndDate = DATE_SUB(DATE(RecurSaveDate), INTERVAL 1 DAY),
        c.Application = Application, c.Sequence = c.Sequence + 1, c.LastModified = UTC_TIMESTAMP()
    WHERE c.CalendarKey = OldCalendarKey;
    SELECT c.CalendarKey FROM tCalendar c WHERE c.ParentKey = OldCalendarKey AND IFNULL(c.OriginalStart, c.EventStart) >= DATE(RecurSaveDate);
END//

-- ---------------------------------------------------------------- deleting events

-- ReturnValue -1 when the user may not delete the event. An attendee who is not its organizer only leaves it.
CREATE PROCEDURE sptCalendarDelete(IN CalendarKey INT, IN UserKey INT, IN Application VARCHAR(100), OUT ReturnValue INT)
BEGIN
    DECLARE canEdit, attendee TINYINT;
    CALL spCalendarManagerGetEventRights(CalendarKey, UserKey, @v, canEdit, @p, @an, @uf, @un, @o, @s, @c, @of);
    SET attendee = EXISTS (SELECT 1 FROM tCalendarAttendee a WHERE a.CalendarKey = CalendarKey AND a.EntityKey = UserKey AND a.Entity = 'Attendee');
    IF IFNULL(canEdit, 0) = 1 THEN
        DELETE FROM tCalendarAttendee WHERE tCalendarAttendee.CalendarKey = CalendarKey;
        DELETE FROM tCalendarLink WHERE tCalendarLink.CalendarKey = CalendarKey;
        DELETE FROM tCalendar WHERE tCalendar.CalendarKey = CalendarKey;
        SET ReturnValue = 0;
    ELSEIF attendee THEN
        -- The attendee only leaves: the event stays (not 0, so its attachments stay; not -1, so no error).
        DELETE FROM tCalendarAttendee WHERE tCalendarAttendee.CalendarKey = CalendarKey AND tCalendarAttendee.EntityKey = UserKey AND tCalendarAttendee.Entity = 'Attendee';
        SET ReturnValue = -2;
    ELSE
        SET ReturnValue = -1;
    END IF;
END//

-- Deletes a whole series (from any of its events) with its exceptions. An attendee who only leaves the series
-- leaves its exceptions too; a refused user changes nothing.
CREATE PROCEDURE sptCalendarDeleteOccurence(IN CalendarKey INT, IN UserKey INT, IN Application VARCHAR(100), OUT ReturnValue INT)
BEGIN
    DECLARE series INT;
    SELECT IFNULL(c.ParentKey, c.CalendarKey) INTO series FROM tCalendar c WHERE c.CalendarKey = CalendarKey;
    CALL sptCalendarDelete(series, UserKey, Application, ReturnValue);
    IF ReturnValue = 0 THEN
        CALL sptCalendarDeleteExceptions(series, UserKey, Application, @deleted);
    ELSEIF ReturnValue = -2 THEN
        DELETE a FROM tCalendarAttendee a JOIN tCalendar c ON c.CalendarKey = a.CalendarKey
        WHERE c.ParentKey = series AND a.EntityKey = UserKey AND a.Entity = 'Attendee';
    END IF;
END//

-- Deletes the exceptions of a series; ReturnValue 1.
CREATE PROCEDURE sptCalendarDeleteExceptions(IN CalendarKey INT, IN UserKey INT, IN Application VARCHAR(100), OUT ReturnValue INT)
BEGIN
    DELETE a FROM tCalendarAttendee a JOIN tCalendar c ON c.CalendarKey = a.CalendarKey WHERE c.ParentKey = CalendarKey;
    DELETE l FROM tCalendarLink l JOIN tCalendar c ON c.CalendarKey = l.CalendarKey WHERE c.ParentKey = CalendarKey;
    DELETE FROM tCalendar WHERE tCalendar.ParentKey = CalendarKey;
    SET ReturnValue = 1;
END//

-- ---------------------------------------------------------------- answers, sync queue

CREATE PROCEDURE sptCalendarUpdateAttendeeStatus(IN CalendarKey INT, IN UserKey INT, IN Comments VARCHAR(500), IN Status SMALLINT)
BEGIN
    UPDATE tCalendarAttendee a SET a.Status = Status, a.Comments = Comments
    WHERE a.CalendarKey = CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee');
END//

CREATE PROCEDURE sptSyncCalendarInsert(IN CalendarKey INT, IN Action CHAR(1))
BEGIN
    INSERT INTO tSyncCalendar (CalendarKey, Action, DateAdded) VALUES (CalendarKey, IFNULL(Action, 'U'), UTC_TIMESTAMP());
END//

CREATE PROCEDURE sptSyncCalendarAttendeeInsert(IN CalendarKey INT, IN EntityKey INT, IN Entity VARCHAR(50), IN Status SMALLINT, IN CMFolderKey INT, IN AttendanceUpdate INT)
BEGIN
    INSERT INTO tSyncCalendarAttendee (CalendarKey, Entity, EntityKey, Status, CMFolderKey, AttendanceUpdate, DateAdded)
    VALUES (CalendarKey, Entity, EntityKey, Status, CMFolderKey, IFNULL(AttendanceUpdate, 0), UTC_TIMESTAMP());
END//

-- The queued changes not yet processed on events in the user's calendars that are linked to an outside calendar.
CREATE PROCEDURE sptSyncCalendarGetPending(IN UserKey INT)
BEGIN
    SELECT q.*, f.CMFolderKey, f.GoogleSyncFolderKey
    FROM tSyncCalendar q
    JOIN tCalendarAttendee a ON a.CalendarKey = q.CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee')
    JOIN tCMFolder f ON f.CMFolderKey = a.CMFolderKey AND f.GoogleSyncFolderKey IS NOT NULL
    WHERE q.Processed = 0;
END//

-- ---------------------------------------------------------------- look-ups by key, UID and date

CREATE PROCEDURE sptCalendarGet(IN CalendarKey INT)
BEGIN
    SELECT c.*, ou.TimeZoneIndex
    FROM tCalendar c
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tUser ou ON ou.UserKey = o.EntityKey
    WHERE c.CalendarKey = CalendarKey;
END//

CREATE PROCEDURE sptCalendarGetOrganizer(IN CalendarKey INT)
BEGIN
    SELECT a.EntityKey FROM tCalendarAttendee a WHERE a.CalendarKey = CalendarKey AND a.Entity = 'Organizer';
END//

-- The series (no ParentKey) with the UID, or the exceptions of ParentKey with it, with the folder's attendee status.
CREATE PROCEDURE sptCalendarGetByUID(IN UID VARCHAR(500), IN ParentKey INT, IN CMFolderKey INT)
BEGIN
    SELECT c.CalendarKey, c.Deleted, c.OriginalStart, a.Status AS AttendeeStatus
    FROM tCalendar c
    LEFT JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.CMFolderKey = CMFolderKey
    WHERE c.UID = UID AND IF(ParentKey IS NULL, c.ParentKey IS NULL, c.ParentKey = ParentKey);
END//

CREATE PROCEDURE sptActivityGetByUID(IN UID VARCHAR(500))
BEGIN
    SELECT a.ActivityKey FROM tActivity a WHERE a.UID = UID;
END//

CREATE PROCEDURE spCalendarManagerGetEventByParentOriginalStart(IN ParentKey INT, IN OriginalStart DATETIME)
BEGIN
    SELECT c.* FROM tCalendar c WHERE c.ParentKey = ParentKey AND c.OriginalStart = OriginalStart;
END//

-- ReturnValue: the key of the event in the folder (or of the user) with that subject and those times, else 0.
CREATE PROCEDURE spCalendarManagerGetEventBySubjectDate(IN CompanyKey INT, IN UserKey INT, IN CMFolderKey INT, IN Subject VARCHAR(200),
    IN EventStart DATETIME, IN EventEnd DATETIME, OUT ReturnValue INT)
BEGIN
    SELECT IFNULL(MIN(c.CalendarKey), 0) INTO ReturnValue
    FROM tCalendar c
    WHERE c.CompanyKey = CompanyKey AND c.Subject = Subject AND c.EventStart = EventStart AND c.EventEnd = EventEnd
        AND EXISTS (SELECT 1 FROM tCalendarAttendee a WHERE a.CalendarKey = c.CalendarKey
                    AND (a.CMFolderKey = CMFolderKey OR (IFNULL(CMFolderKey, 0) = 0 AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee'))));
    SELECT ReturnValue AS CalendarKey;
END//

-- ---------------------------------------------------------------- conflicts

-- The user's events over the range (series started before it included), IsAttendee 1 where the user has not declined.
CREATE PROCEDURE sptCalendarGetEvents(IN UserKey INT, IN CompanyKey INT, IN ProjectKey INT, IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
    SELECT c.*, ou.TimeZoneIndex, t.TypeColor, IF(IFNULL(a.Status, 0) = 3, 0, 1) AS IsAttendee
    FROM tCalendar c
    JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee')
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tUser ou ON ou.UserKey = o.EntityKey
    LEFT JOIN tCalendarType t ON t.CalendarTypeKey = c.CalendarTypeKey
    WHERE c.CompanyKey = CompanyKey AND (IFNULL(ProjectKey, 0) = 0 OR c.ProjectKey = ProjectKey) AND c.EventStart < EndDate
        AND (c.EventEnd > StartDate OR (c.Recurring = 1 AND (c.RecurringEndDate IS NULL OR c.RecurringEndDate >= DATE(StartDate))));
END//

CREATE PROCEDURE sptCalendarGetResourceEventList(IN CalendarResourceKey INT, IN CompanyKey INT, IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
    SELECT c.*, ou.TimeZoneIndex
    FROM tCalendar c
    JOIN tCalendarAttendee r ON r.CalendarKey = c.CalendarKey AND r.Entity = 'Resource' AND r.EntityKey = CalendarResourceKey
    LEFT JOIN tCalendarAttendee o ON o.CalendarKey = c.CalendarKey AND o.Entity = 'Organizer'
    LEFT JOIN tUser ou ON ou.UserKey = o.EntityKey
    WHERE c.CompanyKey = CompanyKey AND c.EventStart < EndDate
        AND (c.EventEnd > StartDate OR (c.Recurring = 1 AND (c.RecurringEndDate IS NULL OR c.RecurringEndDate >= DATE(StartDate))));
END//

-- ---------------------------------------------------------------- activities and time entries moved on the calendar

CREATE PROCEDURE spCalendarManagerUpdateActivity(IN ActivityKey INT, IN ActivityDate DATETIME, IN StartTime DATETIME, IN EndTime DATETIME)
BEGIN
    UPDATE tActivity a SET a.ActivityDate = IFNULL(ActivityDate, a.ActivityDate), a.StartTime = StartTime, a.EndTime = EndTime, a.LastModified = UTC_TIMESTAMP()
    WHERE a.ActivityKey = ActivityKey;
END//

CREATE PROCEDURE sptActivityGetDetail(IN ActivityKey INT)
BEGIN
    SELECT a.*, v.UserName AS AssignedUserName FROM tActivity a LEFT JOIN vUserName v ON v.UserKey = a.AssignedUserKey WHERE a.ActivityKey = ActivityKey;
END//

-- Moves (or, with Copy, copies) a time entry to WorkDate and its times; ReturnValue -1 when that date lies in a submitted or approved time sheet.
CREATE PROCEDURE spCalendarManagerUpdateTime(IN TimeKey CHAR(36), IN WorkDate DATETIME, IN StartTime DATETIME, IN EndTime DATETIME, IN UserKey INT,
    IN SetVerified INT, IN `Copy` INT, OUT ReturnValue INT)
BEGIN
    IF EXISTS (SELECT 1 FROM tTimeSheet s WHERE s.UserKey = UserKey AND s.Status >= 2 AND DATE(WorkDate) BETWEEN s.StartDate AND s.EndDate) THEN
        SET ReturnValue = -1;
    ELSE
        IF `Copy` = 1 THEN
            INSERT INTO tTime (TimeKey, UserKey, ProjectKey, WorkDate, StartTime, EndTime, ActualHours, Verified, Comments)
            SELECT UUID(), t.UserKey, t.ProjectKey, DATE(WorkDate), StartTime, EndTime, TIMESTAMPDIFF(MINUTE, StartTime, EndTime) / 60, IFNULL(SetVerified, 0), t.Comments
            FROM tTime t WHERE t.TimeKey = TimeKey;
        ELSE
            UPDATE tTime t SET t.WorkDate = DATE(WorkDate), t.StartTime = StartTime, t.EndTime = EndTime,
                t.ActualHours = IFNULL(TIMESTAMPDIFF(MINUTE, StartTime, EndTime) / 60, t.ActualHours), t.Verified = IF(SetVerified = 1, 1, t.Verified)
            WHERE t.TimeKey = TimeKey;
        END IF;
        SET ReturnValue = 0;
    END IF;
END//

DELIMITER ;
