-- Approvals (Common.ApprovalProcessV2): the steps of a record's approval process (a review round's), their
-- approvers and the users they notify, and what the routing mails read (the deliverable's owner). Rounds
-- (tReviewRound, whose Platinum marks a round whose approvals run on version 2) are in 61-cloud.sql.

-- One step of an entity's process, run in DisplayOrder: the step in progress has ActiveStep = 1. A step with
-- Pause holds the move to the next one once (Completed and Paused set, ActiveStep kept) until it is moved again.
-- ReminderType 0 counts ReminderInterval in days before the due date, 1 in hours.
CREATE TABLE tApprovalStep (
    ApprovalStepKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Entity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    DisplayOrder INT NOT NULL DEFAULT 0,
    Subject VARCHAR(200) NULL,
    Action SMALLINT NULL,
    EnableRouting TINYINT NOT NULL DEFAULT 0,
    AllApprove TINYINT NOT NULL DEFAULT 0,
    DaysToApprove INT NULL,
    DueDate DATETIME NULL,
    ReminderType SMALLINT NULL,
    ReminderInterval INT NULL,
    Pause TINYINT NOT NULL DEFAULT 0,
    Paused TINYINT NOT NULL DEFAULT 0,
    ActiveStep TINYINT NOT NULL DEFAULT 0,
    Completed TINYINT NOT NULL DEFAULT 0,
    Cancelled TINYINT NOT NULL DEFAULT 0,
    DateActivated DATETIME NULL,
    DateCompleted DATETIME NULL
);

-- An approver on a step. Action: 1 approved, 2 rejected, 3 skipped. On a routed step one user is active at a time.
CREATE TABLE tApprovalStepUser (
    ApprovalStepUserKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ApprovalStepKey INT NOT NULL,
    AssignedUserKey INT NOT NULL,
    DisplayOrder INT NOT NULL DEFAULT 0,
    ActiveUser TINYINT NOT NULL DEFAULT 0,
    CompletedUser TINYINT NOT NULL DEFAULT 0,
    Action SMALLINT NULL,
    Comments TEXT NULL,
    WithChanges SMALLINT NULL,
    DateActivated DATETIME NULL,
    DateCompleted DATETIME NULL,
    DueDate DATETIME NULL,
    StartReminder DATETIME NULL
);

-- The users a step notifies (watchers).
CREATE TABLE tApprovalStepNotify (
    ApprovalStepKey INT NOT NULL,
    UserKey INT NOT NULL,
    PRIMARY KEY (ApprovalStepKey, UserKey)
);

-- A step with the project and company of the round it belongs to.
CREATE VIEW vApprovalStep AS
    SELECT s.*, rd.ProjectKey, rd.CompanyKey
    FROM tApprovalStep s
    LEFT JOIN tReviewRound r ON s.Entity = 'tReviewRound' AND r.ReviewRoundKey = s.EntityKey
    LEFT JOIN tReviewDeliverable rd ON rd.ReviewDeliverableKey = r.ReviewDeliverableKey;

DELIMITER //

-- The steps still to run (the held one included), in order: the active one comes first.
CREATE PROCEDURE sptApprovalStepGetActive(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    SELECT s.* FROM vApprovalStep s
    WHERE s.Entity = Entity AND s.EntityKey = EntityKey AND s.Cancelled = 0 AND (s.Completed = 0 OR s.ActiveStep = 1)
    ORDER BY s.DisplayOrder;
END//

-- Every step of the process the given step belongs to.
CREATE PROCEDURE sptApprovalStepGetList(IN ApprovalStepKey INT)
BEGIN
    SELECT s.* FROM vApprovalStep s INNER JOIN tApprovalStep c ON c.Entity = s.Entity AND c.EntityKey = s.EntityKey
    WHERE c.ApprovalStepKey = ApprovalStepKey AND s.Cancelled = 0
    ORDER BY s.DisplayOrder;
END//

CREATE PROCEDURE sptApprovalStepGet(IN ApprovalStepKey INT)
BEGIN
    SELECT s.* FROM vApprovalStep s WHERE s.ApprovalStepKey = ApprovalStepKey;
END//

CREATE PROCEDURE sptApprovalStepGetDelAllDetails(IN ApprovalStepKey INT)
BEGIN
    SELECT s.* FROM vApprovalStep s WHERE s.ApprovalStepKey = ApprovalStepKey;
END//

-- The entity's active step.
CREATE PROCEDURE sptApprovalStepGetKey(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    SELECT s.* FROM vApprovalStep s
    WHERE s.Entity = Entity AND s.EntityKey = EntityKey AND s.ActiveStep = 1 AND s.Cancelled = 0
    ORDER BY s.DisplayOrder LIMIT 1;
END//

-- ReturnValue 1 when the entity has steps and all of them ran to the end.
CREATE PROCEDURE sptApprovalStepCompleteStatus(IN Entity VARCHAR(50), IN EntityKey INT, OUT ReturnValue INT)
BEGIN
    SELECT IF(COUNT(*) > 0 AND SUM(s.Completed = 0 OR s.ActiveStep = 1 OR s.Cancelled = 1) = 0, 1, 0) INTO ReturnValue
    FROM tApprovalStep s WHERE s.Entity = Entity AND s.EntityKey = EntityKey;
END//

CREATE PROCEDURE sptApprovalStepCancelAll(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    UPDATE tApprovalStep s LEFT JOIN tApprovalStepUser su ON su.ApprovalStepKey = s.ApprovalStepKey
    SET s.Cancelled = 1, s.ActiveStep = 0, su.ActiveUser = 0
    WHERE s.Entity = Entity AND s.EntityKey = EntityKey;
END//

CREATE PROCEDURE sptApprovalStepDeleteAll(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    DELETE s, su, n FROM tApprovalStep s
    LEFT JOIN tApprovalStepUser su ON su.ApprovalStepKey = s.ApprovalStepKey
    LEFT JOIN tApprovalStepNotify n ON n.ApprovalStepKey = s.ApprovalStepKey
    WHERE s.Entity = Entity AND s.EntityKey = EntityKey;
END//

-- Converts a round's process to version 2.
CREATE PROCEDURE sptApprovalStepPlatInit(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    UPDATE tReviewRound r SET r.Platinum = 1 WHERE Entity = 'tReviewRound' AND r.ReviewRoundKey = EntityKey;
END//

-- The last step ran to the end.
CREATE PROCEDURE sptApprovalStepMarkCompleted(IN ApprovalStepKey INT)
BEGIN
    UPDATE tApprovalStep s LEFT JOIN tApprovalStepUser su ON su.ApprovalStepKey = s.ApprovalStepKey
    SET s.Completed = 1, s.ActiveStep = 0, s.DateCompleted = UTC_TIMESTAMP(), su.ActiveUser = 0
    WHERE s.ApprovalStepKey = ApprovalStepKey;
END//

-- Completes the step and activates the next one with its users (only the first one on a routed step), each due
-- at DueDate; a step with Pause that has not held yet is completed and held instead.
CREATE PROCEDURE sptApprovalStepSetupNextStep(IN ApprovalStepKey INT, IN NextApprovalStepKey INT, IN DateActivated DATETIME, IN DueDate DATETIME)
BEGIN
    IF EXISTS (SELECT 1 FROM tApprovalStep s WHERE s.ApprovalStepKey = ApprovalStepKey AND s.Pause = 1 AND s.Paused = 0) THEN
        UPDATE tApprovalStep s SET s.Completed = 1, s.Paused = 1, s.DateCompleted = UTC_TIMESTAMP() WHERE s.ApprovalStepKey = ApprovalStepKey;
    ELSE
        UPDATE tApprovalStep s LEFT JOIN tApprovalStepUser su ON su.ApprovalStepKey = s.ApprovalStepKey
        SET s.Completed = 1, s.ActiveStep = 0, s.DateCompleted = IFNULL(s.DateCompleted, UTC_TIMESTAMP()), su.ActiveUser = 0
        WHERE s.ApprovalStepKey = ApprovalStepKey;
        UPDATE tApprovalStep s SET s.ActiveStep = 1, s.DateActivated = IFNULL(DateActivated, UTC_TIMESTAMP())
        WHERE s.ApprovalStepKey = NextApprovalStepKey;
        UPDATE tApprovalStepUser su SET su.ActiveUser = 1, su.DateActivated = IFNULL(DateActivated, UTC_TIMESTAMP()), su.DueDate = DueDate
        WHERE su.ApprovalStepKey = NextApprovalStepKey
            AND (SELECT s.EnableRouting FROM tApprovalStep s WHERE s.ApprovalStepKey = NextApprovalStepKey) = 0;
        UPDATE tApprovalStepUser su SET su.ActiveUser = 1, su.DateActivated = IFNULL(DateActivated, UTC_TIMESTAMP()), su.DueDate = DueDate
        WHERE su.ApprovalStepKey = NextApprovalStepKey
            AND (SELECT s.EnableRouting FROM tApprovalStep s WHERE s.ApprovalStepKey = NextApprovalStepKey) = 1
        ORDER BY su.DisplayOrder LIMIT 1;
    END IF;
END//

CREATE PROCEDURE sptApprovalStepUserGetList(IN ApprovalStepKey INT)
BEGIN
    SELECT su.*, u.FirstName, u.LastName, u.Email FROM tApprovalStepUser su LEFT JOIN tUser u ON u.UserKey = su.AssignedUserKey
    WHERE su.ApprovalStepKey = ApprovalStepKey ORDER BY su.DisplayOrder;
END//

CREATE PROCEDURE sptApprovalStepUserGet(IN ApprovalStepKey INT, IN UserKey INT, IN IgnoreActiveState TINYINT)
BEGIN
    SELECT su.* FROM tApprovalStepUser su
    WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = UserKey AND (IFNULL(IgnoreActiveState, 0) = 1 OR su.ActiveUser = 1)
    LIMIT 1;
END//

CREATE PROCEDURE sptApprovalStepNotifyUserGetList(IN ApprovalStepKey INT)
BEGIN
    SELECT n.UserKey AS AssignedUserKey, u.FirstName, u.LastName, u.Email
    FROM tApprovalStepNotify n INNER JOIN tUser u ON u.UserKey = n.UserKey WHERE n.ApprovalStepKey = ApprovalStepKey;
END//

CREATE PROCEDURE sptApprovalStepUserApprove(IN ApprovalStepKey INT, IN UserKey INT, IN Comments TEXT, IN DateCompleted DATETIME, IN WithChanges SMALLINT)
BEGIN
    UPDATE tApprovalStepUser su SET su.CompletedUser = 1, su.ActiveUser = 0, su.Action = 1, su.Comments = Comments,
        su.DateCompleted = IFNULL(DateCompleted, UTC_TIMESTAMP()), su.WithChanges = IFNULL(WithChanges, 0)
    WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = UserKey;
END//

CREATE PROCEDURE sptApprovalStepReject(IN ApprovalStepKey INT, IN UserKey INT, IN Comments TEXT, IN DateCompleted DATETIME, IN Action SMALLINT)
BEGIN
    UPDATE tApprovalStepUser su SET su.CompletedUser = 1, su.ActiveUser = 0, su.Action = IFNULL(Action, 2), su.Comments = Comments,
        su.DateCompleted = IFNULL(DateCompleted, UTC_TIMESTAMP())
    WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = UserKey;
END//

CREATE PROCEDURE sptApprovalStepUserSkip(IN ApprovalStepKey INT, IN UserKey INT, IN DateCompleted DATETIME)
BEGIN
    UPDATE tApprovalStepUser su SET su.CompletedUser = 1, su.ActiveUser = 0, su.Action = 3,
        su.DateCompleted = IFNULL(DateCompleted, UTC_TIMESTAMP())
    WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = UserKey;
END//

CREATE PROCEDURE sptApprovalStepUserGetRejected(IN ApprovalStepKey INT)
BEGIN
    SELECT su.* FROM tApprovalStepUser su WHERE su.ApprovalStepKey = ApprovalStepKey AND su.Action = 2;
END//

-- A rejected step starts again: every approver pending, all active (only the first one on a routed step).
CREATE PROCEDURE sptApprovalStepRejectUpdate(IN ApprovalStepKey INT)
BEGIN
    UPDATE tApprovalStepUser su INNER JOIN tApprovalStep s ON s.ApprovalStepKey = su.ApprovalStepKey
    SET su.CompletedUser = 0, su.Action = NULL, su.DateCompleted = NULL, su.ActiveUser = 1 - s.EnableRouting, su.DateActivated = UTC_TIMESTAMP()
    WHERE su.ApprovalStepKey = ApprovalStepKey;
    UPDATE tApprovalStepUser su SET su.ActiveUser = 1
    WHERE su.ApprovalStepKey = ApprovalStepKey AND (SELECT s.EnableRouting FROM tApprovalStep s WHERE s.ApprovalStepKey = ApprovalStepKey) = 1
    ORDER BY su.DisplayOrder LIMIT 1;
END//

-- Routing: the step passes from UserKey to NextUserKey, due at DueDate.
CREATE PROCEDURE sptApprovalStepUserSetNext(IN ApprovalStepKey INT, IN UserKey INT, IN NextUserKey INT, IN DateActivated DATETIME, IN DueDate DATETIME)
BEGIN
    UPDATE tApprovalStepUser su SET su.ActiveUser = 0 WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = UserKey;
    UPDATE tApprovalStepUser su SET su.ActiveUser = 1, su.DateActivated = IFNULL(DateActivated, UTC_TIMESTAMP()), su.DueDate = DueDate
    WHERE su.ApprovalStepKey = ApprovalStepKey AND su.AssignedUserKey = NextUserKey;
END//

CREATE PROCEDURE sptApprovalStepUserUpdateActive(IN ApprovalStepUserKey INT, IN ApprovalStepKey INT)
BEGIN
    UPDATE tApprovalStepUser su SET su.ActiveUser = 1, su.DateActivated = UTC_TIMESTAMP()
    WHERE su.ApprovalStepUserKey = ApprovalStepUserKey AND su.ApprovalStepKey = ApprovalStepKey;
END//

-- The owners of the rounds' deliverables, one row an owner; keys is a comma list of round keys.
CREATE PROCEDURE sptReviewDeliverableGetOwner(IN `keys` VARCHAR(4000))
BEGIN
    SELECT DISTINCT rd.OwnerKey, u.Email AS OwnerEmail
    FROM tReviewRound r
    INNER JOIN tReviewDeliverable rd ON rd.ReviewDeliverableKey = r.ReviewDeliverableKey
    LEFT JOIN tUser u ON u.UserKey = rd.OwnerKey
    WHERE FIND_IN_SET(r.ReviewRoundKey, REPLACE(`keys`, ' ', '')) > 0;
END//

DELIMITER ;
