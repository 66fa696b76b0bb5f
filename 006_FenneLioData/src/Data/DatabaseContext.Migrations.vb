Option Strict On
Imports Microsoft.Data.Sqlite

Namespace Data
    Partial Public Class DatabaseContext
        Implements IDisposable

#Region "Migrations"

        ''' <summary>
        ''' Runs pending V5 schema migrations that add new columns to existing tables.
        ''' Safe to call multiple times — each column addition is skipped
        ''' if the column already exists (re-run safety).
        ''' Must be called after the V5 schema file has been applied.
        ''' </summary>
        Public Sub RunMigrations()
            ' All steps sit inside this one Try, so the first statement that throws ends the whole
            ' run: no later column, table, seed row or numbered migration runs in that call. The
            ' exception is not rethrown, so the caller sees a normal return. A later call picks up
            ' where the failure happened, because the steps that already ran are skipped by their
            ' existence checks or by IF NOT EXISTS and OR IGNORE.
            Try
                ' One connection serves every step below, including each RunMigration11 to
                ' RunMigration31 call. The Using block disposes it on both the normal path and the
                ' exception path, before the Catch runs.
                Using conn = GetConnection()

                    ' ── Magnet Wire: Ur Override ──────────────────────────────────
                    If Not ColumnExists(conn, "MagnetMaterials", "Ur_Override") Then
                        ' The ALTER runs only when ColumnExists reports the column missing, so a
                        ' second run makes no schema change here. If MagnetMaterials itself is
                        ' absent and the ALTER runs, SQLite rejects the statement and control
                        ' jumps straight to the Catch.
                        Using cmd = conn.CreateCommand()
                            ' The column is added with no DEFAULT, so every existing
                            ' MagnetMaterials row reads NULL for Ur_Override until a value is
                            ' written. Readers must treat NULL as "no override set".
                            cmd.CommandText = "ALTER TABLE MagnetMaterials ADD COLUMN Ur_Override REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' MagnetBHMaterials: MaxOperatingTemp (may not exist in older DBs)
                    If Not ColumnExists(conn, "MagnetBHMaterials", "MaxOperatingTemp_C") Then
                        Using cmd = conn.CreateCommand()
                            ' DEFAULT 0 makes existing rows read 0, not NULL, for this column. The
                            ' matching column added to SteelBHMaterials and FormerMaterials
                            ' further down has no default, so those tables read NULL for old rows
                            ' instead.
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN MaxOperatingTemp_C REAL DEFAULT 0"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' ── GUI Filter columns (ShowInGui) ───────────────────────────────
                    ' Filtering of what the GUI shows is done at the database layer
                    ' via these columns.

                    ' MagnetBHMaterials: ShowInGui — default TRUE (all magnet wires shown by default)
                    If Not ColumnExists(conn, "MagnetBHMaterials", "ShowInGui") Then
                        ' SQLite allows ADD COLUMN with NOT NULL only when a non-null DEFAULT is
                        ' also given. That DEFAULT also fills every existing row, so all magnet
                        ' rows get ShowInGui = 1 and the upgrade hides nothing that was visible
                        ' before.
                        Using cmd = conn.CreateCommand()
                            ' Removing the DEFAULT while keeping NOT NULL would make SQLite reject
                            ' this ALTER, and the whole run would end in the Catch.
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' SteelBHMaterials: ShowInGui — default TRUE
                    If Not ColumnExists(conn, "SteelBHMaterials", "ShowInGui") Then
                        ' Same rule as the magnet table: the NOT NULL column needs its DEFAULT 1.
                        ' Every existing steel row starts out flagged as shown.
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN ShowInGui INTEGER NOT NULL DEFAULT 1"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' ── Group/SortOrder column (new) ─────────────────────────────────
                    ' Provides row grouping (lower = higher up) within the same name.

                    If Not ColumnExists(conn, "MagnetBHMaterials", "SortOrder") Then
                        ' Every existing row receives 999, so all old rows tie on SortOrder. Any
                        ' row later given a smaller value sorts ahead of them. For example, rows
                        ' set to 10 and 20 list in that order, followed by the untouched rows at
                        ' 999.
                        Using cmd = conn.CreateCommand()
                            ' NOT NULL again depends on the DEFAULT here. Without it, SQLite
                            ' refuses to add the column to a table that already has rows.
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN SortOrder INTEGER NOT NULL DEFAULT 999"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' ── Thermal metadata columns on BH material tables ──────────────
                    ' Add missing thermal/physical columns to MagnetBHMaterials if absent
                    If Not ColumnExists(conn, "MagnetBHMaterials", "ThermalConductivity_WmK") Then
                        ' The four columns are each checked on their own, so a table that already
                        ' has some of them gets only the missing ones. For example, if only
                        ' Density_kgm3 is present, three ALTERs run and the Density step is
                        ' skipped.
                        Using cmd = conn.CreateCommand()
                            ' Added with no DEFAULT, so existing magnet rows read NULL here until
                            ' populated.
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN ThermalConductivity_WmK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Each check runs after the ALTER before it has executed. A failure at this
                    ' point leaves ThermalConductivity_WmK in place, and a rerun skips straight to
                    ' this column.
                    If Not ColumnExists(conn, "MagnetBHMaterials", "SpecificHeat_JkgK") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN SpecificHeat_JkgK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Like the other thermal columns, this is nullable with no default. Old rows
                    ' hold NULL, not 0.
                    If Not ColumnExists(conn, "MagnetBHMaterials", "Density_kgm3") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN Density_kgm3 REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' This is the last of the magnet-table thermal columns. The steel block below
                    ' repeats the same four names and adds MaxOperatingTemp_C, which the magnet
                    ' table received earlier with DEFAULT 0.
                    If Not ColumnExists(conn, "MagnetBHMaterials", "ThermalExpansion_ppm") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE MagnetBHMaterials ADD COLUMN ThermalExpansion_ppm REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Same set of columns for SteelBHMaterials
                    If Not ColumnExists(conn, "SteelBHMaterials", "ThermalConductivity_WmK") Then
                        ' These steps use the same column names and types as the MagnetBHMaterials
                        ' block. Code that reads the thermal columns from either table therefore
                        ' sees identical names, and NULL for rows not yet filled in.
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN ThermalConductivity_WmK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' This check is independent of the one before it. A steel table that already
                    ' carries some thermal columns only gains the missing ones.
                    If Not ColumnExists(conn, "SteelBHMaterials", "SpecificHeat_JkgK") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN SpecificHeat_JkgK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The column is nullable with no default, so existing steel rows read NULL.
                    If Not ColumnExists(conn, "SteelBHMaterials", "Density_kgm3") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN Density_kgm3 REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The step follows the same pattern. A failure here leaves the three steel
                    ' columns above already added, and the next run resumes from this check.
                    If Not ColumnExists(conn, "SteelBHMaterials", "ThermalExpansion_ppm") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN ThermalExpansion_ppm REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Unlike the MagnetBHMaterials version, this MaxOperatingTemp_C has no
                    ' DEFAULT. Existing steel rows read NULL, where magnet rows read 0, so code
                    ' comparing the two tables must handle both values.
                    If Not ColumnExists(conn, "SteelBHMaterials", "MaxOperatingTemp_C") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE SteelBHMaterials ADD COLUMN MaxOperatingTemp_C REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' ── Thermal metadata columns on FormerMaterials ───────────────
                    '
                    ' These are added as nullable REAL columns so former materials
                    ' can be populated with thermal properties.
                    '
                    ' All new columns are nullable so existing rows are unaffected.
                    If Not ColumnExists(conn, "FormerMaterials", "ThermalConductivity_WmK") Then
                        ' FormerMaterials gets the same four thermal columns as the BH tables,
                        ' plus MaxOperatingTemp_C. That makes five independent checks, and each
                        ' adds one nullable REAL column.
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN ThermalConductivity_WmK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The column is added only when absent. Old former rows read NULL for it.
                    If Not ColumnExists(conn, "FormerMaterials", "SpecificHeat_JkgK") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN SpecificHeat_JkgK REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' This follows the same pattern as the steel and magnet Density_kgm3 steps, so
                    ' all three tables share this column name.
                    If Not ColumnExists(conn, "FormerMaterials", "Density_kgm3") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN Density_kgm3 REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The column is nullable with no default, so existing rows read NULL until
                    ' populated.
                    If Not ColumnExists(conn, "FormerMaterials", "ThermalExpansion_ppm") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN ThermalExpansion_ppm REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' This is the last per-column step. Like the steel table and unlike the magnet
                    ' table, MaxOperatingTemp_C here has no default.
                    If Not ColumnExists(conn, "FormerMaterials", "MaxOperatingTemp_C") Then
                        Using cmd = conn.CreateCommand()
                            cmd.CommandText = "ALTER TABLE FormerMaterials ADD COLUMN MaxOperatingTemp_C REAL"
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' ── Fringe Profile Tables ──────────────────────────────────────────────
                    ' Tables for storing pre-calculated fringe field profiles. Profile data
                    ' is stored as a BLOB.
                    '
                    ' FringeProfiles       — one row per (Topology, FPTH, GapRatio,
                    '                        PPEX, SatLevel) combination; ProfileData BLOB.
                    ' FringeSatCorrection  — one multiplier per (Topology, FPTH, GapRatio,
                    '                        PPEX, FP saturation, pole saturation) combination.
                    Using cmd = conn.CreateCommand()
                        ' IF NOT EXISTS turns reruns into no-ops, but it also means an already
                        ' existing FringeProfiles table keeps its old column list. New columns for
                        ' it would need an ALTER step like the ones above. The UNIQUE key covers
                        ' six columns; IntGapB_T and the three saturation percentages are stored
                        ' values outside the key. REAL key columns compare by exact value, so 1.5
                        ' and 1.5000001 count as different profiles.
                        cmd.CommandText =
                        "CREATE TABLE IF NOT EXISTS FringeProfiles (" &
                        "    ID            INTEGER PRIMARY KEY AUTOINCREMENT," &
                        "    Topology      TEXT    NOT NULL DEFAULT 'Pancake'," &
                        "    FPTH_mm       REAL    NOT NULL," &
                        "    GapRatio      REAL    NOT NULL," &
                        "    PPEX_Ratio    REAL    NOT NULL," &
                        "    SatLevel_Pct  REAL    NOT NULL," &
                        "    ShaftOD_Ratio REAL    NOT NULL DEFAULT 1.0," &
                        "    IntGapB_T     REAL    NOT NULL," &
                        "    FP_Sat_Pct    REAL    NOT NULL," &
                        "    Pole_Sat_Pct  REAL    NOT NULL," &
                        "    BP_Sat_Pct    REAL    NOT NULL," &
                        "    ProfileData   BLOB    NOT NULL," &
                        "    CreatedAt     TEXT    NOT NULL," &
                        "    UNIQUE(Topology, FPTH_mm, GapRatio, PPEX_Ratio, SatLevel_Pct, ShaftOD_Ratio));"
                        ' Every column except ID has NOT NULL. Only Topology carries a default
                        ' ('Pancake'), so writers must supply all the other values, including
                        ' CreatedAt and the ProfileData BLOB.
                        cmd.ExecuteNonQuery()
                    End Using

                    Using cmd = conn.CreateCommand()
                        ' The key adds FP_Sat_Pct and Pole_Sat_Pct to the four geometry and
                        ' topology columns. That allows one Multiplier per saturation pair for
                        ' each geometry. Inserting a second row with the same six values violates
                        ' the UNIQUE constraint.
                        cmd.CommandText =
                        "CREATE TABLE IF NOT EXISTS FringeSatCorrection (" &
                        "    ID            INTEGER PRIMARY KEY AUTOINCREMENT," &
                        "    Topology      TEXT    NOT NULL DEFAULT 'Pancake'," &
                        "    FPTH_mm       REAL    NOT NULL," &
                        "    GapRatio      REAL    NOT NULL," &
                        "    PPEX_Ratio    REAL    NOT NULL," &
                        "    FP_Sat_Pct    REAL    NOT NULL," &
                        "    Pole_Sat_Pct  REAL    NOT NULL," &
                        "    Multiplier    REAL    NOT NULL," &
                        "    CreatedAt     TEXT    NOT NULL," &
                        "    UNIQUE(Topology, FPTH_mm, GapRatio, PPEX_Ratio, FP_Sat_Pct, Pole_Sat_Pct));"
                        ' Like FringeProfiles, this is created only when missing. Its schema is
                        ' never changed on later runs.
                        cmd.ExecuteNonQuery()
                    End Using

                    ' ── Lead Wire Materials ──────────────────────────────────────────────────
                    ' Pre-loads a common set of lead-wire SKUs.
                    '
                    ' Table schema summary (one row per wire SKU):
                    '   Name                Display string (= DB lookup key, unique).
                    '   OD_mm               Wire O.D. in mm.
                    '   IsJacketed          1 when the SKU has an insulation jacket.
                    '   JacketWall_mm       Jacket wall thickness in mm.
                    '   ConductorFillFactor Conductor fill factor.
                    '   CoreFillFactor      Core fill factor.
                    '   ConductorMaterial   Conductor metal.
                    '   CoreMaterial        Core material.
                    '   JacketMaterial      Insulation jacket material ("None" when bare).
                    '   StrandCount         Number of strands.
                    '   PowerRating_W       Power rating in watts.
                    '
                    ' INSERT OR IGNORE is re-run safe.
                    Using cmd = conn.CreateCommand()
                        ' Id is an INTEGER PRIMARY KEY without AUTOINCREMENT, which makes it
                        ' SQLite's rowid alias. The seed rows below set it explicitly. Name is a
                        ' separate UNIQUE key. The column defaults match the bare-wire seed
                        ' values, apart from StrandCount, so an insert giving only Name and OD_mm
                        ' yields a bare copper wire with nylon core, no jacket, 12 strands and
                        ' power rating 0.
                        cmd.CommandText =
                        "CREATE TABLE IF NOT EXISTS LeadWireMaterials (" &
                        "    Id                  INTEGER PRIMARY KEY," &
                        "    Name                TEXT NOT NULL," &
                        "    OD_mm               REAL NOT NULL," &
                        "    IsJacketed          INTEGER NOT NULL DEFAULT 0," &
                        "    JacketWall_mm       REAL NOT NULL DEFAULT 0," &
                        "    ConductorFillFactor REAL NOT NULL DEFAULT 0.35," &
                        "    CoreFillFactor      REAL NOT NULL DEFAULT 0.15," &
                        "    ConductorMaterial   TEXT NOT NULL DEFAULT 'Copper'," &
                        "    CoreMaterial        TEXT NOT NULL DEFAULT 'Nylon'," &
                        "    JacketMaterial      TEXT NOT NULL DEFAULT 'None'," &
                        "    StrandCount         INTEGER NOT NULL DEFAULT 12," &
                        "    PowerRating_W       REAL NOT NULL DEFAULT 0," &
                        "    UNIQUE(Name));"
                        ' If LeadWireMaterials already exists, this statement does nothing, and
                        ' the seed loop below writes into the existing table.
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Seed rows cover: (bare/PVC-jacketed) x (0.5, 0.6, 0.7, 0.8, 0.9, 1.0, 1.1, 1.2, 1.3, 1.4, 1.5,
                    ' 1.6, 1.7, 1.8, 1.9, 2.0, 2.1, 2.5, 3.0, 3.5, 4.0, 4.5, and 5 mm)
                    Dim leadWireInserts() As String = {
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (1,'0.5mm Braided Tinsel Cu Bare',0.5,0,0,0.35,0.15,'Copper','Nylon','None',10,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (2,'0.5mm Braided Tinsel Cu PVC',0.5,1,0.15,0.35,0.15,'Copper','Nylon','PVC',10,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (3,'0.6mm Braided Tinsel Cu Bare',0.6,0,0,0.35,0.15,'Copper','Nylon','None',10,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (4,'0.6mm Braided Tinsel Cu PVC',0.6,1,0.15,0.35,0.15,'Copper','Nylon','PVC',10,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (5,'0.7mm Braided Tinsel Cu Bare',0.7,0,0,0.35,0.15,'Copper','Nylon','None',11,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (6,'0.7mm Braided Tinsel Cu PVC',0.7,1,0.15,0.35,0.15,'Copper','Nylon','PVC',11,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (7,'0.8mm Braided Tinsel Cu Bare',0.8,0,0,0.35,0.15,'Copper','Nylon','None',12,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (8,'0.8mm Braided Tinsel Cu PVC',0.8,1,0.15,0.35,0.15,'Copper','Nylon','PVC',12,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (9,'0.9mm Braided Tinsel Cu Bare',0.9,0,0,0.35,0.15,'Copper','Nylon','None',13,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (10,'0.9mm Braided Tinsel Cu PVC',0.9,1,0.15,0.35,0.15,'Copper','Nylon','PVC',13,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (11,'1.0mm Braided Tinsel Cu Bare',1.0,0,0,0.35,0.15,'Copper','Nylon','None',14,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (12,'1.0mm Braided Tinsel Cu PVC',1.0,1,0.15,0.35,0.15,'Copper','Nylon','PVC',14,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (13,'1.1mm Braided Tinsel Cu Bare',1.1,0,0,0.35,0.15,'Copper','Nylon','None',15,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (14,'1.1mm Braided Tinsel Cu PVC',1.1,1,0.15,0.35,0.15,'Copper','Nylon','PVC',15,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (15,'1.2mm Braided Tinsel Cu Bare',1.2,0,0,0.35,0.15,'Copper','Nylon','None',16,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (16,'1.2mm Braided Tinsel Cu PVC',1.2,1,0.15,0.35,0.15,'Copper','Nylon','PVC',16,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (17,'1.3mm Braided Tinsel Cu Bare',1.3,0,0,0.35,0.15,'Copper','Nylon','None',17,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (18,'1.3mm Braided Tinsel Cu PVC',1.3,1,0.15,0.35,0.15,'Copper','Nylon','PVC',17,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (19,'1.4mm Braided Tinsel Cu Bare',1.4,0,0,0.35,0.15,'Copper','Nylon','None',18,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (20,'1.4mm Braided Tinsel Cu PVC',1.4,1,0.15,0.35,0.15,'Copper','Nylon','PVC',18,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (21,'1.5mm Braided Tinsel Cu Bare',1.5,0,0,0.35,0.15,'Copper','Nylon','None',18,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (22,'1.5mm Braided Tinsel Cu PVC',1.5,1,0.15,0.35,0.15,'Copper','Nylon','PVC',18,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (23,'1.6mm Braided Tinsel Cu Bare',1.6,0,0,0.35,0.15,'Copper','Nylon','None',19,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (24,'1.6mm Braided Tinsel Cu PVC',1.6,1,0.15,0.35,0.15,'Copper','Nylon','PVC',19,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (25,'1.7mm Braided Tinsel Cu Bare',1.7,0,0,0.35,0.15,'Copper','Nylon','None',20,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (26,'1.7mm Braided Tinsel Cu PVC',1.7,1,0.15,0.35,0.15,'Copper','Nylon','PVC',20,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (27,'1.8mm Braided Tinsel Cu Bare',1.8,0,0,0.35,0.15,'Copper','Nylon','None',21,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (28,'1.8mm Braided Tinsel Cu PVC',1.8,1,0.15,0.35,0.15,'Copper','Nylon','PVC',21,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (29,'1.9mm Braided Tinsel Cu Bare',1.9,0,0,0.35,0.15,'Copper','Nylon','None',22,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (30,'1.9mm Braided Tinsel Cu PVC',1.9,1,0.15,0.35,0.15,'Copper','Nylon','PVC',22,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (31,'2.0mm Braided Tinsel Cu Bare',2.0,0,0,0.35,0.15,'Copper','Nylon','None',23,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (32,'2.0mm Braided Tinsel Cu PVC',2.0,1,0.15,0.35,0.15,'Copper','Nylon','PVC',23,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (33,'2.1mm Braided Tinsel Cu Bare',2.1,0,0,0.35,0.15,'Copper','Nylon','None',24,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (34,'2.1mm Braided Tinsel Cu PVC',2.1,1,0.15,0.35,0.15,'Copper','Nylon','PVC',24,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (35,'2.5mm Braided Tinsel Cu Bare',2.5,0,0,0.35,0.15,'Copper','Nylon','None',28,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (36,'2.5mm Braided Tinsel Cu PVC',2.5,1,0.15,0.35,0.15,'Copper','Nylon','PVC',28,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (37,'3.0mm Braided Tinsel Cu Bare',3.0,0,0,0.35,0.15,'Copper','Nylon','None',32,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (38,'3.0mm Braided Tinsel Cu PVC',3.0,1,0.17,0.35,0.15,'Copper','Nylon','PVC',32,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (39,'3.5mm Braided Tinsel Cu Bare',3.5,0,0,0.35,0.15,'Copper','Nylon','None',36,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (40,'3.5mm Braided Tinsel Cu PVC',3.5,1,0.18,0.35,0.15,'Copper','Nylon','PVC',36,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (41,'4.0mm Braided Tinsel Cu Bare',4.0,0,0,0.35,0.15,'Copper','Nylon','None',41,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (42,'4.0mm Braided Tinsel Cu PVC',4.0,1,0.20,0.35,0.15,'Copper','Nylon','PVC',41,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (43,'4.5mm Braided Tinsel Cu Bare',4.5,0,0,0.35,0.15,'Copper','Nylon','None',46,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (44,'4.5mm Braided Tinsel Cu PVC',4.5,1,0.22,0.35,0.15,'Copper','Nylon','PVC',46,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (45,'5.0mm Braided Tinsel Cu Bare',5.0,0,0,0.35,0.15,'Copper','Nylon','None',50,0)",
                        "INSERT OR IGNORE INTO LeadWireMaterials (Id,Name,OD_mm,IsJacketed,JacketWall_mm,ConductorFillFactor,CoreFillFactor,ConductorMaterial,CoreMaterial,JacketMaterial,StrandCount,PowerRating_W) VALUES (46,'5.0mm Braided Tinsel Cu PVC',5.0,1,0.23,0.35,0.15,'Copper','Nylon','PVC',50,0)"
                    }
                    ' The 46 statements cover 23 diameters, each as a bare row (IsJacketed 0,
                    ' JacketWall_mm 0, JacketMaterial 'None') and a PVC row (IsJacketed 1). The
                    ' jacket wall is 0.15 mm up to 2.5 mm, then 0.17, 0.18, 0.20, 0.22 and 0.23
                    ' for 3.0 through 5.0 mm. StrandCount rises with diameter, from 10 at 0.5 mm
                    ' to 50 at 5.0 mm, and is the same for both rows of a size.
                    For Each sql In leadWireInserts
                        ' Each statement gets its own command, disposed straight after it
                        ' executes. A failing row ends the loop and jumps to the Catch.
                        Using cmd = conn.CreateCommand()
                            ' OR IGNORE skips a row when either its Id or its Name is already
                            ' taken. Existing rows are therefore never overwritten. For example, a
                            ' row at Id 5 with a different name keeps Id 5, and the seed '0.7mm
                            ' Braided Tinsel Cu Bare' is dropped, not inserted under another Id.
                            cmd.CommandText = sql
                            ' The values are fixed literals with no outside input, so each
                            ' statement is run as written without parameters.
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    ' The numbered steps run strictly in sequence, after all the inline columns,
                    ' tables and seed rows above exist. Each reuses the same open connection. An
                    ' exception from any of them lands in the same Catch and stops the steps
                    ' numbered after it.
                    RunMigration11(conn)
                    RunMigration12(conn)
                    RunMigration13(conn)
                    RunMigration14(conn)
                    RunMigration15(conn)
                    RunMigration16(conn)
                    RunMigration17(conn)
                    RunMigration18(conn)
                    RunMigration19(conn)
                    RunMigration20(conn)
                    ' The order matters for partial runs. If this step throws, RunMigration22
                    ' through RunMigration31 do not run until the next call.
                    RunMigration21(conn)
                    RunMigration22(conn)
                    RunMigration23(conn)
                    RunMigration24(conn)
                    RunMigration25(conn)
                    RunMigration26(conn)
                    RunMigration27(conn)
                    RunMigration28(conn)
                    RunMigration29(conn)
                    RunMigration30(conn)
                    ' This is the final step. Reaching the end of it means every inline step and
                    ' numbered step finished without an exception on this call.
                    RunMigration31(conn)

                End Using
            Catch ex As Exception
                ' Write the failure to a diagnostic file; logging errors are ignored.
                Try
                    ' The diagnostic folder is a fixed absolute path. Failures are recorded there,
                    ' not shown to the caller.
                    Dim diagPath As String =
                    "C:\Projects\FenneLioSolution\Diagnostic Files"
                    ' CreateDirectory also creates any missing parent folders in the path. The
                    ' folder exists before the append below.
                    If Not IO.Directory.Exists(diagPath) Then IO.Directory.CreateDirectory(diagPath)
                    ' AppendAllText creates the file on first use and appends afterwards, so
                    ' repeated failed runs build up in one file. Each entry holds a local
                    ' timestamp in yyyy-MM-dd HH:mm:ss form, the exception type name, the message,
                    ' a line break and the stack trace, and ends with a line break.
                    IO.File.AppendAllText(
                    IO.Path.Combine(diagPath, "Migration_v5_Diag.txt"),
                    $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} " &
                    $"RunMigrations ABORTED: {ex.GetType().Name}: " &
                    $"{ex.Message}{Environment.NewLine}{ex.StackTrace}" &
                    $"{Environment.NewLine}"
                )
                Catch
                End Try
            End Try
        End Sub

#End Region

    End Class
End Namespace
