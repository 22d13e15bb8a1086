-- iServ database schema for SQLite (stands in for the Jet .mdb file).
-- Make a database with: sqlite3 iServ.mdb < src/iServ.sql
-- Column order matters: the grids are read by column index.

CREATE TABLE HardwareCallsigns (
    HardwareAddress TEXT PRIMARY KEY,
    Callsign TEXT
);

CREATE TABLE VehicleDetails (
    VehicleNumber INTEGER PRIMARY KEY,
    Description TEXT,
    VehicleCallsign TEXT,
    Registration TEXT,
    Driver INTEGER
);

CREATE TABLE DriverDetails (
    DriverID INTEGER PRIMARY KEY,
    DriverName TEXT,
    PhoneLevel INTEGER,
    PIN TEXT,
    DisplayName TEXT
);

CREATE TABLE Jobs (
    JobID TEXT PRIMARY KEY,
    Vehicle INTEGER,
    Driver INTEGER,
    Status INTEGER,
    IsOpen BOOLEAN
);

CREATE TABLE Messages (
    MessageID INTEGER PRIMARY KEY,
    Vehicle INTEGER,
    Driver INTEGER,
    Lat DOUBLE,
    Lon DOUBLE,
    posDateTime DATETIME,
    Speed INTEGER,
    Heading INTEGER,
    Altitude INTEGER,
    MessageType INTEGER,
    MessageSource TEXT,
    MessageDest TEXT,
    MessageText TEXT,
    MessageSequence TEXT,
    JobID TEXT,
    AckTime TEXT
);

CREATE TABLE LatestPositions (
    Vehicle INTEGER PRIMARY KEY,
    Driver INTEGER,
    Lat DOUBLE,
    Lon DOUBLE,
    Speed INTEGER,
    Heading INTEGER,
    Altitude INTEGER,
    PosDateTime DATETIME
);
