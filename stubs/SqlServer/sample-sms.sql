-- A fresh SMS database for the SQL Server stand-in: only [Config]; "Check DB" or the service's
-- start adds the rest. Photos are kept in the database unless PODPhotoStorePath names a folder.
CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(100) NOT NULL, [fldConfigValue] NVARCHAR(MAX) NULL)
