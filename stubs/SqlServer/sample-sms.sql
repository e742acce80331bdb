-- A small SMS database for the SQL Server stand-in: [Config], two payment types and a vehicle.
-- "Check DB" or the service's start adds the rest of the schema. Photos are kept in the database
-- unless a PODPhotoStorePath row names a folder.
CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(100) NOT NULL, [fldConfigValue] NVARCHAR(MAX) NULL)
GO
CREATE TABLE [PaymentType] ([PaymentTypeID] INT IDENTITY(1, 1) NOT NULL, [PaymentName] VARCHAR(MAX) NULL, PRIMARY KEY ([PaymentTypeID]))
GO
INSERT INTO [PaymentType] ([PaymentName]) VALUES ('Cash'), ('Card')
GO
CREATE TABLE [Vehicle] ([VehicleID] INT IDENTITY(1, 1) NOT NULL, [CarPlate] VARCHAR(50) NULL, PRIMARY KEY ([VehicleID]))
GO
INSERT INTO [Vehicle] ([CarPlate]) VALUES ('ABC123')
