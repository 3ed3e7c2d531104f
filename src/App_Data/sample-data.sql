INSERT INTO SystemSettings VALUES (0, 0, '#3392BC');
INSERT INTO UserAccounts VALUES ('secadmin', 'Sam Security'), ('jsmith', 'John Smith');
INSERT INTO SecurityAdminRoles VALUES ('secadmin', 'PS Privileged Account Credentials');
INSERT INTO SecurityGroups VALUES (1, 'Infrastructure Team');
INSERT INTO SecurityGroupMembers VALUES (1, 'secadmin');
INSERT INTO Sites VALUES (1, 'Brisbane'), (2, 'London'), (3, 'New York');
INSERT INTO AccountTypes VALUES (1, 'Active Directory', 'activedirectory.png'), (2, 'Linux', 'linux.png'), (3, 'SQL Server', 'sqlserver.png'), (4, 'Windows', 'windows.png');
INSERT INTO Passwords VALUES (1, 'Corp Domain Admin password', NULL);
INSERT INTO PrivilegedAccounts VALUES
  (1, 'Corp Domain Admin', 'CORP\svc-admin', 1, 0, 1),
  (2, 'London Linux Root', 'root', 2, 2, 0),
  (3, 'Brisbane SQL SA', 'sa', 3, 1, 0),
  (4, 'New York Windows Admin', '', 4, 3, 0),
  (5, 'New York Local Admin', 'Administrator', 4, 3, 0),
  (6, 'Brisbane Linux Service', 'svc-linux', 2, 1, 0);
INSERT INTO PrivilegedAccountPermissions VALUES (1, 'secadmin', NULL), (2, NULL, 1), (3, 'secadmin', NULL), (4, 'secadmin', NULL), (5, 'jsmith', NULL);
INSERT INTO ADDomains VALUES (1, 'corp.example.com', 1);
