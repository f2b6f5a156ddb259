-- Sign-in and session: users, rights, labels, labs, system messages and stored session values.

CREATE TABLE tUserPassword (
    UserKey INT NOT NULL,
    Password VARCHAR(500) NOT NULL,
    KEY (UserKey)
);

CREATE TABLE tRight (
    RightKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    RightID VARCHAR(100) NOT NULL,
    RightGroup VARCHAR(100) NULL,
    SetGroup VARCHAR(100) NOT NULL DEFAULT 'admin',
    CPM TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tRightAssigned (
    EntityType VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    RightKey INT NOT NULL,
    PRIMARY KEY (EntityType, EntityKey, RightKey)
);

CREATE TABLE tStringCompany (
    CompanyKey INT NOT NULL,
    StringID VARCHAR(100) NOT NULL,
    StringSingular VARCHAR(200) NULL,
    StringPlural VARCHAR(200) NULL,
    StringDropDown VARCHAR(200) NULL,
    PRIMARY KEY (CompanyKey, StringID)
);

CREATE TABLE tLab (
    LabID VARCHAR(100) NOT NULL PRIMARY KEY
);

CREATE TABLE tLabCompany (
    CompanyKey INT NOT NULL,
    LabID VARCHAR(100) NOT NULL,
    PRIMARY KEY (CompanyKey, LabID)
);

CREATE TABLE tSystemMessage (
    SystemMessageKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Subject VARCHAR(200) NULL,
    Message TEXT NULL,
    PlainText TINYINT NOT NULL DEFAULT 0,
    StartDate DATETIME NULL,
    EndDate DATETIME NULL
);

CREATE TABLE tSession (
    Entity VARCHAR(100) NOT NULL,
    EntityKey INT NOT NULL,
    Data LONGTEXT NULL,
    PRIMARY KEY (Entity, EntityKey)
);

DELIMITER //

CREATE PROCEDURE sptUserGetByID(IN UserID VARCHAR(100))
BEGIN
    SELECT * FROM tUser u WHERE u.UserID = UserID;
END//

CREATE PROCEDURE sptUserGetInfo(IN UserKey INT)
BEGIN
    SELECT u.*, IFNULL(u.OwnerCompanyKey, u.CompanyKey) AS LoggedCompanyKey, c.CompanyName,
        c.TimeZoneIndex AS CompanyTimeZoneIndex, c.WebSite, p.ReportLogo, p.CustomLogo, p.SmallLogo
    FROM tUser u
    LEFT JOIN tCompany c ON c.CompanyKey = IFNULL(u.OwnerCompanyKey, u.CompanyKey)
    LEFT JOIN tPreference p ON p.CompanyKey = c.CompanyKey
    WHERE u.UserKey = UserKey;
END//

-- ReturnValue: -1 no such user, -2 the password was used before, 0 saved.
CREATE PROCEDURE sptUserUpdatePassword(IN UserKey INT, IN NewPassword VARCHAR(500), OUT ReturnValue INT)
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey) THEN
        SET ReturnValue = -1;
    ELSEIF EXISTS (SELECT 1 FROM tUserPassword h WHERE h.UserKey = UserKey AND h.Password = NewPassword) THEN
        SET ReturnValue = -2;
    ELSE
        UPDATE tUser u SET u.Password = NewPassword WHERE u.UserKey = UserKey;
        INSERT INTO tUserPassword (UserKey, Password) VALUES (UserKey, NewPassword);
        SET ReturnValue = 0;
    END IF;
END//

-- The rights of a set group, with Allowed = 1 where the entity holds the right.
CREATE PROCEDURE spSecurityGetRights(IN EntityType VARCHAR(50), IN EntityKey INT, IN RightGroup VARCHAR(100), IN SetGroup VARCHAR(100), IN UserKey INT)
BEGIN
    SELECT r.RightID, r.CPM, IF(ra.RightKey IS NULL, 0, 1) AS Allowed
    FROM tRight r
    LEFT JOIN tRightAssigned ra ON ra.RightKey = r.RightKey AND ra.EntityType = EntityType AND ra.EntityKey = EntityKey
    WHERE r.SetGroup = SetGroup AND (RightGroup IS NULL OR r.RightGroup = RightGroup);
END//

CREATE PROCEDURE sptStringCompanyGetList(IN CompanyKey INT)
BEGIN
    SELECT s.StringID, s.StringSingular, s.StringPlural, s.StringDropDown FROM tStringCompany s WHERE s.CompanyKey = CompanyKey;
END//

CREATE PROCEDURE sptPreferenceGetPhotos(IN CompanyKey INT)
BEGIN
    SELECT p.LargeLogo, p.SmallLogo, p.CustomLogo, p.ReportLogo FROM tPreference p WHERE p.CompanyKey = CompanyKey;
END//

CREATE PROCEDURE sptSystemMessageGetOpen(IN UserKey INT, IN PlainOnly TINYINT)
BEGIN
    SELECT m.SystemMessageKey, m.Subject, m.Message, m.PlainText, m.StartDate, m.EndDate
    FROM tSystemMessage m
    WHERE IFNULL(m.StartDate, NOW()) <= NOW() AND IFNULL(m.EndDate, NOW()) >= NOW()
        AND (IFNULL(PlainOnly, 0) = 0 OR m.PlainText = 1)
    ORDER BY m.StartDate;
END//

CREATE PROCEDURE sptLabGetCompanyList(IN CompanyKey INT)
BEGIN
    SELECT l.LabID, IF(lc.CompanyKey IS NULL, 0, 1) AS HasLab
    FROM tLab l LEFT JOIN tLabCompany lc ON lc.LabID = l.LabID AND lc.CompanyKey = CompanyKey;
END//

CREATE PROCEDURE sptSessionGet(IN Entity VARCHAR(100), IN EntityKey INT)
BEGIN
    SELECT s.Data FROM tSession s WHERE s.Entity = Entity AND s.EntityKey = EntityKey;
END//

-- A user's stored sessions, with the style of the user's company.
CREATE PROCEDURE sptSessionGetAll(IN UserKey INT)
BEGIN
    SELECT s.Entity, s.EntityKey, s.Data FROM tSession s
    WHERE (s.Entity <> 'style' AND s.EntityKey = UserKey)
        OR (s.Entity = 'style' AND s.EntityKey = (SELECT IFNULL(u.OwnerCompanyKey, u.CompanyKey) FROM tUser u WHERE u.UserKey = UserKey));
END//

CREATE PROCEDURE sptSessionUpdate(IN Entity VARCHAR(100), IN EntityKey INT, IN Data LONGTEXT)
BEGIN
    INSERT INTO tSession (Entity, EntityKey, Data) VALUES (Entity, EntityKey, Data)
        ON DUPLICATE KEY UPDATE Data = VALUES(Data);
END//

DELIMITER ;
