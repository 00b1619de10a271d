-- Applied at every session. Users and groups are identities and share one name space.
CREATE TABLE IF NOT EXISTS SystemSetting (Name TEXT PRIMARY KEY, Value TEXT);
CREATE TABLE IF NOT EXISTS Identity (ID INTEGER PRIMARY KEY, Name TEXT NOT NULL UNIQUE COLLATE NOCASE,
	IsGroup INTEGER NOT NULL DEFAULT 0, DisplayName TEXT, Email TEXT COLLATE NOCASE, PasswordHash TEXT, LicenseType TEXT,
	IsDisabled INTEGER, IsApproved INTEGER, IsVerified INTEGER, IsLocked INTEGER, IsPasswordChangeRequired INTEGER);
CREATE TABLE IF NOT EXISTS GroupMember (GroupID INTEGER NOT NULL REFERENCES Identity (ID),
	MemberID INTEGER NOT NULL REFERENCES Identity (ID), PRIMARY KEY (GroupID, MemberID));
INSERT OR IGNORE INTO Identity (Name, IsGroup) VALUES ('Administrators', 1), ('System Administrators', 1);
