-- Tables of the pages and the security, in SQL Server's T-SQL; the SQL Server stand-in applies it to a new database.
CREATE TABLE [dbo].[Company] ([CompanyID] INT NOT NULL PRIMARY KEY, [Name_Unused] NVARCHAR(255) NULL);
CREATE TABLE [dbo].[Language] ([LanguageID] INT NOT NULL PRIMARY KEY, [LanguageName] NVARCHAR(100) NULL);
CREATE TABLE [dbo].[CompanyVideosType] ([TypeID] INT IDENTITY(1,1) PRIMARY KEY, [TypeName] NVARCHAR(500) NULL, [Sort] INT NULL, [Show] BIT NULL);
CREATE TABLE [dbo].[CompanyVideos] ([CompanyVideosID] INT IDENTITY(1,1) PRIMARY KEY, [CompanyID] INT NULL, [TypeID] INT NULL, [LanguageID] INT NULL, [VideoURL] NVARCHAR(500) NULL, [Sort] INT NULL, [Show] BIT NULL, [UserID_Add] INT NULL, [Date_Add] DATETIME NULL, [UserID_Edit] INT NULL, [Date_Edit] DATETIME NULL);
CREATE TABLE [dbo].[Users] ([UserID] INT NOT NULL PRIMARY KEY, [FullName] NVARCHAR(255) NULL, [UserName] NVARCHAR(50) NOT NULL, [Password] NVARCHAR(50) NOT NULL, [UserLevel] INT NOT NULL);
-- Permission bits per user level and table: 1 add, 2 delete, 4 edit; user level -1 (administrator) may do everything
CREATE TABLE [dbo].[UserLevelPermissions] ([UserLevelID] INT NOT NULL, [TableName] NVARCHAR(255) NOT NULL, [Permission] INT NOT NULL, PRIMARY KEY ([UserLevelID], [TableName]));
CREATE TABLE [dbo].[LogUsers] ([Id] INT IDENTITY(1,1) PRIMARY KEY, [DateTime] DATETIME NULL, [Script] NVARCHAR(255) NULL, [User] NVARCHAR(50) NULL, [Action] NVARCHAR(50) NULL, [Table] NVARCHAR(255) NULL, [Field] NVARCHAR(255) NULL, [KeyValue] NVARCHAR(4000) NULL, [OldValue] NVARCHAR(4000) NULL, [NewValue] NVARCHAR(4000) NULL);
INSERT INTO [dbo].[Users] ([UserID], [FullName], [UserName], [Password], [UserLevel]) VALUES (1, 'Administrator', 'admin', 'admin', -1);
