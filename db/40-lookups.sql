-- Type-ahead lookups (CommonFunctions.Lookup): the tables and views their text reads, with the columns
-- it uses, and the gets they reach through Functions and Rights.

-- Projects and what a project row joins.
CREATE TABLE tProject (
    ProjectKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ProjectNumber VARCHAR(50) NULL,
    ProjectName VARCHAR(200) NULL,
    ClientKey INT NULL, ClientProductKey INT NULL, CampaignKey INT NULL, GLCompanyKey INT NULL,
    OfficeKey INT NULL, ClassKey INT NULL, ProjectStatusKey INT NULL, ProjectTypeKey INT NULL,
    BillingMethod SMALLINT NULL, BillingGroupKey INT NULL, NonBillable TINYINT NULL,
    Active TINYINT NOT NULL DEFAULT 1, Closed TINYINT NOT NULL DEFAULT 0,
    Template TINYINT NULL, TemplateActive TINYINT NULL, AnyoneChargeTime TINYINT NOT NULL DEFAULT 0,
    AccountManager INT NULL,
    FilesArchived TINYINT NOT NULL DEFAULT 0,
    WebDavProjectNumber VARCHAR(50) NULL,
    WebDavProjectName VARCHAR(200) NULL,
    Description TEXT NULL, BillingContact INT NULL, RecalcRequired TINYINT NOT NULL DEFAULT 0,
    GetMarkupFrom SMALLINT NULL, ItemMarkup DECIMAL(24,4) NULL, IOCommission DECIMAL(24,4) NULL, BCCommission DECIMAL(24,4) NULL,
    ItemRateSheetKey INT NULL, BudgetExpenses DECIMAL(24,4) NULL,
    StartDate DATETIME NULL,
    WorkSun TINYINT NULL, WorkMon TINYINT NULL, WorkTue TINYINT NULL, WorkWed TINYINT NULL,
    WorkThur TINYINT NULL, WorkFri TINYINT NULL, WorkSat TINYINT NULL
);

CREATE TABLE tProjectStatus (
    ProjectStatusKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    ProjectStatusID VARCHAR(30) NULL,
    ProjectStatus VARCHAR(200) NULL,
    TimeActive TINYINT NOT NULL DEFAULT 1,
    ExpenseActive TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tProjectType (ProjectTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, ProjectTypeName VARCHAR(200) NULL);

CREATE TABLE tProjectTemplateGLCompanyAccess (CompanyKey INT NOT NULL, ProjectKey INT NOT NULL, GLCompanyKey INT NOT NULL);

CREATE TABLE tAssignment (
    AssignmentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ProjectKey INT NOT NULL,
    UserKey INT NOT NULL
);

-- TaskConstraint: 0 as soon as possible, 1 must start on, 2 start no earlier than, 3 must finish on,
-- 4 finish no later than ConstraintDate, 5 start on the weekday ConstraintDayOfTheWeek (1 Sunday).
CREATE TABLE tTask (
    TaskKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ProjectKey INT NOT NULL,
    TaskID VARCHAR(50) NULL, TaskName VARCHAR(500) NULL, Description TEXT NULL,
    PlanStart DATETIME NULL, PlanComplete DATETIME NULL, DueBy VARCHAR(50) NULL,
    ActStart DATETIME NULL, ActComplete DATETIME NULL, PercComp INT NULL, Comments TEXT NULL,
    SummaryTaskKey INT NULL, PlanDuration INT NOT NULL DEFAULT 1,
    TaskConstraint INT NOT NULL DEFAULT 0, ConstraintDate DATETIME NULL, ConstraintDayOfTheWeek SMALLINT NOT NULL DEFAULT 0,
    WorkAnyDay TINYINT NOT NULL DEFAULT 0, ScheduleTask TINYINT NOT NULL DEFAULT 1, PredecessorsComplete TINYINT NOT NULL DEFAULT 0,
    TrackBudget TINYINT NOT NULL DEFAULT 1, BudgetTaskKey INT NULL, ProjectOrder INT NOT NULL DEFAULT 0,
    TimelineSegmentKey INT NULL, TimelineSegmentDisplayName VARCHAR(200) NULL,
    Markup DECIMAL(24,4) NULL, IOCommission DECIMAL(24,4) NULL, BCCommission DECIMAL(24,4) NULL,
    BudgetExpenses DECIMAL(24,4) NULL,
    KEY (ProjectKey)
);

CREATE TABLE tTaskUser (TaskUserKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, TaskKey INT NOT NULL, UserKey INT NOT NULL, Hours DECIMAL(24,4) NULL);

CREATE TABLE tClass (ClassKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, ClassID VARCHAR(50) NULL, ClassName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);

CREATE TABLE tAddress (AddressKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, Entity VARCHAR(50) NULL, EntityKey INT NULL, AddressName VARCHAR(200) NULL,
    Address1 VARCHAR(200) NULL, Address2 VARCHAR(200) NULL, Address3 VARCHAR(200) NULL, City VARCHAR(100) NULL,
    State VARCHAR(100) NULL, PostalCode VARCHAR(20) NULL, Country VARCHAR(100) NULL);

-- Ledger companies and which records (Entity 'tCompany', 'tOffice', 'tUser', 'tTeam', 'tGLAccount', 'tItem') belong to them.
CREATE TABLE tGLCompany (
    GLCompanyKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    GLCompanyID VARCHAR(50) NULL,
    GLCompanyName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tGLCompanyAccess (
    Entity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    GLCompanyKey INT NOT NULL,
    PRIMARY KEY (Entity, EntityKey, GLCompanyKey)
);

CREATE TABLE tGLAccount (
    GLAccountKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    AccountNumber VARCHAR(50) NULL,
    AccountName VARCHAR(200) NULL,
    AccountType SMALLINT NULL,
    Active TINYINT NOT NULL DEFAULT 1,
    Rollup TINYINT NOT NULL DEFAULT 0,
    DisplayLevel INT NULL, DisplayOrder INT NULL, CurrencyID VARCHAR(10) NULL,
    NoJournalEntries TINYINT NULL, RestrictToGLCompany TINYINT NULL,
    MultiCompanyPayments TINYINT NULL, NextCheckNumber INT NULL, DefaultCheckFormatKey INT NULL,
    FIName VARCHAR(200) NULL, BankAccountNumber VARCHAR(50) NULL, BankRoutingNumber VARCHAR(50) NULL,
    PAINEnabled TINYINT NULL, BIC VARCHAR(50) NULL, IBAN VARCHAR(50) NULL, CountryCode VARCHAR(10) NULL,
    ACHEnabled TINYINT NULL, ACHID VARCHAR(50) NULL
);

CREATE TABLE tGLAccountUser (GLAccountKey INT NOT NULL, UserKey INT NOT NULL);

CREATE TABLE tCheckFormat (CheckFormatKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, FormatName VARCHAR(200) NULL);

CREATE TABLE tCurrency (CurrencyID VARCHAR(10) NOT NULL PRIMARY KEY, Description VARCHAR(200) NULL);

-- Company setup lists.
CREATE TABLE tOffice (
    OfficeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    OfficeID VARCHAR(50) NULL,
    OfficeName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1,
    WebDavServerKey INT NULL,
    LastModified TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
);

CREATE TABLE tTeam (TeamKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, TeamName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);

CREATE TABLE tLayout (
    LayoutKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    LayoutName VARCHAR(200) NULL,
    Entity VARCHAR(50) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tLaborBudget (LaborBudgetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, BudgetName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);

CREATE TABLE tStandardText (
    StandardTextKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    TextName VARCHAR(200) NULL,
    Type VARCHAR(50) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tTimelineSegment (TimelineSegmentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, SegmentName VARCHAR(200) NULL, DisplayName VARCHAR(200) NULL, SegmentColor VARCHAR(50) NULL);

CREATE TABLE tService (ServiceKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, ServiceCode VARCHAR(50) NULL, Description VARCHAR(200) NULL);

CREATE TABLE tDepartment (DepartmentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, DepartmentName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);

CREATE TABLE tItem (
    ItemKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ItemID VARCHAR(50) NULL,
    ItemName VARCHAR(200) NULL,
    ItemType SMALLINT NULL,
    ExpenseAccountKey INT NULL,
    DepartmentKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1,
    Markup DECIMAL(24,4) NULL,
    UnitRate DECIMAL(24,4) NULL
);

-- Clients' divisions and products.
CREATE TABLE tClientDivision (
    ClientDivisionKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ClientKey INT NOT NULL,
    DivisionName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tClientProduct (
    ClientProductKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ClientKey INT NOT NULL,
    ClientDivisionKey INT NULL,
    ProductName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

-- CRM.
CREATE TABLE tUserLead (
    UserLeadKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    FirstName VARCHAR(100) NULL, LastName VARCHAR(100) NULL, CompanyName VARCHAR(200) NULL,
    Phone1 VARCHAR(50) NULL, Cell VARCHAR(50) NULL, Email VARCHAR(200) NULL, UserRole VARCHAR(100) NULL, Title VARCHAR(100) NULL,
    OwnerKey INT NULL, CMFolderKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tLead (
    LeadKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    LeadID VARCHAR(50) NULL,
    Subject VARCHAR(200) NULL,
    SaleAmount DECIMAL(24,4) NULL,
    ContactCompanyKey INT NULL, LeadStatusKey INT NULL, LeadStageKey INT NULL, AccountManagerKey INT NULL, CMFolderKey INT NULL
);

CREATE TABLE tLeadStatus (LeadStatusKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, LeadStatusName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1);

CREATE TABLE tLeadStage (LeadStageKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, LeadStageName VARCHAR(200) NULL);

-- Billing and purchasing documents.
CREATE TABLE tBillingGroup (
    BillingGroupKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    BillingGroupCode VARCHAR(50) NULL,
    Description VARCHAR(200) NULL,
    GLCompanyKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tRetainer (
    RetainerKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ClientKey INT NOT NULL,
    Title VARCHAR(200) NULL,
    GLCompanyKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tInvoice (
    InvoiceKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ClientKey INT NOT NULL,
    GLCompanyKey INT NULL,
    InvoiceNumber VARCHAR(50) NULL,
    InvoiceDate DATETIME NULL,
    InvoiceTotalAmount DECIMAL(24,4) NULL, AmountReceived DECIMAL(24,4) NULL,
    WriteoffAmount DECIMAL(24,4) NULL, RetainerAmount DECIMAL(24,4) NULL
);

CREATE TABLE tEstimate (
    EstimateKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ProjectKey INT NULL, CampaignKey INT NULL, LeadKey INT NULL,
    EstimateNumber VARCHAR(50) NULL,
    EstimateName VARCHAR(200) NULL,
    EstimateTotal DECIMAL(24,4) NOT NULL DEFAULT 0,
    TaxableTotal DECIMAL(24,4) NOT NULL DEFAULT 0,
    InternalStatus SMALLINT NULL
);

CREATE TABLE tSalesTax (
    SalesTaxKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    SalesTaxID VARCHAR(50) NULL,
    SalesTaxName VARCHAR(200) NULL,
    TaxRate DECIMAL(24,4) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tVoucher (
    VoucherKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    VendorKey INT NOT NULL,
    GLCompanyKey INT NULL,
    InvoiceNumber VARCHAR(50) NULL,
    InvoiceDate DATETIME NULL,
    VoucherTotal DECIMAL(24,4) NULL, AmountPaid DECIMAL(24,4) NULL,
    CreditCard TINYINT NULL
);

CREATE TABLE tPurchaseOrder (
    PurchaseOrderKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    VendorKey INT NOT NULL,
    PurchaseOrderNumber VARCHAR(50) NULL,
    PODate DATETIME NULL,
    POKind SMALLINT NOT NULL DEFAULT 0,
    Status SMALLINT NOT NULL DEFAULT 1,
    Closed TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tPurchaseOrderDetail (
    PurchaseOrderDetailKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PurchaseOrderKey INT NOT NULL,
    ProjectKey INT NULL, TaskKey INT NULL, ItemKey INT NULL,
    TotalCost DECIMAL(24,4) NULL,
    AppliedCost DECIMAL(24,4) NULL,
    Quantity DECIMAL(24,4) NOT NULL DEFAULT 1,
    InvoiceLineKey INT NULL,
    WriteOff TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tPurchaseOrderType (
    PurchaseOrderTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    PurchaseOrderTypeName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

-- Review deliverables and project requests.
CREATE TABLE tReviewDeliverable (
    ReviewDeliverableKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ProjectKey INT NOT NULL,
    DeliverableName VARCHAR(200) NULL,
    Completed TINYINT NULL,
    FolderID VARCHAR(200) NULL,
    OwnerKey INT NULL
);

CREATE TABLE tRequestDef (RequestDefKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NULL, RequestPrefix VARCHAR(50) NULL, RequestName VARCHAR(200) NULL);

CREATE TABLE tRequest (
    RequestKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ClientKey INT NOT NULL,
    RequestDefKey INT NULL,
    RequestID VARCHAR(50) NULL,
    Subject VARCHAR(200) NULL,
    RequestedBy VARCHAR(200) NULL,
    DateAdded DATETIME NULL,
    Status SMALLINT NULL
);

-- Media: outlets (a vendor's station or publication), their contacts and contracts, and the media master lists.
CREATE TABLE tCompanyMedia (
    CompanyMediaKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    VendorKey INT NULL,
    MediaKind SMALLINT NULL,
    MediaMarketKey INT NULL,
    ItemKey INT NULL,
    StationID VARCHAR(50) NULL,
    Name VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tCompanyMediaContact (CompanyMediaKey INT NOT NULL, UserKey INT NOT NULL, PRIMARY KEY (CompanyMediaKey, UserKey));

CREATE TABLE tCompanyMediaContract (
    CompanyMediaContractKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    CompanyMediaKey INT NULL,
    ContractID VARCHAR(50) NULL,
    ContractName VARCHAR(200) NULL,
    StartDate DATETIME NULL,
    EndDate DATETIME NULL
);

CREATE TABLE tCompanyMediaContractClient (CompanyMediaContractKey INT NOT NULL, CompanyKey INT NOT NULL);

CREATE TABLE tMediaEstimate (
    MediaEstimateKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, ClientKey INT NULL, GLCompanyKey INT NULL,
    EstimateID VARCHAR(50) NULL, EstimateName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaWorksheet (
    MediaWorksheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, ClientKey INT NULL, ProjectKey INT NULL,
    POKind SMALLINT NULL, WorksheetID VARCHAR(50) NULL, WorksheetName VARCHAR(200) NULL
);

CREATE TABLE tMediaMarket (
    MediaMarketKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL,
    MarketID VARCHAR(50) NULL, MarketName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaDayPart (
    MediaDayPartKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL,
    DayPartID VARCHAR(50) NULL, Description VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaDemographic (
    MediaDemographicKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL,
    DemographicID VARCHAR(50) NULL, DemographicName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaAffiliate (
    MediaAffiliateKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL,
    AffiliateID VARCHAR(50) NULL, AffiliateName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaDays (
    MediaDayKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL,
    Days VARCHAR(50) NULL, Description VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaCategory (
    MediaCategoryKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL, ItemKey INT NULL,
    CategoryID VARCHAR(50) NULL, CategoryName VARCHAR(200) NULL, CategoryShortName VARCHAR(50) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaStdComment (
    MediaStdCommentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL,
    CommentID VARCHAR(50) NULL, Comment VARCHAR(1000) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaUnitType (
    MediaUnitTypeKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, POKind SMALLINT NULL,
    UnitTypeID VARCHAR(50) NULL, UnitTypeName VARCHAR(200) NULL
);

CREATE TABLE tMediaSpace (
    MediaSpaceKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL, ItemKey INT NULL,
    MediaUnitTypeKey INT NULL, SpaceID VARCHAR(50) NULL, SpaceName VARCHAR(200) NULL, SpaceShortName VARCHAR(50) NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaPremium (
    MediaPremiumKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL, ItemKey INT NULL,
    PremiumID VARCHAR(50) NULL, PremiumName VARCHAR(200) NULL, Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tMediaPosition (
    MediaPositionKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CompanyKey INT NOT NULL, POKind SMALLINT NULL, ItemKey INT NULL,
    PositionID VARCHAR(50) NULL, PositionName VARCHAR(200) NULL, PositionShortName VARCHAR(50) NULL, Active TINYINT NOT NULL DEFAULT 1
);

-- The spaces, premiums and positions an outlet offers; the views name each by its outlet (Publication).
CREATE TABLE tCompanyMediaSpace (CompanyMediaKey INT NOT NULL, MediaSpaceKey INT NOT NULL, PRIMARY KEY (CompanyMediaKey, MediaSpaceKey));

CREATE TABLE tCompanyMediaPremium (CompanyMediaKey INT NOT NULL, MediaPremiumKey INT NOT NULL, PRIMARY KEY (CompanyMediaKey, MediaPremiumKey));

CREATE TABLE tCompanyMediaPosition (CompanyMediaKey INT NOT NULL, MediaPositionKey INT NOT NULL, PRIMARY KEY (CompanyMediaKey, MediaPositionKey));

CREATE VIEW vCompanyMediaSpace AS
    SELECT s.MediaSpaceKey, s.CompanyMediaKey, cm.Name AS Publication
    FROM tCompanyMediaSpace s INNER JOIN tCompanyMedia cm ON cm.CompanyMediaKey = s.CompanyMediaKey;

CREATE VIEW vCompanyMediaPremium AS
    SELECT p.MediaPremiumKey, p.CompanyMediaKey, cm.Name AS Publication
    FROM tCompanyMediaPremium p INNER JOIN tCompanyMedia cm ON cm.CompanyMediaKey = p.CompanyMediaKey;

CREATE VIEW vCompanyMediaPosition AS
    SELECT p.MediaPositionKey, p.CompanyMediaKey, cm.Name AS Publication
    FROM tCompanyMediaPosition p INNER JOIN tCompanyMedia cm ON cm.CompanyMediaKey = p.CompanyMediaKey;

-- Users and contacts with their names and companies.
CREATE VIEW vUserName AS
    SELECT u.UserKey, u.UserID, u.FirstName, u.LastName,
        TRIM(CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, ''))) AS UserName,
        TRIM(CONCAT(IFNULL(u.FirstName, ''), ' ', IFNULL(u.LastName, ''))) AS UserFullName,
        u.Email, u.Phone1, u.Title, u.CompanyKey, c.CompanyName, c.ParentCompanyKey, u.OwnerCompanyKey, u.OwnerKey, u.CMFolderKey,
        u.Active, u.ClientVendorLogin, u.Contractor, u.GLCompanyKey, u.TimeZoneIndex
    FROM tUser u LEFT JOIN tCompany c ON c.CompanyKey = u.CompanyKey;

DELIMITER //

CREATE PROCEDURE sptCompanyGet(IN CompanyKey INT)
BEGIN
    SELECT * FROM tCompany c WHERE c.CompanyKey = CompanyKey;
END//

CREATE PROCEDURE sptUserGet(IN UserKey INT)
BEGIN
    SELECT u.*, v.UserName, v.CompanyName, u.TimeZoneIndex AS TimeZone, u.Phone1 AS Phone,
        a.Address1, a.Address2, a.Address3, a.City, a.State, a.PostalCode
    FROM tUser u INNER JOIN vUserName v ON v.UserKey = u.UserKey
    LEFT JOIN tAddress a ON a.AddressKey = u.AddressKey
    WHERE u.UserKey = UserKey;
END//

CREATE PROCEDURE sptPreferenceGetWJ(IN CompanyKey INT)
BEGIN
    SELECT * FROM tPreference p WHERE p.CompanyKey = CompanyKey;
END//

-- The vendors of an outlet's contacts.
CREATE PROCEDURE sptCompanyMediaVendorGet(IN CompanyMediaKey INT)
BEGIN
    SELECT DISTINCT u.CompanyKey
    FROM tCompanyMediaContact cmc INNER JOIN tUser u ON u.UserKey = cmc.UserKey
    WHERE cmc.CompanyMediaKey = CompanyMediaKey AND u.CompanyKey IS NOT NULL;
END//

DELIMITER ;
