-- The tables of the value objects, applied by DataMapping to a database that has no tables yet.
-- A link table joins two tables, named after both in order, with a column "<Table>Id" for each.
CREATE TABLE Owners (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT);
INSERT INTO Owners (Id, Name) VALUES (-1, 'Global');
INSERT INTO sqlite_sequence (name, seq) VALUES ('Owners', 0);
CREATE TABLE Users (Id INTEGER PRIMARY KEY AUTOINCREMENT, Guid TEXT, Login TEXT, WinLogon TEXT, Email TEXT,
  FullName TEXT, UserBaseId INTEGER, OwnerId INTEGER, FirstName TEXT, LastName TEXT, BirthDate DATETIME,
  Location INTEGER, SystemUser BOOLEAN, WinUser BOOLEAN, USR_C_SOURCE TEXT);
CREATE TABLE UserComplements (UserId INTEGER PRIMARY KEY, Title TEXT, Phone TEXT, Department TEXT);
CREATE TABLE Locations (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Description TEXT);
CREATE TABLE Roles (Id INTEGER PRIMARY KEY AUTOINCREMENT, Guid TEXT, Name TEXT, Description TEXT, Enabled BOOLEAN,
  SystemRole BOOLEAN, WinRole BOOLEAN, OwnerId INTEGER, ROL_C_SOURCE TEXT);
CREATE TABLE RoleGroups (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Description TEXT, OwnerId INTEGER);
CREATE TABLE Roles_Users (RolesId INTEGER, UsersId INTEGER);
CREATE TABLE RoleGroups_Users (RoleGroupsId INTEGER, UsersId INTEGER);
CREATE TABLE RoleGroups_Roles (RoleGroupsId INTEGER, RolesId INTEGER);
CREATE TABLE Memberships (UserId INTEGER PRIMARY KEY, Password TEXT, PwdType TEXT, PwdQuestion TEXT, PwdAnswer TEXT,
  IsApproved BOOLEAN, IsLockedout BOOLEAN, FailedPwdCount INTEGER, FailedPwdDate DATETIME, FailedAnswerCount INTEGER,
  FailedAnswerDate DATETIME, CreateDate DATETIME, LastLoginDate DATETIME, LastActivityDate DATETIME,
  LastPwdChange DATETIME, LastLockedOutDate DATETIME);
CREATE TABLE Menus (Id INTEGER PRIMARY KEY AUTOINCREMENT, MenuAlias TEXT, Readers TEXT, Editors TEXT, Languages TEXT,
  DefaultStyleId INTEGER, OwnerId INTEGER);
CREATE TABLE MenuItems (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, NameKey TEXT, Language TEXT, Hierarchy TEXT,
  Url TEXT, Target TEXT, Image TEXT, Statusbar TEXT, Readers TEXT, LocalOnly BOOLEAN, SystemMenu BOOLEAN, ParentMenuId INTEGER);
CREATE TABLE MenuStyles (Id INTEGER PRIMARY KEY AUTOINCREMENT, StyleAlias TEXT, OpenOnClick BOOLEAN,
  RootPatternId INTEGER, SubPatternId INTEGER, SelPatternId INTEGER);
CREATE TABLE MenuPatterns (Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT, Alignment TEXT, Orientation TEXT, Top INTEGER,
  "Left" INTEGER, Width INTEGER, Height INTEGER, Padding INTEGER, BdColor TEXT, BdWidth INTEGER, FntBold TEXT,
  FntDecoration TEXT, FntName TEXT, FntSize TEXT, FntStyle TEXT, OfBdColor TEXT, OfBgColor TEXT, OfBgImage TEXT,
  OfFnColor TEXT, OnBdColor TEXT, OnBgColor TEXT, OnBgImage TEXT, OnFnColor TEXT, SeparatorColor TEXT,
  SeparatorPadding INTEGER, SeparatorSize INTEGER, SubImage TEXT, SubImagePadding INTEGER, SubImagePosition TEXT,
  Transition TEXT);
CREATE TABLE MenuTranslations (Id INTEGER PRIMARY KEY AUTOINCREMENT, NameKey TEXT, Language TEXT, Message TEXT);
