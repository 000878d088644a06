-- Schema of the web site's business layer (SQLite), created on first use with the status code rows the lists need.
-- Status codes and the names the lists show for them; 2 = in use.

CREATE TABLE MMS_MOLD (
    MoldCode     TEXT PRIMARY KEY,
    ModelNo      TEXT NOT NULL,
    MoldVer      TEXT NOT NULL,
    MoldCategory TEXT NOT NULL,   -- HD, DW, CA, or the lens number 1..n of a lens mould
    ProductName  TEXT,
    MoldCavs     TEXT,
    LensNum      TEXT,
    Opening      TEXT,
    StatusCode   TEXT,
    Factory      TEXT NOT NULL,
    Comment      TEXT,
    Creator      TEXT,
    CreateDate   DATETIME,
    Modifier     TEXT,
    ModifyDate   DATETIME,
    UNIQUE (ModelNo, MoldVer, MoldCategory, Factory)
);

CREATE TABLE MMS_MOLDSTATUS (
    CODE     TEXT PRIMARY KEY,
    CODENAME TEXT NOT NULL
);

CREATE TABLE MMS_COMP (
    SeqCode      TEXT PRIMARY KEY,
    CompName     TEXT NOT NULL,
    ModelNo      TEXT,
    MoldVer      TEXT,
    MoldCategory TEXT,
    ProductName  TEXT,
    CavNo        TEXT,
    MoldSide     TEXT,
    LaserCode    TEXT,
    MoldDrawVer  TEXT,
    WorkingDate  DATETIME,
    Worker       TEXT,
    EquipCode    TEXT,
    StatusCode   TEXT,
    Factory      TEXT,
    Comment      TEXT,
    Creator      TEXT,
    CreateDate   DATETIME,
    Modifier     TEXT,
    ModifyDate   DATETIME
);

CREATE TABLE MMS_COMPSTATUS (
    CODE     TEXT PRIMARY KEY,
    CODENAME TEXT NOT NULL
);

CREATE TABLE MMS_SEQUENCE (
    NAME     TEXT PRIMARY KEY,
    CURVALUE INTEGER NOT NULL
);

CREATE TABLE MMS_EQUIP (
    PropertyID   TEXT PRIMARY KEY,
    EqpName      TEXT,
    Manufacturer TEXT,
    Model        TEXT
);

CREATE TABLE MMS_KNIFT (
    KniftCode TEXT PRIMARY KEY
);

INSERT INTO MMS_MOLDSTATUS (CODE, CODENAME) VALUES ('0', '新建'), ('1', '在库'), ('2', '使用中'), ('3', '维修中'), ('4', '报废');
INSERT INTO MMS_COMPSTATUS (CODE, CODENAME) VALUES ('0', '新建'), ('1', '在库'), ('2', '使用中'), ('3', '维修中'), ('4', '报废');
