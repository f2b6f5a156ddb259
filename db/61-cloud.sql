-- Cloud storage: Box OAuth tokens of a storage server, Box folder IDs found by path, and the review rounds whose
-- folders a Box server keeps (FolderID: the Box folder of the deliverable, the round, the round file).

CREATE TABLE tBoxToken (
    WebDavServerKey INT NOT NULL PRIMARY KEY,
    AccessToken VARCHAR(2000) NULL,
    RefreshToken VARCHAR(2000) NULL,
    DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE tBoxFolder (
    CompanyKey INT NOT NULL,
    Path VARCHAR(700) NOT NULL,
    FolderID VARCHAR(200) NOT NULL,
    PRIMARY KEY (CompanyKey, Path)
);

CREATE TABLE tReviewRound (
    ReviewRoundKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ReviewDeliverableKey INT NOT NULL,
    FolderID VARCHAR(200) NULL,
    Platinum TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tReviewRoundFile (
    ReviewRoundFileKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ReviewRoundKey INT NOT NULL,
    FilePath VARCHAR(2000) NULL,
    FileID VARCHAR(200) NULL
);

DELIMITER //

CREATE PROCEDURE sptBoxTokenGet(IN WebDavServerKey INT)
BEGIN
    SELECT * FROM tBoxToken t WHERE t.WebDavServerKey = WebDavServerKey;
END//

CREATE PROCEDURE sptBoxTokenUpdate(IN WebDavServerKey INT, IN AccessToken VARCHAR(2000), IN RefreshToken VARCHAR(2000))
BEGIN
    INSERT INTO tBoxToken (WebDavServerKey, AccessToken, RefreshToken) VALUES (WebDavServerKey, AccessToken, RefreshToken)
    ON DUPLICATE KEY UPDATE AccessToken = VALUES(AccessToken), RefreshToken = VALUES(RefreshToken), DateUpdated = CURRENT_TIMESTAMP;
END//

CREATE PROCEDURE sptBoxFolderIDGet(IN CompanyKey INT, IN Path VARCHAR(700))
BEGIN
    SELECT f.FolderID FROM tBoxFolder f WHERE f.CompanyKey = CompanyKey AND f.Path = Path;
END//

CREATE PROCEDURE sptBoxFolderIDUpdate(IN CompanyKey INT, IN Path VARCHAR(700), IN FolderID VARCHAR(200))
BEGIN
    INSERT INTO tBoxFolder (CompanyKey, Path, FolderID) VALUES (CompanyKey, Path, FolderID)
    ON DUPLICATE KEY UPDATE FolderID = VALUES(FolderID);
END//

CREATE PROCEDURE sptReviewRoundGet(IN ReviewRoundKey INT)
BEGIN
    SELECT r.*, rd.ProjectKey, rd.CompanyKey, rd.FolderID AS DeliverableFolderID, rd.DeliverableName FROM tReviewRound r
    LEFT JOIN tReviewDeliverable rd ON rd.ReviewDeliverableKey = r.ReviewDeliverableKey
    WHERE r.ReviewRoundKey = ReviewRoundKey;
END//

CREATE PROCEDURE sptReviewRoundGetFolderID(IN ReviewRoundKey INT)
BEGIN
    SELECT rd.FolderID AS DeliverableFolderID, r.FolderID AS RoundFolderID FROM tReviewRound r
    LEFT JOIN tReviewDeliverable rd ON rd.ReviewDeliverableKey = r.ReviewDeliverableKey
    WHERE r.ReviewRoundKey = ReviewRoundKey;
END//

DELIMITER ;
