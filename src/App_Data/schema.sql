-- The tables that the discovery job page reads and writes. SQLite stands in for the product's
-- database server; columns declared bit come back as Boolean.
CREATE TABLE SiteLocations (SiteID integer PRIMARY KEY, SiteLocation text NOT NULL, MaintenanceStart integer, MaintenanceFinish integer);
CREATE TABLE Scripts (ScriptID integer PRIMARY KEY, ScriptName text NOT NULL, ScriptDescription text NOT NULL DEFAULT '', ScriptType text NOT NULL, Enabled bit NOT NULL DEFAULT 1);
CREATE TABLE HostTypes (HostType text PRIMARY KEY);
CREATE TABLE OperatingSystems (OperatingSystem text PRIMARY KEY, HostType text NOT NULL REFERENCES HostTypes);
CREATE TABLE PasswordLists (PasswordListID integer PRIMARY KEY, PasswordList text NOT NULL, Description text NOT NULL DEFAULT '', TreePath text NOT NULL, SiteID integer NOT NULL,
  Folder bit NOT NULL DEFAULT 0, PasswordResetEnabled bit NOT NULL DEFAULT 1, PrivatePasswordList bit NOT NULL DEFAULT 0, EnablePasswordResetSchedule bit NOT NULL DEFAULT 1, ImageFileName text);
CREATE TABLE PrivilegedAccounts (PrivilegedAccountID integer PRIMARY KEY, Description text NOT NULL, UserName text NOT NULL, SiteID integer NOT NULL, Enabled bit NOT NULL DEFAULT 1);
CREATE TABLE PrivilegedAccountPermissions (PrivilegedAccountID integer NOT NULL REFERENCES PrivilegedAccounts, UserID text NOT NULL);
CREATE TABLE DiscoveryJobs (DiscoveryJobID integer PRIMARY KEY, JobType text NOT NULL, JobName text NOT NULL, JobDescription text NOT NULL DEFAULT '',
  ScriptID integer NOT NULL, SiteID integer NOT NULL DEFAULT 0, SimulationMode bit NOT NULL DEFAULT 0, ReportAllActivities bit NOT NULL DEFAULT 0,
  HostTypes text NOT NULL DEFAULT '', OperatingSystems text NOT NULL DEFAULT '', IncHostName text NOT NULL DEFAULT '', IncTagName text NOT NULL DEFAULT '',
  ExcHostName text NOT NULL DEFAULT '', ExcTagName text NOT NULL DEFAULT '', AccountsToDiscover text NOT NULL DEFAULT '', AccountsToExclude text NOT NULL DEFAULT '',
  AdminGroupName text NOT NULL DEFAULT '', PasswordResetEnabled bit NOT NULL DEFAULT 0, HeartbeatEnabled bit NOT NULL DEFAULT 0, PasswordListID integer NOT NULL DEFAULT 0,
  GenRandomPassword bit NOT NULL DEFAULT 1, ResetPassword bit NOT NULL DEFAULT 0, InitialPassword text NOT NULL DEFAULT '', Title text NOT NULL DEFAULT '',
  Description text NOT NULL DEFAULT '', PrivilegedAccountID integer NOT NULL DEFAULT 0, RequiresCheckOut bit NOT NULL DEFAULT 0, ChangeOnCheckin bit NOT NULL DEFAULT 0,
  CheckInSchedule text NOT NULL DEFAULT '', Interval text NOT NULL DEFAULT 'D', DiscoveryHour integer NOT NULL DEFAULT 0, DiscoveryMinute integer NOT NULL DEFAULT 0,
  DayOfWeek integer NOT NULL DEFAULT 1, DayOfMonth integer NOT NULL DEFAULT 1, NextRunTime datetime);

-- The host types and operating systems that the page's job types ask for.
INSERT INTO HostTypes VALUES ('Firewall'), ('Linux'), ('Router'), ('Switch'), ('Windows');
INSERT INTO OperatingSystems VALUES ('Windows Server 2003', 'Windows'), ('Windows Small Business Server 2003', 'Windows'), ('Windows Server 2019', 'Windows'),
  ('Windows Server 2022', 'Windows'), ('Windows 11', 'Windows'), ('Red Hat Enterprise Linux', 'Linux'), ('Ubuntu', 'Linux'), ('Cisco IOS', 'Router'),
  ('Junos', 'Router'), ('HP H3C', 'Switch'), ('Fortigate', 'Firewall'), ('SonicWALL', 'Firewall');

-- Sample data. Site 0 is "Internal", which the page adds itself; Branch Office has no password list
-- and no privileged account.
INSERT INTO SiteLocations VALUES (1, 'Head Office', 22, 23), (2, 'Branch Office', NULL, NULL);
INSERT INTO Scripts VALUES (1, 'Windows Account Discovery', 'Finds local accounts on Windows hosts', 'Discovery', 1),
  (2, 'Linux Account Discovery', 'Finds accounts on Linux hosts', 'Discovery', 1),
  (3, 'Windows Password Reset', 'Resets a local account password', 'Reset', 1),
  (4, 'Legacy Account Discovery', 'Retired', 'Discovery', 0);
-- (ID, name, description, tree path, site, folder, resets enabled, private, reset schedule enabled, image)
INSERT INTO PasswordLists VALUES (1, 'Windows Servers', 'Local admin accounts', '\', 0, 0, 1, 0, 1, NULL),
  (2, 'Databases', 'Database accounts', '\IT', 0, 0, 1, 0, 0, 'database.png'),
  (3, 'IT', 'Folder', '\', 0, 1, 1, 0, 1, NULL),
  (4, 'My Passwords', 'Private list', '\', 0, 0, 1, 1, 1, NULL),
  (5, 'Shared Logins', 'Resets off', '\', 0, 0, 0, 0, 1, NULL),
  (6, 'Head Office Servers', 'Servers at head office', '\', 1, 0, 1, 0, 1, NULL),
  (7, 'Network Devices', 'Routers and switches at head office', '\Network', 1, 0, 1, 0, 1, NULL);
INSERT INTO PrivilegedAccounts VALUES (1, 'Domain Discovery Account', 'CORP\svc_discovery', 0, 1), (2, 'Database Admin', 'dbadmin', 0, 1),
  (3, 'Root Account', 'root', 0, 1), (4, 'Disabled Account', 'olduser', 0, 0), (5, 'Head Office Admin', 'HO\admin', 1, 1);
-- The web.config's user, jsmith, may not use Root Account.
INSERT INTO PrivilegedAccountPermissions VALUES (1, 'jsmith'), (2, 'jsmith'), (4, 'jsmith'), (5, 'jsmith'), (3, 'admin');
INSERT INTO DiscoveryJobs (DiscoveryJobID, JobType, JobName, JobDescription, ScriptID, SiteID, ReportAllActivities, HostTypes, OperatingSystems, IncHostName,
  AccountsToExclude, AdminGroupName, PasswordResetEnabled, PasswordListID, GenRandomPassword, ResetPassword, Title, Description, PrivilegedAccountID,
  CheckInSchedule, Interval, DiscoveryHour, DiscoveryMinute, DayOfWeek, DayOfMonth) VALUES
  (1, 'Windows Local Admin Accounts', 'Server Local Admins', 'Local administrators on servers', 1, 0, 1, 'Windows', 'Windows Server 2019:Windows Server 2022', 'srv*',
   'Guest', 'Administrators', 1, 1, 1, 1, 'Local Admin', 'Discovered local admin', 1, '02:30', 'D', 2, 5, 1, 1),
  (2, 'MySQL Database Accounts', 'MySQL Accounts', 'MySQL users at head office', 2, 1, 0, 'Linux', 'Ubuntu', '', '', '', 0, 6, 0, 0, 'MySQL', 'Discovered MySQL account', 5, '', 'W', 23, 45, 3, 1),
  (3, 'Cisco IOS Accounts', 'Branch Routers', 'Router accounts at the branch', 2, 2, 0, 'Router', 'Cisco IOS', '', '', '', 0, 0, 1, 0, 'Router', 'Discovered router account', 0, '', 'M', 1, 0, 1, 0);
