-- RedKey database schema (SQL Server DDL) and first rows. The data database (Conn) and the user
-- database (ConnUsers) are both created from this file. The SQL Server stand-in in stubs/SqlServer
-- runs it, translated for SQLite, when a database name is used for the first time.

-- Menus, modules and items of the launcher.
CREATE TABLE APPMGR (
    [COUNTER] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DESCRIPTION] nvarchar(255) NULL,
    [MENU] nvarchar(100) NULL,
    [MENU_KEY] varchar(50) NULL,
    [FUNCTION] varchar(10) NULL,
    [MODULE] varchar(50) NULL,
    [GRP_SEQ] varchar(10) NULL,
    [SEQ_NUM] int NULL,
    [JUMP_TO] varchar(50) NULL,
    [HELP_FILE] varchar(255) NULL,
    [REPORT1] varchar(255) NULL,
    [MENU_TYPE] varchar(10) NULL,
    [MISC1] varchar(100) NULL,
    [VIEWNAME] varchar(255) NULL,
    [QUERY_DEF] nvarchar(max) NULL,
    [PROJECT] varchar(100) NULL,
    [PROGDIR] varchar(255) NULL,
    [OPTION] varchar(10) NULL,
    [DATA1] varchar(255) NULL,
    [PASSWORD] varchar(128) NULL,
    [CUSTOM_START] varchar(255) NULL,
    [TRANS_DEF] varchar(255) NULL
);

CREATE TABLE tblGroups (
    GroupUCode int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GroupName varchar(20) NOT NULL,
    GroupDescription varchar(255) NULL,
    GroupConfigurationRight varchar(1) NULL
);

CREATE TABLE tblUsers (
    GroupUCode int NULL,
    UserUCode int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName varchar(50) NOT NULL,
    UserFullName varchar(70) NULL,
    [Password] varchar(128) NULL,
    Salt varchar(8) NULL,
    UserDescription varchar(255) NULL,
    ConnectionUCode int NULL,
    EmployeeID int NULL
);

-- Rights links: column order as frmUsersProp.SaveScheme's INSERT ... VALUES (code, COUNTER, letter).
CREATE TABLE tblUsers2Menus (
    UserUCode int NOT NULL,
    [COUNTER] int NOT NULL,
    MenuAllowed varchar(1) NULL,
    PRIMARY KEY (UserUCode, [COUNTER])
);

CREATE TABLE tblGroups2Menus (
    GroupUCode int NOT NULL,
    [COUNTER] int NOT NULL,
    MenuAllowed varchar(1) NULL,
    PRIMARY KEY (GroupUCode, [COUNTER])
);

CREATE TABLE tblUsers2Modules (
    UserUCode int NOT NULL,
    [COUNTER] int NOT NULL,
    Rights varchar(1) NULL,
    PRIMARY KEY (UserUCode, [COUNTER])
);

CREATE TABLE tblGroups2Modules (
    GroupUCode int NOT NULL,
    [COUNTER] int NOT NULL,
    Rights varchar(1) NULL,
    PRIMARY KEY (GroupUCode, [COUNTER])
);

-- Name is not unique: the launcher keeps the first row of a name.
CREATE TABLE tblPreferences (
    [Name] varchar(50) NOT NULL,
    [Value] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
);

-- Toolbar buttons: frmPreferences inserts VALUES (user, counter, picture).
CREATE TABLE tblToolbar (
    UserUCode int NOT NULL,
    ItemCounter int NOT NULL,
    Picture varchar(255) NULL
);

CREATE TABLE Company (
    CompanyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyName nvarchar(100) NULL
);

-- The task list of a "wizards" item.
CREATE TABLE WizardDetail (
    WizardDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Key] int NOT NULL,
    [Number] int NOT NULL,
    MenuName nvarchar(100) NULL,
    AppMgrCounter int NULL
);

CREATE TABLE EmployeeRole (
    Code varchar(50) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NULL,
    LoginAction varchar(255) NULL
);

CREATE TABLE Employee (
    EmployeeID int NOT NULL PRIMARY KEY,
    FullName nvarchar(100) NULL
);

-- Role membership behind exact.IsInRole(employee, role, flag).
CREATE TABLE EmployeeRoleMember (
    EmployeeID int NOT NULL,
    RoleCode varchar(50) NOT NULL,
    PRIMARY KEY (EmployeeID, RoleCode)
);

-- CommonRes.LogAccess and CommonRes.LogUsers.
CREATE TABLE tblAccessLog (
    LogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LogDate datetime NULL DEFAULT (getdate()),
    UserName varchar(50) NULL,
    [Action] varchar(50) NULL,
    ObjectName varchar(255) NULL,
    EmployeeID int NULL
);

CREATE TABLE tblUsersLog (
    LogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LogDate datetime NULL DEFAULT (getdate()),
    UserName varchar(50) NULL,
    GroupName varchar(50) NULL,
    [Action] varchar(50) NULL,
    Details nvarchar(max) NULL,
    ChangedBy varchar(50) NULL
);

-- Messages counted and shown by the warning manager (messaging).
CREATE TABLE tblMessages (
    MessageID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserUCode int NULL,
    Subject nvarchar(200) NULL,
    Body nvarchar(max) NULL,
    IsRead bit NOT NULL DEFAULT (0),
    Created datetime NULL DEFAULT (getdate())
);

-- Postings recorded by the posting programs.
CREATE TABLE tblPostings (
    PostID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PostDate datetime NULL,
    PostName nvarchar(100) NULL,
    ItemCounter int NULL,
    UserName varchar(50) NULL
);

-- First rows: the Admin group, the Admin user (first password "admin"), the company.
INSERT INTO tblGroups (GroupName, GroupDescription, GroupConfigurationRight) VALUES ('Admin', 'Administrators', 'Y');
INSERT INTO tblUsers (GroupUCode, UserName, UserFullName, [Password], Salt, UserDescription, EmployeeID)
    VALUES (1, 'Admin', 'Administrator', '3eSW3tJSvKMu6Ku2yb755yHr/Hx4OGtEaFf0QFhet7Y=', 'Rk4Salt8', 'Administrator', 1);
INSERT INTO Employee (EmployeeID, FullName) VALUES (1, N'Administrator');
INSERT INTO Company (CompanyName) VALUES (N'RedKey Demo');
INSERT INTO tblPreferences ([Name], [Value]) VALUES ('Company', N'RedKey Demo');

-- ProjectTracking stand-in views: MaintenanceRequest (the support ticket), Project with its
-- dependents ProjectTask and TaskNote (the group definition in stubs/ProjectTracking).
CREATE TABLE MaintenanceRequest (
    RequestID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Subject nvarchar(200) NULL,
    Details nvarchar(2000) NULL,
    RequestDate datetime NULL
);
CREATE TABLE Project (
    ProjectID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL
);
CREATE TABLE ProjectTask (
    TaskID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProjectID int NULL,
    Name nvarchar(100) NULL
);
CREATE TABLE TaskNote (
    NoteID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TaskID int NULL,
    Note nvarchar(400) NULL
);
