-- Campaigns and their segments, read by the campaign lookups' text.

CREATE TABLE tCampaign (
    CampaignKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NOT NULL,
    ClientKey INT NULL,
    CampaignID VARCHAR(50) NULL,
    CampaignName VARCHAR(200) NULL,
    Active TINYINT NOT NULL DEFAULT 1,
    BillBy SMALLINT NULL,
    GLCompanyKey INT NULL
);

CREATE TABLE tCampaignSegment (
    CampaignSegmentKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CampaignKey INT NOT NULL,
    SegmentName VARCHAR(200) NULL,
    DisplayOrder INT NOT NULL DEFAULT 0
);
