-- Exchange and Google sync (Sync.Core): the truth table that pairs each application item (a contact's UserKey or an
-- event's CalendarKey, in a CMFolder) with the data store item (the client's Exchange or Google item) it was synced
-- with, the user's delete preferences, contacts (tUser rows; their details are in 01-core.sql) and their addresses,
-- the hand-over of queued calendar changes, and the folders the client pairs. Times are UTC.

CREATE TABLE tSyncItem (
    SyncItemKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ApplicationItemKey INT NOT NULL,
    ApplicationFolderKey INT NOT NULL,
    DataStoreItemID VARCHAR(500) NULL,
    DataStoreFolderID VARCHAR(500) NULL,
    DataStoreDeletion TINYINT NOT NULL DEFAULT 0,
    ApplicationDeletion TINYINT NOT NULL DEFAULT 0,
    LastSync DATETIME NULL,
    UID VARCHAR(500) NULL,
    Active TINYINT NOT NULL DEFAULT 0,
    KEY (ApplicationFolderKey, ApplicationItemKey)
);

-- The folders the sync client pairs (Core.getLocalList lists those with a data store folder).
CREATE TABLE tFolder (
    ApplicationCMFolderKey INT NOT NULL,
    DataStoreFolderID VARCHAR(500) NULL,
    FolderType SMALLINT NULL,
    LastSync DATETIME NULL,
    SyncDirection SMALLINT NULL
);

DELIMITER //

-- Writes the truth row of an application item in a folder (one row per item and folder); a blank uid keeps the
-- stored one. Active marks the rows written since endSync.
CREATE PROCEDURE sptSyncItemUpdate(IN companyKey INT, IN applicationItemKey INT, IN applicationFolderKey INT, IN dataStoreItemID VARCHAR(500),
    IN dataStoreFolderID VARCHAR(500), IN dataStoreDeletion INT, IN applicationDeletion INT, IN lastSync DATETIME, IN uid VARCHAR(500))
BEGIN
    IF EXISTS (SELECT 1 FROM tSyncItem s WHERE s.CompanyKey = companyKey AND s.ApplicationFolderKey = applicationFolderKey AND s.ApplicationItemKey = applicationItemKey) THEN
        UPDATE tSyncItem s SET s.DataStoreItemID = dataStoreItemID, s.DataStoreFolderID = dataStoreFolderID,
            s.DataStoreDeletion = IFNULL(dataStoreDeletion, 0), s.ApplicationDeletion = IFNULL(applicationDeletion, 0),
            s.LastSync = IFNULL(lastSync, UTC_TIMESTAMP()), s.UID = IFNULL(NULLIF(uid, ''), s.UID), s.Active = 1
        WHERE s.CompanyKey = companyKey AND s.ApplicationFolderKey = applicationFolderKey AND s.ApplicationItemKey = applicationItemKey;
    ELSE
        INSERT INTO tSyncItem (CompanyKey, ApplicationItemKey, ApplicationFolderKey, DataStoreItemID, DataStoreFolderID, DataStoreDeletion,
            ApplicationDeletion, LastSync, UID, Active)
        VALUES (companyKey, applicationItemKey, applicationFolderKey, dataStoreItemID, dataStoreFolderID, IFNULL(dataStoreDeletion, 0),
            IFNULL(applicationDeletion, 0), IFNULL(lastSync, UTC_TIMESTAMP()), NULLIF(uid, ''), 1);
    END IF;
END//

-- Whether a deletion in the data store deletes the application's contact or event (0 where the user set nothing).
CREATE PROCEDURE sptPreferenceSyncGet(IN userKey INT)
BEGIN
    SELECT IFNULL(p.SyncDeletesContacts, 0) AS SyncDeletesContacts, IFNULL(p.SyncDeleteEvents, 0) AS SyncDeleteEvents
    FROM tUser u LEFT JOIN tUserPreference p ON p.UserKey = u.UserKey
    WHERE u.UserKey = userKey;
END//

-- The contacts of a contacts folder changed after lastModifiedDate, with their business, home and other addresses.
CREATE PROCEDURE sptCMFolderItemsGet(IN userKey INT, IN companyKey INT, IN cmFolderKey INT, IN lastModifiedDate DATETIME, IN application VARCHAR(50))
BEGIN
    SELECT u.UserKey, u.FirstName, u.MiddleName, u.LastName, u.Salutation, u.Title, u.UserCompanyName, u.Department, u.Email,
        u.Phone1, u.Phone2, u.Cell, u.Fax, u.Pager, u.Assistant, u.AssistantPhone, u.Birthday, u.Anniversary, u.SpouseName,
        u.Children, u.Hobbies, u.Comments, IFNULL(u.LastModified, '1901-01-01') AS LastModified,
        b.Address1 AS BusinessStreet, b.Address2 AS BusinessStreet2, b.Address3 AS BusinessStreet3, b.City AS BusinessCity,
        b.State AS BusinessState, b.PostalCode AS BusinessPostalCode, b.Country AS BusinessCountry,
        h.Address1 AS HomeStreet, h.Address2 AS HomeStreet2, h.Address3 AS HomeStreet3, h.City AS HomeCity,
        h.State AS HomeState, h.PostalCode AS HomePostalCode, h.Country AS HomeCountry,
        o.Address1 AS OtherStreet, o.Address2 AS OtherStreet2, o.Address3 AS OtherStreet3, o.City AS OtherCity,
        o.State AS OtherState, o.PostalCode AS OtherPostalCode, o.Country AS OtherCountry
    FROM tUser u
    LEFT JOIN tAddress b ON b.AddressKey = u.AddressKey
    LEFT JOIN tAddress h ON h.AddressKey = u.HomeAddressKey
    LEFT JOIN tAddress o ON o.AddressKey = u.OtherAddressKey
    WHERE u.CMFolderKey = cmFolderKey AND u.OwnerCompanyKey = companyKey
        AND (lastModifiedDate IS NULL OR u.LastModified IS NULL OR u.LastModified > lastModifiedDate);
END//

-- Adds (UserKey 0 or NULL) or updates a contact of the owner company; ReturnValue is its UserKey, -1 when the
-- contact to update is not the company's.
CREATE PROCEDURE sptUserContactSyncUpdate(IN ModifiedByKey INT, IN Application VARCHAR(50), IN UserKey INT, IN CompanyKey INT,
    IN FirstName VARCHAR(100), IN MiddleName VARCHAR(100), IN LastName VARCHAR(100), IN Salutation VARCHAR(50), IN Phone1 VARCHAR(50),
    IN Phone2 VARCHAR(50), IN Cell VARCHAR(50), IN Fax VARCHAR(50), IN Pager VARCHAR(50), IN Title VARCHAR(200), IN Email VARCHAR(100),
    IN OwnerCompanyKey INT, IN Department VARCHAR(300), IN Assistant VARCHAR(300), IN AssistantPhone VARCHAR(50), IN Birthday DATETIME,
    IN SpouseName VARCHAR(300), IN Children VARCHAR(500), IN Anniversary DATETIME, IN Hobbies VARCHAR(500), IN UserCompanyName VARCHAR(200),
    IN TimeZoneIndex INT, IN OwnerUserKey INT, IN CMFolderKey INT, IN Comments TEXT, IN OriginalVCard TEXT, OUT ReturnValue INT)
BEGIN
    IF IFNULL(UserKey, 0) = 0 THEN
        INSERT INTO tUser (CompanyKey, OwnerCompanyKey, OwnerKey, CMFolderKey, FirstName, MiddleName, LastName, Salutation, Phone1, Phone2,
            Cell, Fax, Pager, Title, Email, Department, Assistant, AssistantPhone, Birthday, SpouseName, Children, Anniversary, Hobbies,
            UserCompanyName, TimeZoneIndex, Comments, OriginalVCard, LastModified)
        VALUES (NULLIF(CompanyKey, 0), OwnerCompanyKey, OwnerUserKey, CMFolderKey, FirstName, MiddleName, LastName, Salutation, Phone1, Phone2,
            Cell, Fax, Pager, Title, Email, Department, Assistant, AssistantPhone, Birthday, SpouseName, Children, Anniversary, Hobbies,
            UserCompanyName, TimeZoneIndex, Comments, OriginalVCard, UTC_TIMESTAMP());
        SET ReturnValue = LAST_INSERT_ID();
    ELSEIF EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey AND u.OwnerCompanyKey = OwnerCompanyKey) THEN
        UPDATE tUser u SET u.CMFolderKey = IFNULL(CMFolderKey, u.CMFolderKey), u.FirstName = FirstName, u.MiddleName = MiddleName,
            u.LastName = LastName, u.Salutation = Salutation, u.Phone1 = Phone1, u.Phone2 = Phone2, u.Cell = Cell, u.Fax = Fax,
            u.Pager = Pager, u.Title = Title, u.Email = Email, u.Department = Department, u.Assistant = Assistant,
            u.AssistantPhone = AssistantPhone, u.Birthday = Birthday, u.SpouseName = SpouseName, u.Children = Children,
            u.Anniversary = Anniversary, u.Hobbies = Hobbies, u.UserCompanyName = UserCompanyName, u.Comments = Comments,
            u.OriginalVCard = IFNULL(OriginalVCard, u.OriginalVCard), u.LastModified = UTC_TIMESTAMP()
        WHERE u.UserKey = UserKey;
        SET ReturnValue = UserKey;
    ELSE
        SET ReturnValue = -1;
    END IF;
END//

CREATE PROCEDURE sptUserContactSyncDelete(IN UserKey INT, IN OwnerCompanyKey INT)
BEGIN
    DELETE a FROM tAddress a JOIN tUser u ON u.UserKey = a.EntityKey AND a.Entity = 'tUser'
    WHERE u.UserKey = UserKey AND u.OwnerCompanyKey = OwnerCompanyKey;
    DELETE u FROM tUser u WHERE u.UserKey = UserKey AND u.OwnerCompanyKey = OwnerCompanyKey;
END//

-- A contact's addresses (class Address): rows of Entity tUser, in the contact's company.
CREATE PROCEDURE sptAddressInsert(IN EntityKey INT, IN AddressName VARCHAR(200), IN Address1 VARCHAR(200), IN Address2 VARCHAR(200),
    IN Address3 VARCHAR(200), IN City VARCHAR(100), IN State VARCHAR(100), IN PostalCode VARCHAR(20), IN Country VARCHAR(100), OUT ReturnValue INT)
BEGIN
    INSERT INTO tAddress (CompanyKey, Entity, EntityKey, AddressName, Address1, Address2, Address3, City, State, PostalCode, Country)
    SELECT IFNULL(u.OwnerCompanyKey, u.CompanyKey), 'tUser', EntityKey, AddressName, Address1, Address2, Address3, City, State, PostalCode, Country
    FROM tUser u WHERE u.UserKey = EntityKey;
    SET ReturnValue = IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0);
END//

CREATE PROCEDURE sptAddressUpdate(IN AddressKey INT, IN EntityKey INT, IN AddressName VARCHAR(200), IN Address1 VARCHAR(200), IN Address2 VARCHAR(200),
    IN Address3 VARCHAR(200), IN City VARCHAR(100), IN State VARCHAR(100), IN PostalCode VARCHAR(20), IN Country VARCHAR(100))
BEGIN
    UPDATE tAddress a SET a.AddressName = AddressName, a.Address1 = Address1, a.Address2 = Address2, a.Address3 = Address3, a.City = City,
        a.State = State, a.PostalCode = PostalCode, a.Country = Country
    WHERE a.AddressKey = AddressKey AND a.Entity = 'tUser' AND a.EntityKey = EntityKey;
END//

CREATE PROCEDURE sptAddressDelete(IN AddressKey INT, IN EntityKey INT)
BEGIN
    DELETE a FROM tAddress a WHERE a.AddressKey = AddressKey AND a.Entity = 'tUser' AND a.EntityKey = EntityKey;
    UPDATE tUser u SET u.AddressKey = NULLIF(u.AddressKey, AddressKey), u.HomeAddressKey = NULLIF(u.HomeAddressKey, AddressKey),
        u.OtherAddressKey = NULLIF(u.OtherAddressKey, AddressKey)
    WHERE u.UserKey = EntityKey;
END//

-- Hands the user's queued calendar changes (sptSyncCalendarGetPending) on to the sync engine: each queued event counts
-- as changed in the application when it was queued, so that the next sync of its folder gives it to the client; the
-- queue rows are then done.
CREATE PROCEDURE sptSyncCalendarProcess(IN UserKey INT)
BEGIN
    UPDATE tCalendar c
    JOIN (SELECT q.CalendarKey, MAX(q.DateAdded) AS DateAdded
          FROM tSyncCalendar q
          JOIN tCalendarAttendee a ON a.CalendarKey = q.CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee')
          JOIN tCMFolder f ON f.CMFolderKey = a.CMFolderKey AND f.GoogleSyncFolderKey IS NOT NULL
          WHERE q.Processed = 0 GROUP BY q.CalendarKey) p ON p.CalendarKey = c.CalendarKey
    SET c.LastModified = GREATEST(IFNULL(c.LastModified, p.DateAdded), p.DateAdded);
    UPDATE tSyncCalendar q
    JOIN tCalendarAttendee a ON a.CalendarKey = q.CalendarKey AND a.EntityKey = UserKey AND a.Entity IN ('Organizer', 'Attendee')
    JOIN tCMFolder f ON f.CMFolderKey = a.CMFolderKey AND f.GoogleSyncFolderKey IS NOT NULL
    SET q.Processed = 1
    WHERE q.Processed = 0;
END//

DELIMITER ;
