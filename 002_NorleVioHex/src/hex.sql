CREATE TABLE Hex_Settings (
 S_AccNum nvarchar(50) NOT NULL,
 S_ID nvarchar(50) NOT NULL,
 S_Value ntext NULL
)
GO
CREATE TABLE Hex_Icons (
 I_AccNum nvarchar(50) NOT NULL,
 I_ID nvarchar(50) NOT NULL,
 I_Value bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_Domains (
 D_PackageId int NOT NULL,
 D_DomainName nvarchar(255) NOT NULL,
 D_DiskSpaceToAdd float NOT NULL DEFAULT 0,
 D_DiskSpaceProcessed datetime NULL,
 D_TempURL nvarchar(255) NOT NULL DEFAULT ''
)
GO
CREATE TABLE Hex_Users (
 U_AccNum nvarchar(50) NOT NULL,
 U_Newsletters bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_Tasks (
 T_ID int IDENTITY(1,1) PRIMARY KEY,
 T_DomainId int NOT NULL,
 T_Title nvarchar(255) NOT NULL,
 T_Enabled bit NOT NULL DEFAULT 1
)
GO
CREATE TABLE Hex_PHP (
 P_ID int IDENTITY(1,1) PRIMARY KEY,
 P_Server nvarchar(50) NOT NULL,
 P_Map nvarchar(255) NOT NULL,
 P_Title nvarchar(255) NOT NULL
)
GO
CREATE TABLE Hex_Forwards (
 F_DomainId int NOT NULL,
 F_URL nvarchar(1024) NOT NULL,
 F_Exact bit NOT NULL DEFAULT 0,
 F_Permanant bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_DiskSpace (
 D_PackageId int NOT NULL,
 D_DomainName nvarchar(255) NOT NULL,
 D_ItemType nvarchar(50) NOT NULL,
 D_ItemId nvarchar(50) NULL,
 D_ItemTitle nvarchar(255) NULL,
 D_Size float NOT NULL DEFAULT 0,
 D_Count int NOT NULL DEFAULT 0,
 D_AddOn bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_Newsletters (
 N_ID int IDENTITY(1,1) PRIMARY KEY,
 N_Title nvarchar(255) NOT NULL,
 N_AccNum nvarchar(50) NOT NULL,
 N_Mail bit NOT NULL DEFAULT 0,
 N_Msg bit NOT NULL DEFAULT 0,
 N_Forward int NOT NULL DEFAULT 0,
 N_Locked bit NOT NULL DEFAULT 0,
 N_HTML bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_Subscriptions (
 S_ID int NOT NULL,
 S_AccNum nvarchar(50) NOT NULL,
 S_Mail bit NOT NULL DEFAULT 0,
 S_Msg bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE Hex_Messages (
 M_ID int IDENTITY(1,1) PRIMARY KEY,
 M_Subject nvarchar(255) NOT NULL,
 M_FromAddress nvarchar(255) NOT NULL,
 M_FromName nvarchar(255) NOT NULL,
 M_MessageMsg ntext NULL,
 M_MessageMail ntext NULL,
 M_AccNum nvarchar(50) NOT NULL,
 M_Test bit NOT NULL DEFAULT 0,
 M_HTML bit NOT NULL DEFAULT 0,
 M_LogMsg ntext NOT NULL DEFAULT '',
 M_LogMail ntext NOT NULL DEFAULT ''
)
GO
CREATE TABLE Hex_Send (
 S_ID int IDENTITY(1,1) PRIMARY KEY,
 S_MsgID int NOT NULL,
 S_Msg bit NOT NULL DEFAULT 0,
 S_Mail bit NOT NULL DEFAULT 0,
 S_AccNum nvarchar(50) NOT NULL
)
GO
