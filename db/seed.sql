-- A new database starts a 30-day evaluation. The administrator's password is the
-- EncryptPassword form of the one the README names.
INSERT INTO MasterSettings (ExpiryDate, ActivationCode)
VALUES (current_date + 30, upper(substr(md5(random()::text), 1, 16)));

INSERT INTO Users (Login, Password, MigrateToOtherCryptography) VALUES ('admin', 'f3Ygz96roLCZi0opw9JX1w==', 1);
INSERT INTO UserPermissions (UserId, PermissionName)
SELECT UserId, p FROM Users, (VALUES ('DeviceManagement'), ('AboutUs')) AS perms(p) WHERE Login = 'admin';

-- The terminal protocol's verification modes and attendance states.
INSERT INTO VerificationModes (Code, Name) VALUES
    ('0', 'Password'), ('1', 'Fingerprint'), ('2', 'Card'), ('3', 'Password'), ('4', 'Card'),
    ('15', 'Face'), ('25', 'Palm');
INSERT INTO AttendanceStates (Code, Name) VALUES
    ('0', 'Check-In'), ('1', 'Check-Out'), ('2', 'Break-Out'), ('3', 'Break-In'),
    ('4', 'Overtime-In'), ('5', 'Overtime-Out'), ('255', 'Not Set');
