-- The ZoneDial database, as SQLite in place of Jet: the tables and columns that the scheduler reads
-- and writes. Dates and times are DATETIME text yyyy-MM-dd HH:mm:ss; a time alone lies on
-- 1899-12-30, as Jet stores it.
-- The columns that the code converts without a null test default to 0, as a Number field does in
-- Jet, or to ''.
CREATE TABLE tbl_Debug (fDetail INTEGER, fMilestones INTEGER, fDatabase INTEGER, fOPC INTEGER, fOther INTEGER);

CREATE TABLE tbl_Status (fPK TEXT PRIMARY KEY, fSchedulerLastTime DATETIME, fSchedulerLastDate DATETIME);
INSERT INTO tbl_Status (fPK) VALUES ('18000000000000000000');

CREATE TABLE tbl_Zone (fPK TEXT PRIMARY KEY, fName TEXT DEFAULT '', fZoneNumber INTEGER DEFAULT 0,
  fBACnet INTEGER DEFAULT 0, fBACnetDeviceCode INTEGER DEFAULT 0, fDeviceAddress INTEGER DEFAULT 0,
  fInstanceNumber INTEGER DEFAULT 0, fObjectCode TEXT DEFAULT '', fPriority INTEGER DEFAULT 0,
  fOPCTagName TEXT DEFAULT '', fAttribute TEXT DEFAULT '');

CREATE TABLE tbl_Executed_Overrides (fPK TEXT PRIMARY KEY, rZone TEXT, rRequestingUser TEXT,
  rCurtailedRequest TEXT, fType INTEGER DEFAULT 0, fStartDate DATETIME, fStartTime DATETIME, fEndDate DATETIME,
  fEndTime DATETIME, [eventend] DATETIME, fTimeDuration INTEGER, fDurationMinutes INTEGER,
  fCallConfirmedTime DATETIME, fCallConfirmedDate DATETIME, fCancelled INTEGER,
  fExecuted INTEGER NOT NULL DEFAULT 0, fExecuteTryCount INTEGER, fSchedulerExecuteTime DATETIME,
  fSchedulerExecuteDate DATETIME, fDeactivatedTime DATETIME, fDeactivateTryCount INTEGER);

CREATE TABLE tbl_ZoneBACnetPoints (fRootInstance INTEGER, fInstanceNumber INTEGER, fBACnetDeviceCode INTEGER);

CREATE TABLE tbl_USER (fPK TEXT PRIMARY KEY, fFirstName TEXT, fLastName TEXT, fEmail TEXT);

CREATE TABLE tbl_Notifications (fPK TEXT PRIMARY KEY, fEmail TEXT, fUser TEXT, fStartTime DATETIME,
  fEndTime DATETIME, fZone TEXT, fAction TEXT, fType INTEGER, fZoneNumber INTEGER, fSent INTEGER);
