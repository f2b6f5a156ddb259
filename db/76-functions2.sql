-- Helper library, part 2: scheduling, assignment hours, roll-ups, names and rows by key, preferences,
-- drop-down lists, links, tokens and short links, calendar time-zone shifts and timelines.

-- The daily hour buckets of assignments (TaskUserHour); projects, tasks and assignments are in
-- 40-lookups.sql, predecessors and time entries in 50-calendar.sql.
CREATE TABLE tTaskUserHour (
    TaskUserKey INT NOT NULL,
    UserKey INT NULL,
    WorkDate DATE NOT NULL,
    Hours DECIMAL(9,2) NOT NULL,
    PRIMARY KEY (TaskUserKey, WorkDate)
);

CREATE TABLE tTaskUserStatus (
    TaskUserStatusKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    StatusName VARCHAR(100) NULL,
    DefaultPercentComp INT NULL
);

-- Expense receipts, rolled up per project as time entries are (tTime).
CREATE TABLE tExpenseReceipt (
    ExpenseReceiptKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ProjectKey INT NULL,
    ActualQty DECIMAL(24,4) NOT NULL DEFAULT 1,
    BillableCost DECIMAL(24,4) NOT NULL DEFAULT 0,
    Status SMALLINT NOT NULL DEFAULT 1,
    InvoiceLineKey INT NULL,
    WriteOff TINYINT NOT NULL DEFAULT 0
);

-- TranType as Functions.ProjectRollupTranType: 1 Expense, 3 Time and 4 Purchase have source tables here.
CREATE TABLE tProjectRollup (
    ProjectKey INT NOT NULL,
    TranType INT NOT NULL,
    Quantity DECIMAL(24,4) NOT NULL DEFAULT 0,
    Amount DECIMAL(24,4) NOT NULL DEFAULT 0,
    ApprovedAmount DECIMAL(24,4) NOT NULL DEFAULT 0,
    UnbilledAmount DECIMAL(24,4) NOT NULL DEFAULT 0,
    WriteOffAmount DECIMAL(24,4) NOT NULL DEFAULT 0,
    PRIMARY KEY (ProjectKey, TranType)
);

-- Links of a record: Type 1 a file, 2 a URL, 3 a form.
CREATE TABLE tLink (
    LinkKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    AssociatedEntity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    Type SMALLINT NULL,
    FileKey INT NULL,
    FileName VARCHAR(300) NULL,
    URL VARCHAR(2000) NULL,
    URLName VARCHAR(300) NULL,
    FormKey INT NULL
);

CREATE TABLE tUserPreference (
    UserKey INT NOT NULL PRIMARY KEY,
    PrivateUserToken VARCHAR(500) NULL,
    PublicUserToken VARCHAR(100) NULL,
    SyncDeletesContacts TINYINT NOT NULL DEFAULT 0,
    SyncDeleteEvents TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tAppFavorite (
    ActionID VARCHAR(100) NOT NULL,
    ActionKey INT NOT NULL,
    PRIMARY KEY (ActionID, ActionKey)
);

-- Lists and names by key.
CREATE TABLE tGLBudget (GLBudgetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, BudgetName VARCHAR(200) NULL);
CREATE TABLE tFormDef (FormDefKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, FormName VARCHAR(200) NULL);
CREATE TABLE tActivityStatus (ActivityStatusKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, StatusName VARCHAR(200) NULL);

DELIMITER //

-- The UTC offset in minutes at a time: the daylight one inside the daylight period (which runs over
-- new year when it starts after it ends), the standard one otherwise or when start equals end.
CREATE FUNCTION fnTimeZoneOffset(t DATETIME, std DOUBLE, dst DOUBLE, dstStart DATETIME, dstEnd DATETIME) RETURNS DOUBLE DETERMINISTIC NO SQL
    RETURN IF(dstStart < dstEnd AND t >= dstStart AND t < dstEnd OR dstStart > dstEnd AND (t >= dstStart OR t < dstEnd), dst, std)//

-- Scheduling (ScheduleMgr) and assignment hours (TaskUserHour).
CREATE PROCEDURE sptTaskGetScheduleList(IN ProjectKey INT)
BEGIN
    SELECT t.*, p.CompanyKey, p.StartDate AS ProjectStart
    FROM tTask t INNER JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE t.ProjectKey = ProjectKey ORDER BY t.ProjectOrder, t.TaskKey;
    SELECT tp.TaskKey, tp.PredecessorKey, tp.Lag, tp.InWeeks
    FROM tTaskPredecessor tp INNER JOIN tTask t ON t.TaskKey = tp.TaskKey WHERE t.ProjectKey = ProjectKey;
END//

CREATE PROCEDURE sptTaskUpdateSchedule(IN TaskKey INT, IN PlanStart DATETIME, IN PlanComplete DATETIME,
    IN PredecessorsComplete TINYINT, IN SetBudgetTaskKey TINYINT, IN BudgetTaskKey INT)
BEGIN
    UPDATE tTask t SET t.PlanStart = PlanStart, t.PlanComplete = PlanComplete, t.PredecessorsComplete = PredecessorsComplete,
        t.BudgetTaskKey = IF(SetBudgetTaskKey = 1, BudgetTaskKey, t.BudgetTaskKey)
    WHERE t.TaskKey = TaskKey;
END//

CREATE PROCEDURE sptTaskUserGetProjectBuckets(IN ProjectKey INT)
BEGIN
    SELECT tu.TaskUserKey, tu.UserKey, tu.Hours, t.PlanStart, t.PlanComplete, t.WorkAnyDay,
        SUM(h.Hours) AS BucketHours, MIN(h.WorkDate) AS FirstDay, MAX(h.WorkDate) AS LastDay
    FROM tTaskUser tu INNER JOIN tTask t ON t.TaskKey = tu.TaskKey
    LEFT JOIN tTaskUserHour h ON h.TaskUserKey = tu.TaskUserKey
    WHERE t.ProjectKey = ProjectKey
    GROUP BY tu.TaskUserKey, tu.UserKey, tu.Hours, t.PlanStart, t.PlanComplete, t.WorkAnyDay;
END//

CREATE PROCEDURE sptTaskUserHourDelete(IN TaskUserKey INT)
BEGIN
    DELETE FROM tTaskUserHour WHERE tTaskUserHour.TaskUserKey = TaskUserKey;
END//

CREATE PROCEDURE sptTaskUserHourInsert(IN TaskUserKey INT, IN UserKey INT, IN WorkDate DATE, IN Hours DECIMAL(9,2))
BEGIN
    INSERT INTO tTaskUserHour (TaskUserKey, UserKey, WorkDate, Hours) VALUES (TaskUserKey, UserKey, WorkDate, Hours);
END//

-- Roll-up of one transaction type: each flag set recomputes its totals (base: quantity and amount).
CREATE PROCEDURE sptProjectRollupUpdate(IN ProjectKey INT, IN TranType INT, IN BaseRollup INT, IN Approved INT, IN Unbilled INT, IN WriteOff INT)
BEGIN
    INSERT INTO tProjectRollup (ProjectKey, TranType, Quantity, Amount, ApprovedAmount, UnbilledAmount, WriteOffAmount)
    SELECT ProjectKey, TranType, IFNULL(SUM(s.Qty), 0), IFNULL(SUM(s.Amt), 0),
        IFNULL(SUM(IF(s.Status >= 4, s.Amt, 0)), 0),
        IFNULL(SUM(IF(s.Status >= 4 AND s.InvoiceLineKey IS NULL AND s.WriteOff = 0, s.Amt, 0)), 0),
        IFNULL(SUM(IF(s.WriteOff = 1, s.Amt, 0)), 0)
    FROM (SELECT 3 AS Kind, t.ActualHours AS Qty, t.ActualHours * t.ActualRate AS Amt, t.Status, t.InvoiceLineKey, t.WriteOff
            FROM tTime t WHERE t.ProjectKey = ProjectKey
        UNION ALL SELECT 1, e.ActualQty, e.BillableCost, e.Status, e.InvoiceLineKey, e.WriteOff
            FROM tExpenseReceipt e WHERE e.ProjectKey = ProjectKey
        UNION ALL SELECT 4, pod.Quantity, pod.TotalCost, po.Status, pod.InvoiceLineKey, pod.WriteOff
            FROM tPurchaseOrderDetail pod INNER JOIN tPurchaseOrder po ON po.PurchaseOrderKey = pod.PurchaseOrderKey
            WHERE pod.ProjectKey = ProjectKey) s
    WHERE s.Kind = TranType
    ON DUPLICATE KEY UPDATE
        Quantity = IF(BaseRollup = 1, VALUES(Quantity), tProjectRollup.Quantity),
        Amount = IF(BaseRollup = 1, VALUES(Amount), tProjectRollup.Amount),
        ApprovedAmount = IF(Approved = 1, VALUES(ApprovedAmount), tProjectRollup.ApprovedAmount),
        UnbilledAmount = IF(Unbilled = 1, VALUES(UnbilledAmount), tProjectRollup.UnbilledAmount),
        WriteOffAmount = IF(WriteOff = 1, VALUES(WriteOffAmount), tProjectRollup.WriteOffAmount);
END//

-- Every project of the company (of all companies when NULL), active ones unless ActiveOnly is 0;
-- purchases only when PurchasingOnly is 1.
CREATE PROCEDURE sptProjectRollupUpdateCompany(IN CompanyKey INT, IN ActiveOnly INT, IN PurchasingOnly INT)
BEGIN
    DECLARE done INT DEFAULT 0;
    DECLARE k INT;
    DECLARE projects CURSOR FOR SELECT p.ProjectKey FROM tProject p
        WHERE (CompanyKey IS NULL OR p.CompanyKey = CompanyKey) AND (IFNULL(ActiveOnly, 1) = 0 OR p.Active = 1);
    DECLARE CONTINUE HANDLER FOR NOT FOUND SET done = 1;
    OPEN projects;
    each_project: LOOP
        FETCH projects INTO k;
        IF done THEN LEAVE each_project; END IF;
        CALL sptProjectRollupUpdate(k, 4, 1, 1, 1, 1);
        IF IFNULL(PurchasingOnly, 0) = 0 THEN
            CALL sptProjectRollupUpdate(k, 1, 1, 1, 1, 1);
            CALL sptProjectRollupUpdate(k, 3, 1, 1, 1, 1);
        END IF;
    END LOOP;
    CLOSE projects;
END//

-- Names and rows by key.
CREATE PROCEDURE sptUserGetBasicInfo(IN UserKey INT)
BEGIN
    SELECT u.UserKey, u.FirstName, u.LastName, u.Email FROM tUser u WHERE u.UserKey = UserKey;
END//

CREATE PROCEDURE sptUserGetByEmail(IN Email VARCHAR(200), IN CompanyKey INT)
BEGIN
    SELECT u.* FROM tUser u WHERE u.Email = Email AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey;
END//

CREATE PROCEDURE sptCompanyGetChildren(IN CompanyKey INT)
BEGIN
    SELECT c.CompanyKey, c.CompanyName FROM tCompany c WHERE c.ParentCompanyKey = CompanyKey;
END//

CREATE PROCEDURE sptCompanyGetKey(IN CompanyName VARCHAR(50), OUT ReturnValue INT)
BEGIN
    SET ReturnValue = (SELECT MIN(c.CompanyKey) FROM tCompany c WHERE c.CompanyName = CompanyName);
END//

CREATE PROCEDURE sptCampaignGet(IN CampaignKey INT)
BEGIN
    SELECT ca.* FROM tCampaign ca WHERE ca.CampaignKey = CampaignKey;
END//

CREATE PROCEDURE sptTaskUserGetListForTask(IN TaskKey INT)
BEGIN
    SELECT tu.*, CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, '')) AS UserName
    FROM tTaskUser tu LEFT JOIN tUser u ON u.UserKey = tu.UserKey WHERE tu.TaskKey = TaskKey;
END//

CREATE PROCEDURE sptTaskUserGetMobileDetail(IN TaskUserKey INT)
BEGIN
    SELECT tu.*, t.TaskID, t.TaskName, t.PlanStart, t.PlanComplete, t.PercComp, p.ProjectKey, p.ProjectNumber, p.ProjectName
    FROM tTaskUser tu INNER JOIN tTask t ON t.TaskKey = tu.TaskKey INNER JOIN tProject p ON p.ProjectKey = t.ProjectKey
    WHERE tu.TaskUserKey = TaskUserKey;
END//

CREATE PROCEDURE sptTaskUserStatusGet(IN TaskUserStatusKey INT)
BEGIN
    SELECT s.* FROM tTaskUserStatus s WHERE s.TaskUserStatusKey = TaskUserStatusKey;
END//

-- The status of the user's company that defaults to the percent complete.
CREATE PROCEDURE sptTaskUserStatusGetDefaultPercComp(IN UserKey INT, IN DefaultPercentComp INT, OUT ReturnValue INT)
BEGIN
    SET ReturnValue = (SELECT MIN(s.TaskUserStatusKey) FROM tTaskUserStatus s INNER JOIN tUser u ON s.CompanyKey = IFNULL(u.OwnerCompanyKey, u.CompanyKey)
        WHERE u.UserKey = UserKey AND s.DefaultPercentComp = DefaultPercentComp);
END//

CREATE PROCEDURE sptGLAccountGet(IN GLAccountKey INT) BEGIN SELECT x.* FROM tGLAccount x WHERE x.GLAccountKey = GLAccountKey; END//
CREATE PROCEDURE sptGLCompanyGet(IN GLCompanyKey INT) BEGIN SELECT x.* FROM tGLCompany x WHERE x.GLCompanyKey = GLCompanyKey; END//
CREATE PROCEDURE sptGLBudgetGet(IN GLBudgetKey INT) BEGIN SELECT x.* FROM tGLBudget x WHERE x.GLBudgetKey = GLBudgetKey; END//
CREATE PROCEDURE sptClassGet(IN ClassKey INT) BEGIN SELECT x.* FROM tClass x WHERE x.ClassKey = ClassKey; END//
CREATE PROCEDURE sptDepartmentGet(IN DepartmentKey INT) BEGIN SELECT x.* FROM tDepartment x WHERE x.DepartmentKey = DepartmentKey; END//
CREATE PROCEDURE sptItemDepartmentGet(IN ItemKey INT) BEGIN SELECT d.* FROM tItem x INNER JOIN tDepartment d ON d.DepartmentKey = x.DepartmentKey WHERE x.ItemKey = ItemKey; END//
CREATE PROCEDURE sptTeamGet(IN TeamKey INT) BEGIN SELECT x.* FROM tTeam x WHERE x.TeamKey = TeamKey; END//
CREATE PROCEDURE sptServiceGet(IN ServiceKey INT) BEGIN SELECT x.* FROM tService x WHERE x.ServiceKey = ServiceKey; END//
CREATE PROCEDURE sptTitleGet(IN TitleKey INT) BEGIN SELECT x.* FROM tTitle x WHERE x.TitleKey = TitleKey; END//
CREATE PROCEDURE sptSkillGet(IN SkillKey INT) BEGIN SELECT x.* FROM tSkill x WHERE x.SkillKey = SkillKey; END//
CREATE PROCEDURE sptFormDefGet(IN FormDefKey INT) BEGIN SELECT x.* FROM tFormDef x WHERE x.FormDefKey = FormDefKey; END//
CREATE PROCEDURE sptProjectStatusGet(IN ProjectStatusKey INT) BEGIN SELECT x.* FROM tProjectStatus x WHERE x.ProjectStatusKey = ProjectStatusKey; END//
CREATE PROCEDURE sptProjectBillingStatusGet(IN ProjectBillingStatusKey INT) BEGIN SELECT x.* FROM tProjectBillingStatus x WHERE x.ProjectBillingStatusKey = ProjectBillingStatusKey; END//
CREATE PROCEDURE sptProjectTypeGet(IN ProjectTypeKey INT) BEGIN SELECT x.* FROM tProjectType x WHERE x.ProjectTypeKey = ProjectTypeKey; END//
CREATE PROCEDURE sptTimeRateSheetGet(IN TimeRateSheetKey INT) BEGIN SELECT x.* FROM tTimeRateSheet x WHERE x.TimeRateSheetKey = TimeRateSheetKey; END//
CREATE PROCEDURE sptItemRateSheetGet(IN ItemRateSheetKey INT) BEGIN SELECT x.* FROM tItemRateSheet x WHERE x.ItemRateSheetKey = ItemRateSheetKey; END//
CREATE PROCEDURE sptTitleRateSheetGet(IN TitleRateSheetKey INT) BEGIN SELECT x.* FROM tTitleRateSheet x WHERE x.TitleRateSheetKey = TitleRateSheetKey; END//
CREATE PROCEDURE sptInvoiceGet(IN InvoiceKey INT) BEGIN SELECT x.* FROM tInvoice x WHERE x.InvoiceKey = InvoiceKey; END//
CREATE PROCEDURE sptAssignmentGetUser(IN ProjectKey INT, IN UserKey INT) BEGIN SELECT x.* FROM tAssignment x WHERE x.ProjectKey = ProjectKey AND x.UserKey = UserKey; END//
CREATE PROCEDURE sptClientDivisionGet(IN ClientDivisionKey INT) BEGIN SELECT x.* FROM tClientDivision x WHERE x.ClientDivisionKey = ClientDivisionKey; END//
CREATE PROCEDURE sptClientProductGet(IN ClientProductKey INT) BEGIN SELECT x.* FROM tClientProduct x WHERE x.ClientProductKey = ClientProductKey; END//
CREATE PROCEDURE sptLeadStatusGet(IN LeadStatusKey INT) BEGIN SELECT x.* FROM tLeadStatus x WHERE x.LeadStatusKey = LeadStatusKey; END//
-- An activity, with its assigned user's time zone (the system's when the user has none).
CREATE PROCEDURE sptActivityGet(IN ActivityKey INT) BEGIN SELECT x.*, x.LastModified AS DateUpdated, IFNULL(u.TimeZoneIndex, 35) AS TimeZoneIndex
    FROM tActivity x LEFT JOIN tUser u ON u.UserKey = x.AssignedUserKey WHERE x.ActivityKey = ActivityKey; END//
CREATE PROCEDURE sptActivityStatusGet(IN ActivityStatusKey INT) BEGIN SELECT x.* FROM tActivityStatus x WHERE x.ActivityStatusKey = ActivityStatusKey; END//
CREATE PROCEDURE sptRequestGet(IN RequestKey INT) BEGIN SELECT x.* FROM tRequest x WHERE x.RequestKey = RequestKey; END//
CREATE PROCEDURE sptEstimateGet(IN EstimateKey INT) BEGIN SELECT x.* FROM tEstimate x WHERE x.EstimateKey = EstimateKey; END//
CREATE PROCEDURE sptMediaEstimateGet(IN MediaEstimateKey INT) BEGIN SELECT x.* FROM tMediaEstimate x WHERE x.MediaEstimateKey = MediaEstimateKey; END//
CREATE PROCEDURE sptMediaMarketGet(IN MediaMarketKey INT) BEGIN SELECT x.* FROM tMediaMarket x WHERE x.MediaMarketKey = MediaMarketKey; END//
CREATE PROCEDURE sptCompanyMediaGet(IN CompanyMediaKey INT) BEGIN SELECT x.* FROM tCompanyMedia x WHERE x.CompanyMediaKey = CompanyMediaKey; END//

-- Preferences, labs and favourites.
CREATE PROCEDURE sptPreferenceGetMobile(IN CompanyKey INT)
BEGIN
    SELECT p.* FROM tPreference p WHERE p.CompanyKey = CompanyKey;
END//

CREATE PROCEDURE spMultiCurrencyEnabled(IN CompanyKey INT, OUT ReturnValue INT)
BEGIN
    SET ReturnValue = IFNULL((SELECT p.MultiCurrency FROM tPreference p WHERE p.CompanyKey = CompanyKey), 0);
END//

-- 1 when the lab is on for the company and the user belongs to it; UserKey 0 asks for the company alone.
CREATE PROCEDURE sptLabUserHasLab(IN CompanyKey INT, IN UserKey INT, IN LabID VARCHAR(100), OUT ReturnValue INT)
BEGIN
    SET ReturnValue = EXISTS (SELECT 1 FROM tLabCompany lc
        WHERE lc.CompanyKey = CompanyKey AND lc.LabID = LabID AND (IFNULL(UserKey, 0) = 0
            OR EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey AND IFNULL(u.OwnerCompanyKey, u.CompanyKey) = lc.CompanyKey)));
END//

CREATE PROCEDURE sptAppFavoriteGet(IN ActionID VARCHAR(100), IN ActionKey INT, OUT ReturnValue INT)
BEGIN
    SET ReturnValue = EXISTS (SELECT 1 FROM tAppFavorite f WHERE f.ActionID = ActionID AND f.ActionKey = ActionKey);
END//

-- Drop-down lists: active rows, and the selected key whatever its state.
CREATE PROCEDURE sptUserGetCompanyList(IN CompanyKey INT, IN Name VARCHAR(200), IN Active INT, IN UserKey INT, IN GLCompanyKey INT)
BEGIN
    SELECT u.UserKey, CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, '')) AS UserName FROM tUser u
    WHERE IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey
        AND (u.UserKey = UserKey OR (IFNULL(Active, 1) = 0 OR u.Active = 1)
            AND (Name IS NULL OR CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, '')) LIKE CONCAT('%', Name, '%'))
            AND (GLCompanyKey IS NULL OR EXISTS (SELECT 1 FROM tUserGLCompanyAccess a WHERE a.UserKey = u.UserKey AND a.GLCompanyKey = GLCompanyKey)))
    ORDER BY UserName;
END//

-- Registered users (as sptUserRegistered): the company's active users with a sign-in.
CREATE PROCEDURE sptUserGetRegisteredList(IN CompanyKey INT)
BEGIN
    SELECT u.UserKey, CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, '')) AS UserName FROM tUser u
    WHERE IFNULL(u.OwnerCompanyKey, u.CompanyKey) = CompanyKey AND u.Active = 1 AND IFNULL(u.UserID, '') <> ''
    ORDER BY UserName;
END//

CREATE PROCEDURE sptAssignmentProjectAllList(IN ProjectKey INT)
BEGIN
    SELECT DISTINCT u.UserKey, CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, '')) AS UserName
    FROM tAssignment a INNER JOIN tUser u ON u.UserKey = a.UserKey WHERE a.ProjectKey = ProjectKey ORDER BY UserName;
END//

CREATE PROCEDURE sptWorkTypeGetList(IN CompanyKey INT, IN WorkTypeKey INT, IN Active INT)
BEGIN
    SELECT x.WorkTypeKey, x.WorkTypeName FROM tWorkType x
    WHERE x.CompanyKey = CompanyKey AND (IFNULL(Active, 1) = 0 OR x.Active = 1 OR x.WorkTypeKey = WorkTypeKey) ORDER BY x.WorkTypeName;
END//

CREATE PROCEDURE sptItemGetActiveList(IN CompanyKey INT, IN ItemType INT)
BEGIN
    SELECT x.ItemKey, x.ItemName FROM tItem x WHERE x.CompanyKey = CompanyKey AND x.ItemType = ItemType AND x.Active = 1 ORDER BY x.ItemName;
END//

CREATE PROCEDURE sptAddressGetDDList(IN AddressKey INT, IN CompanyKey INT, IN Entity VARCHAR(50), IN EntityName VARCHAR(200), IN EntityKey INT)
BEGIN
    SELECT a.AddressKey, CONCAT(IF(IFNULL(EntityName, '') = '', '', CONCAT(EntityName, ' - ')), a.AddressName) AS DDAddressName
    FROM tAddress a
    WHERE a.CompanyKey = CompanyKey AND (Entity IS NULL OR a.Entity = Entity AND a.EntityKey = EntityKey) OR a.AddressKey = AddressKey
    ORDER BY a.AddressName;
END//

CREATE PROCEDURE sptSalesTaxGetList(IN CompanyKey INT, IN Active INT, IN SalesTaxKey INT)
BEGIN
    SELECT x.SalesTaxKey, CONCAT(IFNULL(x.SalesTaxID, ''), ' - ', IFNULL(x.SalesTaxName, '')) AS FormattedName FROM tSalesTax x
    WHERE x.CompanyKey = CompanyKey AND (IFNULL(Active, 1) = 0 OR x.Active = 1 OR x.SalesTaxKey = SalesTaxKey) ORDER BY x.SalesTaxID;
END//

-- A user restricted to GL companies sees only those given in tUserGLCompanyAccess.
CREATE PROCEDURE sptGLCompanyGetList(IN CompanyKey INT, IN UserKey INT, IN Active INT, IN GLCompanyKey INT)
BEGIN
    SELECT x.GLCompanyKey, x.GLCompanyName FROM tGLCompany x
    WHERE x.CompanyKey = CompanyKey AND (IFNULL(Active, 1) = 0 OR x.Active = 1 OR x.GLCompanyKey = GLCompanyKey)
        AND (IFNULL((SELECT p.RestrictToGLCompany FROM tPreference p WHERE p.CompanyKey = CompanyKey), 0) = 0
            OR EXISTS (SELECT 1 FROM tUserGLCompanyAccess a WHERE a.UserKey = UserKey AND a.GLCompanyKey = x.GLCompanyKey))
    ORDER BY x.GLCompanyName;
END//

CREATE PROCEDURE sptClassGetList(IN CompanyKey INT)
BEGIN
    SELECT x.ClassKey, x.ClassName FROM tClass x WHERE x.CompanyKey = CompanyKey AND x.Active = 1 ORDER BY x.ClassName;
END//

CREATE PROCEDURE sptOfficeGetList(IN CompanyKey INT, IN Active INT, IN OfficeKey INT)
BEGIN
    SELECT x.OfficeKey, x.OfficeName FROM tOffice x
    WHERE x.CompanyKey = CompanyKey AND (IFNULL(Active, 1) = 0 OR x.Active = 1 OR x.OfficeKey = OfficeKey) ORDER BY x.OfficeName;
END//

-- Offices of the GL company given, else of those the user may use (tGLCompanyAccess, Entity tOffice).
CREATE PROCEDURE sptOfficeRestrictGetList(IN CompanyKey INT, IN Active INT, IN OfficeKey INT, IN GLCompanyKey INT, IN UserKey INT, IN SearchMode VARCHAR(50))
BEGIN
    SELECT x.OfficeKey, x.OfficeName FROM tOffice x
    WHERE x.CompanyKey = CompanyKey AND (x.OfficeKey = OfficeKey OR (IFNULL(Active, 1) = 0 OR x.Active = 1)
        AND EXISTS (SELECT 1 FROM tGLCompanyAccess ga WHERE ga.Entity = 'tOffice' AND ga.EntityKey = x.OfficeKey
            AND (IF(IFNULL(GLCompanyKey, 0) > 0, ga.GLCompanyKey = GLCompanyKey,
                ga.GLCompanyKey IN (SELECT a.GLCompanyKey FROM tUserGLCompanyAccess a WHERE a.UserKey = UserKey)))))
    ORDER BY x.OfficeName;
END//

CREATE PROCEDURE sptDepartmentGetList(IN CompanyKey INT, IN Active INT, IN DepartmentKey INT)
BEGIN
    SELECT x.DepartmentKey, x.DepartmentName FROM tDepartment x
    WHERE x.CompanyKey = CompanyKey AND (IFNULL(Active, 1) = 0 OR x.Active = 1 OR x.DepartmentKey = DepartmentKey) ORDER BY x.DepartmentName;
END//

-- Record links.
CREATE PROCEDURE sptLinkGetEntityLinks(IN AssociatedEntity VARCHAR(50), IN EntityKey INT)
BEGIN
    SELECT l.*, f.FormDefKey, f.Subject FROM tLink l LEFT JOIN tForm f ON f.FormKey = l.FormKey
    WHERE l.AssociatedEntity = AssociatedEntity AND l.EntityKey = EntityKey ORDER BY l.LinkKey;
END//

CREATE PROCEDURE sptLinkRemoveLink(IN LinkKey INT)
BEGIN
    DELETE FROM tLink WHERE tLink.LinkKey = LinkKey;
END//

CREATE PROCEDURE sptLinkDeleteEntity(IN AssociatedEntity VARCHAR(50), IN EntityKey INT)
BEGIN
    DELETE FROM tLink WHERE tLink.AssociatedEntity = AssociatedEntity AND tLink.EntityKey = EntityKey;
END//

-- User tokens and short links.
CREATE PROCEDURE sptUserPreferenceUpdateToken(IN UserKey INT, IN PrivateUserToken VARCHAR(500), IN PublicUserToken VARCHAR(100))
BEGIN
    INSERT INTO tUserPreference (UserKey, PrivateUserToken, PublicUserToken) VALUES (UserKey, PrivateUserToken, PublicUserToken)
        ON DUPLICATE KEY UPDATE PrivateUserToken = VALUES(PrivateUserToken), PublicUserToken = VALUES(PublicUserToken);
END//

CREATE PROCEDURE sptUrlGet(IN UrlKey INT)
BEGIN
    SELECT x.DestinationURL, x.DateExpires FROM tUrl x WHERE x.UrlKey = UrlKey;
END//

-- Calendar: the year of the user's latest organised event, and the shift of the user's events of one
-- year (from StartDate) that keeps their local times when the user's time zone changes.
CREATE PROCEDURE sptCalendarGetUserLatest(IN UserKey INT)
BEGIN
    SELECT YEAR(MAX(c.EventStart)) AS LatestYear FROM tCalendar c
    INNER JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.Entity = 'Organizer' AND a.EntityKey = UserKey;
END//

CREATE PROCEDURE sptCalendarChangeTimeZone(IN UserKey INT, IN StartDate DATETIME,
    IN OldStdOffset DOUBLE, IN OldDaylightOffset DOUBLE, IN NewStdOffset DOUBLE, IN NewDaylightOffset DOUBLE,
    IN OldDaylightStart DATETIME, IN OldDaylightEnd DATETIME, IN NewDaylightStart DATETIME, IN NewDaylightEnd DATETIME)
BEGIN
    UPDATE tCalendar c INNER JOIN tCalendarAttendee a ON a.CalendarKey = c.CalendarKey AND a.Entity = 'Organizer' AND a.EntityKey = UserKey
    SET c.EventEnd = c.EventEnd + INTERVAL ROUND(fnTimeZoneOffset(c.EventEnd, OldStdOffset, OldDaylightOffset, OldDaylightStart, OldDaylightEnd)
            - fnTimeZoneOffset(c.EventEnd, NewStdOffset, NewDaylightOffset, NewDaylightStart, NewDaylightEnd)) MINUTE,
        c.EventStart = c.EventStart + INTERVAL ROUND(fnTimeZoneOffset(c.EventStart, OldStdOffset, OldDaylightOffset, OldDaylightStart, OldDaylightEnd)
            - fnTimeZoneOffset(c.EventStart, NewStdOffset, NewDaylightOffset, NewDaylightStart, NewDaylightEnd)) MINUTE
    WHERE c.EventStart >= StartDate AND YEAR(c.EventStart) = YEAR(StartDate) AND c.AllDayEvent = 0;
END//

DELIMITER ;
