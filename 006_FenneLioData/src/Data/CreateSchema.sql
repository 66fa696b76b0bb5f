-- FenneLio database: base schema (version 4) and seed rows.
-- DatabaseContext.InitializeDatabase runs this script, then RunMigrations brings the file to the
-- newest version (the migrations add their own tables, columns and reference rows).
-- Every statement is idempotent, so running it on an existing file changes nothing there.
-- The seed rows are neutral starting values: one row for each list the programs fill from the
-- database that no migration fills (former materials come from Migration 26, category
-- FenneLio), and the magnets and steels the programs' code names (C1, Y35, Vanadium Permedur).
-- Replace them with your own parts and materials in the data manager.

CREATE TABLE IF NOT EXISTS SchemaVersion (
    Version     INTEGER PRIMARY KEY,
    AppliedDate TEXT,
    Description TEXT);

CREATE TABLE IF NOT EXISTS Suppliers (
    Id           INTEGER PRIMARY KEY AUTOINCREMENT,
    Name         TEXT NOT NULL,
    ShortName    TEXT,
    ContactName  TEXT,
    Email        TEXT,
    Phone        TEXT,
    Website      TEXT,
    Address      TEXT,
    Country      TEXT,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS SupplierTableMap (
    Id         INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId INTEGER NOT NULL,
    TableName  TEXT NOT NULL,
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id),
    UNIQUE(SupplierId, TableName));

CREATE TABLE IF NOT EXISTS Categories (
    Id               INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId       INTEGER NOT NULL DEFAULT 1,
    TableName        TEXT NOT NULL,
    CategoryName     TEXT NOT NULL,
    MaterialType     TEXT,
    IncludeInProgram INTEGER DEFAULT 1,
    IsDefault        INTEGER DEFAULT 0,
    Notes            TEXT,
    UNIQUE(SupplierId, TableName, CategoryName));

CREATE TABLE IF NOT EXISTS WireTypes (
    Id               INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId       INTEGER NOT NULL DEFAULT 1,
    CategoryName     TEXT NOT NULL,
    UnitSystem       TEXT NOT NULL DEFAULT 'Metric',
    SortOrder        INTEGER NOT NULL DEFAULT 0,
    SizeIndex        INTEGER NOT NULL DEFAULT 0,
    Diameter         REAL NOT NULL DEFAULT 0,
    Resistance       REAL NOT NULL DEFAULT 0,
    Weight           REAL NOT NULL DEFAULT 0,
    OuterDiameter    REAL,
    IncludeInProgram INTEGER DEFAULT 0,
    Notes            TEXT,
    IsActive         INTEGER DEFAULT 1,
    CreatedDate      TEXT DEFAULT (datetime('now')),
    ModifiedDate     TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS VCIDSizes (
    Id           INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId   INTEGER NOT NULL DEFAULT 1,
    CategoryName TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem   TEXT NOT NULL DEFAULT 'Metric',
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    SizeIndex    INTEGER NOT NULL DEFAULT 0,
    Diameter     REAL NOT NULL DEFAULT 0,
    Description  TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS FormerMaterials (
    Id           INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId   INTEGER NOT NULL DEFAULT 1,
    CategoryName TEXT NOT NULL,
    UnitSystem   TEXT NOT NULL DEFAULT 'Metric',
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    SizeIndex    INTEGER NOT NULL DEFAULT 0,
    PartNumber   TEXT NOT NULL,
    Thickness    REAL NOT NULL DEFAULT 0,
    Density      REAL NOT NULL DEFAULT 0,
    MaterialType TEXT,
    ThermalClass TEXT,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id),
    UNIQUE(SupplierId, CategoryName, SizeIndex, PartNumber));

CREATE TABLE IF NOT EXISTS CollarMaterials (
    Id           INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId   INTEGER NOT NULL DEFAULT 1,
    CategoryName TEXT NOT NULL,
    UnitSystem   TEXT NOT NULL DEFAULT 'Metric',
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    SizeIndex    INTEGER NOT NULL,
    PartNumber   TEXT NOT NULL,
    Thickness    REAL NOT NULL,
    Density      REAL NOT NULL,
    MaterialType TEXT,
    ThermalClass TEXT,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id),
    UNIQUE(SupplierId, CategoryName, SizeIndex));

CREATE TABLE IF NOT EXISTS MagnetMaterials (
    Id             INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId     INTEGER NOT NULL DEFAULT 1,
    CategoryName   TEXT NOT NULL,
    SortOrder      INTEGER NOT NULL DEFAULT 0,
    MaterialName   TEXT NOT NULL,
    MaterialFamily TEXT,
    MaxTemp        REAL,
    Br             REAL NOT NULL DEFAULT 0,
    BHmax          REAL NOT NULL DEFAULT 0,
    Hc             REAL,
    Density        REAL,
    Notes          TEXT,
    IsActive       INTEGER DEFAULT 1,
    CreatedDate    TEXT DEFAULT (datetime('now')),
    ModifiedDate   TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS MagnetBHMaterials (
    ID           INTEGER PRIMARY KEY AUTOINCREMENT,
    Name         TEXT NOT NULL UNIQUE,
    Category     TEXT,
    Hc_Am        REAL,
    MuRec        REAL,
    Br_Tesla     REAL,
    BHmax_kJm3   REAL,
    Conductivity REAL,
    CurieTemp_C  REAL,
    Source       TEXT,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS MagnetBHPoints (
    ID            INTEGER PRIMARY KEY AUTOINCREMENT,
    MagnetID      INTEGER NOT NULL,
    PointIndex    INTEGER NOT NULL,
    B_Tesla       REAL NOT NULL,
    H_Am          REAL NOT NULL,
    Temperature_C REAL,
    FOREIGN KEY (MagnetID) REFERENCES MagnetBHMaterials(ID) ON DELETE CASCADE);

CREATE TABLE IF NOT EXISTS SteelBHMaterials (
    ID           INTEGER PRIMARY KEY AUTOINCREMENT,
    Name         TEXT NOT NULL UNIQUE,
    Category     TEXT,
    InitialMu    REAL,
    Bsat         REAL,
    Conductivity REAL,
    Source       TEXT,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS SteelBHPoints (
    ID         INTEGER PRIMARY KEY AUTOINCREMENT,
    SteelID    INTEGER NOT NULL,
    PointIndex INTEGER NOT NULL,
    B_Tesla    REAL NOT NULL,
    H_Am       REAL NOT NULL,
    FOREIGN KEY (SteelID) REFERENCES SteelBHMaterials(ID) ON DELETE CASCADE);

CREATE TABLE IF NOT EXISTS FrontPlates (
    Id            INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId    INTEGER NOT NULL DEFAULT 1,
    CategoryName  TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem    TEXT NOT NULL DEFAULT 'Metric',
    SortOrder     INTEGER NOT NULL DEFAULT 0,
    PartNumber    TEXT NOT NULL,
    OuterDiameter REAL NOT NULL DEFAULT 0,
    Thickness     REAL NOT NULL DEFAULT 0,
    InnerDiameter REAL NOT NULL DEFAULT 0,
    Weight        REAL,
    Notes         TEXT,
    IsActive      INTEGER DEFAULT 1,
    CreatedDate   TEXT DEFAULT (datetime('now')),
    ModifiedDate  TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS BackPlates (
    Id            INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId    INTEGER NOT NULL DEFAULT 1,
    CategoryName  TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem    TEXT NOT NULL DEFAULT 'Metric',
    SortOrder     INTEGER NOT NULL DEFAULT 0,
    PartNumber    TEXT NOT NULL,
    OuterDiameter REAL NOT NULL DEFAULT 0,
    Thickness     REAL NOT NULL DEFAULT 0,
    PoleOD        REAL,
    VentHoleID    REAL,
    PoleHeight    REAL,
    BumpDepth     REAL,
    Weight        REAL,
    Notes         TEXT,
    IsActive      INTEGER DEFAULT 1,
    CreatedDate   TEXT DEFAULT (datetime('now')),
    ModifiedDate  TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS MagnetParts (
    Id            INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId    INTEGER NOT NULL DEFAULT 1,
    CategoryName  TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem    TEXT NOT NULL DEFAULT 'Metric',
    SortOrder     INTEGER NOT NULL DEFAULT 0,
    PartNumber    TEXT NOT NULL,
    OuterDiameter REAL NOT NULL DEFAULT 0,
    Thickness     REAL NOT NULL DEFAULT 0,
    InnerDiameter REAL NOT NULL DEFAULT 0,
    Weight        REAL,
    Notes         TEXT,
    IsActive      INTEGER DEFAULT 1,
    CreatedDate   TEXT DEFAULT (datetime('now')),
    ModifiedDate  TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS ConeSizes (
    Id           INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId   INTEGER NOT NULL DEFAULT 1,
    CategoryName TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem   TEXT NOT NULL DEFAULT 'Metric',
    SortOrder    INTEGER NOT NULL DEFAULT 0,
    SizeIndex    INTEGER NOT NULL DEFAULT 0,
    SizeName     TEXT NOT NULL,
    Sd           REAL NOT NULL DEFAULT 0,
    DiameterOD   REAL,
    DiameterID   REAL,
    Notes        TEXT,
    IsActive     INTEGER DEFAULT 1,
    CreatedDate  TEXT DEFAULT (datetime('now')),
    ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS Cones (
    Id            INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId    INTEGER NOT NULL DEFAULT 1,
    CategoryName  TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem    TEXT NOT NULL DEFAULT 'Metric',
    SortOrder     INTEGER NOT NULL DEFAULT 0,
    PartNumber    TEXT NOT NULL,
    OuterDiameter REAL,
    NeckDiameter  REAL,
    Height        REAL,
    Mass          REAL,
    ProfileRef    TEXT,
    MaterialType  TEXT,
    MaterialId    INTEGER,
    BindingId     INTEGER,
    ParamsJson    TEXT,
    Notes         TEXT,
    IsActive      INTEGER DEFAULT 1,
    CreatedDate   TEXT DEFAULT (datetime('now')),
    ModifiedDate  TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS Spiders (
    Id              INTEGER PRIMARY KEY AUTOINCREMENT,
    SupplierId      INTEGER NOT NULL DEFAULT 1,
    CategoryName    TEXT NOT NULL DEFAULT 'Standard',
    UnitSystem      TEXT NOT NULL DEFAULT 'Metric',
    SortOrder       INTEGER NOT NULL DEFAULT 0,
    PartNumber      TEXT NOT NULL,
    OuterDiameter   REAL,
    InnerDiameter   REAL,
    Height          REAL,
    RollCount       INTEGER,
    RollGeometryRef TEXT,
    Compliance      REAL,
    Mass            REAL,
    MaterialType    TEXT,
    MaterialId      INTEGER,
    BindingId       INTEGER,
    ParamsJson      TEXT,
    Notes           TEXT,
    IsActive        INTEGER DEFAULT 1,
    CreatedDate     TEXT DEFAULT (datetime('now')),
    ModifiedDate    TEXT DEFAULT (datetime('now')),
    FOREIGN KEY (SupplierId) REFERENCES Suppliers(Id));

CREATE TABLE IF NOT EXISTS CYokeFringeProfiles (
    Id        INTEGER PRIMARY KEY AUTOINCREMENT,
    GapWidth  REAL NOT NULL,
    GapHeight REAL NOT NULL,
    MagH      REAL NOT NULL,
    GridLo    REAL NOT NULL,
    GridHi    REAL NOT NULL,
    GridStep  REAL NOT NULL,
    NPoints   INTEGER NOT NULL,
    Shape     TEXT NOT NULL,
    CreatedAt TEXT DEFAULT (datetime('now')));

-- Materials and ApplicationBindings as Migration 11 creates them, here so that a cone material can
-- be seeded before Migration 23 renames DustCap bindings to Dome and copies Cone bindings to DustCap.
CREATE TABLE IF NOT EXISTS Materials ( Id INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT NOT NULL UNIQUE, LegacyIds TEXT, Category TEXT, Subtype TEXT, IsotropyClass TEXT, E_x REAL, E_y REAL, E_z REAL, G_xy REAL, G_yz REAL, G_xz REAL, Nu_xy REAL, Nu_yz REAL, Nu_xz REAL, Density REAL, Grammage REAL, LossFactor_Eta REAL, TensileStrength REAL, YieldStrength REAL, ThermalConductivity REAL, SpecificHeat REAL, CTE REAL, Tg REAL, TmaxOperating REAL, ElecConductivity REAL, EmRefTable TEXT, EmRefId INTEGER, TestMethodRef TEXT, Revision INTEGER DEFAULT 1, RevisionDate TEXT, Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')));

CREATE TABLE IF NOT EXISTS ApplicationBindings ( Id INTEGER PRIMARY KEY AUTOINCREMENT, MaterialId INTEGER NOT NULL, Application TEXT NOT NULL, OrientationFrame TEXT, ConstructionForm TEXT, StrainRegime TEXT, EffectiveE REAL, ActiveModelBlockId INTEGER, ActivePropertyFlags TEXT, BindingStatus TEXT NOT NULL DEFAULT 'usable', Notes TEXT, IsActive INTEGER DEFAULT 1, CreatedDate TEXT DEFAULT (datetime('now')), ModifiedDate TEXT DEFAULT (datetime('now')), FOREIGN KEY (MaterialId) REFERENCES Materials(Id) ON DELETE CASCADE, UNIQUE(MaterialId, Application, ConstructionForm, StrainRegime));

-- Seed rows -------------------------------------------------------------------------------

INSERT OR IGNORE INTO SchemaVersion (Version, AppliedDate, Description)
    VALUES (4, datetime('now'), 'Base schema (CreateSchema.sql)');

INSERT OR IGNORE INTO Suppliers (Id, Name, ShortName, Notes, IsActive, SortOrder)
    VALUES (1, 'Default', 'GEN', 'Default supplier', 1, 0);

INSERT OR IGNORE INTO SupplierTableMap (SupplierId, TableName) VALUES
    (1, 'WireTypes'), (1, 'VCIDSizes'), (1, 'FormerMaterials'), (1, 'CollarMaterials'),
    (1, 'FrontPlates'), (1, 'BackPlates'), (1, 'MagnetParts'), (1, 'Cones'), (1, 'Spiders');

INSERT OR IGNORE INTO Categories (SupplierId, TableName, CategoryName, MaterialType, IncludeInProgram, IsDefault) VALUES
    (1, 'WireTypes', 'Aluminium 1350', 'Aluminium', 1, 1),
    (1, 'WireTypes', 'Copper ETP', 'Copper', 1, 0),
    (1, 'VCIDSizes', 'Standard', NULL, 1, 1),
    (1, 'FormerMaterials', 'FenneLio', NULL, 1, 1),
    (1, 'CollarMaterials', 'FenneLio', NULL, 1, 1),
    (1, 'MagnetMaterials', 'Ferrite', NULL, 1, 1);

-- Aluminium 1350 wire 0.20 mm: R = 2.83e-8 / (pi * 0.1e-3^2) ohm/m, mass 2.70 g/cm3 * 0.0314 mm2.
-- Filed under the first conductor name (WireConductorMaterials by name), the Wire Type 003 starts with.
-- Round copper wire 0.20 mm under 'Copper ETP': R = 1.72e-8 / (pi * 0.1e-3^2) ohm/m, 8.96 g/cm3.
INSERT INTO WireTypes (SupplierId, CategoryName, SortOrder, SizeIndex, Diameter, Resistance, Weight, OuterDiameter, IncludeInProgram, Notes)
    SELECT * FROM (SELECT 1, 'Aluminium 1350', 1, 1, 0.20, 0.9008, 0.0848, 0.226, 1, 'Seed row'
    UNION ALL SELECT 1, 'Copper ETP', 1, 1, 0.20, 0.5475, 0.2815, 0.226, 1, 'Seed row')
    WHERE NOT EXISTS (SELECT 1 FROM WireTypes);

INSERT INTO VCIDSizes (SupplierId, CategoryName, SortOrder, SizeIndex, Diameter, Description)
    SELECT 1, 'Standard', 1, 1, 25.4, 'Seed row'
    WHERE NOT EXISTS (SELECT 1 FROM VCIDSizes);

INSERT INTO CollarMaterials (SupplierId, CategoryName, SortOrder, SizeIndex, PartNumber, Thickness, Density, MaterialType, Notes)
    SELECT 1, 'FenneLio', 1, 1, 'Paper 0.10', 0.10, 70.0, 'Paper', 'Seed row'
    WHERE NOT EXISTS (SELECT 1 FROM CollarMaterials);

INSERT INTO MagnetMaterials (CategoryName, SortOrder, MaterialName, MaterialFamily, MaxTemp, Br, BHmax, Notes)
    SELECT * FROM (SELECT 'Ferrite', 1, 'C8', 'Ferrite', 250, 0.39, 0, 'Seed row'
        UNION ALL SELECT 'Ferrite', 2, 'C1', 'Ferrite', 250, 0.23, 0, 'Seed row'
        UNION ALL SELECT 'Ferrite', 3, 'Y35', 'Ferrite', 250, 0.405, 0, 'Seed row')
    WHERE NOT EXISTS (SELECT 1 FROM MagnetMaterials);

INSERT OR IGNORE INTO MagnetBHMaterials (Name, Category, Hc_Am, MuRec, Br_Tesla, BHmax_kJm3, Conductivity, CurieTemp_C, Source, Notes) VALUES
    ('C8', 'Ferrite', 239000, 1.05, 0.39, 28, 0, 450, 'Seed row', 'Linear second quadrant'),
    ('C1', 'Ferrite', 148000, 1.2, 0.23, 8.4, 0, 450, 'Seed row', 'Seed row: typical isotropic ferrite (Ceramic 1) values; linear second quadrant'),
    ('Y35', 'Ferrite', 185000, 1.05, 0.405, 31, 0, 450, 'Seed row', 'Seed row: typical anisotropic ferrite (Y35) values; linear second quadrant'),
    ('NdFeB N35', 'NdFeB', 868000, 1.05, 1.19, 271, 0.694, 310, 'Seed row', 'Linear second quadrant');

INSERT OR IGNORE INTO SteelBHMaterials (Name, Category, InitialMu, Bsat, Conductivity, Source, Notes) VALUES
    ('1006 Steel', 'Low carbon steel', 1000, 2.0, 5.8, 'Seed row', 'Typical low-carbon steel curve; replace with measured data'),
    ('Vanadium Permedur', 'Cobalt iron', 2000, 2.3, 2.5, 'Seed row', 'Seed row: typical Co-Fe-V (2V Permendur) curve; replace with measured data');

INSERT INTO SteelBHPoints (SteelID, PointIndex, B_Tesla, H_Am)
    SELECT s.ID, p.i, p.b, p.h FROM SteelBHMaterials s,
        (SELECT 0 AS i, 0.0 AS b, 0.0 AS h UNION ALL SELECT 1, 0.5, 180 UNION ALL SELECT 2, 1.0, 400
         UNION ALL SELECT 3, 1.2, 650 UNION ALL SELECT 4, 1.4, 1600 UNION ALL SELECT 5, 1.5, 3200
         UNION ALL SELECT 6, 1.6, 6400 UNION ALL SELECT 7, 1.7, 12000 UNION ALL SELECT 8, 1.8, 20000
         UNION ALL SELECT 9, 1.9, 36000 UNION ALL SELECT 10, 2.0, 64000 UNION ALL SELECT 11, 2.1, 112000) p
    WHERE s.Name = '1006 Steel' AND NOT EXISTS (SELECT 1 FROM SteelBHPoints);

INSERT INTO SteelBHPoints (SteelID, PointIndex, B_Tesla, H_Am)
    SELECT s.ID, p.i, p.b, p.h FROM SteelBHMaterials s,
        (SELECT 0 AS i, 0.0 AS b, 0.0 AS h UNION ALL SELECT 1, 0.5, 50 UNION ALL SELECT 2, 1.0, 110
         UNION ALL SELECT 3, 1.5, 200 UNION ALL SELECT 4, 1.8, 400 UNION ALL SELECT 5, 2.0, 900
         UNION ALL SELECT 6, 2.1, 1800 UNION ALL SELECT 7, 2.2, 4000 UNION ALL SELECT 8, 2.25, 8000
         UNION ALL SELECT 9, 2.3, 16000 UNION ALL SELECT 10, 2.35, 40000 UNION ALL SELECT 11, 2.4, 80000) p
    WHERE s.Name = 'Vanadium Permedur' AND NOT EXISTS (SELECT 1 FROM SteelBHPoints WHERE SteelID = s.ID);

INSERT INTO FrontPlates (SupplierId, CategoryName, SortOrder, PartNumber, OuterDiameter, Thickness, InnerDiameter, Notes)
    SELECT 1, 'Standard', 1, 'FP-100-8', 100, 8, 40, 'Seed row'
    WHERE NOT EXISTS (SELECT 1 FROM FrontPlates);

INSERT INTO BackPlates (SupplierId, CategoryName, SortOrder, PartNumber, OuterDiameter, Thickness, PoleOD, PoleHeight, Notes)
    SELECT 1, 'Standard', 1, 'BP-100-8', 100, 8, 38, 28, 'Seed row'
    WHERE NOT EXISTS (SELECT 1 FROM BackPlates);

INSERT INTO MagnetParts (SupplierId, CategoryName, SortOrder, PartNumber, OuterDiameter, Thickness, InnerDiameter, Notes)
    SELECT 1, 'Standard', 1, 'MG-100-50-20', 100, 20, 50, 'Seed row'
    WHERE NOT EXISTS (SELECT 1 FROM MagnetParts);

INSERT OR IGNORE INTO Materials (Name, Category, IsotropyClass, Density, Notes, IsActive)
    VALUES ('Paper Pulp', 'Paper', 'Isotropic', 550, 'Seed row', 1);

-- Bound to Cone and DustCap, so the first run of Migrations 23 and 24 ends where later runs stay:
-- DustCap renamed to Dome (split off as 'Paper Pulp (Dome)'), Cone copied to DustCap.
INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus)
    SELECT Id, a.App, '', '', 'usable' FROM Materials, (SELECT 'Cone' AS App UNION ALL SELECT 'DustCap') a WHERE Name = 'Paper Pulp';
