' Builds the ribbon and menu template for a grid row, adding tabs, sections and buttons based on
' what the row's source object is and how the row is shown. It refreshes the source and returns
' early when that source is missing or invalid. It then runs a series of separate checks, each of
' which fetches or creates a named tab and section and adds buttons whose function calls go to
' this row, the session or the source object. Midway it passes the template to the source object's
' own GetRibbonTemplate, and afterwards it may move that object's Save, Save As and Close buttons
' onto this row. Tabs and sections are fetched by name, so several checks can add to the same
' "Home" or "Create/Add" tab.
Imports ElviNo
Imports System.ComponentModel

Partial Public Class VeltaNoGridRow
    Implements ElviNo.VeltaNoInterfaces.IVeltaNoGridRowItem, ElviNo.VeltaNoInterfaces.IVeltaNoMenuCaller

    ''' <summary>
    ''' Fills the template it is given, or a new one if none is passed, and returns it. Callers can
    ''' therefore chain several contributors into one template. Because most additions go through
    ''' GetOrCreate calls, items land in existing tabs and sections of a passed template rather than
    ''' in duplicates of them.
    ''' </summary>
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate Implements IVeltaNoMenuCaller.GetRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New ElviNo.VeltaNoMenuAndRibbonTemplate
        End If

        ' The source object is refreshed before anything reads SourceVeltaNoObject, so every later
        ' check sees the current source rather than one cached earlier.
        RefreshSourceObject()

        ' A missing or invalid source yields the template unchanged, which is empty when none was
        ' passed. Later blocks dereference SourceVeltaNoObject without further null checks, so this
        ' guard must stay first.
        If SourceVeltaNoObject Is Nothing OrElse (SourceVeltaNoObject.IsValid = False) Then
            Return UIMenuAndRibbonTemplate
        End If

        ' Query buttons are added only while the tree view is shown. Even then, an empty
        ' ExplorerQueries dictionary adds nothing, and the Show tab is not adjusted.
        If GetView.TreeViewShown Then
            Dim ExplorerQueries As Dictionary(Of String, ElviNo.VeltaNoExplorerQuery) = SourceVeltaNoObject.ExplorerQueries
            If ExplorerQueries.Count > 0 Then
                For Each Query As KeyValuePair(Of String, ElviNo.VeltaNoExplorerQuery) In ExplorerQueries
                    Dim ExplorerQuery As ElviNo.VeltaNoExplorerQuery = Query.Value
                    ' Each explorer query adds its own button through this row, and the returned
                    ' button's check state is set straight away.
                    Dim QueryButton As ElviNo.VeltaNoRibbonItem = ExplorerQuery.AddToRibbonTemplate(Me, UIMenuAndRibbonTemplate)
                    ' A query shows as checked exactly when a matching executed query is found for
                    ' it, so the checked states mirror which queries are currently applied.
                    If GetCorrespondingExecutedQuery(ExplorerQuery) IsNot Nothing Then
                        QueryButton.Status = ElviNo.VeltaNoRibbonItem.Statuses.Checked
                    Else
                        QueryButton.Status = ElviNo.VeltaNoRibbonItem.Statuses.NotChecked
                    End If
                Next
                ' The Show tab is looked up with False and used without a null check, so a tab
                ' named "Show" must already be in the template once the query buttons have been
                ' added.
                Dim ShowTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Show", False)
                ' Large items are limited to three per column on the Show tab.
                ShowTab.MaxLargeItemsPerColumn = 3

                Dim ShowRevisionsSection As ElviNo.VeltaNoRibbonTabSection = ShowTab.GetSectionByName("Revisions")
                If ShowRevisionsSection IsNot Nothing Then
                    ' Moves the Revisions section to the last index. With four sections, for
                    ' example, it goes to index 3, so it always ends up after the query sections.
                    ShowTab.MoveSection(ShowRevisionsSection, ShowTab.Sections.Count - 1)
                End If

                Dim ClearSection = ShowTab.GetOrCreateSection("Clear")
                ' A single "Clear queries" button dispatches cstClearQueries to this row. It uses
                ' the same value as its icon name and its function call.
                ClearSection.GetorCreateRibbonItem(, False, cstClearQueries, , "Clear queries", Me, cstClearQueries, False)

            End If
        End If

        ' Only a class catalogue source gets the Create Part button.
        Dim SourceClassCatalogue As ElviNo.VeltaNoClassCatalogue = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoClassCatalogue)
        If SourceClassCatalogue IsNot Nothing Then
            Dim HomeTabl As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim Section = HomeTabl.GetOrCreateSection("Create Part")
            ' The label comes from the parent's "Name" setting, so a parent whose Name is "Cable"
            ' yields "Create new Cable". Parent and that setting are used without null checks.
            Section.GetorCreateRibbonItem(, , "AddComponentLarge", ElviNo.VeltaNoRibbonItem.Sizes.Large, "Create new " & SourceVeltaNoObject.Parent.GetSettingByName("Name").Value, Me, cstCreateCataloguePart)
        End If

        If DoesSourceObjectHasCatalogue(SourceVeltaNoObject) Then
            Dim CreateAddTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
            CreateAddTab.MaxLargeItemsPerColumn = 1
            Dim AddProjectOrTemplate As Boolean = True
            ' AddProjectOrTemplate is always True, so this branch runs only when the source object
            ' is the session itself.
            If AddProjectOrTemplate = (SourceVeltaNoObject Is SourceVeltaNoObject.Session) Then
                Dim OpenProjectSectionTemplate As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("Project section")
                ' Open Project goes to this row. The creation button added next goes to the
                ' session instead.
                Dim OpenProject = OpenProjectSectionTemplate.GetorCreateRibbonItem(, , cstOpenProject, ElviNo.VeltaNoRibbonItem.Sizes.Large, "Open Project", Me, cstOpenProject)
                If VeltaNoGlobalStuff.Session.CompositionRules.ContainsKey("Project") Then
                    Dim compositionRule As ElviNo.VeltaNoCompositionRule = VeltaNoGlobalStuff.Session.CompositionRules("Project")
                    ' The function call combines cstCreateSubItem with the class name "Project".
                    ' The composition rule object is passed where the other calls pass label text,
                    ' and multiple callers are disallowed.
                    Dim FunctionCall = ElviNo.VeltaNoRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, "Project")
                    Dim AddProjectButton = OpenProjectSectionTemplate.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, compositionRule.IconName, ElviNo.VeltaNoRibbonItem.Sizes.Large, compositionRule, VeltaNoGlobalStuff.Session, FunctionCall)
                End If
                ' This button goes to the session with the plain "CreateProjectFromTemplate" call.
                ' It is added even when the session has no "Project" composition rule.
                Dim CreateProjectFromTemplate As ElviNo.VeltaNoRibbonItem = OpenProjectSectionTemplate.GetorCreateRibbonItem(, , "CreateProjectFromTemplate", , "Create project from template", VeltaNoGlobalStuff.Session, "CreateProjectFromTemplate")

                Dim OpenSystemSectionTemplate As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("System section")
                Dim OpenSystemTemplate As ElviNo.VeltaNoRibbonItem
                OpenSystemTemplate = OpenSystemSectionTemplate.GetorCreateRibbonItem(, , "OpenSystem", ElviNo.VeltaNoRibbonItem.Sizes.Large, "Open System", Me, "OpenSystem")
                ' The System section follows the same pattern as the Project section: an open
                ' button on this row, a session creation button only if a "System" rule exists,
                ' and a template button on the session.
                If VeltaNoGlobalStuff.Session.CompositionRules.ContainsKey("System") Then
                    Dim compositionRule As ElviNo.VeltaNoCompositionRule = VeltaNoGlobalStuff.Session.CompositionRules("System")

                    Dim FunctionCall = ElviNo.VeltaNoRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, "System")
                    Dim OpenSystemButton = OpenSystemSectionTemplate.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, compositionRule.IconName, ElviNo.VeltaNoRibbonItem.Sizes.Large, compositionRule, VeltaNoGlobalStuff.Session, FunctionCall)
                End If
                Dim CreateSystemFromTemplate As ElviNo.VeltaNoRibbonItem = OpenSystemSectionTemplate.GetorCreateRibbonItem(, , "CreateSystemFromTemplate", , "Create system from template", VeltaNoGlobalStuff.Session, "CreateSystemFromTemplate")

                Dim OpenSectionTemplate As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("Open section")
                Dim OpenSavedObject As ElviNo.VeltaNoRibbonItem
                ' "Open item from Catalogue" goes to this row through cstOpenSavedObject.
                OpenSavedObject = OpenSectionTemplate.GetorCreateRibbonItem(, , "OpenComponent", , "Open item from Catalogue", Me, cstOpenSavedObject)

            End If
        End If

        ' The source object adds its own items here, and the template it returns replaces the
        ' local reference. Everything below works on that returned template, including the Save,
        ' Save As and Close lookups.
        UIMenuAndRibbonTemplate = SourceVeltaNoObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim SaveButton As ElviNo.VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Save")
        If SaveButton IsNot Nothing Then
            ' When the row is shown from the catalogue, the Save button is removed from its
            ' section altogether, so saving is not offered there.
            If IsShownFromCatalogue() Then
                SaveButton.ParentRibbonTabSection.RemoveRibbonItemByFunctionCall(SaveButton.FunctionCall)
            Else
                ' Only the first caller that is the source object is considered. If it is a
                ' graphical object, the row takes its place as caller, so the command runs through
                ' this row.
                For Each Caller As ElviNo.VeltaNoInterfaces.IVeltaNoMenuCaller In SaveButton.CallerObjects
                    If Caller Is SourceVeltaNoObject Then
                        Dim SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(Caller, ElviNo.VeltaNoGraphicalObject)
                        If SourceGraphicalObject IsNot Nothing Then
                            SaveButton.CallerObjects.Remove(Caller)
                            SaveButton.CallerObjects.Add(Me)
                        End If
                        ' The loop is left right after the collection is changed, so enumeration
                        ' never continues over the modified caller list. A non-graphical match
                        ' also ends the search.
                        Exit For
                    End If
                Next
            End If
        End If
        Dim SaveAsButton As ElviNo.VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("SaveAs")
        If SaveAsButton IsNot Nothing Then
            ' Save As gets the same caller swap as Save, but it is never removed for catalogue
            ' rows.
            For Each Caller As ElviNo.VeltaNoInterfaces.IVeltaNoMenuCaller In SaveAsButton.CallerObjects
                If Caller Is SourceVeltaNoObject Then
                    Dim SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(Caller, ElviNo.VeltaNoGraphicalObject)
                    If SourceGraphicalObject IsNot Nothing Then
                        SaveAsButton.CallerObjects.Remove(Caller)
                        SaveAsButton.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
        End If
        ' Close gets the same caller swap first. For catalogue rows the next block then overrides
        ' it completely.
        Dim CloseButton As ElviNo.VeltaNoRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Close")
        If CloseButton IsNot Nothing Then
            For Each Caller As ElviNo.VeltaNoInterfaces.IVeltaNoMenuCaller In CloseButton.CallerObjects
                If Caller Is SourceVeltaNoObject Then
                    Dim SourceGraphicalObject As ElviNo.VeltaNoGraphicalObject = TryCast(Caller, ElviNo.VeltaNoGraphicalObject)
                    If SourceGraphicalObject IsNot Nothing Then
                        CloseButton.CallerObjects.Remove(Caller)
                        CloseButton.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
            ' For catalogue rows the Close button is relabelled as a hide action, and this row
            ' becomes its only caller, whatever callers the swap left behind.
            If IsShownFromCatalogue() Then
                CloseButton.IconName = "HideItem"
                CloseButton.ItemText = "Hide from catalogue."
                CloseButton.CallerObjects.Clear()
                CloseButton.CallerObjects.Add(Me)
            End If
        End If


        If SourceVeltaNoWorkObject IsNot Nothing Then
            ' The Or operators evaluate all three IsSubClassOf calls. A Project, Folder or System
            ' work object gets a "New sheet" button that goes to this row.
            If SourceVeltaNoWorkObject.Class.IsSubClassOf("Project") Or
                    SourceVeltaNoWorkObject.Class.IsSubClassOf("Folder") Or
                    SourceVeltaNoWorkObject.Class.IsSubClassOf("System") Then
                Dim SheetTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                SheetTab.MaxLargeItemsPerColumn = 1
                Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = SheetTab.GetOrCreateSection("Item creation")
                Dim SheetButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddSheetLarge", , "New sheet", Me, cstCreateSheet)
            End If
        End If

        Dim WorkSourceObject As ElviNo.VeltaNoWorkObject = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
        ' Read-only work objects get no creation buttons from their class composition rules.
        If WorkSourceObject IsNot Nothing AndAlso (WorkSourceObject.ReadOnly = False) Then

            Dim CompositionRules As ElviNo.VeltaNoDictionary = WorkSourceObject.Class.AllCompositionRules

            If CompositionRules.Count > 0 Then
                ' Tab and section are resolved lazily from the first rule that is visible and
                ' user-creatable, and every later rule reuses them. For example, if rule A names
                ' "Create/Add"/"Item creation" and rule B names "Home"/"Parts", both buttons land
                ' in Create/Add / Item creation. No tab is created if no rule qualifies.
                Dim CreateAddTab As ElviNo.VeltaNoRibbonTab = Nothing
                Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = Nothing
                For Each CompositionRule As ElviNo.VeltaNoCompositionRule In CompositionRules.List
                    If CompositionRule.Hidden = False AndAlso CompositionRule.AllowUserCreate Then
                        If CreateAddTab Is Nothing Then
                            CreateAddTab = UIMenuAndRibbonTemplate.GetOrCreateTab(CompositionRule.RibbonTab)
                        End If
                        If ItemCreationSection Is Nothing Then
                            ItemCreationSection = CreateAddTab.GetOrCreateSection(CompositionRule.RibbonTabSection)
                        End If

                        ' Each button's function call combines cstCreateSubItem with the rule's
                        ' class name. Because the rule itself is passed as the label argument, it
                        ' also supplies the button's text.
                        Dim FunctionCall = ElviNo.VeltaNoRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, CompositionRule.ClassName)
                        Dim AddButton = ItemCreationSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, False, CompositionRule.IconName, VeltaNoRibbonItem.Sizes.Large, CompositionRule, Me, FunctionCall)
                    End If
                Next
            End If

        End If

        If SourceVeltaNoWorkObject IsNot Nothing Then
            ' Terminal strips get a ground terminal button whose call goes to the work object
            ' itself, not to this row.
            If SourceVeltaNoWorkObject.Class.IsSubClassOf("Terminal Strip") Then
                Dim CreateAddTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                CreateAddTab.MaxLargeItemsPerColumn = 1
                Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
                Dim AddGroundTerminalButton = ItemCreationSection.GetorCreateRibbonItem(, , "AddGroundTerminal", , "New ground terminal", SourceVeltaNoWorkObject, "AddGroundTerminal")
            End If
        End If

        Dim SourceWorkObject As ElviNo.VeltaNoWorkObject = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)
        ' Graphical blocks are excluded from the whole assign block below, even when they are work
        ' objects.
        Dim SourceBlock As ElviNo.VeltaNoGraphicalBlock = TryCast(SourceWorkObject, ElviNo.VeltaNoGraphicalBlock)
        If SourceWorkObject IsNot Nothing AndAlso SourceBlock Is Nothing Then
            ' The And operator evaluates both conditions. Catalogue assignment is offered only for
            ' non-root objects that have a catalogue ID property.
            If SourceWorkObject.IsRootObject = False And SourceWorkObject.CatalogueIDProperty IsNot Nothing Then
                Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim CatalogueSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignFromCatalogueButton As ElviNo.VeltaNoRibbonItem =
                        CatalogueSection.GetorCreateRibbonItem(, , "CatalogueLarge", , "Assign from catalogue", Me, "AssignFromCatalogue")
            End If
            ' Location assignment is offered for non-root objects that can be located. Unassign is
            ' added only when the object is already in a location and can be unlocated, and merge
            ' only when the selected items are locations.
            If SourceWorkObject.IsRootObject = False And SourceWorkObject.CanBeLocated Then
                Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim LocationSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignButton As ElviNo.VeltaNoRibbonItem =
                        LocationSection.GetorCreateRibbonItem(, , "PanelLarge", , "Assign to location", Me, "AssignToLocation")
                If SourceWorkObject.LocatedIn IsNot Nothing AndAlso SourceWorkObject.CanBeUnlocated Then
                    Dim UnregisterButton As ElviNo.VeltaNoRibbonItem =
                            LocationSection.GetorCreateRibbonItem(, , "UnassignFromLocation", , "Unassign from location", Me, "UnassignFromLocation")
                End If
                If AreSelectedItemsLocations() Then
                    Dim MergeButton As ElviNo.VeltaNoRibbonItem =
                            LocationSection.GetorCreateRibbonItem(, , "MergeLocations", , "Merge locations", Me, "MergeLocations")
                End If
            End If
            ' Every non-root work object gets "Assign to function", which goes to the work object.
            If SourceWorkObject.IsRootObject = False Then
                Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim AssociationSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignToFunctionButton As ElviNo.VeltaNoRibbonItem =
                        AssociationSection.GetorCreateRibbonItem(, , "FunctionLarge", , "Assign to function", SourceWorkObject, "AssignToFunction")
                ' The unassign button appears only when at least one function is associated. It is
                ' flagged to allow one or more callers.
                If SourceWorkObject.AssociatedFunctions.Count > 0 Then
                    Dim UnassignFunctionButton As ElviNo.VeltaNoRibbonItem =
                            AssociationSection.GetorCreateRibbonItem(, ElviNo.VeltaNoRibbonItem.MulipleCallersStatuses.allow_one_or_more_callers, "UnassignFunction", , "Unassign functions", SourceWorkObject, "UnassignFromFunction")
                End If

            End If

        End If

        ' Root work objects get terminal strip, system and cabling buttons only when the selected
        ' object is a project or system.
        If SourceVeltaNoObject.IsRootObject Then
            Dim SourceMajorComponent As ElviNo.VeltaNoWorkObject = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoWorkObject)

            If SourceMajorComponent IsNot Nothing Then
                If IsSelectedObjectProjectOrSystem() Then
                    Dim SystemTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                    Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = SystemTab.GetOrCreateSection("Item creation")
                    Dim AddTerminalStripToProjectOrSystem As ElviNo.VeltaNoRibbonItem
                    AddTerminalStripToProjectOrSystem = ItemCreationSection.GetorCreateRibbonItem(, , "AddTerminalStripLarge", , "Add Terminal Strip", Me, "CreateTerminalStrip")
                    Dim AddingSystem As ElviNo.VeltaNoRibbonItem
                    AddingSystem = ItemCreationSection.GetorCreateRibbonItem(, , "AddSystem", , "Add System", Me, "AddSystem")

                    Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                    Dim ProcessSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")
                    ' Cabling processing goes under Home / "Process functions" and dispatches
                    ' "UpdateCabling" to this row.
                    Dim ProcessSystemButtom As ElviNo.VeltaNoRibbonItem = ProcessSection.GetorCreateRibbonItem(, , "ProcessCabling", , "Process cabling", Me, "UpdateCabling")
                End If
            End If
        End If

        ' The online catalogue button appears only when the executed query is a class catalogue
        ' query.
        If IsExecuteQueryClassCatalogueQuery() Then
            Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim PartSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Part features")
            Dim OnLineCatalogueButton As ElviNo.VeltaNoRibbonItem = PartSection.GetorCreateRibbonItem(, , "OnLineCatalogue", , "Reach online parts catalogue", Me, cstReachCommunityCatalogue)
        End If

        ' A root object whose child configuration tools have a draft current revision gets "Add
        ' Option".
        If SourceVeltaNoObject.ChildConfigurationTools IsNot Nothing AndAlso
                SourceVeltaNoObject.IsRootObject() Then
            If SourceVeltaNoObject.ChildConfigurationTools.CurrentRevision.Status = ElviNo.VeltaNoRevision.RevisionStatus.Draft Then
                Dim ConfigurationManagementtab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
                Dim ConfigurationItemCreationSection As ElviNo.VeltaNoRibbonTabSection = ConfigurationManagementtab.GetOrCreateSection("Item creation")
                Dim CreateOptionButton As ElviNo.VeltaNoRibbonItem = ConfigurationItemCreationSection.GetorCreateRibbonItem(, , "CreateOptionLarge", , "Add Option", Me, "CreateOption")
            End If
        End If

        ' The same button is reached another way when the source is itself the configuration
        ' tools: its parent must be a root object and its current revision a draft. Both paths use
        ' the same tab, section, icon and "CreateOption" call.
        Dim ConfigurationTools As ElviNo.VeltaNoConfigurationTools = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoConfigurationTools)
        If ConfigurationTools IsNot Nothing Then
            If ConfigurationTools.Parent IsNot Nothing AndAlso ConfigurationTools.Parent.IsRootObject Then
                If ConfigurationTools.CurrentRevision.Status = ElviNo.VeltaNoRevision.RevisionStatus.Draft Then
                    Dim ConfigurationManagementTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
                    Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = ConfigurationManagementTab.GetOrCreateSection("Item creation")
                    Dim CreateOptionButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "CreateOptionLarge", , "Add Option", Me, "CreateOption")
                End If
            End If
        End If

        Dim SourceTerminal As ElviNo.VeltaNoTerminal = TryCast(SourceVeltaNoObject, ElviNo.VeltaNoTerminal)
        If SourceTerminal IsNot Nothing Then
            Dim TerminalStripToolsTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim GeneralSection As ElviNo.VeltaNoRibbonTabSection = TerminalStripToolsTab.GetOrCreateSection("General")
            ' Terminal grouping is offered only when the parent query allows moving children, and
            ' the button is flagged to allow two or more callers. ParentQuery is read without a
            ' null check.
            If ParentQuery.AllowMoveChildren Then
                Dim GroupSelection As ElviNo.VeltaNoRibbonItem = GeneralSection.GetorCreateRibbonItem(, ElviNo.VeltaNoRibbonItem.MulipleCallersStatuses.allow_two_or_more_callers, "GroupSelection", , "Group terminals", Me, cstGroupSelectedTerminals)
            End If
        End If

        If SourceVeltaNoWorkObject IsNot Nothing Then
            If SourceVeltaNoWorkObject.Class.IsSubClassOf("Terminal strip element") Then
                ' Insert buttons for terminal strip elements need a parent strip. All five calls
                ' go to this row.
                If SourceVeltaNoWorkObject.ParentTerminalStrip IsNot Nothing Then
                    Dim TerminalStripCreateAddTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                    Dim InsertSection As ElviNo.VeltaNoRibbonTabSection = TerminalStripCreateAddTab.GetOrCreateSection("Insert")
                    Dim AddGroupMarkerButton As ElviNo.VeltaNoRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminalStripGroupMarker", , "Insert group marker", Me, "InsertGroupMarker")
                    Dim AddTerminalButton As ElviNo.VeltaNoRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminal", , "Insert terminal", Me, "InsertTerminal")
                    Dim AddEndStopButton As ElviNo.VeltaNoRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddEndStop", , "Insert end stop", Me, "InsertEndStop")
                    Dim AddSeparatorButton As ElviNo.VeltaNoRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminalSeparator", , "Insert separator", Me, "InsertSeparator")
                    Dim AddGroundTerminalButton As ElviNo.VeltaNoRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddGroundTerminal", , "Insert ground terminal", Me, "InsertGroudTerminal")
                End If
            End If
        End If

        ' Reset link appears under Home / "Unlink objects" only when the selected objects are
        ' linked.
        If AreSelectedObjectsLinked() Then
            Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim UnlinkSection As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Unlink objects")
            Dim UnlinkButton As ElviNo.VeltaNoRibbonItem = UnlinkSection.GetorCreateRibbonItem(, , "ResetLink", , "Reset link", Me, "ResetLink")
        End If

        ' The I/O list import for a project or system and the wiring import for a PLC share the
        ' Import/Export "PLC Process" section. Only the first of them sets one large item per
        ' column.
        If IsSelectedObjectProjectOrSystem() Then
            Dim ImportExportTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
            ImportExportTab.MaxLargeItemsPerColumn = 1
            Dim PLCProcessSection As ElviNo.VeltaNoRibbonTabSection = ImportExportTab.GetOrCreateSection("PLC Process")
            Dim ImportIOList As ElviNo.VeltaNoRibbonItem = PLCProcessSection.GetorCreateRibbonItem(, , "ImportIOLarge", , "Import I/O list", Me, "ImportIOList", False)
        End If

        ' The wiring list is imported into the selected PLC.
        If IsSelectedObjectPLC() Then
            Dim PLCProcessSection As ElviNo.VeltaNoRibbonTabSection = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export").GetOrCreateSection("PLC Process")
            Dim ImportConnectivity As ElviNo.VeltaNoRibbonItem = PLCProcessSection.GetorCreateRibbonItem(, , "ImportConnectivity", , "Import wiring", Me, "ImportConnectivity", False)
        End If

        ' A system folder gets a graphical grouping button in Create/Add / Item creation.
        If IsSystemFolder Then
            Dim CreateAddTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
            Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
            Dim AddGraphicalGroupingButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddGraphicalGrouping", , "Add graphical grouping", Me, "AddGraphicalGroupingToSystemFolder")
        End If

        Dim SelectedRevision As ElviNo.VeltaNoRevision = GetSelectedRevision()
        If SelectedRevision IsNot Nothing Then
            ' Forking goes into the "Create/Add" tab despite the variable's name, and only when
            ' the selected revision reports that it can be forked.
            If SelectedRevision.CanRevisionByForked Then
                Dim ConfigurationManagementTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = ConfigurationManagementTab.GetOrCreateSection("Item creation")
                Dim CreateRevisionButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "ForkRevision", , "Fork revision", Me, "ForkRevision")
            End If
        End If

        Dim SelectedRevisionItem As ElviNo.VeltaNoObject = GetSelectedPertinentRevisionItem()
        If SelectedRevisionItem IsNot Nothing Then
            ' Both the normal and the internal revision buttons appear together when the selected
            ' pertinent item can take a revision.
            If SelectedRevisionItem.CanAddRevision Then
                Dim CreateAddTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                Dim ItemCreationSection As ElviNo.VeltaNoRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
                Dim CreateRevisionButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddRevisionLarge", , "Add revision", Me, "CreateRevision")
                Dim CreateInternalRevisionButton As ElviNo.VeltaNoRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddInternalRevisionLarge", , "Add internal revision", Me, "CreateInternalRevision")
            End If
        End If

        ' The layout conversion button appears only in the heavy-layouts context, and only for
        ' rows with a work object. It passes a further trailing text argument after several
        ' skipped optional parameters.
        If IsShownInContextOf("Show components with heavy layouts") Then
            If SourceVeltaNoWorkObject IsNot Nothing Then
                Dim LayoutToolsTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")
                Dim ConvertingSection As ElviNo.VeltaNoRibbonTabSection = LayoutToolsTab.GetOrCreateSection("Convert")
                Dim ConvertBlockToImageButton As ElviNo.VeltaNoRibbonItem = ConvertingSection.GetorCreateRibbonItem(, , "ConvertLayoutToImage", , "Convert block drawing objects to single image.", Me, "ConvertBlockToImage", False, , , , "Convert layout to image.")
            End If
        End If

        ' The same template instance is returned after all additions, including whatever the
        ' source object's own GetRibbonTemplate contributed.
        Return UIMenuAndRibbonTemplate
    End Function


End Class
