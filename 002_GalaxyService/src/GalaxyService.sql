-- The service's database for sqlite3: sqlite3 GalaxyService.db < GalaxyService.sql
CREATE TABLE Network (ID INTEGER PRIMARY KEY, Phone TEXT, PcTheNetIsOn TEXT, PcPortTheNetIsOn INTEGER);
CREATE TABLE PC (ID INTEGER PRIMARY KEY, AlarmPanel INTEGER DEFAULT 0);
CREATE TABLE SOC (ID INTEGER PRIMARY KEY, Managedby INTEGER);
CREATE TABLE Controller (ID INTEGER PRIMARY KEY, Name TEXT, SOC INTEGER, ID_NET INTEGER, [type] INTEGER, ActiveExternal INTEGER DEFAULT 0);
CREATE TABLE Input (ID INTEGER PRIMARY KEY, Name TEXT, Num INTEGER, Controller INTEGER, Soc INTEGER, CameraID INTEGER DEFAULT 0, Actual_mode INTEGER DEFAULT 0);
CREATE TABLE WP (ID INTEGER PRIMARY KEY, Soc INTEGER, NoChange INTEGER DEFAULT 0);
CREATE TABLE Alarm (ID INTEGER PRIMARY KEY, Input INTEGER, WP INTEGER);
CREATE TABLE ObjSync (ID INTEGER PRIMARY KEY, ctlID INTEGER, Dirty INTEGER DEFAULT 1, mainObjNum INTEGER, ObjType INTEGER, cmdType INTEGER, secObjNum INTEGER, secObjID INTEGER, lastRes INTEGER, lastUpdateDate TEXT);
CREATE TABLE ExternalGroupStatus (ID INTEGER PRIMARY KEY, creationDate TEXT, updateDate TEXT, ControllerID INTEGER, GroupID INTEGER, Type INTEGER, Name TEXT, Descr TEXT, ArmStatus INTEGER, AlarmStatus INTEGER, Dirty INTEGER DEFAULT 0);
CREATE TABLE LOG_TEMP (ID INTEGER PRIMARY KEY, [Date] TEXT, Trn_Type INTEGER, From_Name TEXT, Desc1 TEXT, Desc2 TEXT, Desc3 TEXT, Reader INTEGER, Input INTEGER, Controller INTEGER, Cardholder INTEGER, [User] INTEGER, SOC INTEGER, CH_Trans INTEGER, Acknowledged INTEGER, Confirmed INTEGER, Soc2 INTEGER, CameraID INTEGER);

-- One panel: its network at 127.0.0.1, a Galaxy controller (type 28) on it, and its site managed
-- by a PC with the alarm-panel module.
INSERT INTO Network (ID, Phone) VALUES (1, '127.0.0.1');
INSERT INTO PC (ID, AlarmPanel) VALUES (1, 1);
INSERT INTO SOC (ID, Managedby) VALUES (1, 1);
INSERT INTO Controller (ID, Name, SOC, ID_NET, [type], ActiveExternal) VALUES (1, 'Galaxy', 1, 1, 28, 1);
