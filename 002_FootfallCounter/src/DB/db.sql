-- The local database shipped as DB\db.s3db (schema version 0; DatabaseMigrator adds EntryDT).
CREATE TABLE Entries (
    EntryID INTEGER PRIMARY KEY AUTOINCREMENT,
    EntryTime DATETIME NOT NULL,
    ImageURL NVARCHAR,
    EntryDate DATETIME,
    isDBSynced INTEGER
);

CREATE TABLE Settings_Camera (
    CameraID INTEGER PRIMARY KEY AUTOINCREMENT,
    CameraName NVARCHAR,
    CameraURL NVARCHAR,
    Separation INTEGER NOT NULL DEFAULT 25,
    Orientation NVARCHAR,
    isInverse BIT,
    CenterPixel INTEGER,
    isLocal BIT,
    isDeleted BIT
);
