-- Card payments: the log of vPayment requests and their answers.

CREATE TABLE tVPaymentLog (
    VPaymentLogKey CHAR(36) NOT NULL PRIMARY KEY,
    UserKey INT NULL,
    Method VARCHAR(50) NULL,
    QS TEXT NULL,
    Response TEXT NULL,
    DateAdded DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

DELIMITER //

-- A row for a request before it is sent; VPaymentLogKey gives its new key.
CREATE PROCEDURE sptVPaymentLogInsert(IN UserKey INT, IN Method VARCHAR(50), IN QS TEXT, OUT VPaymentLogKey CHAR(36))
BEGIN
    SET VPaymentLogKey = UUID();
    INSERT INTO tVPaymentLog (VPaymentLogKey, UserKey, Method, QS) VALUES (VPaymentLogKey, UserKey, Method, QS);
END//

CREATE PROCEDURE sptVPaymentLogUpdateResponse(IN VPaymentLogKey CHAR(36), IN Response TEXT)
BEGIN
    UPDATE tVPaymentLog l SET l.Response = Response WHERE l.VPaymentLogKey = VPaymentLogKey;
END//

DELIMITER ;
