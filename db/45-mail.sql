-- Mail: the e-mail log that SMTP writes each step of a send to, and what the notification mails of
-- Functions read (tasks with their assignees, notification subscribers, the action log; the project,
-- task and assignment tables are in 40-lookups.sql).

CREATE TABLE tEmailLog (
    EmailLogKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EmailID VARCHAR(50) NOT NULL,
    CompanyKey INT NULL,
    UserKey INT NULL,
    FromAddress VARCHAR(300) NULL,
    ToAddress VARCHAR(300) NULL,
    Subject VARCHAR(1000) NULL,
    Body LONGTEXT NULL,
    Method VARCHAR(200) NULL,
    Status VARCHAR(2000) NULL,
    LogDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- A user's subscription to a notification (NEWCLIENT, TASKUPDATE, ...); Value is the rule that picks
-- the projects it applies to: 1 assigned to the project, 2 its account manager, 3 its office, 4 all.
CREATE TABLE tUserNotification (
    UserKey INT NOT NULL,
    NotificationID VARCHAR(20) NOT NULL,
    Value INT NULL,
    PRIMARY KEY (UserKey, NotificationID)
);

CREATE TABLE tActionLog (
    ActionLogKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Entity VARCHAR(50) NULL,
    EntityKey INT NULL,
    CompanyKey INT NULL,
    ProjectKey INT NULL,
    Action VARCHAR(200) NULL,
    ActionDate DATETIME NULL,
    ActionBy VARCHAR(200) NULL,
    Comments LONGTEXT NULL,
    Reference VARCHAR(200) NULL,
    SourceCompanyID VARCHAR(50) NULL,
    UserKey INT NULL,
    CampaignKey INT NULL
);

CREATE VIEW vTaskUser AS
    SELECT tu.TaskUserKey, tu.TaskKey, tu.UserKey, tu.Hours, t.ProjectKey, t.TaskID, t.TaskName, t.Description,
        t.PlanStart, t.PlanComplete, t.DueBy, p.ProjectNumber, p.ProjectName, u.FirstName, u.LastName, u.Email
    FROM tTaskUser tu
    INNER JOIN tTask t ON t.TaskKey = tu.TaskKey
    INNER JOIN tProject p ON p.ProjectKey = t.ProjectKey
    INNER JOIN tUser u ON u.UserKey = tu.UserKey;

DELIMITER //

CREATE PROCEDURE sptEmailLogInsert(IN EmailID VARCHAR(50), IN CompanyKey INT, IN UserKey INT, IN FromAddress VARCHAR(300),
    IN ToAddress VARCHAR(300), IN Subject VARCHAR(1000), IN Body LONGTEXT, IN Method VARCHAR(200), IN Status VARCHAR(2000))
BEGIN
    INSERT INTO tEmailLog (EmailID, CompanyKey, UserKey, FromAddress, ToAddress, Subject, Body, Method, Status)
    VALUES (EmailID, CompanyKey, UserKey, FromAddress, ToAddress, Subject, Body, Method, Status);
END//

CREATE PROCEDURE sptActionLogInsert(IN Entity VARCHAR(50), IN EntityKey INT, IN CompanyKey INT, IN ProjectKey INT,
    IN Action VARCHAR(200), IN ActionDate DATETIME, IN ActionBy VARCHAR(200), IN Comments LONGTEXT, IN Reference VARCHAR(200),
    IN SourceCompanyID VARCHAR(50), IN UserKey INT, IN CampaignKey INT)
BEGIN
    INSERT INTO tActionLog (Entity, EntityKey, CompanyKey, ProjectKey, Action, ActionDate, ActionBy, Comments, Reference,
        SourceCompanyID, UserKey, CampaignKey)
    VALUES (Entity, EntityKey, CompanyKey, ProjectKey, Action, IFNULL(ActionDate, UTC_TIMESTAMP()), ActionBy, Comments,
        Reference, SourceCompanyID, UserKey, CampaignKey);
END//

-- Each assignee of each task of the project, with the task and the assignee's address.
CREATE PROCEDURE sptTaskGetNotificationList(IN ProjectKey INT)
BEGIN
    SELECT v.* FROM vTaskUser v WHERE v.ProjectKey = ProjectKey;
END//

CREATE PROCEDURE sptTaskGet(IN TaskKey INT)
BEGIN
    SELECT t.*, p.ProjectNumber, p.ProjectName, t.PlanStart AS EventStart, t.PlanComplete AS EventEnd
    FROM tTask t INNER JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE t.TaskKey = TaskKey;
END//

-- The task with its project's account manager and office.
CREATE PROCEDURE spNotifyTaskDetails(IN TaskKey INT)
BEGIN
    SELECT t.*, p.ProjectNumber, p.ProjectName, p.AccountManager, p.OfficeKey
    FROM tTask t INNER JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE t.TaskKey = TaskKey;
END//

-- The addresses of the task's assignees.
CREATE PROCEDURE sptTaskAssignmentGetNotifyList(IN ProjectKey INT, IN TaskKey INT)
BEGIN
    SELECT v.UserKey, v.Email FROM vTaskUser v WHERE v.ProjectKey = ProjectKey AND v.TaskKey = TaskKey;
END//

-- The company's active subscribers to the notification, with their rule (Value), office, and whether
-- they are assigned to the project.
CREATE PROCEDURE sptNotificationIDCompanyList(IN NotificationID VARCHAR(20), IN CompanyKey INT, IN ProjectKey INT)
BEGIN
    SELECT n.UserKey, n.Value, u.Email, u.OfficeKey,
        EXISTS (SELECT 1 FROM tAssignment a WHERE a.ProjectKey = ProjectKey AND a.UserKey = n.UserKey) AS AssignedToProject
    FROM tUserNotification n INNER JOIN tUser u ON u.UserKey = n.UserKey
    WHERE n.NotificationID = NotificationID AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey AND u.Active = 1;
END//

DELIMITER ;
