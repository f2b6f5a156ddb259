-- Directory sign-on: the SSO settings of a company (the LDAP columns of tPreference) and the user rows that
-- sign-in creates or updates from the directory's attributes.

CREATE TABLE tSecurityGroup (
    SecurityGroupKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    GroupName VARCHAR(200) NOT NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

DELIMITER //

-- The SSO settings of the company whose SSOURLPrefix is given, or, without one, of the company of the user
-- with that UserID; only a company whose settings name an LDAP server has them.
CREATE PROCEDURE sptPreferenceGetSSO(IN SSOURLPrefix VARCHAR(100), IN UserID VARCHAR(100))
BEGIN
    SELECT p.* FROM tPreference p
    WHERE p.LDAPServer <> '' AND IF(IFNULL(SSOURLPrefix, '') <> '', p.SSOURLPrefix = SSOURLPrefix,
        p.CompanyKey = (SELECT IFNULL(u.OwnerCompanyKey, u.CompanyKey) FROM tUser u WHERE u.UserID = UserID));
END//

-- Creates the user of an SSO company (in the client company named CompanyName, when the company owns one) or
-- updates that user's row with the attributes given, and returns the row. A UserID held in another company
-- returns nothing.
CREATE PROCEDURE sptUserGetBySSO(IN UserID VARCHAR(100), IN CompanyKey INT, IN FirstName VARCHAR(100),
    IN LastName VARCHAR(100), IN Email VARCHAR(200), IN Phone VARCHAR(50), IN SecurityGroupName VARCHAR(200),
    IN CompanyName VARCHAR(200))
BEGIN
    DECLARE ClientKey INT DEFAULT (SELECT c.CompanyKey FROM tCompany c
        WHERE c.OwnerCompanyKey = CompanyKey AND c.CompanyName = CompanyName LIMIT 1);
    DECLARE GroupKey INT DEFAULT (SELECT g.SecurityGroupKey FROM tSecurityGroup g
        WHERE g.CompanyKey = CompanyKey AND g.GroupName = SecurityGroupName LIMIT 1);
    IF NOT EXISTS (SELECT 1 FROM tUser u WHERE u.UserID = UserID) THEN
        INSERT INTO tUser (CompanyKey, OwnerCompanyKey, UserID, FirstName, LastName, Email, Phone1, SecurityGroupKey, Active)
        VALUES (IFNULL(ClientKey, CompanyKey), IF(ClientKey IS NULL, NULL, CompanyKey), UserID, FirstName, LastName,
            Email, Phone, GroupKey, 1);
    ELSE
        UPDATE tUser u SET u.FirstName = IFNULL(FirstName, u.FirstName), u.LastName = IFNULL(LastName, u.LastName),
            u.Email = IFNULL(Email, u.Email), u.Phone1 = IFNULL(Phone, u.Phone1),
            u.SecurityGroupKey = IFNULL(GroupKey, u.SecurityGroupKey)
        WHERE u.UserID = UserID AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey;
    END IF;
    SELECT * FROM tUser u WHERE u.UserID = UserID AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey;
END//

DELIMITER ;
