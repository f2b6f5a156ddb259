-- Custom fields: definitions grouped in field sets, a field set attached to a record, and that record's values.

CREATE TABLE tFieldDef (
    FieldDefKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FieldSetKey INT NOT NULL,
    FieldName VARCHAR(200) NOT NULL,
    DisplayOrder INT NOT NULL DEFAULT 0
);

CREATE TABLE tObjectFieldSet (
    ObjectFieldSetKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FieldSetKey INT NOT NULL,
    AssociatedEntity VARCHAR(50) NOT NULL,
    EntityKey INT NOT NULL,
    KEY (AssociatedEntity, EntityKey)
);

CREATE TABLE tFieldValue (
    FieldValueKey INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ObjectFieldSetKey INT NOT NULL,
    FieldDefKey INT NOT NULL,
    FieldValue TEXT NULL,
    UNIQUE KEY (ObjectFieldSetKey, FieldDefKey)
);

DELIMITER //

-- The field definitions of the field set attached to one record, with the attachment's key.
CREATE PROCEDURE spCF_tFieldSetGetEntityFields(IN EntityKey INT, IN AssociatedEntity VARCHAR(50))
BEGIN
    SELECT ofs.ObjectFieldSetKey, fd.FieldSetKey, fd.FieldDefKey, fd.FieldName, fd.DisplayOrder
    FROM tObjectFieldSet ofs
    INNER JOIN tFieldDef fd ON fd.FieldSetKey = ofs.FieldSetKey
    WHERE ofs.AssociatedEntity = AssociatedEntity AND ofs.EntityKey = EntityKey
    ORDER BY fd.DisplayOrder, fd.FieldDefKey;
END//

-- The values stored for one attached field set.
CREATE PROCEDURE spCF_GetFieldData(IN ObjectFieldSetKey INT)
BEGIN
    SELECT fv.FieldValueKey, fv.FieldDefKey, fv.FieldValue
    FROM tFieldValue fv
    WHERE fv.ObjectFieldSetKey = ObjectFieldSetKey;
END//

DELIMITER ;
