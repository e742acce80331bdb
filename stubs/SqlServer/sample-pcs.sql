-- A fresh PCS database for the SQL Server stand-in: only [Config]; "Check DB" or the service's
-- start adds the rest.
CREATE TABLE [Config] ([fldConfigKey] NVARCHAR(100) NOT NULL, [fldConfigValue] NVARCHAR(MAX) NULL)
