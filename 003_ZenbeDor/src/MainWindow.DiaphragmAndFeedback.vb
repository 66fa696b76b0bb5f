Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports Microsoft.Win32.SafeHandles
Imports FenneLio.Data.Data
Imports FenneLio.Data.Models
Imports FenneLio.Data.Repositories
Imports ZenbeDor.FileIO
Imports System.Text.Json
Imports System.Windows.Documents
Imports System.Windows.Xps.Serialization.XpsSerializerFactory
Imports System.Data.Common
Imports System.Globalization
Imports FenneLio.Data
Imports ZenbeDor.Physics
Imports System.Windows.Documents.DocumentStructures
Imports System.Windows.Documents.Serialization
Imports System.IO

Partial Public Class MainWindow
    Inherits Window

    ' App version string
    ' This is intended to be the same as the string displayed in the AboutWindow
    ' If you update the string here apply the same update to the AboutWindow

#Region "Opening (Diaphragm) Design"

    ' Create the DiaphragmDesigner tab content.
    Private Function CreateDiaphragmTabPage(ByVal designData As DesignTabData) As UIElement
        ' Get the material tables for the cone
        Dim diaphragmRepository As New FenneLio.Data.Repositories.DiaphragmMaterialRepository(_dbContext)
        ' Each call builds a fresh repository over the shared _dbContext. It reads the surround,
        ' cone and dust-cap material lists, which are handed to the designer once, at
        ' construction, together with the repository's Unroutable and UnusableParts data.
        Dim surroundMaterials As List(Of SurroundMaterial) = diaphragmRepository.GetSurroundMaterials

        ' Cone materials
        Dim coneMaterials As List(Of ConeMaterial) = diaphragmRepository.GetConeMaterials

        ' Dust cap materials
        Dim dustCapMaterials As List(Of ConeMaterial) = diaphragmRepository.GetDustCapMaterials

        ' Create the DiaphragmDesigner
        Dim diaphragmControl As New EdgeDesignControl(surroundMaterials, coneMaterials, dustCapMaterials, diaphragmRepository.Unroutable, diaphragmRepository.UnusableParts)
        ' Cone sizes are optional. The Sd lambda reads the _coneSizeRepo field each time the
        ' designer calls it, so lookups use whatever repository the field holds at that moment.
        If _coneSizeRepo IsNot Nothing Then
            diaphragmControl.SetConeSizes(_coneSizeRepo.GetIncludedSizeNames(), Function(nm) _coneSizeRepo.GetSdForSizeName(nm))
        End If

        ' Add the DiaphragmDesigner to the designData Controls
        designData.Controls("DiaphragmDesignerControl") = diaphragmControl

        '' Configure the link behavior 

        '' ************************************************************************
        ''              Link Design Parameters (RECORD the Link State)
        '' ************************************************************************

        '' Subscribe to LinkDesignChanged events
        AddHandler diaphragmControl.LinkDesignChanged, AddressOf OnDiaphragmLinkDesignChanged

        '' Subscribe to LinkSpiderChanged events
        AddHandler diaphragmControl.LinkSpiderChanged, AddressOf OnDiaphragmLinkSpiderChanged


        '' ************************************************************************
        ''              Upate Design Parameters (on Design Change)
        '' ************************************************************************

        '' Subscribe to events
        AddHandler diaphragmControl.DesignComputed, AddressOf OnDiaphragmDesignComputed

        '' Host it in a simple, available host: a DockPanel. Tabs can Content = DockPanel
        Dim diaphragmPanel As New DockPanel()
        ' Just above, the designer was stored in designData.Controls under
        ' "DiaphragmDesignerControl". TryGetDiaphragmDesignControl, and so saving and loading,
        ' find it by that key, and the manifest's RealizedFlag checks the same key. As the
        ' DockPanel's only (and so last) child, it fills the panel under the default
        ' LastChildFill.
        diaphragmPanel.Children.Add(diaphragmControl)

        ' The caller hosts this panel as tab content. The three handlers wired above route the
        ' designer's link and design-computed events to this window's OnDiaphragm handlers.
        Return diaphragmPanel
    End Function

    ' ---------- DIAPHRAGM PROJECT SAVE-FILE ADAPTER ----------
    ' Reading and populating (writing) the file happens in the user action of
    ' opening / saving the project. Although the spider page control has already
    ' been create, we have to create and "Open" the DIAPHRAGM tab page now, or
    ' the file data area will be disconnected from the control.

    ' ---------- DIAPHRAGM DESIGNER EVENTS ----------
    ' The designer's events act on the active design, as the spider page's link strip and
    ' DesignTabBinder do for the spider: the last valid feed is kept, and while "Link to Initial
    ' Design" is on, the Initial Design moving-mass fields take the designer's masses and are
    ' locked against typing.
    Private _diaphragmFeed As EdgeDesignControl.EdgeFeedData

    Private Function ActiveDiaphragmDesign() As DesignTabData
        If _designs Is Nothing OrElse _activeDesignIndex < 0 OrElse _activeDesignIndex >= _designs.Count Then Return Nothing
        Return _designs(_activeDesignIndex)
    End Function

    Private Sub OnDiaphragmDesignComputed(feed As EdgeDesignControl.EdgeFeedData)
        If feed IsNot Nothing AndAlso feed.Valid Then _diaphragmFeed = feed
        Dim d As DesignTabData = ActiveDiaphragmDesign()
        If d Is Nothing Then Return
        ' The Initial Design link box is enabled once the designer has produced a valid design.
        If _diaphragmFeed IsNot Nothing AndAlso d.Controls.ContainsKey("DiaphragmLinkDesign") Then
            Dim box = TryCast(d.Controls("DiaphragmLinkDesign"), CheckBox)
            If box IsNot Nothing Then box.IsEnabled = True
        End If
        ApplyDiaphragmFeed(d)
    End Sub

    Private Sub OnDiaphragmLinkDesignChanged(linked As Boolean)
        Dim d As DesignTabData = ActiveDiaphragmDesign()
        If d Is Nothing Then Return
        If d.Controls.ContainsKey("DiaphragmLinkDesign") Then
            Dim box = TryCast(d.Controls("DiaphragmLinkDesign"), CheckBox)
            If box IsNot Nothing Then box.IsChecked = linked
        End If
        For Each name As String In New String() {"ConeEdgeMass", "DustCapMass"}
            If d.Controls.ContainsKey(name) Then
                Dim ctl = TryCast(d.Controls(name), Control)
                If ctl IsNot Nothing Then ctl.IsEnabled = Not linked
            End If
        Next
        If linked Then ApplyDiaphragmFeed(d)
    End Sub

    ' Linking the diaphragm to the spider switches the spider page's link strip the same way.
    Private Sub OnDiaphragmLinkSpiderChanged(linked As Boolean)
        Dim box As CheckBox = TryGetSpiderLinkBarCheck(ActiveDiaphragmDesign())
        If box IsNot Nothing Then box.IsChecked = linked
    End Sub

    Private Sub ApplyDiaphragmFeed(d As DesignTabData)
        If _diaphragmFeed Is Nothing Then Return
        Dim ctrl As EdgeDesignControl = TryGetDiaphragmDesignControl(d)
        If ctrl Is Nothing OrElse Not ctrl.IsLinkDesign Then Return
        SetControlValue(d, "ConeEdgeMass", _diaphragmFeed.DiaphragmMassG.ToString("F2"))
        SetControlValue(d, "DustCapMass", _diaphragmFeed.DustCapMassG.ToString("F2"))
        Final_Check_Enough(d)
    End Sub

    ' ---------------------------------------------------------------------------
    '                       ***** Helper Routines *****
    ' ---------------------------------------------------------------------------



    ' Return the EdgeDesignControl for a designData, or Nothing
    Private Function TryGetDiaphragmDesignControl(ByVal designData As DesignTabData) As EdgeDesignControl
        ' A missing design, a diaphragm tab never opened, and an entry of another type all give
        ' Nothing. Callers treat these cases the same way.
        If designData Is Nothing Then
            Return Nothing
        End If
        If Not designData.Controls.ContainsKey("DiaphragmDesignerControl") Then
            Return Nothing
        End If
        ' TryCast gives Nothing, rather than throwing, when the object stored under the key is not
        ' an EdgeDesignControl.
        Return TryCast(designData.Controls("DiaphragmDesignerControl"), EdgeDesignControl)
    End Function

    ' ---------------------------------------------------------------------------
    '                       ***** EXTRACT / SECTION *****
    ' ---------------------------------------------------------------------------

    ' Extract the diaharagm params
    Private Function BuildDiaphragmSection(ByVal designData As DesignTabData) As Dictionary(Of String, String)
        ' Returns Nothing, not an empty dictionary, when the diaphragm tab was never opened or the
        ' control returns no parameters.
        Dim ctrl As EdgeDesignControl = TryGetDiaphragmDesignControl(designData)
        If ctrl Is Nothing Then
            Return Nothing
        End If

        Dim pS As ZenbeDor.Physics.EdgeParams = ctrl.GetParameters()
        If pS Is Nothing Then
            Return Nothing
        End If

        ' Numbers are written with the invariant culture, so 0.25 is always stored as "0.25",
        ' never "0,25". This matches the invariant parsing in ApplyDiaphragmSection, so a file
        ' saved under one locale reads back under another. On .NET 8 a Double's default text is
        ' the shortest form that parses back to the same value.
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim edgeSection As New Dictionary(Of String, String)

        ' Type
        edgeSection("Type") = pS.Type.ToString(culture)

        ' Dimentions
        edgeSection("ID") = pS.ID.ToString(culture)
        ' Every key written here has a matching Case in ApplyDiaphragmSection. A key added on only
        ' one side is either never saved or ignored on load.
        edgeSection("OD") = pS.OD.ToString(culture)
        edgeSection("InnerLip") = pS.InnerLip.ToString(culture)
        edgeSection("OuterLip") = pS.OuterLip.ToString(culture)

        ' Roll
        edgeSection("H_pp") = pS.H_pp.ToString(culture)
        edgeSection("SafetyPct") = pS.SafetyPct.ToString(culture)
        ' Written with plain Boolean.ToString, giving "True" or "False". ApplyDiaphragmSection
        ' reads "True" in any letter case, or "1", as True, and anything else as False.
        edgeSection("FirstRollUp") = pS.FirstRollUp.ToString()

        ' Pleat
        edgeSection("N_pleats") = pS.N_pleats.ToString(culture)
        edgeSection("PleatProfile") = pS.PleatProfile.ToString(culture)
        edgeSection("R2Rad") = pS.R2Rad.ToString(culture)
        edgeSection("R2Ctr") = pS.R2Ctr.ToString(culture)
        edgeSection("N_rolls") = pS.N_rolls.ToString(culture)
        edgeSection("NRollProfile") = pS.NRollProfile.ToString(culture)
        edgeSection("CenterFlat") = pS.CenterFlat.ToString(culture)

        ' Material
        edgeSection("T") = pS.T.ToString(culture)
        edgeSection("E") = pS.E.ToString(culture)
        edgeSection("Eta") = pS.Eta.ToString(culture)
        edgeSection("Nu") = pS.Nu.ToString(culture)
        edgeSection("Rho") = pS.Rho.ToString(culture)
        ' A missing material card is stored as an empty string, so the section never holds a
        ' Nothing value for this key.
        edgeSection("MaterialCard") = If(pS.MaterialCard, "")

        ' Force-excursion curve
        edgeSection("C_break_pos") = pS.C_break_pos.ToString(culture)
        edgeSection("C_break_neg") = pS.C_break_neg.ToString(culture)
        edgeSection("K2_scale") = pS.K2_scale.ToString(culture)
        edgeSection("Xmax_criterion") = pS.Xmax_criterion.ToString(culture)
        edgeSection("X_max_plot") = pS.X_max_plot.ToString(culture)
        edgeSection("X_steps") = pS.X_steps.ToString(culture)
        ' Cone-assembly entries are merged into the same flat dictionary after the edge
        ' parameters, so a cone-state key with the same name as a parameter key replaces it. On
        ' load, the whole section is passed to SetConeAssemblyState, which is how these extra keys
        ' reach the control again.
        Dim coneState As Dictionary(Of String, String) = ctrl.GetConeAssemblyState()
        If Not coneState Is Nothing Then
            For Each pair In coneState
                edgeSection(pair.Key) = pair.Value
            Next
        End If

        Return edgeSection
    End Function

    ' ----------------------------------------------------------------------------------------------------------
    '                       API: APPLY FROM FILE
    ' ----------------------------------------------------------------------------------------------------------

    ' Set the field content from the file
    Private Sub ApplyDiaphragmSection(ByVal designData As DesignTabData, ByVal section As Dictionary(Of String, String))
        ' Returns without changes when the tab was never opened or the file had no section, so the
        ' control keeps its current state. Otherwise the apply runs in two steps: recognised keys
        ' are parsed into one EdgeParams and handed over in a single SetParameters call, then the
        ' whole section goes to SetConeAssemblyState.
        Dim control As EdgeDesignControl = TryGetDiaphragmDesignControl(designData)
        If control Is Nothing Then
            Return
        End If
        If section Is Nothing Then
            Return
        End If

        Dim culture As CultureInfo = CultureInfo.InvariantCulture

        ' Load the params structure from file
        Dim pS As New ZenbeDor.Physics.EdgeParams()

        ' Parsing starts from a fresh EdgeParams, not from the control's current values. A key
        ' that is absent, or whose value fails to parse, keeps the value a new EdgeParams holds.
        ' For example, a section without "Eta" loads with the new object's Eta, even if the user
        ' had changed it.
        For Each kv In section
            Dim key As String = kv.Key
            ' Null values become empty and surrounding blanks are trimmed. " 12.5 " therefore
            ' parses as 12.5, while a null value simply fails to parse.
            Dim valueString As String = If(kv.Value, "").Trim()

            Dim doubleValue As Double
            Dim integerValue As Integer

            ' Set column parms
            Select Case key
                ' Keys match exactly and case-sensitively. Unrecognised keys, such as the merged
                ' cone-assembly entries, fall through every Case and are left for
                ' SetConeAssemblyState.
                Case "Type"
                    ' Integer fields use NumberStyles.Integer: "3" parses, but "3.0" fails and the
                    ' field keeps its fresh value. Float fields accept decimals and exponents, so
                    ' "2.1E9" parses.
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.Type = integerValue
                    End If
                Case "ID"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.ID = doubleValue
                    End If
                Case "OD"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.OD = doubleValue
                    End If
                Case "InnerLip"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.InnerLip = doubleValue
                    End If
                Case "OuterLip"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.OuterLip = doubleValue
                    End If
                Case "H_pp"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.H_pp = doubleValue
                    End If
                Case "SafetyPct"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.SafetyPct = doubleValue
                    End If
                Case "FirstRollUp"
                    ' No TryParse here, so whenever the key is present FirstRollUp gets a value.
                    ' "1", "TRUE" and "true" give True, while "0", "yes" or an empty value give
                    ' False.
                    pS.FirstRollUp = (valueString = "1") OrElse String.Equals(valueString, "True", StringComparison.OrdinalIgnoreCase)
                Case "N_pleats"
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.N_pleats = integerValue
                    End If

                Case "PleatProfile"
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.PleatProfile = integerValue
                    End If

                Case "R2Rad"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.R2Rad = doubleValue
                    End If

                Case "R2Ctr"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.R2Ctr = doubleValue
                    End If

                Case "N_rolls"
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.N_rolls = integerValue
                    End If

                Case "NRollProfile"
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.NRollProfile = integerValue
                    End If

                Case "CenterFlat"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.CenterFlat = doubleValue
                    End If

                Case "T"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.T = doubleValue
                    End If

                Case "E"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.E = doubleValue
                    End If

                Case "Eta"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.Eta = doubleValue
                    End If

                Case "Nu"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.Nu = doubleValue
                    End If

                Case "Rho"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.Rho = doubleValue
                    End If

                Case "MaterialCard"
                    ' The trimmed text is assigned without any check, so an empty value sets an
                    ' empty card.
                    pS.MaterialCard = valueString

                Case "C_break_pos"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.C_break_pos = doubleValue
                    End If

                Case "C_break_neg"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.C_break_neg = doubleValue
                    End If

                Case "K2_scale"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.K2_scale = doubleValue
                    End If

                Case "Xmax_criterion"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.Xmax_criterion = doubleValue
                    End If

                Case "X_max_plot"
                    If doubleValue.TryParse(valueString, NumberStyles.Float, culture, doubleValue) Then
                        pS.X_max_plot = doubleValue
                    End If

                Case "X_steps"
                    If integerValue.TryParse(valueString, NumberStyles.Integer, culture, integerValue) Then
                        pS.X_steps = integerValue
                    End If
            End Select
        Next

        ' Set the table values
        control.SetParameters(pS)

        ' Set the link states
        control.SetConeAssemblyState(section)

    End Sub

#End Region

#Region "Ctrl-F Build Manifest"
    ' ---------------------------------------------------------------------------
    '                  ***** BUILD FEEDBACK DIAGNOSTICS *****
    '
    '  Purpose: build the two things a feedback submission carries that the user
    '  cannot supply by hand -
    '    1. the environment manifest: a short, plain-text description of the
    '       program version, OS, database/project locations, the number of designs
    '       currently open, and the Link state of the designer tabs, with a
    '       one-line status for each panel (realized or never opened).
    '    2. the active design: the open design tab's complete state, serialized as
    '       the same FenneLioDesignFile JSON a project save would write.
    '
    '  A diagnostics failure can never prevent the user's request from being sent:
    '  every risky step is guarded, and a step that cannot complete returns a
    '  plain-English status string instead of throwing.
    ' ---------------------------------------------------------------------------

    ' Assemble the complete diagnostics package for a feedback submission, returned
    ' as a plain class.
    '
    ' Having the Main Window build the Feedback Design Snapshot separates the construction of
    '   the Feedback window from the design file structure - a cleaner practice.

    Public Function BuildFeedbackDesignSnapshot() As FeedbackDesignSnapshot
        ' The snapshot carries Manifest, Available, Reason, DesignName and DesignJson, filled in
        ' below as each step succeeds or fails.
        Dim snapshot As New FeedbackDesignSnapshot()

        ' Find the active design tab; a missing tab is not an error
        Dim active As DesignTabData = Nothing
        ' Any exception while locating the tab is swallowed and treated as no open design. The
        ' user still gets a manifest and the "No design tab is open." reason.
        Try
            active = ActiveDesignForFeedback()
        Catch
            active = Nothing
        End Try

        ' The environment manifest is always produced
        Try
            ' A manifest failure is recorded as text with the exception message, so Manifest is
            ' assigned on every path, before any later step can fail.
            snapshot.Manifest = BuildFeedbackManifest(active)
        Catch ex As Exception
            snapshot.Manifest = "Manifest could not be built: " & ex.Message
        End Try

        ' With no open design there is no design state to capture
        If active Is Nothing Then
            ' Available = False plus a Reason means there is nothing to attach. DesignName and
            ' DesignJson are not assigned on this path.
            snapshot.Available = False
            snapshot.Reason = "No design tab is open."
            Return snapshot
        End If

        ' Serialize the active design exactly as a project save would
        Try
            ' A blank or whitespace name falls back to "Design". If building or serializing the
            ' design file throws, Available becomes False and Reason holds the exception message,
            ' though DesignName may already have been set.
            snapshot.DesignName = If(String.IsNullOrWhiteSpace(active.DesignName), "Design", active.DesignName)
            Dim designFile As FenneLioDesignFile = BuildFenneLioDesignFile(active)
            snapshot.DesignJson = System.Text.Json.JsonSerializer.Serialize(designFile,
                New System.Text.Json.JsonSerializerOptions() With {.WriteIndented = True})
            snapshot.Available = True
        Catch ex As Exception
            snapshot.Available = False
            snapshot.Reason = ex.Message
        End Try

        Return snapshot
    End Function

    ' Resolve the design tab whose state is to be reported: the SELECTED tab, by its
    ' index within the TabControl. When the rightmost "+" tab is selected, or nothing
    ' is selected, the first design tab is reported instead.
    Private Function ActiveDesignForFeedback() As DesignTabData
        ' With no designs there is nothing to report, and BuildFeedbackDesignSnapshot turns this
        ' Nothing into its no-open-design result.
        If _designs Is Nothing OrElse _designs.Count = 0 Then
            Return Nothing
        End If

        ' -1 stands for no usable selection. Any exception while reading the tab control also
        ' leaves it at -1.
        Dim selectedIndex As Integer = -1
        Try
            If Me.DesignTabs IsNot Nothing Then
                ' Selecting "+" tab means that no design is selected
                If _plusTab IsNot Nothing AndAlso Me.DesignTabs.SelectedItem Is _plusTab Then
                    selectedIndex = -1
                Else
                    selectedIndex = Me.DesignTabs.SelectedIndex
                End If
            End If
        Catch
            selectedIndex = -1
        End Try

        ' No selection or the "+" tab: default to the FIRST design tab
        If selectedIndex < 0 OrElse selectedIndex >= _designs.Count Then
            ' Example with three designs and "+" at index 3: selecting "+" gives -1, so
            ' _designs(0) is reported. An index of 3 or more, past the last design, also falls
            ' back to the first design.
            Return _designs(0)
        End If
        ' A SelectedIndex of 1 reports _designs(1), the design at the same position in the list.
        Return _designs(selectedIndex)
    End Function

    ' Compose the environment manifest: plain text, one fact per line, readable at a
    ' glance. The top portion reports the application/environment, the middle reports
    ' the open designs, and the last portion walks the active design's designer tabs
    ' with a one-line status for each (realized or never opened) and the state of the
    ' Link toggles.
    Private Function BuildFeedbackManifest(ByVal designData As DesignTabData) As String
        Dim sb As New System.Text.StringBuilder()

        sb.AppendLine("FenneLio environment manifest")
        ' Local time in a fixed year-month-day, 24-hour pattern.
        sb.AppendLine("Generated: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.AppendLine()

        ' Environment / Application data
        sb.AppendLine("Build:            " & SafeValue(AddressOf FeedbackEnvironment.AppVersion))
        ' Each environment fact goes through SafeValue. A lookup that throws, or returns a blank,
        ' prints "(unavailable)" on its own line, and the rest of the manifest still builds.
        sb.AppendLine("OS:               " & SafeValue(AddressOf FeedbackEnvironment.OsDescription))
        sb.AppendLine("Install folder:   " & SafeValue(Function() AppContext.BaseDirectory))
        sb.AppendLine("Database:         " & SafeValue(Function() FindDatabasePath()))
        ' Reports only whether a context object exists, not whether the database can actually be
        ' reached.
        sb.AppendLine("Database open:    " & SafeValue(Function() If(_dbContext IsNot Nothing, "Yes", "No")))
        sb.AppendLine("Project:          " & SafeValue(Function() ProjectPathForManifest()))
        sb.AppendLine()

        ' Open "Design" Tabs
        sb.AppendLine("Designs open:     " & SafeValue(Function() If(_designs IsNot Nothing, _designs.Count.ToString(), "0")))
        ' With no active design the manifest ends here, so the designer-tab and Link sections are
        ' left out entirely.
        If designData Is Nothing Then
            sb.AppendLine("Active design:    (none)")
            Return sb.ToString()
        End If
        ' Only a Nothing name becomes "(unnamed)". Any other string, including an empty one, is
        ' printed as it is.
        sb.AppendLine("Active design:    " & If(designData.DesignName, "(unnamed)"))
        sb.AppendLine()

        ' Designer Tab states (Realized yes/no, Link status yes/no)
        sb.AppendLine("Designer tabs realized in this design:")
        ' These keys must match the ones each designer tab registers when created.
        ' "DiaphragmDesignerControl" is the key CreateDiaphragmTabPage uses.
        sb.AppendLine("  Spider designer:     " & RealizedFlag(designData, "SpiderDesignerControl"))
        sb.AppendLine("  Diaphragm designer:  " & RealizedFlag(designData, "DiaphragmDesignerControl"))
        ' The Reverse FenneLio status comes from its own helper. SafeValue wraps it, so an exception
        ' or blank result there prints "(unavailable)".
        sb.AppendLine("  Reverse FenneLio:       " & SafeValue(Function() (New ManifestContext With {.Window = Me, .Design = designData}).ReverseControlLabel()))
        sb.AppendLine()

        ' Link Flags
        sb.AppendLine("Link state:")
        ' Link toggles are CheckBox entries stored in the same Controls dictionary. CheckState
        ' reports a missing key and a non-CheckBox entry as separate outcomes.
        sb.AppendLine("  Spider link bar:     " & CheckState(designData, "SpiderLinkBarCheck"))
        sb.AppendLine("  Spider link (ID pg): " & CheckState(designData, "SpiderLinkDesign"))
        sb.AppendLine("  Diaphragm link:      " & CheckState(designData, "DiaphragmLinkDesign"))

        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------------------
    '                 ***** MANIFEST STATUS HELPERS *****
    '
    ' These helpers read the designData.Controls dictionary WITHOUT realizing
    ' controls - they report only what has already been created, so taking the
    ' diagnostic never opens a designer tab as a side effect.
    ' ---------------------------------------------------------------------------

    ' Report whether a designer control has been realized (opened) in this design.
    ' A tab that has never been opened is simply absent from Controls and reports
    ' "No (tab never opened)" - distinguishing an unopened tab from a realized one.
    Private Function RealizedFlag(ByVal designData As DesignTabData, ByVal controlKey As String) As String
        Try
            If designData Is Nothing OrElse designData.Controls Is Nothing Then
                Return "(unavailable)"
            End If
            ' A key that is present but mapped to Nothing counts the same as an absent key and
            ' reports the tab as never opened.
            If designData.Controls.ContainsKey(controlKey) AndAlso designData.Controls(controlKey) IsNot Nothing Then
                Return "Yes"
            End If
            Return "No (tab never opened)"
        Catch
            Return "(unavailable)"
        End Try
    End Function

    ' Report the Link toggle state of a designer as Checked / Unchecked, or note
    ' that the control (or the checkbox itself) is not available.
    Private Function CheckState(ByVal designData As DesignTabData, ByVal controlKey As String) As String
        ' Possible results: "(unavailable)" for a missing design, dictionary or a read failure;
        ' "(control not present)" for an absent key; "(not a checkbox)" for another type;
        ' otherwise the checked state.
        Try
            If designData Is Nothing OrElse designData.Controls Is Nothing Then
                Return "(unavailable)"
            End If
            If Not designData.Controls.ContainsKey(controlKey) Then
                Return "(control not present)"
            End If
            Dim linkBox As CheckBox = TryCast(designData.Controls(controlKey), CheckBox)
            If linkBox Is Nothing Then
                Return "(not a checkbox)"
            End If
            ' An indeterminate checkbox, whose IsChecked is Nothing, reports "Unchecked".
            Return If(linkBox.IsChecked.GetValueOrDefault(), "Checked", "Unchecked")
        Catch
            Return "(unavailable)"
        End Try
    End Function

    ' The currently open project path for the manifest, or a plain note when none is open.
    Private Function ProjectPathForManifest() As String
        Try
            ' DriversPath is the only project detail reported. A blank path prints a note instead
            ' of an empty line.
            If _currentProject Is Nothing Then Return "(no project open)"
            ' _currentProject.DriversPath: The Project folder path (specified by the file name, minus the extension)
            Dim projectPath As String = _currentProject.DriversPath
            If String.IsNullOrWhiteSpace(projectPath) Then Return "(no project path)"
            Return projectPath
        Catch
            Return "(unavailable)"
        End Try
    End Function

    ' Evaluate a value lookup, returning a readable placeholder (rather than throwing)
    ' when the value cannot be obtained - so a failure in one diagnostic fact never
    ' disrupts the rest of the manifest.
    Private Function SafeValue(ByVal getter As Func(Of String)) As String
        Try
            Dim value As String = getter()
            ' Example: a getter returning "" or "   " prints "(unavailable)", as does one that
            ' throws, while "0" prints as "0". Each fact is evaluated separately, so one failure
            ' affects only its own line.
            Return If(String.IsNullOrWhiteSpace(value), "(unavailable)", value)
        Catch
            Return "(unavailable)"
        End Try
    End Function

    ' ---------------------------------------------------------------------------
    '             ***** OPEN DESIGN FEEDBACK SUBMIT WINDOW AND SEND *****
    '
    '   Read the FeedBackWindow XAML file and see how the selections here are applied
    ' ---------------------------------------------------------------------------

    ' Help ▸ Report a Bug: open the feedback window in Bug Report mode. The window is
    ' modeless so the user may keep working in FenneLio while it is open; ShowFeedbackDialog
    ' raises the already-open window instead of stacking a second copy.
    Private Sub HelpReportBug(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' True selects Bug Report mode in a newly created feedback window.
        ShowFeedbackDialog(True)
    End Sub

    ' Help ▸ Request a Feature: open the feedback window in Feature Request mode, with the
    ' same once-at-a-time behavior as Report a Bug.
    Private Sub HelpRequestFeature(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' False selects Feature Request mode in a newly created feedback window.
        ShowFeedbackDialog(False)
    End Sub

    ' Open (or restore) the feedback window. Shared by both Help menu entries.
    Private Sub ShowFeedbackDialog(ByVal isBug As Boolean)
        Try
            ' If the feedback window is already open, restore and activate it
            '  with its contents so the user can continue editing it.
            If _feedbackWindow IsNot Nothing AndAlso _feedbackWindow.IsBug = isBug Then
                ' An open window of the asked kind is reused as it stands, restored from minimized
                ' if needed. Asking for the other kind opens a new window beside it.
                If _feedbackWindow.WindowState = WindowState.Minimized Then
                    _feedbackWindow.WindowState = WindowState.Normal
                End If
                _feedbackWindow.Activate()
                Return
            End If

            ' Owner = Me keeps the feedback window above the main window and minimizes it along
            ' with the main window. Show, rather than ShowDialog, keeps it modeless.
            Dim feedback As New FeedbackWindow(isBug) With {
                .Owner = Me
            }
            _feedbackWindow = feedback
            ' Clearing the field on Closed is what lets the next menu choice create a new window.
            ' Without it, the field would keep pointing at a closed window, and later calls would
            ' try to reuse it.
            AddHandler feedback.Closed, Sub()
                                            If _feedbackWindow Is feedback Then _feedbackWindow = Nothing
                                        End Sub
            feedback.Show()
        Catch ex As Exception
            ' On failure the field is cleared so the next attempt starts from scratch, and the
            ' user sees a warning with the exception message instead of an unhandled exception.
            _feedbackWindow = Nothing
            MessageBox.Show(Me, "Could not open the feedback window:" & vbLf & ex.Message, "FenneLio",
                MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

' ---------------------------------------------------------------------------
#End Region

End Class
