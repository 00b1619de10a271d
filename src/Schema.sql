-- PDSEC's database, applied at every session: settings, identities (users and groups share one
-- name space) and group members.
CREATE TABLE IF NOT EXISTS SystemSetting (Name TEXT PRIMARY KEY, Value TEXT);

CREATE TABLE IF NOT EXISTS Identity (
	ID INTEGER PRIMARY KEY,
	Name TEXT NOT NULL UNIQUE COLLATE NOCASE,
	IsGroup INTEGER NOT NULL DEFAULT 0,
	DisplayName TEXT,
	Email TEXT COLLATE NOCASE,
	PasswordHash TEXT,
	LicenseType TEXT,
	IsDisabled INTEGER NOT NULL DEFAULT 0,
	IsApproved INTEGER NOT NULL DEFAULT 0,
	IsVerified INTEGER NOT NULL DEFAULT 0,
	IsLocked INTEGER NOT NULL DEFAULT 0,
	IsPasswordChangeRequired INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS GroupMember (
	GroupID INTEGER NOT NULL REFERENCES Identity (ID),
	MemberID INTEGER NOT NULL REFERENCES Identity (ID),
	PRIMARY KEY (GroupID, MemberID)
);

INSERT OR IGNORE INTO Identity (Name, IsGroup) VALUES ('Administrators', 1), ('System Administrators', 1);
