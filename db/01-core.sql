-- Companies, users and company preferences: the columns that the code reads so far.

CREATE TABLE tCompany (
    CompanyKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyName VARCHAR(200) NULL,
    CustomerID VARCHAR(50) NULL,
    ParentCompanyKey INT NULL,
    Active TINYINT NOT NULL DEFAULT 1
);

CREATE TABLE tUser (
    UserKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    OwnerCompanyKey INT NULL
);

CREATE TABLE tPreference (
    CompanyKey INT NOT NULL PRIMARY KEY,
    RestrictToGLCompany TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE tUserGLCompanyAccess (
    UserKey INT NOT NULL,
    GLCompanyKey INT NOT NULL,
    PRIMARY KEY (UserKey, GLCompanyKey)
);
