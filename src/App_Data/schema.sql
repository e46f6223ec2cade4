-- The database of the site: the start makes App_Data/app.db from this file when it is missing.
CREATE TABLE Styling (Selector TEXT NOT NULL, Declarations TEXT NOT NULL);
CREATE TABLE DebugInfo (DebugID INTEGER PRIMARY KEY, DateTime TEXT NOT NULL, Category TEXT, Details TEXT, Level TEXT);
CREATE TABLE SecurityAdmins (UserID TEXT NOT NULL COLLATE NOCASE, Role TEXT NOT NULL);
CREATE TABLE AccountTypes (AccountTypeID INTEGER PRIMARY KEY, AccountType TEXT NOT NULL, ImageFileName TEXT);
CREATE TABLE SiteLocations (SiteID INTEGER PRIMARY KEY, SiteLocation TEXT NOT NULL);
CREATE TABLE Passwords (PasswordID INTEGER PRIMARY KEY, TreePath TEXT, Title TEXT, UserName TEXT COLLATE NOCASE, Description TEXT, ImageFileName TEXT, ResetEnabled INTEGER NOT NULL DEFAULT 0);
CREATE TABLE ADDomains (ADDomainID INTEGER PRIMARY KEY, NetBIOSName TEXT NOT NULL COLLATE NOCASE, FQDN TEXT NOT NULL, ADDomainLDAP TEXT);
CREATE TABLE PrivilegedAccounts (PrivilegedAccountID INTEGER PRIMARY KEY, Description TEXT, UserName TEXT, Password TEXT, AccountTypeID INTEGER REFERENCES AccountTypes, PasswordID INTEGER, KeyType TEXT, PassPhrase TEXT, PrivateKey TEXT, SiteID INTEGER);

INSERT INTO Styling VALUES ('body', 'font-family: Verdana, Arial, sans-serif; font-size: 12px; color: #333333;');
INSERT INTO AccountTypes (AccountType, ImageFileName) VALUES
  ('Active Directory', 'activedirectory.png'),
  ('Linux', 'linux.png'),
  ('SQL Server', 'sqlserver.png'),
  ('Cisco', 'cisco.png');
