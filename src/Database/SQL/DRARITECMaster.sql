CREATE TABLE Settings (
    ID int NOT NULL PRIMARY KEY,
    applicationName varchar(50) NOT NULL,
    appversion varchar(50) NULL,
    LicType int NULL,
    LicAmount varchar(255) NULL,
    AU varchar(255) NULL,
    RU varchar(255) NULL,
    SVR varchar(255) NULL,
    SemPath varchar(255) NULL
);
CREATE TABLE Computers (
    settings_id int NOT NULL,
    machine_id int NOT NULL
);
