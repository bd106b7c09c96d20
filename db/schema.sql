-- Schema of the eBioServer database (PostgreSQL).

CREATE TABLE Users (
    UserId serial PRIMARY KEY,
    Login varchar(100) NOT NULL UNIQUE,
    Password varchar(200) NOT NULL DEFAULT '',
    MigrateToOtherCryptography integer NOT NULL DEFAULT 1
);

CREATE TABLE UserPermissions (
    UserId integer NOT NULL REFERENCES Users(UserId) ON DELETE CASCADE,
    PermissionName varchar(100) NOT NULL,
    PRIMARY KEY (UserId, PermissionName)
);

CREATE TABLE MasterSettings (
    Version varchar(50) NOT NULL DEFAULT '',
    LicenseKey text NOT NULL DEFAULT '',
    ActivationCode varchar(100) NOT NULL DEFAULT '',
    LicenseStatus varchar(50) NOT NULL DEFAULT 'Not Blocked',
    ExpiryDate date NOT NULL,
    LEmployees integer NOT NULL DEFAULT 100,
    LDevices integer NOT NULL DEFAULT 10,
    WebhookURL text NOT NULL DEFAULT '',
    WebhookEncryptionPassword text NOT NULL DEFAULT '',
    WebhookBackMonthProcess integer NOT NULL DEFAULT 0
);

-- Activation codes recorded by the maker's activation; ships empty.
CREATE TABLE DeviceActivation (
    SerialNumber varchar(100) PRIMARY KEY,
    ActivationCode varchar(100) NOT NULL
);
