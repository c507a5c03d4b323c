-- The control panel stand-in's own tables: those that hex.dll queries directly and those that
-- the HELM.* stand-in objects keep their data in, run as one batch, each statement closed by a semicolon.
CREATE TABLE Account (AccountNumber nvarchar(50) PRIMARY KEY, ResellerAccountNumber nvarchar(50), UserLevel int, AccountStatus int DEFAULT 0, PrimaryEmail nvarchar(255), SecondaryEmail nvarchar(255));
CREATE TABLE UserProperty (AccountNumber nvarchar(50), PropertyName nvarchar(50), PropertyValue nvarchar(255));
CREATE TABLE PackageType (PackageTypeId int IDENTITY(1,1) PRIMARY KEY, PackageTypeName nvarchar(50));
CREATE TABLE Package (PackageId int IDENTITY(1,1) PRIMARY KEY, AccountNumber nvarchar(50), PackageTypeId int, PlanId int, FriendlyName nvarchar(50), WebEnabled bit DEFAULT 1);
CREATE TABLE PackageLimit (PackageId int, LimitPropertyName nvarchar(50), LimitValue nvarchar(50));
CREATE TABLE LimitProperty (LimitPropertyId int IDENTITY(1,1) PRIMARY KEY, LimitPropertyName nvarchar(50), LimitPropertyDefault nvarchar(50), AddOnName nvarchar(50), LimitValueType nvarchar(10), ServiceTypeId int, InterfaceId int);
CREATE TABLE Server (ServerId int IDENTITY(1,1) PRIMARY KEY, ServerNetBiosName nvarchar(255), IPAddress nvarchar(50));
CREATE TABLE HostDomain (DomainId int IDENTITY(1,1) PRIMARY KEY, DomainName nvarchar(255), PackageId int, ServerId int, SiteIP nvarchar(50), PhysicalPath nvarchar(255), LogFilePath nvarchar(255), CurrentDiskSpaceUsage float DEFAULT 0);
CREATE TABLE HostDomainProperty (DomainId int, PropertyName nvarchar(50), PropertyValue ntext);
CREATE TABLE ServiceSet (ServiceSetId int IDENTITY(1,1) PRIMARY KEY, ServiceTypeId int, ServiceSetName nvarchar(50));
CREATE TABLE Service (ServiceId int IDENTITY(1,1) PRIMARY KEY, ServiceName nvarchar(50), ServerId int, ServiceTypeId int, InterfaceId int);
CREATE TABLE ServiceSet_Service (ServiceSetId int, ServiceId int);
CREATE TABLE HostDomain_ServiceSet (DomainId int, ServiceSetId int);
CREATE TABLE ServiceProperty (ServiceId int, PropertyName nvarchar(50), PropertyValue nvarchar(255));
CREATE TABLE POP3Account (POP3AccountId int IDENTITY(1,1) PRIMARY KEY, DomainId int, POP3Username nvarchar(50));
CREATE TABLE UserDatabase (DatabaseId int IDENTITY(1,1) PRIMARY KEY, DomainId int, DBType int, DBName nvarchar(50), ServiceSetId int);
CREATE TABLE IPAddress (IPAddress nvarchar(50), IPMask nvarchar(50));
CREATE TABLE DNSRecord (DNSRecordId int IDENTITY(1,1) PRIMARY KEY, DomainId int, HostName nvarchar(255), RecordType nvarchar(10), RecordData nvarchar(255));
CREATE TABLE Message (MessageId int IDENTITY(1,1) PRIMARY KEY, FromName nvarchar(255), FromAccount nvarchar(50), Expires datetime, Subject nvarchar(255), MessageText ntext, ToAccount nvarchar(50));
