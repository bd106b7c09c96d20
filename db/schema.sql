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

CREATE TABLE Devices (
    DeviceId serial PRIMARY KEY,
    DeviceFName varchar(100) NOT NULL DEFAULT '',
    DeviceSName varchar(100) NOT NULL DEFAULT '',
    SerialNumber varchar(100) NOT NULL UNIQUE,
    ConnectionType varchar(50) NOT NULL DEFAULT '',
    IpAddress varchar(50) NOT NULL DEFAULT '',
    BaudRate varchar(20) NOT NULL DEFAULT '',
    ComPort varchar(20) NOT NULL DEFAULT '',
    DeviceLocation varchar(100) NOT NULL DEFAULT '',
    TimeZone varchar(20) NOT NULL DEFAULT '',
    TimeOut varchar(20) NOT NULL DEFAULT '',
    DeviceDirection varchar(20) NOT NULL DEFAULT '',
    FaceDeviceType varchar(50) NOT NULL DEFAULT '',
    DeviceType varchar(50) NOT NULL DEFAULT '',
    CommKey varchar(20) NOT NULL DEFAULT '0',
    DeviceActivationCode varchar(100) NOT NULL DEFAULT '',
    -- 0 standing alone, 1 a master, otherwise the DeviceId of the slave's master
    MasterId integer NOT NULL DEFAULT 0,
    LastPing timestamp,
    TransactionStamp varchar(50) NOT NULL DEFAULT '0',
    OpStamp varchar(50) NOT NULL DEFAULT '0',
    AttPhotoStamp varchar(50) NOT NULL DEFAULT '0',
    -- Valid or W-Error, as the background loop last found the terminal's activation
    ActivationStatus varchar(20) NOT NULL DEFAULT ''
);

-- Commands queued for the terminals; getrequest.aspx hands each out once.
CREATE TABLE DeviceCommands (
    DeviceCommandId serial PRIMARY KEY,
    SerialNumber varchar(100) NOT NULL,
    Title varchar(200) NOT NULL DEFAULT '',
    Type varchar(100) NOT NULL DEFAULT '',
    DeviceCommand text NOT NULL DEFAULT '',
    DeviceFaceBio text NOT NULL DEFAULT '',
    DeviceFaceBioId varchar(10) NOT NULL DEFAULT '0',
    CreationDate timestamp NOT NULL,
    ExecutionDate timestamp,
    -- Pending, Sent, Time Expired or W-Error
    Status varchar(50) NOT NULL DEFAULT 'Pending'
);
CREATE INDEX DeviceCommands_Pending ON DeviceCommands (SerialNumber) WHERE Status = 'Pending';

CREATE TABLE DeviceErrors (
    DeviceErrorId serial PRIMARY KEY,
    SerialNumber varchar(100),
    ErrorMessage text NOT NULL DEFAULT '',
    ErrorDetails text NOT NULL DEFAULT '',
    ErrorDate timestamp NOT NULL
);

CREATE TABLE Employees (
    EmployeeId serial PRIMARY KEY,
    EmployeeName varchar(200) NOT NULL DEFAULT '',
    EmployeeCode varchar(100) NOT NULL UNIQUE,
    -- the PIN the terminals know the employee by
    EmployeeCodeInDevice varchar(100) NOT NULL UNIQUE,
    EmployeeRFIDNumber varchar(100) NOT NULL DEFAULT '',
    EmployeeDevicePassword varchar(100) NOT NULL DEFAULT '',
    EmployeeDeviceGroup varchar(20) NOT NULL DEFAULT '1',
    -- privilege on the terminals
    C7 varchar(10) NOT NULL DEFAULT '0',
    -- picture, Base64
    BIOPhoto1 text NOT NULL DEFAULT '',
    DeviceExpiryRule integer NOT NULL DEFAULT 0,
    DeviceExpiryStartDate varchar(10) NOT NULL DEFAULT '',
    DeviceExpiryEndDate varchar(10) NOT NULL DEFAULT '',
    Status varchar(50) NOT NULL DEFAULT 'Working',
    LastModifiedBy varchar(100) NOT NULL DEFAULT ''
);

-- Templates: BioType Fingerprint, Palm or Face; BioId the finger, palm or face index.
CREATE TABLE EmployeesBio (
    EmployeeBioId serial PRIMARY KEY,
    EmployeeId integer NOT NULL REFERENCES Employees(EmployeeId) ON DELETE CASCADE,
    BioId integer NOT NULL,
    BioType varchar(20) NOT NULL,
    Bio text NOT NULL,
    BioVersion varchar(10) NOT NULL DEFAULT '10.0',
    Valid integer NOT NULL DEFAULT 1,
    UNIQUE (EmployeeId, BioType, BioId)
);

-- The employees each terminal knows.
CREATE TABLE DeviceUsers (
    DeviceId integer NOT NULL REFERENCES Devices(DeviceId) ON DELETE CASCADE,
    EmployeeId integer NOT NULL REFERENCES Employees(EmployeeId) ON DELETE CASCADE,
    DeviceGroup varchar(20) NOT NULL DEFAULT '',
    PRIMARY KEY (DeviceId, EmployeeId)
);

-- What the terminals pushed, for the background loop in Global.asax to file.
CREATE TABLE DeviceTransactionDump (
    DeviceTransactionId serial PRIMARY KEY,
    DeviceTransactionName varchar(200) NOT NULL,
    DeviceTransactionData text NOT NULL
);
CREATE TABLE DeviceUserDump (
    DeviceUserId serial PRIMARY KEY,
    DeviceUserName varchar(200) NOT NULL,
    DeviceUserData text NOT NULL
);
CREATE TABLE AttendancePhotoDump (
    AttendancePhotoId serial PRIMARY KEY,
    AttendancePhotoName varchar(200) NOT NULL,
    AttendancePhotoData bytea NOT NULL
);

CREATE TABLE DeviceOperationLogs (
    DeviceOperationLogId serial PRIMARY KEY,
    SerialNumber varchar(100) NOT NULL,
    OperationNo integer NOT NULL,
    OperationTime timestamp NOT NULL
);

CREATE TABLE VerificationModes (
    Code varchar(10) PRIMARY KEY,
    Name varchar(100) NOT NULL
);
CREATE TABLE AttendanceStates (
    Code varchar(10) PRIMARY KEY,
    Name varchar(100) NOT NULL
);

-- Attendance logs are kept month by month: DeviceLogTable(month, year) creates that month's table
-- when it does not exist yet and returns its name (DeviceLogs_<month>_<year>). C1 holds the
-- direction, C4 the attendance state, C5 the verification mode; UpdateFlag is 1 once the log was
-- sent to the webhook; FileName and AttendancePhoto hold the photo taken with it; DownloadDate is
-- when the server filed the log.
CREATE FUNCTION DeviceLogTable(m integer, y integer) RETURNS text AS $$
DECLARE
    t text := format('devicelogs_%s_%s', m, y);
BEGIN
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I (
        DeviceLogId serial PRIMARY KEY,
        DownloadDate timestamp NOT NULL DEFAULT now(),
        DeviceId integer NOT NULL,
        UserId varchar(100) NOT NULL,
        LogDate timestamp NOT NULL,
        C1 varchar(20) NOT NULL DEFAULT '''',
        C4 varchar(10) NOT NULL DEFAULT '''',
        C5 varchar(10) NOT NULL DEFAULT '''',
        UpdateFlag integer NOT NULL DEFAULT 0,
        FileName varchar(200),
        AttendancePhoto bytea,
        UNIQUE (DeviceId, UserId, LogDate))', t);
    RETURN t;
END
$$ LANGUAGE plpgsql;
