Imports Microsoft.Data.Sqlite
Imports System.IO

Namespace Data
Partial Public Class DatabaseContext

    ''' <summary>
    ''' Migration 12: backfills former sigma/anodising values, seeds the winding-wire
    ''' catalogue, magnet grade extensions and the verified surround/spider cards.
    ''' Self-healing: re-runs while any of its probes still finds missing data.
    ''' </summary>
    Private Sub RunMigration12(conn As SqliteConnection)
        ' Diagnostic Log Collection
        Dim diagLines As New List(Of String)
        ' needSeed, needSigma and needWire are set by the three probes below and read again inside
        ' the transaction. There they only pick which diagnostic lines to write and whether the
        ' surround/spider block runs. The backfill, wire and magnet statements run whenever any
        ' one of the three is True.
        Dim needSeed As Boolean
        ' True when at least one FormerMaterials row still has NULL conductivity. After a
        ' committed run it stays True only for rows that neither backfill UPDATE matches, and such
        ' rows keep reopening the migration on every later call.
        Dim needSigma As Boolean
        ' True only when WireConductorMaterials is completely empty. A table holding even one
        ' conductor row counts as done, so a partial catalogue is topped up only when another
        ' probe starts a run.
        Dim needWire As Boolean
        ' Everything from the probes to the commit sits in this one Try. Any failure ends in the
        ' FAILED log entry instead of reaching the caller, including a probe against a missing
        ' table. The method never rethrows.
        Try
            ' Check by a real probe (the seeded 'Treated Cloth' card): the seed
            ' re-runs until 'Treated Cloth' itself exists.
            Using cmd = conn.CreateCommand()
                ' The probes run on the bare connection before any transaction is opened, so these
                ' commands need no Transaction set. ExecuteScalar returns the single COUNT value,
                ' and Convert.ToInt32 narrows it for the comparison.
                cmd.CommandText = "SELECT COUNT(*) FROM Materials WHERE Name = 'Treated Cloth'"
                ' Only this one card is checked. If Treated Cloth exists, the other six
                ' surround/spider cards are not seeded again even when they are missing. If it is
                ' absent, the whole block runs again and relies on INSERT OR IGNORE for rows
                ' already present.
                needSeed = Convert.ToInt32(cmd.ExecuteScalar()) = 0
            End Using
            ' Sigma/anodising sentinel: rows with NULL conductivity still need a backfill.
            Using cmd = conn.CreateCommand()
                ' The count becomes a Boolean through "> 0". A single NULL row is enough to start
                ' a run, for example a former added later without a conductivity.
                cmd.CommandText = "SELECT COUNT(*) FROM FormerMaterials WHERE ElecConductivity_MSm IS NULL"
                needSigma = Convert.ToInt32(cmd.ExecuteScalar()) > 0
            End Using
            ' Winding-wire catalogue sentinel (PJ Part1 p.19-20 Fig 4a), same self-heal path.
            Using cmd = conn.CreateCommand()
                ' Counts every row regardless of Category or Name, so the test is "table empty"
                ' rather than "catalogue complete".
                cmd.CommandText = "SELECT COUNT(*) FROM WireConductorMaterials"
                needWire = Convert.ToInt32(cmd.ExecuteScalar()) = 0
            End Using
            ' With all three probes satisfied the method returns before opening a transaction.
            ' Nothing is written to the database or to the diagnostic log, so a repeat call on an
            ' up-to-date database costs only the three COUNT queries.
            If Not needSeed AndAlso Not needSigma AndAlso Not needWire Then Exit Sub

            ' One transaction wraps every statement below. If any statement throws, control leaves
            ' this Using block without reaching tx.Commit and disposal rolls the transaction back.
            ' The database is left as the probes found it, so the next call sees the same gaps and
            ' retries the whole set.
            Using tx = conn.BeginTransaction()
                ' exec is a local helper that closes over conn and tx. Each call builds a fresh
                ' command, enlists it in the open transaction and runs it as a non-query. Any
                ' SqliteException it raises propagates straight to the outer Catch, which also
                ' abandons the transaction.
                Dim exec = Sub(sql As String)
                               ' Each command is disposed right after it runs, so no command
                               ' object outlives its single statement.
                               Using cmd = conn.CreateCommand()
                                   ' Microsoft.Data.Sqlite will not execute a command on a
                                   ' connection with a pending transaction unless the command's
                                   ' Transaction points to it. Without this line the very first
                                   ' exec call throws.
                                   cmd.Transaction = tx
                                   ' Every statement is a complete literal with its values written
                                   ' inline. No parameters are bound, so quotes inside a value
                                   ' must stay doubled SQL quotes if one is ever added.
                                   cmd.CommandText = sql
                                   ' The affected-row count is discarded. An INSERT OR IGNORE that
                                   ' skipped its row, or an INSERT ... SELECT whose WHERE matched
                                   ' nothing, looks the same as a real insert. The diagnostic
                                   ' lines therefore report what was attempted, not what was
                                   ' written.
                                   cmd.ExecuteNonQuery()
                               End Using
                           End Sub

                ' Material sigma/anodising backfill
                exec("UPDATE FormerMaterials SET ElecConductivity_MSm = 37.0, AnodisedFlag = 1 WHERE MaterialType = 'Aluminum' AND ElecConductivity_MSm IS NULL")
                ' Both UPDATE filters require NULL conductivity and they are disjoint on
                ' MaterialType, so existing values are never overwritten and a second pass changes
                ' nothing. An 'Aluminum' former gets 37.0 and AnodisedFlag 1; any other type gets
                ' 0.0 and AnodisedFlag 0. A row whose MaterialType is NULL matches neither filter,
                ' because NULL <> 'Aluminum' is not true in SQL, so it keeps NULL conductivity.
                exec("UPDATE FormerMaterials SET ElecConductivity_MSm = 0.0, AnodisedFlag = 0 WHERE MaterialType <> 'Aluminum' AND ElecConductivity_MSm IS NULL")

                ' Winding-wire conductor catalogue (literature tier, PJ VC Part1 p.19-20 Fig 4a).
                ' INSERT OR IGNORE per row so an install that already holds some cards keeps them.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Silver', 'Winding', 1.59, 105.5, 10.5, 0.0038, 19, 170, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'IACS printed 105-106')")
                ' These conductor rows run on every pass that any probe starts, not only when
                ' needWire is True. Where Notes records a printed range, the stored figure is its
                ' midpoint. Tensile_MPa 245 here is (210 + 280) / 2, and Silver's IACS_pct 105.5
                ' above is the middle of 105-106. IACS matches the 1.7241 µΩ·cm copper reference:
                ' 1.7241 / 1.72 × 100 ≈ 100.2, stored as 100.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Copper ETP', 'Winding', 1.72, 100, 8.96, 0.00393, 17, 245, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'Tensile printed 210-280')")
                ' Same reference check: 1.7241 / 1.71 × 100 ≈ 100.8, stored as 101. With no
                ' printed range in Notes, the tensile figure is stored as given and Notes is NULL.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Copper OF', 'Winding', 1.71, 101, 8.94, 0.00393, 17, 210, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', NULL)")
                ' 1.7241 / 1.69 × 100 ≈ 102.0, stored as 102. Apart from these two columns, the
                ' other values repeat the Copper OF row.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Copper long-crystal', 'Winding', 1.69, 102, 8.94, 0.00393, 17, 210, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', NULL)")
                ' PlatingType is NULL for every solid conductor. Only the two plated-copper rows
                ' at the end name a plating metal. 1.7241 / 2.44 × 100 ≈ 70.7, stored as 71.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Gold', 'Winding', 2.44, 71, 19.32, 0.0034, 14, 120, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', NULL)")
                ' Tensile 105 is the midpoint of the printed 85-125. 1.7241 / 2.83 × 100 ≈ 60.9
                ' gives the stored IACS of 61.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Aluminium 1350', 'Winding', 2.83, 61, 2.7, 0.004, 23, 105, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'Tensile printed 85-125')")
                ' Tensile 200 is the midpoint of 180-220. 1.7241 / 3.07 × 100 ≈ 56.2 gives IACS
                ' 56.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Aluminium 6101', 'Winding', 3.07, 56, 2.7, 0.004, 23, 200, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'Tensile printed 180-220')")
                ' IACS 65 and tensile 135 are the midpoints of the ranges in Notes, 64-66 and
                ' 110-160. Density climbs across the three CCAW rows, 3.62, 4.06 and 5.04 g/cm3.
                ' All three lie between the aluminium rows' 2.7 and copper's 8.96.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('CCAW 10% (Japan)', 'Winding', 2.65, 65, 3.62, 0.0039, 22, 135, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'IACS 64-66; tensile 110-160')")
                ' Midpoints again: (67 + 69) / 2 = 68 for IACS and (130 + 180) / 2 = 155 for
                ' tensile.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('CCAW 15% (USA)', 'Winding', 2.5, 68, 4.06, 0.0039, 21, 155, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'IACS 67-69; tensile 130-180')")
                ' Tensile 205 is the middle of the printed 180-230; IACS 78 is stored as given.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('CCAW 30% (HCCAW)', 'Winding', 2.2, 78, 5.04, 0.0039, 19, 205, NULL, 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'Tensile printed 180-230')")
                ' The bulk values repeat copper (1.72, 8.96, 0.00393, 17) but the tensile is 210,
                ' not the 245 used for Copper ETP. IACS 101.5 is the midpoint of the printed
                ' 100-103.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Silver-plated Cu', 'Winding', 1.72, 101.5, 8.96, 0.00393, 17, 210, 'Silver', 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', 'IACS printed 100-103')")
                ' Twelfth and last conductor statement; the "12 PJ rows" diagnostic text counts
                ' these statements.
                exec("INSERT OR IGNORE INTO WireConductorMaterials (Name, Category, Resistivity_uOhm_cm, IACS_pct, Density_gcm3, TCR_perC, CTE_ppm, Tensile_MPa, PlatingType, ProvenanceLevel, Source, Notes) VALUES ('Nickel-plated Cu', 'Winding', 1.72, 100, 8.96, 0.00393, 17, 210, 'Nickel', 'literature', 'PJ VC Part1 p.19-20 Fig 4a (20 C)', NULL)")

                ' ====================================================================
                ' MagnetGradeExt: anchor grades + NdFeB family (PJ Magnets Part1 sec A)
                ' ====================================================================
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, NULL, '', 57.5, -0.02, -0.03, 57.5, 'curved', 0, 'literature', 'PJ Magnets Part1 sec A table', 'Hci printed 51-64; resistivity 40-75' FROM MagnetBHMaterials WHERE Name = 'Alnico 5'")
                ' Each magnet row is an INSERT ... SELECT keyed on the base material's Name, and
                ' MagnetID always comes from that row's ID. If MagnetBHMaterials has no 'C8', the
                ' SELECT returns nothing and no row is added, with no error. Hci 285.0 is the
                ' midpoint of the printed 250-320. The Alnico 5 row above stores 57.5 for both Hci
                ' and resistivity, the midpoints of 51-64 and 40-75.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, NULL, '', 285.0, -0.2, 0.3, 1000000.0, 'linear', 0, 'literature', 'PJ Magnets Part1 sec A table', 'Hci printed 250-320; ferrite insulator' FROM MagnetBHMaterials WHERE Name = 'C8'")
                ' Y30 shares C8's resistivity, temperature coefficients, 'linear' curve type and
                ' RareEarthFlag 0. Its Hci of 239.0 has no printed range.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, NULL, '', 239.0, -0.2, 0.3, 1000000.0, 'linear', 0, 'literature', 'PJ Magnets Part1 sec A table', 'Ferrite insulator' FROM MagnetBHMaterials WHERE Name = 'Y30'")
                ' The temperature coefficients and resistivity are left NULL, as the Notes say
                ' they were not printed. NULL rather than 0 keeps an unknown figure apart from a
                ' measured zero. This is the only rare-earth row outside the NdFeB family.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, NULL, '', 1432.0, NULL, NULL, NULL, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A table', 'PJ Sm2Co17 32 MGOe row; conductive, resistivity not printed; tc printed as between Alnico and NdFeB' FROM MagnetBHMaterials WHERE Name = 'Sm2Co17 Grade 32'")
                ' NdFeB family-level rows (PJ): Tc -0.12 %/C, Hci_tc -0.6 %/C, resistivity 110-160 (135 mid).
                ' Hci given for N42 and N52 only; others blank.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38'")
                ' GradeNumber and TempSuffix are written out as literals, taken from the part of
                ' the name after 'NdFeB '. 'NdFeB N40' gives 'N40' with an empty suffix. Nothing
                ' parses names at run time, so a base row renamed in MagnetBHMaterials simply
                ' matches nothing here.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N40', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N40'")
                ' One of the two NdFeB rows with a real Hci, 940.0 kA/m. Its Notes read 'PJ table
                ' row' instead of the family-level text.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N42', '', 940.0, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'PJ table row' FROM MagnetBHMaterials WHERE Name = 'NdFeB N42'")
                ' Hci stays NULL; all other columns repeat the family-level NdFeB values.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N45', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N45'")
                ' Same family-level pattern as N45: only the grade literal and the name in the
                ' WHERE change.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N48', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N48'")
                ' Same family-level pattern; Hci NULL.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N50', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N50'")
                ' The second NdFeB row with a printed Hci, 955.0 kA/m, 15 more than N42.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N52', '', 955.0, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'PJ table row' FROM MagnetBHMaterials WHERE Name = 'NdFeB N52'")
                ' Temperature-suffix grades (M, H, SH, UH, EH, AH)
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35M'")
                ' For suffix grades the letters after the number go to TempSuffix: 'NdFeB N38M'
                ' gives GradeNumber 'N38' and TempSuffix 'M'. No suffix changes any stored value
                ' here; every suffix row carries the same family coefficients and NULL Hci.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N40', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N40M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N42', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N42M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N45', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N45M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N48', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N48M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N50', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N50M'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N52', 'M', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N52M'")
                ' The H series starts at N33, lower than the M series' N35.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N33', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N33H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N40', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N40H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N42', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N42H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N45', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N45H'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N48', 'H', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N48H'")
                ' An unsuffixed row placed among the H rows. Order does not matter, as each
                ' statement inserts independently by name.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35'")
                ' SH series: N30 to N45.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N30', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N30SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N33', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N33SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N40', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N40SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N42', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N42SH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N45', 'SH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N45SH'")
                ' UH series: N28 to N40, the lowest grade number in the family.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N28', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N28UH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N30', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N30UH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N33', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N33UH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35UH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38UH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N40', 'UH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N40UH'")
                ' EH series: N30 to N38.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N30', 'EH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N30EH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N33', 'EH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N33EH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'EH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35EH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N38', 'EH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N38EH'")
                ' AH series: N30 to N35, the shortest suffix run.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N30', 'AH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N30AH'")
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N33', 'AH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N33AH'")
                ' Last suffixed grade; the unsuffixed N37 row follows on its own.
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N35', 'AH', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N35AH'")
                ' N37 row (no suffix)
                exec("INSERT OR IGNORE INTO MagnetGradeExt (MagnetID, GradeNumber, TempSuffix, Hci_kAm, BrTempCoeff_pctC, HciTempCoeff_pctC, Resistivity_uOhm_cm, SecondQuadrantCurveType, RareEarthFlag, ProvenanceLevel, Source, Notes) SELECT ID, 'N37', '', NULL, -0.12, -0.6, 135, 'linear', 1, 'literature', 'PJ Magnets Part1 sec A (resistivity 110-160 mid)', 'Family-level NdFeB values (PJ); grade parse from name' FROM MagnetBHMaterials WHERE Name = 'NdFeB N37'")

                ' Diagnostic lines depend on probe results taken before the transaction, so they
                ' describe why the run happened. A run started only by needSeed still executes the
                ' backfill and wire inserts, but logs neither.
                If needSigma Then
                    ' Added only when the sigma probe found NULL rows. The line says the backfill
                    ' ran, not how many rows it changed.
                    diagLines.Add("FormerMaterials sigma/anodising seeded")
                End If
                If needWire Then
                    ' Written whenever the table was empty at probe time. The count is fixed text,
                    ' not a count of rows actually inserted.
                    diagLines.Add("WireConductorMaterials: 12 PJ rows")
                End If
                ' Always added, so every committed run has at least one line and the log block
                ' after the commit always writes.
                diagLines.Add("MagnetGradeExt: PJ anchors + NdFeB family (INSERT OR IGNORE)")

                ' Verified surround/spider cards (Intake 03/04). Idempotent via INSERT OR IGNORE.
                ' Gated on the Treated Cloth existence probe.
                If needSeed Then
                    ' Materials with per-column provenance
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('NBR-SBR Rubber', 'NBR_SBR_Rubber', 'Rubber', 'Isotropic', 12000000.0, 12000000.0, 12000000.0, NULL, NULL, NULL, 0.47, 0.47, 0.47, 1100, 0.01, 'C1 OPEN: as-run values (Intake 03); roster lists 16 MPa/0.49/1200. eta 0.010 tagged UNVERIFIED (GUI) in Intake 03.', 1)")
                    ' Provenance rows look up the material Id by Name, so they must come after the
                    ' Materials insert for that name. Run earlier, the SELECT finds nothing and no
                    ' row is added. BindingId stays NULL, which attaches the record to the card as
                    ' a whole and not to an application binding. E_y and E_z repeat E_x's value
                    ' but get no provenance rows of their own.
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'NBR-SBR Rubber'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'NBR-SBR Rubber'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'NBR-SBR Rubber'")
                    ' NBR-SBR's loss factor is the one column recorded at level 'card' with method
                    ' 'GUI value, unverified'. This matches the UNVERIFIED tag in its Notes; every
                    ' other provenance row in this block is 'verified'.
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'LossFactor_Eta', 'card', 'Intake 03 (Edge FEA run-header read-back)', 'GUI value, unverified', '2026-07-03' FROM Materials WHERE Name = 'NBR-SBR Rubber'")
                    ' Inserted with IsActive 0 and NULL shear moduli and loss factor. It therefore
                    ' gets provenance only for E_x, Nu_xy and Density, and below it gets a blocked
                    ' binding and no thickness rows.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Polyester Foam', 'Polyester_foam;SURROUND_FOAM_POLYESTER', 'Foam', 'Isotropic', 1000000.0, 1000000.0, 1000000.0, NULL, NULL, NULL, 0.3, 0.3, 0.3, 90, NULL, 'Deprecated (Intake 04 supersede note). C5 thickness sweep unresolved - no thickness rows.', 0)")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyester Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyester Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 03 (Edge FEA run-header read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyester Foam'")
                    ' The shear moduli follow the isotropic relation G = E / (2(1 + ν)): 300000 /
                    ' 2.6 ≈ 115385, stored rounded as 115000.0. This card has a loss factor, so
                    ' its provenance covers five columns.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Polyether PU Foam', 'SURROUND_FOAM_POLYETHER_PU', 'Foam', 'Isotropic', 300000.0, 300000.0, 300000.0, 115000.0, 115000.0, 115000.0, 0.3, 0.3, 0.3, 40, 0.12, 't-exponent validation 2.67 to 2.95 (Intake 04).', 1)")
                    ' From this card on, the Source text names Intake 04 instead of Intake 03. The
                    ' method text is unchanged.
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyether PU Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyether PU Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyether PU Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'G_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyether PU Foam'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'LossFactor_Eta', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Polyether PU Foam'")
                    ' The card that the needSeed probe looks for. It commits in the same
                    ' transaction as the rest of this block, so its presence shows that a whole
                    ' seeding pass once succeeded. G: 50000000 / 2.6 ≈ 19.23 million, stored as
                    ' 19200000.0.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Treated Cloth', 'SURROUND_CLOTH_TREATED', 'Cloth', 'Isotropic', 50000000.0, 50000000.0, 50000000.0, 19200000.0, 19200000.0, 19200000.0, 0.3, 0.3, 0.3, 600, 0.1, '200 MPa figure rejected (C4); 50 MPa read back from solver.', 1)")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Treated Cloth'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Treated Cloth'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Treated Cloth'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'G_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Treated Cloth'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'LossFactor_Eta', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Treated Cloth'")
                    ' G: 30000000 / 2.6 ≈ 11.54 million, stored as 11500000.0. This is the only
                    ' card here with NULL Notes and a non-NULL loss factor.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Doped Cotton', 'SURROUND_COTTON_DOPED', 'Cloth', 'Isotropic', 30000000.0, 30000000.0, 30000000.0, 11500000.0, 11500000.0, 11500000.0, 0.3, 0.3, 0.3, 550, 0.12, NULL, 1)")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Doped Cotton'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Doped Cotton'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Doped Cotton'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'G_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Doped Cotton'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'LossFactor_Eta', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Doped Cotton'")
                    ' G: 600000000 / 2.6 ≈ 230769231, stored as 230770000.0. IsotropyClass is
                    ' 'QuasiIsotropicInPlane' even though E_x, E_y and E_z are equal. Eta is NULL,
                    ' so this card gets no LossFactor_Eta provenance row.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Poly-Cotton Cloth A', 'Cloth_A_PolyCotton', 'Cloth', 'QuasiIsotropicInPlane', 600000000.0, 600000000.0, 600000000.0, 230770000.0, 230770000.0, 230770000.0, 0.3, 0.3, 0.3, 1320, NULL, 'Spider baseline; quasi-isotropic in-plane (45 deg weave lay); eta pending.', 1)")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'G_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    ' With ν = 0.49, G = 6100000 / 2.98 ≈ 2046980, stored as 2047000.0. Eta and
                    ' Notes are both NULL.
                    exec("INSERT OR IGNORE INTO Materials (Name, LegacyIds, Category, IsotropyClass, E_x, E_y, E_z, G_xy, G_yz, G_xz, Nu_xy, Nu_yz, Nu_xz, Density, LossFactor_Eta, Notes, IsActive) VALUES ('Rubber Beta', 'Rubber_Beta', 'Rubber', 'Isotropic', 6100000.0, 6100000.0, 6100000.0, 2047000.0, 2047000.0, 2047000.0, 0.49, 0.49, 0.49, 1000, NULL, NULL, 1)")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'E_x', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Rubber Beta'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Nu_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Rubber Beta'")
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'Density', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Rubber Beta'")
                    ' Last provenance row. Rubber Beta has no eta, so it stops at four columns
                    ' like Poly-Cotton Cloth A.
                    exec("INSERT OR IGNORE INTO MaterialProvenance (MaterialId, BindingId, ColumnName, ProvenanceLevel, Source, Method, RecordedDate) SELECT Id, NULL, 'G_xy', 'verified', 'Intake 04 (SpiderSWRunner solver read-back)', 'run-header/solver read-back', '2026-07-03' FROM Materials WHERE Name = 'Rubber Beta'")

                    ' Application bindings. ConstructionForm/StrainRegime use '' where not stated.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', '', '', 'blocked_conflict', 'C1: as-run 12/0.47/1100 vs roster 16/0.49/1200 unresolved' FROM Materials WHERE Name = 'NBR-SBR Rubber'")
                    ' Only this binding and the NBR-SBR one above are 'blocked_conflict'. The
                    ' Notes give the unresolved conflict, and neither binding gets thickness rows.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', '', '', 'blocked_conflict', 'C5: thickness sweep sets unresolved; material deprecated' FROM Materials WHERE Name = 'Polyester Foam'")
                    ' Polyether PU Foam gets two Surround bindings that differ only in
                    ' ConstructionForm, 'flat' and 'rolled'. The thickness statements below pick
                    ' between them by that string, so the two literals must match in both places.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', 'flat', '', 'usable', NULL FROM Materials WHERE Name = 'Polyether PU Foam'")
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', 'rolled', '', 'usable', NULL FROM Materials WHERE Name = 'Polyether PU Foam'")
                    ' ConstructionForm '' is what the Treated Cloth and Doped Cotton thickness
                    ' joins compare with "= ''". A NULL there would never compare equal, and those
                    ' thickness rows would silently not be inserted.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', '', '', 'usable', NULL FROM Materials WHERE Name = 'Treated Cloth'")
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Surround', '', '', 'usable', NULL FROM Materials WHERE Name = 'Doped Cotton'")
                    ' The two Spider bindings get no thickness sets below.
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Spider', '', '', 'usable', NULL FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    exec("INSERT OR IGNORE INTO ApplicationBindings (MaterialId, Application, ConstructionForm, StrainRegime, BindingStatus, Notes) SELECT Id, 'Spider', '', '', 'usable', NULL FROM Materials WHERE Name = 'Rubber Beta'")

                    ' Thickness sets
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.5, 0 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'flat'")
                    ' Each thickness row finds its binding by joining ApplicationBindings to
                    ' Materials on Name, Application and ConstructionForm. It therefore depends on
                    ' the binding inserts above, earlier in the same transaction. SortOrder
                    ' restarts at 0 for each binding: the flat set is 0.5, 1.0, 1.5 and 2.0 mm at
                    ' orders 0 to 3.
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 1.0, 1 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'flat'")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 1.5, 2 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'flat'")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 2.0, 3 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'flat'")
                    ' The rolled set is 1.5, 2.5 and 4.0 mm at orders 0 to 2. The 1.5 mm value
                    ' appears in both sets, under different BindingId values.
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 1.5, 0 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'rolled'")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 2.5, 1 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'rolled'")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 4.0, 2 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Polyether PU Foam' AND b.Application = 'Surround' AND b.ConstructionForm = 'rolled'")
                    ' The Treated Cloth and Doped Cotton sets are identical: 0.3, 0.5 and 0.8 mm
                    ' at orders 0 to 2.
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.3, 0 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Treated Cloth' AND b.Application = 'Surround' AND b.ConstructionForm = ''")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.5, 1 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Treated Cloth' AND b.Application = 'Surround' AND b.ConstructionForm = ''")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.8, 2 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Treated Cloth' AND b.Application = 'Surround' AND b.ConstructionForm = ''")
                    ' Same three thicknesses as Treated Cloth, attached to the Doped Cotton
                    ' binding found through the join.
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.3, 0 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Doped Cotton' AND b.Application = 'Surround' AND b.ConstructionForm = ''")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.5, 1 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Doped Cotton' AND b.Application = 'Surround' AND b.ConstructionForm = ''")
                    exec("INSERT OR IGNORE INTO MaterialThickness (BindingId, Thickness_mm, SortOrder) SELECT b.Id, 0.8, 2 FROM ApplicationBindings b JOIN Materials m ON b.MaterialId = m.Id WHERE m.Name = 'Doped Cotton' AND b.Application = 'Surround' AND b.ConstructionForm = ''")

                    ' Model blocks: Poly-Cotton Cloth A linear_iso validated (Intake 04),
                    ' orthotropic pending coupon measurement.
                    exec("INSERT OR IGNORE INTO MaterialModelBlocks (MaterialId, ModelType, Status, ProvenanceLevel, Source, RecordedDate, Notes) SELECT Id, 'linear_iso', 'validated', 'verified', 'Intake 04 (SpiderSWRunner)', '2026-07-03', 'Reproduced the full Kms0 anchor corpus' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")
                    ' The second model block for the same material, told apart by ModelType. Its
                    ' ProvenanceLevel is 'placeholder', not 'verified', matching its
                    ' 'pending_coupon' status.
                    exec("INSERT OR IGNORE INTO MaterialModelBlocks (MaterialId, ModelType, Status, ProvenanceLevel, Source, RecordedDate, Notes) SELECT Id, 'orthotropic', 'pending_coupon', 'placeholder', 'Intake 04 (SpiderSWRunner)', '2026-07-03', 'Orthotropic split pending coupon measurement' FROM Materials WHERE Name = 'Poly-Cotton Cloth A'")

                    ' The counts match the statements above: seven Materials inserts and eight
                    ' ApplicationBindings inserts. Thickness rows are not counted in the text.
                    diagLines.Add("Verified surround/spider cards seeded (7 materials, 8 bindings, provenance, model blocks)")
                End If

                ' Nothing becomes durable before this call. Later probes see only committed data,
                ' so a failure anywhere above leaves all three probes as they were.
                tx.Commit()
            End Using

            ' Write to Diagnostic Log
            If diagLines.Count > 0 Then
                ' The log write has its own Try with an empty Catch. The data is already committed
                ' here, and an I/O error escaping would reach the outer Catch and log FAILED for a
                ' migration that succeeded.
                Try
                    ' A fixed absolute directory, independent of the database location. It is
                    ' created on first use.
                    Dim logDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                    If Not Directory.Exists(logDir) Then Directory.CreateDirectory(logDir)
                    ' Success and failure entries go to this same file. Each is appended, so
                    ' entries pile up across runs and nothing is overwritten.
                    Dim logPath = Path.Combine(logDir, "Migration_v5_Diag.txt")
                    ' Each entry is a local-time stamp in yyyy-MM-dd HH:mm:ss form with the
                    ' header, then each collected line on its own line, then a closing newline so
                    ' the next entry starts cleanly.
                    File.AppendAllText(logPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 12 applied:{Environment.NewLine}" &
                                   String.Join(Environment.NewLine, diagLines) & Environment.NewLine)
                Catch
                End Try
            End If

        Catch ex As Exception
            ' By now the Using block has disposed and rolled back any open transaction. This path
            ' records one line and returns normally, so the caller sees no difference between
            ' failure and success except in the log.
            Try
                Dim logDir = "C:\Projects\FenneLioSolution\Diagnostic Files"
                If Not Directory.Exists(logDir) Then Directory.CreateDirectory(logDir)
                Dim logPath = Path.Combine(logDir, "Migration_v5_Diag.txt")
                ' Only ex.Message is written, with no stack trace or inner exception. Any
                ' diagnostic lines gathered before the failure are dropped.
                File.AppendAllText(logPath, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} Migration 12 FAILED: {ex.Message}{Environment.NewLine}")
            Catch
            End Try
        End Try
    End Sub

End Class
End Namespace
