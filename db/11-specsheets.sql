-- Spec sheets.

CREATE TABLE tSpecSheet (
    SpecSheetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CompanyKey INT NULL,
    SpecSheetID VARCHAR(50) NULL
);

DELIMITER //

CREATE PROCEDURE sptSpecSheetDelete(IN SpecSheetKey INT)
BEGIN
    DELETE FROM tSpecSheet WHERE tSpecSheet.SpecSheetKey = SpecSheetKey;
END//

DELIMITER ;
