CREATE TABLE SystemSettings (PassiveNode INTEGER NOT NULL, RestrictPrivAccountPerms INTEGER NOT NULL, BaseColor TEXT NOT NULL);
CREATE TABLE UserAccounts (UserID TEXT PRIMARY KEY, FullName TEXT NOT NULL);
CREATE TABLE SecurityAdminRoles (UserID TEXT NOT NULL, RoleName TEXT NOT NULL);
CREATE TABLE SecurityGroups (SecurityGroupID INTEGER PRIMARY KEY, SecurityGroupName TEXT NOT NULL);
CREATE TABLE SecurityGroupMembers (SecurityGroupID INTEGER NOT NULL, UserID TEXT NOT NULL);
-- Site 0, Internal, has no row here.
CREATE TABLE Sites (SiteID INTEGER PRIMARY KEY, SiteLocation TEXT NOT NULL);
CREATE TABLE AccountTypes (AccountTypeID INTEGER PRIMARY KEY, AccountType TEXT NOT NULL, ImageFileName TEXT NOT NULL);
-- PasswordID: the password record linked for update, 0 for none.
CREATE TABLE PrivilegedAccounts (PrivilegedAccountID INTEGER PRIMARY KEY, Description TEXT NOT NULL, UserName TEXT NOT NULL, AccountTypeID INTEGER NOT NULL, SiteID INTEGER NOT NULL, PasswordID INTEGER NOT NULL DEFAULT 0);
-- Given to a user (UserID) or to a security group (SecurityGroupID).
CREATE TABLE PrivilegedAccountPermissions (PrivilegedAccountID INTEGER NOT NULL, UserID TEXT, SecurityGroupID INTEGER);
-- The credentials that run a password record's reset and validation scripts, an Active Directory
-- domain's lookups and a discovery job.
CREATE TABLE Passwords (PasswordID INTEGER PRIMARY KEY, Title TEXT NOT NULL, PrivilegedAccountID INTEGER);
CREATE TABLE ADDomains (ADDomainID INTEGER PRIMARY KEY, DomainName TEXT NOT NULL, PrivilegedAccountID INTEGER);
CREATE TABLE DiscoveryJobs (DiscoveryJobID INTEGER PRIMARY KEY, JobName TEXT NOT NULL, PrivilegedAccountID INTEGER);
CREATE TABLE GridSettings (UserID TEXT NOT NULL, GridName TEXT NOT NULL, ScreenResolution TEXT NOT NULL, PageSize TEXT NOT NULL, PRIMARY KEY (UserID, GridName, ScreenResolution));
CREATE TABLE DebugInfo (Logged TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Category TEXT, Details TEXT, Level TEXT);
CREATE TABLE Auditing (Logged TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, UserID TEXT, Activity TEXT, Description TEXT);
