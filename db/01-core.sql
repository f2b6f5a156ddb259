-- Companies, users and company preferences: the columns that the code reads so far.

CREATE TABLE tCompany (
    CompanyKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyName VARCHAR(200) NULL,
    CustomerID VARCHAR(50) NULL,
    ParentCompanyKey INT NULL,
    OwnerCompanyKey INT NULL,
    TimeZoneIndex INT NULL,
    WebSite VARCHAR(200) NULL,
    WebDavClientID VARCHAR(50) NULL,
    WebDavCompanyName VARCHAR(200) NULL,
    Phone VARCHAR(50) NULL,
    Fax VARCHAR(50) NULL,
    AccountManagerKey INT NULL,
    Locked TINYINT NOT NULL DEFAULT 0,
    Active TINYINT NOT NULL DEFAULT 1,
    ParentCompany TINYINT NOT NULL DEFAULT 0,
    BillableClient TINYINT NOT NULL DEFAULT 0,
    Vendor TINYINT NOT NULL DEFAULT 0,
    VendorID VARCHAR(50) NULL,
    PrimaryContact INT NULL,
    ContactOwnerKey INT NULL,
    CMFolderKey INT NULL,
    DefaultAddressKey INT NULL,
    BillingAddressKey INT NULL,
    LayoutKey INT NULL,
    DefaultExpenseAccountKey INT NULL,
    ItemMarkup DECIMAL(24,4) NULL,
    IOCommission DECIMAL(24,4) NULL,
    BCCommission DECIMAL(24,4) NULL,
    DefaultSalesAccountKey INT NULL
);

CREATE TABLE tUser (
    UserKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    OwnerCompanyKey INT NULL,
    UserID VARCHAR(100) NULL,
    Password VARCHAR(500) NULL,
    FirstName VARCHAR(100) NULL,
    LastName VARCHAR(100) NULL,
    Email VARCHAR(200) NULL,
    Phone1 VARCHAR(50) NULL,
    AddressKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1,
    Administrator TINYINT NOT NULL DEFAULT 0,
    ClientVendorLogin TINYINT NOT NULL DEFAULT 0,
    SecurityGroupKey INT NULL,
    SecurityLevel INT NULL,
    RightLevel INT NULL,
    RateLevel INT NULL,
    GLCompanyKey INT NULL,
    TimeZoneIndex INT NULL,
    ProductVersion VARCHAR(20) NULL,
    RequestToken VARCHAR(500) NULL,
    TimeApprover INT NULL,
    BackupApprover INT NULL,
    ExpenseApprover INT NULL,
    POLimit DECIMAL(24,4) NULL,
    IOLimit DECIMAL(24,4) NULL,
    BCLimit DECIMAL(24,4) NULL,
    DefaultReminderTime INT NULL,
    DefaultCMFolderKey INT NULL,
    DefaultCalendarColor VARCHAR(50) NULL,
    CalendarReminder TINYINT NULL,
    QuickMeeting TINYINT NULL,
    RequireUserTimeDetails TINYINT NULL,
    Title VARCHAR(100) NULL,
    Contractor TINYINT NOT NULL DEFAULT 0,
    OwnerKey INT NULL,
    CMFolderKey INT NULL,
    DefaultServiceKey INT NULL,
    OfficeKey INT NULL,
    Culture INT NULL
);

CREATE TABLE tPreference (
    CompanyKey INT NOT NULL PRIMARY KEY,
    RestrictToGLCompany TINYINT NOT NULL DEFAULT 0,
    PostToGL TINYINT NULL, RequireGLAccounts TINYINT NULL, TrackWIP TINYINT NULL,
    UseGLCompany TINYINT NULL, RequireGLCompany TINYINT NULL, UseOffice TINYINT NULL, RequireOffice TINYINT NULL,
    UseDepartment TINYINT NULL, RequireDepartment TINYINT NULL, UseItems TINYINT NULL, RequireItems TINYINT NULL,
    UseTasks TINYINT NULL, RequireTasks TINYINT NULL, UseClass TINYINT NULL, RequireClasses TINYINT NULL,
    GLClosedDate DATETIME NULL, FirstMonth INT NULL, DefaultClassID VARCHAR(50) NULL,
    FixedFeeBillingClassDetail TINYINT NULL, DefaultExpenseAccountFromItem TINYINT NULL, RequireRequest TINYINT NULL,
    GetItemRate TINYINT NULL, SendAssignmentEmail TINYINT NULL, RequireMasterTask TINYINT NULL,
    RequireTimeDetails TINYINT NULL, UseMilitaryTime TINYINT NULL, Customizations VARCHAR(1000) NULL,
    SystemEmail VARCHAR(200) NULL, ForceSystemAsFrom TINYINT NULL, UseCompanyFolders TINYINT NULL,
    UseContactFolders TINYINT NULL, UseLeadFolders TINYINT NULL, UseActivityFolders TINYINT NULL,
    UseOppFolders TINYINT NULL, ShowICTSetup TINYINT NULL, MultiCompanyClosingDate TINYINT NULL,
    MultiCurrency TINYINT NULL, CurrencyID VARCHAR(10) NULL, AllowTransferDate TINYINT NULL, UseBillingTitles TINYINT NULL,
    IdleLogout INT NULL, LargeLogo VARCHAR(200) NULL, SmallLogo VARCHAR(200) NULL, CustomLogo VARCHAR(200) NULL,
    ReportLogo VARCHAR(200) NULL,
    PwdMinLength INT NULL, PwdRequireNumbers TINYINT NULL, PwdRequireLetters TINYINT NULL,
    PwdRequireSpecialChars TINYINT NULL, PwdRequireCapital TINYINT NULL, PwdRequireLowerCase TINYINT NULL,
    PwdNotSimilarToUserID TINYINT NULL,
    SMTPServer VARCHAR(200) NULL, SMTPUserID VARCHAR(200) NULL, SMTPPassword VARCHAR(500) NULL,
    SMTPAuthMethod VARCHAR(50) NULL, SMTPPort INT NULL, SMTPSSL SMALLINT NULL, EmailFooter TEXT NULL,
    SSOURLPrefix VARCHAR(100) NULL,
    LDAPServer VARCHAR(200) NOT NULL DEFAULT '', LDAPPort INT NOT NULL DEFAULT 0, LDAPRootDN VARCHAR(500) NOT NULL DEFAULT '',
    LDAPTimeout INT NOT NULL DEFAULT 0, LDAPAdminUserID VARCHAR(500) NOT NULL DEFAULT '',
    LDAPAdminPassword VARCHAR(500) NOT NULL DEFAULT '', LDAPUseAD TINYINT NOT NULL DEFAULT 0,
    LDAPSearchAttr VARCHAR(100) NOT NULL DEFAULT '', LDAPSSLMode VARCHAR(20) NOT NULL DEFAULT '',
    LDAPVersion INT NOT NULL DEFAULT 3, LDAPSearchScope SMALLINT NOT NULL DEFAULT 2,
    LDAPFirstNameAttr VARCHAR(100) NOT NULL DEFAULT '', LDAPLastNameAttr VARCHAR(100) NOT NULL DEFAULT '',
    LDAPEmailAttr VARCHAR(100) NOT NULL DEFAULT '', LDAPPhoneAttr VARCHAR(100) NOT NULL DEFAULT '',
    LDAPSecurityGroupAttr VARCHAR(100) NOT NULL DEFAULT '', LDAPClientAttr VARCHAR(100) NOT NULL DEFAULT '',
    WebDavServerKey INT NULL, WebDavAlternatePath VARCHAR(1000) NULL,
    CalendarNotificationsToStaffOnly TINYINT NULL,
    AdvBillAccountNumber VARCHAR(100) NULL, DefaultAPAccountNumber VARCHAR(100) NULL,
    DefaultARAccountNumber VARCHAR(100) NULL, DefaultCashAccountNumber VARCHAR(100) NULL,
    DiscountAccountNumber VARCHAR(100) NULL, UnappliedCashAccountNumber VARCHAR(100) NULL,
    WriteOffAccountNumber VARCHAR(100) NULL, WIPExpenseAssetAccountNumber VARCHAR(100) NULL,
    DefaultExpenseAccountNumber VARCHAR(100) NULL, DefaultSalesAccountNumber VARCHAR(100) NULL,
    EmailLinkExpirationDays INT NULL,
    Culture INT NULL, DefaultContactSecurityGroupKey INT NULL,
    LastModified TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
);

CREATE TABLE tUserGLCompanyAccess (
    UserKey INT NOT NULL,
    GLCompanyKey INT NOT NULL,
    PRIMARY KEY (UserKey, GLCompanyKey)
);

DELIMITER //

CREATE PROCEDURE sptPreferenceGet(IN CompanyKey INT)
BEGIN
    SELECT * FROM tPreference p WHERE p.CompanyKey = CompanyKey;
END//

DELIMITER ;
