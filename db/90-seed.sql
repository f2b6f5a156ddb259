-- The least data a first sign-in needs: one company with its preferences and one user
-- (UserID jdoe, password Secret1!, stored as SavePassword stores it).

INSERT INTO tCompany (CompanyKey, CompanyName, CustomerID, TimeZoneIndex, Active) VALUES (1, 'Demo Company', 'DEMO', 35, 1);

INSERT INTO tPreference (CompanyKey, LargeLogo, SystemEmail, IdleLogout) VALUES (1, 'demo-logo.png', 'system@demo.example', 30);

INSERT INTO tUser (UserKey, CompanyKey, UserID, Password, FirstName, LastName, Email, Active, Administrator, TimeZoneIndex)
VALUES (1, 1, 'jdoe', 'jnUrd6HO2teXTYqfSYlisV8yhos_A5JnCdivGXx3fL4', 'John', 'Doe', 'jdoe@demo.example', 1, 1, 35);
