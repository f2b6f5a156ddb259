-- Helper library, part 1: the tables and procedures behind the validators, rates, defaults, task rules,
-- working days, rights and the action log of Functions. A Valid* lookup answers the key of the row whose
-- ID or name matches within the company, or 0 (ReturnValue stands for SQL Server's RETURN value).

CREATE TABLE tItemRateSheetDetail (
    ItemRateSheetKey INT NOT NULL,
    ItemKey INT NOT NULL,
    Markup DECIMAL(24,4) NULL,
    UnitRate DECIMAL(24,4) NULL,
    UseUnitRate TINYINT NOT NULL DEFAULT 0,
    PRIMARY KEY (ItemRateSheetKey, ItemKey)
);

CREATE TABLE tPaymentTerms (PaymentTermsKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TermsDescription VARCHAR(100) NULL);
CREATE TABLE tEstimateTemplate (EstimateTemplateKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TemplateName VARCHAR(100) NULL);
CREATE TABLE tInvoiceTemplate (InvoiceTemplateKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TemplateName VARCHAR(100) NULL);
CREATE TABLE tItemRateSheet (ItemRateSheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, RateSheetName VARCHAR(100) NULL);
CREATE TABLE tTimeRateSheet (TimeRateSheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, RateSheetName VARCHAR(100) NULL);
CREATE TABLE tTitleRateSheet (TitleRateSheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, RateSheetName VARCHAR(100) NULL);
CREATE TABLE tWorkType (WorkTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, WorkTypeID VARCHAR(100) NULL, WorkTypeName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);
CREATE TABLE tJournalEntry (JournalEntryKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, JournalNumber VARCHAR(100) NULL);
CREATE TABLE tCheckMethod (CheckMethodKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, CheckMethod VARCHAR(100) NULL);
-- Charge-back codes: the ones an outside system lists as valid, and the ones taken into the company's list.
CREATE TABLE tCBCodeExternal (CompanyKey INT NOT NULL, CBCode VARCHAR(100) NOT NULL, PRIMARY KEY (CompanyKey, CBCode));
CREATE TABLE tCBCode (CBCodeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, CBCode VARCHAR(100) NOT NULL, Active TINYINT NOT NULL DEFAULT 1);
CREATE TABLE tFieldSet (FieldSetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, OwnerEntityKey INT NOT NULL, AssociatedEntity VARCHAR(50) NULL, FieldSetID VARCHAR(50) NULL, FieldSetName VARCHAR(200) NULL);
CREATE TABLE tActivityType (ActivityTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TypeName VARCHAR(200) NULL);
CREATE TABLE tProjectBillingStatus (ProjectBillingStatusKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, ProjectBillingStatusID VARCHAR(30) NULL, ProjectBillingStatus VARCHAR(200) NULL);
CREATE TABLE tReportGroup (ReportGroupKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, GroupName VARCHAR(100) NULL);
CREATE TABLE tTitle (TitleKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TitleID VARCHAR(50) NULL, TitleName VARCHAR(200) NULL);
CREATE TABLE tSkill (SkillKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, SkillName VARCHAR(300) NULL);
CREATE TABLE tSource (SourceKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, SourceName VARCHAR(200) NULL);
CREATE TABLE tCompanyType (CompanyTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, CompanyTypeName VARCHAR(50) NULL);
CREATE TABLE tLeadOutcome (LeadOutcomeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, Outcome VARCHAR(100) NULL);
CREATE TABLE tMarketingList (MarketingListKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, ListName VARCHAR(500) NULL);

DELIMITER //

-- 1 when the entity may be used: it belongs to the given GL company (if any), and, where the company
-- restricts users to GL companies, to one the user may reach.
CREATE FUNCTION fnGLCompanyAccess(CompanyKey INT, Entity VARCHAR(50), EntityKey INT, GLCompanyKey INT, UserKey INT) RETURNS TINYINT READS SQL DATA
    RETURN (IFNULL(GLCompanyKey, 0) = 0 OR EXISTS (SELECT 1 FROM tGLCompanyAccess a WHERE a.Entity = Entity AND a.EntityKey = EntityKey AND a.GLCompanyKey = GLCompanyKey))
        AND (IFNULL(UserKey, 0) = 0 OR NOT EXISTS (SELECT 1 FROM tPreference p WHERE p.CompanyKey = CompanyKey AND p.RestrictToGLCompany = 1)
            OR EXISTS (SELECT 1 FROM tGLCompanyAccess a INNER JOIN tUserGLCompanyAccess ua ON ua.GLCompanyKey = a.GLCompanyKey AND ua.UserKey = UserKey
                WHERE a.Entity = Entity AND a.EntityKey = EntityKey))//

-- As above for a row that carries its own GL company (none: open to all).
CREATE FUNCTION fnGLCompanyAllowed(CompanyKey INT, RowGLCompanyKey INT, GLCompanyKey INT, UserKey INT) RETURNS TINYINT READS SQL DATA
    RETURN RowGLCompanyKey IS NULL OR ((IFNULL(GLCompanyKey, 0) = 0 OR RowGLCompanyKey = GLCompanyKey)
        AND (IFNULL(UserKey, 0) = 0 OR NOT EXISTS (SELECT 1 FROM tPreference p WHERE p.CompanyKey = CompanyKey AND p.RestrictToGLCompany = 1)
            OR EXISTS (SELECT 1 FROM tUserGLCompanyAccess ua WHERE ua.UserKey = UserKey AND ua.GLCompanyKey = RowGLCompanyKey)))//

-- Companies, clients, vendors, people, leads and folders

CREATE PROCEDURE sptCompanyValidClient(IN CompanyKey INT, IN CustomerID VARCHAR(50), IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.CompanyKey FROM tCompany c WHERE c.OwnerCompanyKey = CompanyKey AND c.BillableClient = 1
        AND c.CustomerID = CustomerID AND (IFNULL(ActiveOnly, 0) = 0 OR c.Active = 1) LIMIT 1), 0)//

CREATE PROCEDURE sptCompanyRestrictValidClient(IN CompanyKey INT, IN CustomerID VARCHAR(50), IN SearchMode VARCHAR(50), IN GLCompanyKey INT, IN UserKey INT, IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.CompanyKey FROM tCompany c WHERE c.OwnerCompanyKey = CompanyKey AND c.BillableClient = 1
        AND c.CustomerID = CustomerID AND (IFNULL(ActiveOnly, 0) = 0 OR c.Active = 1)
        AND fnGLCompanyAccess(CompanyKey, 'tCompany', c.CompanyKey, GLCompanyKey, UserKey) LIMIT 1), 0)//

CREATE PROCEDURE sptCompanyValidVendor(IN CompanyKey INT, IN VendorID VARCHAR(50), IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.CompanyKey FROM tCompany c WHERE c.OwnerCompanyKey = CompanyKey AND c.Vendor = 1
        AND c.VendorID = VendorID AND (IFNULL(ActiveOnly, 0) = 0 OR c.Active = 1) LIMIT 1), 0)//

CREATE PROCEDURE sptCompanyRestrictValidVendor(IN CompanyKey INT, IN VendorID VARCHAR(50), IN SearchMode VARCHAR(50), IN GLCompanyKey INT, IN UserKey INT, IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.CompanyKey FROM tCompany c WHERE c.OwnerCompanyKey = CompanyKey AND c.Vendor = 1
        AND c.VendorID = VendorID AND (IFNULL(ActiveOnly, 0) = 0 OR c.Active = 1)
        AND fnGLCompanyAccess(CompanyKey, 'tCompany', c.CompanyKey, GLCompanyKey, UserKey) LIMIT 1), 0)//

CREATE PROCEDURE sptCompanyGetbyCompanyName(IN OwnerCompanyKey INT, IN CompanyName VARCHAR(100))
BEGIN
    SELECT c.* FROM tCompany c WHERE c.OwnerCompanyKey = OwnerCompanyKey AND c.CompanyName = CompanyName LIMIT 1;
END//

CREATE PROCEDURE sptCompanyGetbyPhone(IN Phone VARCHAR(100), IN OwnerCompanyKey INT)
BEGIN
    SELECT c.* FROM tCompany c WHERE c.OwnerCompanyKey = OwnerCompanyKey AND c.Phone = Phone LIMIT 1;
END//

CREATE PROCEDURE sptCompanyTypeValid(IN CompanyKey INT, IN CompanyTypeName VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT t.CompanyTypeKey FROM tCompanyType t WHERE t.CompanyKey = CompanyKey AND t.CompanyTypeName = CompanyTypeName LIMIT 1), 0)//

CREATE PROCEDURE sptSourceValid(IN CompanyKey INT, IN SourceName VARCHAR(200), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.SourceKey FROM tSource s WHERE s.CompanyKey = CompanyKey AND s.SourceName = SourceName LIMIT 1), 0)//

CREATE PROCEDURE sptSourceGetByName(IN CompanyKey INT, IN SourceName VARCHAR(200))
BEGIN
    SELECT s.* FROM tSource s WHERE s.CompanyKey = CompanyKey AND s.SourceName = SourceName LIMIT 1;
END//

CREATE PROCEDURE sptAddressGetByAddressName(IN CompanyKey INT, IN AddressName VARCHAR(100))
BEGIN
    SELECT a.* FROM tAddress a WHERE a.CompanyKey = CompanyKey AND a.AddressName = AddressName LIMIT 1;
END//

CREATE PROCEDURE sptClientDivisionGetByName(IN CompanyKey INT, IN ClientKey INT, IN DivisionName VARCHAR(200))
BEGIN
    SELECT d.* FROM tClientDivision d WHERE d.CompanyKey = CompanyKey AND d.ClientKey = ClientKey AND d.DivisionName = DivisionName LIMIT 1;
END//

CREATE PROCEDURE sptClientProductGetByName(IN CompanyKey INT, IN ClientKey INT, IN ClientDivisionKey INT, IN ProductName VARCHAR(200))
BEGIN
    SELECT p.* FROM tClientProduct p WHERE p.ClientKey = ClientKey
        AND (ClientDivisionKey IS NULL OR p.ClientDivisionKey = ClientDivisionKey) AND p.ProductName = ProductName LIMIT 1;
END//

-- People of the company or its contacts, by "First Last" or e-mail address.
CREATE PROCEDURE sptUserGetByFullName(IN CompanyKey INT, IN FullName VARCHAR(100))
BEGIN
    SELECT u.* FROM tUser u WHERE (u.CompanyKey = CompanyKey OR u.OwnerCompanyKey = CompanyKey)
        AND (CONCAT_WS(' ', u.FirstName, u.LastName) = FullName OR u.Email = FullName);
END//

CREATE PROCEDURE sptUserValid(IN CompanyKey INT, IN UserID VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT u.UserKey FROM tUser u WHERE (u.CompanyKey = CompanyKey OR u.OwnerCompanyKey = CompanyKey)
        AND u.UserID = UserID LIMIT 1), 0)//

CREATE PROCEDURE sptUserLeadGet(IN UserLeadKey INT)
BEGIN
    SELECT l.* FROM tUserLead l WHERE l.UserLeadKey = UserLeadKey;
END//

CREATE PROCEDURE sptUserLeadGetByFullName(IN CompanyKey INT, IN FullName VARCHAR(200))
BEGIN
    SELECT l.* FROM tUserLead l WHERE l.CompanyKey = CompanyKey
        AND (CONCAT_WS(' ', l.FirstName, l.LastName) = FullName OR l.Email = FullName) LIMIT 1;
END//

CREATE PROCEDURE sptLeadGet(IN LeadKey INT)
BEGIN
    SELECT l.* FROM tLead l WHERE l.LeadKey = LeadKey;
END//

CREATE PROCEDURE sptLeadGetBySubject(IN CompanyKey INT, IN LeadSubject VARCHAR(100))
BEGIN
    SELECT l.* FROM tLead l WHERE l.CompanyKey = CompanyKey AND l.Subject = LeadSubject ORDER BY l.LeadKey;
END//

CREATE PROCEDURE sptLeadStatusGetByName(IN CompanyKey INT, IN LeadStatusName VARCHAR(100))
BEGIN
    SELECT s.* FROM tLeadStatus s WHERE s.CompanyKey = CompanyKey AND s.LeadStatusName = LeadStatusName LIMIT 1;
END//

CREATE PROCEDURE sptLeadStageGetByName(IN CompanyKey INT, IN LeadStageName VARCHAR(100))
BEGIN
    SELECT s.* FROM tLeadStage s WHERE s.CompanyKey = CompanyKey AND s.LeadStageName = LeadStageName LIMIT 1;
END//

CREATE PROCEDURE sptLeadOutcomeGetByName(IN CompanyKey INT, IN LeadOutcome VARCHAR(100))
BEGIN
    SELECT o.* FROM tLeadOutcome o WHERE o.CompanyKey = CompanyKey AND o.Outcome = LeadOutcome LIMIT 1;
END//

CREATE PROCEDURE sptSecurityGroupGetCompanyList(IN CompanyKey INT, IN Active TINYINT)
BEGIN
    SELECT g.* FROM tSecurityGroup g WHERE g.CompanyKey = CompanyKey AND (Active IS NULL OR g.Active = Active) ORDER BY g.GroupName;
END//

CREATE PROCEDURE sptMarketingListValid(IN CompanyKey INT, IN ListName VARCHAR(500), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT m.MarketingListKey FROM tMarketingList m WHERE m.CompanyKey = CompanyKey AND m.ListName = ListName LIMIT 1), 0)//

-- The user's own folder of that name and kind, or the company's.
CREATE PROCEDURE sptCMFolderValid(IN CompanyKey INT, IN FolderName VARCHAR(200), IN Entity VARCHAR(50), IN UserKey INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT f.CMFolderKey FROM tCMFolder f WHERE f.CompanyKey = CompanyKey AND f.FolderName = FolderName
        AND f.Entity = Entity AND (f.UserKey IS NULL OR f.UserKey = UserKey) ORDER BY f.UserKey DESC LIMIT 1), 0)//

-- The user's folder of that name and kind, added when the user has none.
CREATE PROCEDURE sptCMFolderAddValid(IN UserKey INT, IN FolderName VARCHAR(200), IN Entity VARCHAR(50), OUT ReturnValue INT)
BEGIN
    SET ReturnValue = (SELECT f.CMFolderKey FROM tCMFolder f WHERE f.UserKey = UserKey AND f.FolderName = FolderName AND f.Entity = Entity LIMIT 1);
    IF ReturnValue IS NULL THEN
        INSERT INTO tCMFolder (CompanyKey, UserKey, FolderName, Entity)
            SELECT IFNULL(u.OwnerCompanyKey, u.CompanyKey), UserKey, FolderName, Entity FROM tUser u WHERE u.UserKey = UserKey;
        SET ReturnValue = IF(ROW_COUNT() > 0, LAST_INSERT_ID(), 0);
    END IF;
END//

-- Projects, tasks, requests, campaigns and project setup codes

CREATE PROCEDURE sptProjectGet(IN ProjectKey INT)
BEGIN
    SELECT p.* FROM tProject p WHERE p.ProjectKey = ProjectKey;
END//

CREATE PROCEDURE sptProjectGetBasic(IN ProjectKey INT)
BEGIN
    SELECT p.*, cl.ClassID, c.CompanyName AS ClientName, c.CustomerID, g.GLCompanyID, g.GLCompanyName
    FROM tProject p
    LEFT JOIN tClass cl ON cl.ClassKey = p.ClassKey
    LEFT JOIN tCompany c ON c.CompanyKey = p.ClientKey
    LEFT JOIN tGLCompany g ON g.GLCompanyKey = p.GLCompanyKey
    WHERE p.ProjectKey = ProjectKey;
END//

CREATE PROCEDURE sptProjectGetbyProjectNumber(IN CompanyKey INT, IN ProjectNumber VARCHAR(50))
BEGIN
    SELECT p.* FROM tProject p WHERE p.CompanyKey = CompanyKey AND p.ProjectNumber = ProjectNumber LIMIT 1;
END//

-- ActiveOnly 0 takes any project; with a ValidateProjectKey that project is checked in place of the number.
CREATE PROCEDURE sptProjectValidNumber(IN CompanyKey INT, IN ProjectNumber VARCHAR(50), IN UserKey INT, IN ActiveOnly INT, IN AccountingType INT, IN ValidateProjectKey INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT p.ProjectKey FROM tProject p WHERE p.CompanyKey = CompanyKey
        AND IF(IFNULL(ValidateProjectKey, 0) > 0, p.ProjectKey = ValidateProjectKey, p.ProjectNumber = ProjectNumber)
        AND (IFNULL(ActiveOnly, 0) = 0 OR p.Active = 1) LIMIT 1), 0)//

CREATE PROCEDURE sptProjectValidNumberGLCompany(IN CompanyKey INT, IN ProjectNumber VARCHAR(50), IN UserKey INT, IN ActiveOnly INT, IN GLCompanyKey INT, IN AccountingType INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT p.ProjectKey FROM tProject p WHERE p.CompanyKey = CompanyKey AND p.ProjectNumber = ProjectNumber
        AND (IFNULL(ActiveOnly, 0) = 0 OR p.Active = 1) AND (IFNULL(GLCompanyKey, 0) = 0 OR p.GLCompanyKey = GLCompanyKey) LIMIT 1), 0)//

CREATE PROCEDURE sptProjectValidNumberClient(IN CompanyKey INT, IN ProjectNumber VARCHAR(50), IN UserKey INT, IN ClientKey INT, IN GLCompanyKey INT, IN ValidateGLCompany INT, IN AccountingType INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT p.ProjectKey FROM tProject p WHERE p.CompanyKey = CompanyKey AND p.ProjectNumber = ProjectNumber
        AND (IFNULL(ClientKey, 0) = 0 OR p.ClientKey = ClientKey)
        AND (IFNULL(ValidateGLCompany, 0) = 0 OR p.GLCompanyKey <=> NULLIF(GLCompanyKey, 0)) LIMIT 1), 0)//

-- The project and task as one row; ReturnValue -1 for an unknown project, -2 for an unknown task.
CREATE PROCEDURE spValidateProjectAndTask(IN CompanyKey INT, IN ProjectNumber VARCHAR(50), IN ProjectRestriction INT, IN UserKey INT, IN TaskID VARCHAR(50), IN TaskRestriction INT, OUT ReturnValue INT)
BEGIN
    DECLARE pk, tk INT;
    SET pk = (SELECT p.ProjectKey FROM tProject p WHERE p.CompanyKey = CompanyKey AND p.ProjectNumber = ProjectNumber
        AND (IFNULL(ProjectRestriction, 0) = 0 OR p.Active = 1) LIMIT 1);
    SET tk = (SELECT t.TaskKey FROM tTask t WHERE t.ProjectKey = pk AND t.TaskID = TaskID
        AND (IFNULL(TaskRestriction, 0) <> 1 OR t.TrackBudget = 1) LIMIT 1);
    IF pk IS NULL THEN
        SET ReturnValue = -1;
    ELSEIF tk IS NULL AND IFNULL(TaskID, '') <> '' THEN
        SET ReturnValue = -2;
    ELSE
        SET ReturnValue = pk;
        SELECT p.ProjectKey, p.ProjectNumber, p.ProjectName, t.TaskKey, t.TaskID, t.TaskName
        FROM tProject p LEFT JOIN tTask t ON t.TaskKey = tk WHERE p.ProjectKey = pk;
    END IF;
END//

CREATE PROCEDURE sptTaskGetbyTaskID(IN ProjectKey INT, IN TaskID VARCHAR(50))
BEGIN
    SELECT t.* FROM tTask t WHERE t.ProjectKey = ProjectKey AND t.TaskID = TaskID LIMIT 1;
END//

-- Restrict 1 (budget only) takes only tasks that track a budget.
CREATE PROCEDURE spTaskIDValidate(IN TaskID VARCHAR(30), IN ProjectKey INT, IN `Restrict` INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT t.TaskKey FROM tTask t WHERE t.ProjectKey = ProjectKey AND t.TaskID = TaskID
        AND (IFNULL(`Restrict`, 0) <> 1 OR t.TrackBudget = 1) LIMIT 1), 0)//

-- A task of the project that the user is assigned to.
CREATE PROCEDURE spTaskIDUserValidate(IN TaskID VARCHAR(30), IN ProjectKey INT, IN UserKey INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT t.TaskKey FROM tTask t INNER JOIN tTaskUser tu ON tu.TaskKey = t.TaskKey AND tu.UserKey = UserKey
        WHERE t.ProjectKey = ProjectKey AND t.TaskID = TaskID LIMIT 1), 0)//

CREATE PROCEDURE sptRequestValidID(IN CompanyKey INT, IN ClientKey INT, IN RequestID VARCHAR(50), IN Status INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT r.RequestKey FROM tRequest r WHERE r.CompanyKey = CompanyKey AND r.ClientKey = ClientKey
        AND r.RequestID = RequestID AND (Status IS NULL OR r.Status = Status) LIMIT 1), 0)//

CREATE PROCEDURE sptRequestGetByID(IN CompanyKey INT, IN RequestID VARCHAR(50))
BEGIN
    SELECT r.* FROM tRequest r WHERE r.CompanyKey = CompanyKey AND r.RequestID = RequestID LIMIT 1;
END//

CREATE PROCEDURE sptRequestDefGetByPrefix(IN CompanyKey INT, IN RequestPrefix VARCHAR(50))
BEGIN
    SELECT r.* FROM tRequestDef r WHERE r.CompanyKey = CompanyKey AND r.RequestPrefix = RequestPrefix LIMIT 1;
END//

CREATE PROCEDURE sptCampaignValidID(IN CompanyKey INT, IN ClientKey INT, IN CampaignID VARCHAR(50), IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.CampaignKey FROM tCampaign c WHERE c.CompanyKey = CompanyKey AND c.ClientKey <=> ClientKey
        AND c.CampaignID = CampaignID AND (IFNULL(ActiveOnly, 0) = 0 OR c.Active = 1) LIMIT 1), 0)//

CREATE PROCEDURE sptCampaignSegmentValid(IN CampaignKey INT, IN SegmentName VARCHAR(500), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.CampaignSegmentKey FROM tCampaignSegment s WHERE s.CampaignKey = CampaignKey AND s.SegmentName = SegmentName LIMIT 1), 0)//

CREATE PROCEDURE sptTimelineSegmentValid(IN CompanyKey INT, IN SegmentName VARCHAR(500), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.TimelineSegmentKey FROM tTimelineSegment s WHERE s.CompanyKey = CompanyKey AND s.SegmentName = SegmentName LIMIT 1), 0)//

CREATE PROCEDURE sptActivityTypeGetByName(IN CompanyKey INT, IN TypeName VARCHAR(200))
BEGIN
    SELECT a.* FROM tActivityType a WHERE a.CompanyKey = CompanyKey AND a.TypeName = TypeName LIMIT 1;
END//

CREATE PROCEDURE sptTeamGetByTeamName(IN CompanyKey INT, IN TeamName VARCHAR(200))
BEGIN
    SELECT t.* FROM tTeam t WHERE t.CompanyKey = CompanyKey AND t.TeamName = TeamName LIMIT 1;
END//

CREATE PROCEDURE sptProjectTypeValid(IN CompanyKey INT, IN ProjectTypeName VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT t.ProjectTypeKey FROM tProjectType t WHERE t.CompanyKey = CompanyKey AND t.ProjectTypeName = ProjectTypeName LIMIT 1), 0)//

CREATE PROCEDURE sptProjectStatusGetByID(IN CompanyKey INT, IN ProjectStatusID VARCHAR(30))
BEGIN
    SELECT s.* FROM tProjectStatus s WHERE s.CompanyKey = CompanyKey AND s.ProjectStatusID = ProjectStatusID LIMIT 1;
END//

CREATE PROCEDURE sptProjectBillingStatusValid(IN CompanyKey INT, IN ProjectBillingStatusID VARCHAR(30), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.ProjectBillingStatusKey FROM tProjectBillingStatus s WHERE s.CompanyKey = CompanyKey
        AND s.ProjectBillingStatusID = ProjectBillingStatusID LIMIT 1), 0)//

CREATE PROCEDURE sptReportGroupValid(IN CompanyKey INT, IN GroupName VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT g.ReportGroupKey FROM tReportGroup g WHERE g.CompanyKey = CompanyKey AND g.GroupName = GroupName LIMIT 1), 0)//

CREATE PROCEDURE sptSpecSheetValid(IN CompanyKey INT, IN ID VARCHAR(50))
BEGIN
    SELECT s.* FROM tSpecSheet s WHERE s.CompanyKey = CompanyKey AND s.SpecSheetID = ID;
END//

CREATE PROCEDURE spCF_tFieldSetGetByFSID(IN CompanyKey INT, IN FSID VARCHAR(50))
BEGIN
    SELECT f.* FROM tFieldSet f WHERE f.OwnerEntityKey = CompanyKey AND f.FieldSetID = FSID LIMIT 1;
END//

CREATE PROCEDURE spCF_tFieldSetGetList(IN OwnerEntityKey INT, IN AssociatedEntity VARCHAR(50))
BEGIN
    SELECT f.* FROM tFieldSet f WHERE f.OwnerEntityKey = OwnerEntityKey AND f.AssociatedEntity = AssociatedEntity ORDER BY f.FieldSetName;
END//

CREATE PROCEDURE sptServiceValid(IN CompanyKey INT, IN ServiceNameOrCode VARCHAR(200), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.ServiceKey FROM tService s WHERE s.CompanyKey = CompanyKey
        AND (s.ServiceCode = ServiceNameOrCode OR s.Description = ServiceNameOrCode) ORDER BY s.ServiceCode = ServiceNameOrCode DESC LIMIT 1), 0)//

CREATE PROCEDURE sptTitleValid(IN CompanyKey INT, IN TitleNameOrID VARCHAR(200), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT t.TitleKey FROM tTitle t WHERE t.CompanyKey = CompanyKey
        AND (t.TitleID = TitleNameOrID OR t.TitleName = TitleNameOrID) ORDER BY t.TitleID = TitleNameOrID DESC LIMIT 1), 0)//

CREATE PROCEDURE sptSkillValid(IN CompanyKey INT, IN SkillName VARCHAR(300), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT s.SkillKey FROM tSkill s WHERE s.CompanyKey = CompanyKey AND s.SkillName = SkillName LIMIT 1), 0)//

-- Accounting and organisation codes

-- AccountType 0 takes any type; rollup accounts only when Rollup is 1.
CREATE PROCEDURE sptGLAccountValidAccount(IN CompanyKey INT, IN AccountNumber VARCHAR(100), IN AccountType INT, IN Rollup TINYINT, IN UserKey INT, IN GLCompanyKey INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT a.GLAccountKey FROM tGLAccount a WHERE a.CompanyKey = CompanyKey AND a.AccountNumber = AccountNumber
        AND (IFNULL(AccountType, 0) = 0 OR a.AccountType = AccountType) AND (IFNULL(Rollup, 0) = 1 OR a.Rollup = 0)
        AND fnGLCompanyAccess(CompanyKey, 'tGLAccount', a.GLAccountKey, GLCompanyKey, UserKey) LIMIT 1), 0)//

-- By account number, or else by account name.
CREATE PROCEDURE sptGLAccountIncGetbyAccountName(IN CompanyKey INT, IN AccountName VARCHAR(200))
BEGIN
    SELECT a.* FROM tGLAccount a WHERE a.CompanyKey = CompanyKey AND (a.AccountNumber = AccountName OR a.AccountName = AccountName)
    ORDER BY a.AccountNumber = AccountName DESC LIMIT 1;
END//

CREATE PROCEDURE sptGLCompanyValid(IN CompanyKey INT, IN GLCompanyNameOrID VARCHAR(200))
BEGIN
    SELECT g.* FROM tGLCompany g WHERE g.CompanyKey = CompanyKey AND (g.GLCompanyID = GLCompanyNameOrID OR g.GLCompanyName = GLCompanyNameOrID)
    ORDER BY g.GLCompanyID = GLCompanyNameOrID DESC LIMIT 1;
END//

CREATE PROCEDURE sptGLCompanyRestrictValid(IN CompanyKey INT, IN GLCompanyNameOrID VARCHAR(200), IN UserKey INT)
BEGIN
    SELECT g.* FROM tGLCompany g WHERE g.CompanyKey = CompanyKey AND (g.GLCompanyID = GLCompanyNameOrID OR g.GLCompanyName = GLCompanyNameOrID)
        AND fnGLCompanyAllowed(CompanyKey, g.GLCompanyKey, NULL, UserKey)
    ORDER BY g.GLCompanyID = GLCompanyNameOrID DESC LIMIT 1;
END//

CREATE PROCEDURE sptGLCompanyGetByGLCompanyName(IN CompanyKey INT, IN GLCompanyName VARCHAR(100))
BEGIN
    SELECT g.* FROM tGLCompany g WHERE g.CompanyKey = CompanyKey AND g.GLCompanyName = GLCompanyName LIMIT 1;
END//

CREATE PROCEDURE sptClassValidID(IN CompanyKey INT, IN ClassNameOrID VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT c.ClassKey FROM tClass c WHERE c.CompanyKey = CompanyKey AND (c.ClassID = ClassNameOrID OR c.ClassName = ClassNameOrID)
        ORDER BY c.ClassID = ClassNameOrID DESC LIMIT 1), 0)//

CREATE PROCEDURE sptOfficeValid(IN CompanyKey INT, IN OfficeNameOrID VARCHAR(200))
BEGIN
    SELECT o.* FROM tOffice o WHERE o.CompanyKey = CompanyKey AND (o.OfficeID = OfficeNameOrID OR o.OfficeName = OfficeNameOrID)
    ORDER BY o.OfficeID = OfficeNameOrID DESC LIMIT 1;
END//

CREATE PROCEDURE sptOfficeGetByID(IN CompanyKey INT, IN OfficeID VARCHAR(50))
BEGIN
    SELECT o.* FROM tOffice o WHERE o.CompanyKey = CompanyKey AND o.OfficeID = OfficeID LIMIT 1;
END//

CREATE PROCEDURE sptOfficeRestrictValid(IN CompanyKey INT, IN OfficeID VARCHAR(50), IN SearchMode VARCHAR(50), IN GLCompanyKey INT, IN UserKey INT)
BEGIN
    SELECT o.* FROM tOffice o WHERE o.CompanyKey = CompanyKey AND o.OfficeID = OfficeID
        AND fnGLCompanyAccess(CompanyKey, 'tOffice', o.OfficeKey, GLCompanyKey, UserKey) LIMIT 1;
END//

CREATE PROCEDURE sptDepartmentGetByName(IN CompanyKey INT, IN DepartmentName VARCHAR(200))
BEGIN
    SELECT d.* FROM tDepartment d WHERE d.CompanyKey = CompanyKey AND d.DepartmentName = DepartmentName LIMIT 1;
END//

-- By key, or by the company's sales tax ID.
CREATE PROCEDURE sptSalesTaxGet(IN SalesTaxKey INT, IN CompanyKey INT, IN SalesTaxID VARCHAR(100))
BEGIN
    SELECT s.* FROM tSalesTax s WHERE IF(SalesTaxKey IS NULL, s.CompanyKey = CompanyKey AND s.SalesTaxID = SalesTaxID, s.SalesTaxKey = SalesTaxKey) LIMIT 1;
END//

CREATE PROCEDURE sptPaymentTermsGetByDescription(IN CompanyKey INT, IN TermsDescription VARCHAR(100))
BEGIN
    SELECT t.* FROM tPaymentTerms t WHERE t.CompanyKey = CompanyKey AND t.TermsDescription = TermsDescription LIMIT 1;
END//

CREATE PROCEDURE sptVoucherValidateNumber(IN CompanyKey INT, IN VendorKey INT, IN InvoiceNumber VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT v.VoucherKey FROM tVoucher v WHERE v.CompanyKey = CompanyKey AND v.VendorKey = VendorKey
        AND v.InvoiceNumber = InvoiceNumber LIMIT 1), 0)//

CREATE PROCEDURE sptVoucherValidID(IN CompanyKey INT, IN VendorKey INT, IN VoucherID INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT v.VoucherKey FROM tVoucher v WHERE v.CompanyKey = CompanyKey AND v.VendorKey = VendorKey
        AND v.VoucherKey = VoucherID), 0)//

CREATE PROCEDURE sptInvoiceValidNumber(IN CompanyKey INT, IN InvoiceNumber VARCHAR(35), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT i.InvoiceKey FROM tInvoice i WHERE i.CompanyKey = CompanyKey AND i.InvoiceNumber = InvoiceNumber LIMIT 1), 0)//

CREATE PROCEDURE sptEstimateValidNumber(IN CompanyKey INT, IN EstimateNumber VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT e.EstimateKey FROM tEstimate e WHERE e.CompanyKey = CompanyKey AND e.EstimateNumber = EstimateNumber LIMIT 1), 0)//

CREATE PROCEDURE sptLayoutValidName(IN CompanyKey INT, IN LayoutName VARCHAR(500), IN Entity VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT l.LayoutKey FROM tLayout l WHERE l.CompanyKey = CompanyKey AND l.LayoutName = LayoutName
        AND l.Entity = Entity LIMIT 1), 0)//

CREATE PROCEDURE sptEstimateTemplateGetByTemplateName(IN CompanyKey INT, IN TemplateName VARCHAR(100))
BEGIN
    SELECT t.* FROM tEstimateTemplate t WHERE t.CompanyKey = CompanyKey AND t.TemplateName = TemplateName LIMIT 1;
END//

CREATE PROCEDURE sptInvoiceTemplateByTemplateName(IN CompanyKey INT, IN TemplateName VARCHAR(100))
BEGIN
    SELECT t.* FROM tInvoiceTemplate t WHERE t.CompanyKey = CompanyKey AND t.TemplateName = TemplateName LIMIT 1;
END//

CREATE PROCEDURE sptItemRateSheetGetByRateSheetName(IN CompanyKey INT, IN RateSheetName VARCHAR(100))
BEGIN
    SELECT r.* FROM tItemRateSheet r WHERE r.CompanyKey = CompanyKey AND r.RateSheetName = RateSheetName LIMIT 1;
END//

CREATE PROCEDURE sptTimeRateSheetGetByRateSheetName(IN CompanyKey INT, IN RateSheetName VARCHAR(100))
BEGIN
    SELECT r.* FROM tTimeRateSheet r WHERE r.CompanyKey = CompanyKey AND r.RateSheetName = RateSheetName LIMIT 1;
END//

CREATE PROCEDURE sptTitleRateSheetGetByRateSheetName(IN CompanyKey INT, IN RateSheetName VARCHAR(100))
BEGIN
    SELECT r.* FROM tTitleRateSheet r WHERE r.CompanyKey = CompanyKey AND r.RateSheetName = RateSheetName LIMIT 1;
END//

CREATE PROCEDURE sptWorkTypeValid(IN WorkTypeNameOrID VARCHAR(200), IN CompanyKey INT)
BEGIN
    SELECT w.* FROM tWorkType w WHERE w.CompanyKey = CompanyKey AND (w.WorkTypeID = WorkTypeNameOrID OR w.WorkTypeName = WorkTypeNameOrID)
    ORDER BY w.WorkTypeID = WorkTypeNameOrID DESC LIMIT 1;
END//

CREATE PROCEDURE sptBillingGroupValid(IN CompanyKey INT, IN BillingGroupCode VARCHAR(50), IN SearchMode VARCHAR(50), IN GLCompanyKey INT, IN UserKey INT, IN ActiveOnly SMALLINT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT b.BillingGroupKey FROM tBillingGroup b WHERE b.CompanyKey = CompanyKey AND b.BillingGroupCode = BillingGroupCode
        AND (IFNULL(ActiveOnly, 0) = 0 OR b.Active = 1) AND fnGLCompanyAllowed(CompanyKey, b.GLCompanyKey, GLCompanyKey, UserKey) LIMIT 1), 0)//

CREATE PROCEDURE sptRetainerGetByTitle(IN CompanyKey INT, IN ClientKey INT, IN Title VARCHAR(100))
BEGIN
    SELECT r.* FROM tRetainer r WHERE r.CompanyKey = CompanyKey AND r.ClientKey = ClientKey AND r.Title = Title LIMIT 1;
END//

CREATE PROCEDURE sptJournalEntryGet(IN JournalNumber VARCHAR(100), IN CompanyKey INT)
BEGIN
    SELECT j.* FROM tJournalEntry j WHERE j.CompanyKey = CompanyKey AND j.JournalNumber = JournalNumber LIMIT 1;
END//

CREATE PROCEDURE sptCheckMethodGetList(IN CompanyKey INT)
BEGIN
    SELECT m.* FROM tCheckMethod m WHERE m.CompanyKey = CompanyKey ORDER BY m.CheckMethod;
END//

CREATE PROCEDURE sptStandardTextGetList(IN CompanyKey INT)
BEGIN
    SELECT t.* FROM tStandardText t WHERE t.CompanyKey = CompanyKey ORDER BY t.TextName;
END//

-- 1 for a known currency, 0 otherwise.
CREATE PROCEDURE sptCurrencyValid(IN CompanyKey INT, IN CurrencyID VARCHAR(10), OUT ReturnValue INT)
    SET ReturnValue = EXISTS (SELECT 1 FROM tCurrency c WHERE c.CurrencyID = CurrencyID)//

-- 1 when the outside system lists the code for the company.
CREATE PROCEDURE sptCBCodeValidateExternal(IN CompanyKey INT, IN CBCode VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = EXISTS (SELECT 1 FROM tCBCodeExternal x WHERE x.CompanyKey = CompanyKey AND x.CBCode = CBCode)//

-- Takes the code into the company's list (once) and answers 1.
CREATE PROCEDURE sptCBCodeValidate(IN CBCode VARCHAR(100), IN CompanyKey INT, IN Active TINYINT, OUT ReturnValue INT)
BEGIN
    IF NOT EXISTS (SELECT 1 FROM tCBCode c WHERE c.CompanyKey = CompanyKey AND c.CBCode = CBCode) THEN
        INSERT INTO tCBCode (CompanyKey, CBCode, Active) VALUES (CompanyKey, CBCode, IFNULL(Active, 1));
    END IF;
    SET ReturnValue = 1;
END//

-- Items, purchase orders and media records

CREATE PROCEDURE sptItemGet(IN ItemKey INT)
BEGIN
    SELECT i.* FROM tItem i WHERE i.ItemKey = ItemKey;
END//

CREATE PROCEDURE sptItemGetByID(IN CompanyKey INT, IN ItemID VARCHAR(50))
BEGIN
    SELECT i.* FROM tItem i WHERE i.CompanyKey = CompanyKey AND i.ItemID = ItemID LIMIT 1;
END//

CREATE PROCEDURE sptItemValid(IN CompanyKey INT, IN ItemNameOrID VARCHAR(200), IN ItemType INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT i.ItemKey FROM tItem i WHERE i.CompanyKey = CompanyKey AND (i.ItemID = ItemNameOrID OR i.ItemName = ItemNameOrID)
        AND i.ItemType = ItemType ORDER BY i.ItemID = ItemNameOrID DESC LIMIT 1), 0)//

CREATE PROCEDURE sptItemValidID(IN CompanyKey INT, IN ItemID VARCHAR(50), IN ItemType INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT i.ItemKey FROM tItem i WHERE i.CompanyKey = CompanyKey AND i.ItemID = ItemID AND i.ItemType = ItemType LIMIT 1), 0)//

CREATE PROCEDURE sptItemRestrictValid(IN CompanyKey INT, IN ItemID VARCHAR(50), IN ItemType INT, IN SearchMode VARCHAR(50), IN GLCompanyKey INT, IN UserKey INT)
BEGIN
    SELECT i.* FROM tItem i WHERE i.CompanyKey = CompanyKey AND i.ItemID = ItemID AND i.ItemType = ItemType
        AND fnGLCompanyAccess(CompanyKey, 'tItem', i.ItemKey, GLCompanyKey, UserKey) LIMIT 1;
END//

CREATE PROCEDURE sptPurchaseOrderValid(IN CompanyKey INT, IN PurchaseOrderNumber VARCHAR(100))
BEGIN
    SELECT o.* FROM tPurchaseOrder o WHERE o.CompanyKey = CompanyKey AND o.PurchaseOrderNumber = PurchaseOrderNumber ORDER BY o.PurchaseOrderKey;
END//

CREATE PROCEDURE sptPurchaseOrderTypeGetList(IN CompanyKey INT)
BEGIN
    SELECT t.* FROM tPurchaseOrderType t WHERE t.CompanyKey = CompanyKey ORDER BY t.PurchaseOrderTypeName;
END//

CREATE PROCEDURE sptMediaMarketValidID(IN CompanyKey INT, IN MarketID VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT m.MediaMarketKey FROM tMediaMarket m WHERE m.CompanyKey = CompanyKey AND m.MarketID = MarketID LIMIT 1), 0)//

CREATE PROCEDURE sptMediaEstimateValidID(IN CompanyKey INT, IN EstimateID VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT e.MediaEstimateKey FROM tMediaEstimate e WHERE e.CompanyKey = CompanyKey AND e.EstimateID = EstimateID LIMIT 1), 0)//

-- A station of the given kind; with a VendorID, only that vendor's.
CREATE PROCEDURE sptCompanyMediaValidID(IN CompanyKey INT, IN MediaKind SMALLINT, IN VendorID VARCHAR(50), IN StationID VARCHAR(50), OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT m.CompanyMediaKey FROM tCompanyMedia m LEFT JOIN tCompany v ON v.CompanyKey = m.VendorKey
        WHERE m.CompanyKey = CompanyKey AND m.MediaKind = MediaKind AND m.StationID = StationID
        AND (VendorID IS NULL OR v.VendorID = VendorID) LIMIT 1), 0)//

-- Rates and default accounts

CREATE PROCEDURE sptItemRateSheetDetailGetRate(IN ItemRateSheetKey INT, IN ItemKey INT)
BEGIN
    SELECT d.* FROM tItemRateSheetDetail d WHERE d.ItemRateSheetKey = ItemRateSheetKey AND d.ItemKey = ItemKey;
END//

-- The item's expense account, the vendor's, and the company's default.
CREATE PROCEDURE spGetDfltExpenseGLAcct(IN VendorKey INT, IN ItemKey INT)
BEGIN
    SELECT ia.AccountNumber AS ItemAcctNum, va.AccountNumber AS VendorAcctNum, p.DefaultExpenseAccountNumber AS CompanyAcctNum
    FROM (SELECT 1 AS x) one
    LEFT JOIN tItem i ON i.ItemKey = ItemKey
    LEFT JOIN tGLAccount ia ON ia.GLAccountKey = i.ExpenseAccountKey
    LEFT JOIN tCompany v ON v.CompanyKey = VendorKey
    LEFT JOIN tGLAccount va ON va.GLAccountKey = v.DefaultExpenseAccountKey
    LEFT JOIN tPreference p ON p.CompanyKey = IFNULL(v.OwnerCompanyKey, i.CompanyKey);
END//

-- The client's sales account, else the company's default.
CREATE PROCEDURE spGetDfltSalesGLAcct(IN CompanyKey INT, IN ClientKey INT)
BEGIN
    SELECT IFNULL(a.AccountNumber, p.DefaultSalesAccountNumber) AS AccountNumber
    FROM tPreference p
    LEFT JOIN tCompany c ON c.CompanyKey = ClientKey
    LEFT JOIN tGLAccount a ON a.GLAccountKey = c.DefaultSalesAccountKey
    WHERE p.CompanyKey = CompanyKey;
END//

-- Task rules

-- 1 when the project's purchase costs (the task's, with a task) pass its expense budget, else 0.
CREATE PROCEDURE spProjectOverBudget(IN ProjectKey INT, IN TaskKey INT, IN ItemKey INT, OUT ReturnValue INT)
    SET ReturnValue = (SELECT IFNULL(SUM(d.TotalCost), 0) > IFNULL(IF(TaskKey IS NULL, p.BudgetExpenses, t.BudgetExpenses), 0)
        FROM tProject p LEFT JOIN tTask t ON t.TaskKey = TaskKey
        LEFT JOIN tPurchaseOrderDetail d ON d.ProjectKey = p.ProjectKey AND (TaskKey IS NULL OR d.TaskKey = TaskKey)
        WHERE p.ProjectKey = ProjectKey)//

-- 1 when the task's constraint holds: none (0), or a constraint with its date.
CREATE PROCEDURE spTaskConstraintValidate(IN TaskKey INT, OUT ReturnValue INT)
    SET ReturnValue = EXISTS (SELECT 1 FROM tTask t WHERE t.TaskKey = TaskKey AND (t.TaskConstraint = 0 OR t.ConstraintDate IS NOT NULL))//

-- Entries may go on a task (given by key, or by project and ID) until it is complete:
-- 1 open, 0 no such task, -1 complete.
CREATE PROCEDURE spTaskValidatePercComp(IN Entity VARCHAR(50), IN EntityKey INT, IN EntityGUID CHAR(36), IN NewProjectKey INT, IN NewTaskID VARCHAR(30), IN NewTaskKey INT, IN UserKey INT, OUT ReturnValue INT)
    SET ReturnValue = IFNULL((SELECT IF(IFNULL(t.PercComp, 0) >= 100, -1, 1) FROM tTask t
        WHERE IF(NewTaskKey IS NULL, t.ProjectKey = NewProjectKey AND t.TaskID = NewTaskID, t.TaskKey = NewTaskKey) LIMIT 1), 0)//

-- An entry (row of table Entity, keyed by <Entity without its t>Key, or by its GUID) may be removed
-- unless its task is complete: 1 or -1.
CREATE PROCEDURE spTaskValidatePercCompDelete(IN Entity VARCHAR(50), IN EntityKey INT, IN EntityGUID CHAR(36), IN UserKey INT, OUT ReturnValue INT)
BEGIN
    SET @entityKey = IFNULL(EntityGUID, EntityKey), @complete = 0, @sql = CONCAT('SELECT COUNT(*) INTO @complete FROM `', REPLACE(Entity, '`', ''),
        '` e INNER JOIN tTask t ON t.TaskKey = e.TaskKey WHERE t.PercComp >= 100 AND e.`', REPLACE(SUBSTRING(Entity, 2), '`', ''), 'Key` = ?');
    PREPARE q FROM @sql; EXECUTE q USING @entityKey; DEALLOCATE PREPARE q;
    SET ReturnValue = IF(@complete > 0, -1, 1);
END//

-- As above for a header whose lines (table <Entity>Detail) hold the tasks.
CREATE PROCEDURE spTaskValidatePercCompDeleteHeader(IN Entity VARCHAR(50), IN EntityKey INT, IN UserKey INT, OUT ReturnValue INT)
BEGIN
    SET @entityKey = EntityKey, @complete = 0, @sql = CONCAT('SELECT COUNT(*) INTO @complete FROM `', REPLACE(Entity, '`', ''),
        'Detail` e INNER JOIN tTask t ON t.TaskKey = e.TaskKey WHERE t.PercComp >= 100 AND e.`', REPLACE(SUBSTRING(Entity, 2), '`', ''), 'Key` = ?');
    PREPARE q FROM @sql; EXECUTE q USING @entityKey; DEALLOCATE PREPARE q;
    SET ReturnValue = IF(@complete > 0, -1, 1);
END//

-- Working days: the company's blackout events, in the company's time zone.
CREATE PROCEDURE sptCalendarGetBlockOutOnSchedule(IN Entity VARCHAR(50), IN EntityKey INT)
BEGIN
    SELECT c.CalendarKey, c.Subject, c.EventStart, c.EventEnd, co.TimeZoneIndex
    FROM tCalendar c INNER JOIN tCompany co ON co.CompanyKey = c.CompanyKey
    WHERE Entity = 'Company' AND c.CompanyKey = EntityKey AND c.BlockOutOnSchedule = 1 AND c.Deleted = 0;
END//

-- Rights and registration

-- 1 when the user's security group holds the right.
CREATE PROCEDURE sptUserGetRight(IN UserKey INT, IN RightID VARCHAR(100), OUT ReturnValue INT)
    SET ReturnValue = EXISTS (SELECT 1 FROM tUser u
        INNER JOIN tRightAssigned ra ON ra.EntityType = 'Security Group' AND ra.EntityKey = u.SecurityGroupKey
        INNER JOIN tRight r ON r.RightKey = ra.RightKey AND r.RightID = RightID
        WHERE u.UserKey = UserKey)//

-- 1 for an active user who can sign in (has a user ID).
CREATE PROCEDURE sptUserRegistered(IN UserKey INT, OUT ReturnValue INT)
    SET ReturnValue = EXISTS (SELECT 1 FROM tUser u WHERE u.UserKey = UserKey AND u.Active = 1 AND IFNULL(u.UserID, '') <> '')//

DELIMITER ;
