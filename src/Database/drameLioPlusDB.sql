-- The controller's database: its tables, its saved queries and the seed rows. The build turns this
-- file into Database/drameLioPlusDB.accdb beside the program (sqlite3); the OLE DB stand-in runs
-- "EXECUTE name" with the SQL saved under that name here, binding ?1, ?2, ... by position.
-- BIT columns read back as Boolean and DATETIME columns as Date.

CREATE TABLE SystemInfo (
    ID INTEGER PRIMARY KEY,
    Bell_Device_Type INTEGER,
    Alarm_Device_Type INTEGER,
    Relay_Port TEXT,
    Verifying_User BIT,
    Set_Mobile_Alarm BIT,
    Default_Term_Year INTEGER,
    Default_Term INTEGER
);

CREATE TABLE UserAccount (
    ID INTEGER PRIMARY KEY,
    User_Name TEXT NOT NULL UNIQUE COLLATE NOCASE,
    Pass_word TEXT,
    User_Type INTEGER
);

CREATE TABLE SpecificDayOdd (
    Day_No INTEGER PRIMARY KEY,
    Bell_Date DATETIME,
    Bell_Pointer INTEGER,
    Bell_Settings TEXT,
    Settings_Adopted BIT NOT NULL DEFAULT 0,
    Update_Date DATETIME
);

CREATE TABLE SpecificDayEven (
    Day_No INTEGER PRIMARY KEY,
    Bell_Date DATETIME,
    Bell_Pointer INTEGER,
    Bell_Settings TEXT,
    Settings_Adopted BIT NOT NULL DEFAULT 0,
    Update_Date DATETIME
);

CREATE TABLE Alarm (
    ID INTEGER PRIMARY KEY,
    Alarm_Name TEXT NOT NULL,
    Alarm_Pattern TEXT,
    IsBell_Alarm BIT NOT NULL,
    Settings_Adopted BIT NOT NULL DEFAULT 0,
    Update_Date DATETIME
);

CREATE TABLE AlarmDrills (
    ID INTEGER PRIMARY KEY,
    Drill_Date DATETIME NOT NULL,
    IsBell_Alarm BIT NOT NULL,
    Drill_Settings TEXT,
    Settings_Adopted BIT NOT NULL DEFAULT 0,
    Update_Date DATETIME
);

CREATE TABLE SavedQueries (
    Query_Name TEXT PRIMARY KEY,
    Query_SQL TEXT NOT NULL
);

INSERT INTO SavedQueries (Query_Name, Query_SQL) VALUES
    ('spGetSystemInfo', 'SELECT * FROM SystemInfo WHERE ID = ?1'),
    ('spGetUserByName', 'SELECT * FROM UserAccount WHERE User_Name = ?1'),
    ('spGetRowInSpecificDayOdd', 'SELECT * FROM SpecificDayOdd WHERE Day_No = ?1 AND CAST(strftime(''%Y'', Bell_Date) AS INTEGER) = ?2'),
    ('spGetRowInSpecificDayEven', 'SELECT * FROM SpecificDayEven WHERE Day_No = ?1 AND CAST(strftime(''%Y'', Bell_Date) AS INTEGER) = ?2'),
    ('spUpdateSettingsAdoptedInSpecificDayOdd', 'UPDATE SpecificDayOdd SET Settings_Adopted = ?2, Update_Date = ?3 WHERE Day_No = ?1'),
    ('spUpdateSettingsAdoptedInSpecificDayEven', 'UPDATE SpecificDayEven SET Settings_Adopted = ?2, Update_Date = ?3 WHERE Day_No = ?1'),
    ('spGetAllAlarms', 'SELECT * FROM Alarm ORDER BY ID'),
    ('spUpdateAlarmAdoptedByType', 'UPDATE Alarm SET Settings_Adopted = ?2, Update_Date = ?3 WHERE IsBell_Alarm = ?1'),
    ('spGetAlarmDrillByDateAndType', 'SELECT * FROM AlarmDrills WHERE date(Drill_Date) = date(?1) AND IsBell_Alarm = ?2 ORDER BY ID'),
    ('spUpdateAlarmDrillAdopted', 'UPDATE AlarmDrills SET Settings_Adopted = ?2, Update_Date = ?3 WHERE ID = ?1');

-- Bell device 1 (Electric Bell) on the relay stand-in's port, alarm device 1; no login at start and
-- no mobile alarm server.
INSERT INTO SystemInfo VALUES (1, 1, 1, '/dev/ttyUSB9', 0, 0, 2026, 1);

INSERT INTO UserAccount (User_Name, Pass_word, User_Type) VALUES
    ('administrator', 'admin', 3),
    ('teacher', 'teacher', 1);

-- Bell alarms: "ring+pause|ring+pause|#loops" (seconds). Audio alarms: "file|#loops".
INSERT INTO Alarm (Alarm_Name, Alarm_Pattern, IsBell_Alarm) VALUES
    ('Fire', '3+1|3+1|#5', 1),
    ('Lockdown', '1+1|1+1|1+3|#5', 1),
    ('All Clear', '5+1|#1', 1),
    ('Evacuation', '2+2|#3', 1),
    ('Fire', 'Fire-Alarm.wav|#3', 0),
    ('Lockdown', 'Lockdown-Alarm.wav|#3', 0),
    ('All Clear', 'All-Clear.wav|#1', 0),
    ('Evacuation', 'Evacuation.wav|#2', 0);
