Imports ElviNo
Imports System.ComponentModel

Partial Public Class SkyCadGridRow
    Implements ElviNo.SkyCadInterfaces.ISkyCadGridRowItem, ElviNo.SkyCadInterfaces.ISkyCadMenuCaller

    ''' <summary>
    ''' Adds this row's commands to the given template, or to a new one when none is passed, and
    ''' returns it. The source object's own GetRibbonTemplate result replaces the variable partway
    ''' through, so callers must use the returned template rather than the one they passed in.
    ''' </summary>
    Public Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.SkyCadMenuAndRibbonTemplate = Nothing) As ElviNo.SkyCadMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New ElviNo.SkyCadMenuAndRibbonTemplate
        End If

        ' The source object is refreshed before anything reads it. Every later check, starting
        ' with the validity test, depends on the current object.
        RefreshSourceObject()

        ' A missing or invalid source yields the template unchanged, which is empty when none was
        ' passed. Later blocks dereference SourceSkyCadObject without further null checks, so this
        ' guard must stay first.
        If SourceSkyCadObject Is Nothing OrElse (SourceSkyCadObject.IsValid = False) Then
            Return UIMenuAndRibbonTemplate
        End If

        ' Query buttons are offered only while the tree view is shown. The Show tab, its Revisions
        ' move and the Clear section are only touched when at least one explorer query exists.
        If GetView.TreeViewShown Then
            Dim ExplorerQueries As Dictionary(Of String, ElviNo.SkyCadExplorerQuery) = SourceSkyCadObject.ExplorerQueries
            If ExplorerQueries.Count > 0 Then
                For Each Query As KeyValuePair(Of String, ElviNo.SkyCadExplorerQuery) In ExplorerQueries
                    Dim ExplorerQuery As ElviNo.SkyCadExplorerQuery = Query.Value
                    Dim QueryButton As ElviNo.SkyCadRibbonItem = ExplorerQuery.AddToRibbonTemplate(Me, UIMenuAndRibbonTemplate)
                    ' A query button is drawn as checked when a matching query has already been
                    ' executed for this row, so it mirrors the current state rather than a
                    ' default.
                    If GetCorrespondingExecutedQuery(ExplorerQuery) IsNot Nothing Then
                        QueryButton.Status = ElviNo.SkyCadRibbonItem.Statuses.Checked
                    Else
                        QueryButton.Status = ElviNo.SkyCadRibbonItem.Statuses.NotChecked
                    End If
                Next
                ' The query buttons added above are expected to sit on the Show tab, which is
                ' looked up here without creating it.
                Dim ShowTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetRibbonTabByName("Show", False)
                ShowTab.MaxLargeItemsPerColumn = 3

                Dim ShowRevisionsSection As ElviNo.SkyCadRibbonTabSection = ShowTab.GetSectionByName("Revisions")
                If ShowRevisionsSection IsNot Nothing Then
                    ' Revisions is moved to the last index, Sections.Count - 1. With 4 sections it
                    ' goes to index 3, after the per-query sections.
                    ShowTab.MoveSection(ShowRevisionsSection, ShowTab.Sections.Count - 1)
                End If

                Dim ClearSection = ShowTab.GetOrCreateSection("Clear")
                ' The same constant serves as both icon name and function call.
                ClearSection.GetorCreateRibbonItem(, False, cstClearQueries, , "Clear queries", Me, cstClearQueries, False)

            End If
        End If

        Dim SourceClassCatalogue As ElviNo.SkyCadClassCatalogue = TryCast(SourceSkyCadObject, ElviNo.SkyCadClassCatalogue)
        If SourceClassCatalogue IsNot Nothing Then
            Dim HomeTabl As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim Section = HomeTabl.GetOrCreateSection("Create Part")
            ' The caption comes from the parent's "Name" setting. A parent named "Relay" gives
            ' "Create new Relay".
            Section.GetorCreateRibbonItem(, , "AddComponentLarge", ElviNo.SkyCadRibbonItem.Sizes.Large, "Create new " & SourceSkyCadObject.Parent.GetSettingByName("Name").Value, Me, cstCreateCataloguePart)
        End If

        If DoesSourceObjectHasCatalogue(SourceSkyCadObject) Then
            Dim CreateAddTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
            CreateAddTab.MaxLargeItemsPerColumn = 1
            Dim AddProjectOrTemplate As Boolean = True
            ' AddProjectOrTemplate is always True, so this reads True = (source Is session). It
            ' holds only when the selected object is the session itself.
            If AddProjectOrTemplate = (SourceSkyCadObject Is SourceSkyCadObject.Session) Then
                Dim OpenProjectSectionTemplate As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("Project section")
                Dim OpenProject = OpenProjectSectionTemplate.GetorCreateRibbonItem(, , cstOpenProject, ElviNo.SkyCadRibbonItem.Sizes.Large, "Open Project", Me, cstOpenProject)
                ' Creation buttons for projects and systems appear only when the session defines
                ' the matching composition rule. The open and create-from-template buttons are
                ' added either way.
                If SkyCadGlobalStuff.Session.CompositionRules.ContainsKey("Project") Then
                    Dim compositionRule As ElviNo.SkyCadCompositionRule = SkyCadGlobalStuff.Session.CompositionRules("Project")
                    Dim FunctionCall = ElviNo.SkyCadRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, "Project")
                    ' This button's caller is the session, not this row, so the create command
                    ' runs against the session.
                    Dim AddProjectButton = OpenProjectSectionTemplate.GetorCreateRibbonItem(, , compositionRule.IconName, ElviNo.SkyCadRibbonItem.Sizes.Large, compositionRule, SkyCadGlobalStuff.Session, FunctionCall)
                End If
                Dim CreateProjectFromTemplate As ElviNo.SkyCadRibbonItem = OpenProjectSectionTemplate.GetorCreateRibbonItem(, , "CreateProjectFromTemplate", , "Create project from template", SkyCadGlobalStuff.Session, "CreateProjectFromTemplate")

                Dim OpenSystemSectionTemplate As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("System section")
                Dim OpenSystemTemplate As ElviNo.SkyCadRibbonItem
                OpenSystemTemplate = OpenSystemSectionTemplate.GetorCreateRibbonItem(, , "OpenSystem", ElviNo.SkyCadRibbonItem.Sizes.Large, "Open System", Me, "OpenSystem")
                If SkyCadGlobalStuff.Session.CompositionRules.ContainsKey("System") Then
                    Dim compositionRule As ElviNo.SkyCadCompositionRule = SkyCadGlobalStuff.Session.CompositionRules("System")

                    Dim FunctionCall = ElviNo.SkyCadRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, "System")
                    Dim OpenSystemButton = OpenSystemSectionTemplate.GetorCreateRibbonItem(, , compositionRule.IconName, ElviNo.SkyCadRibbonItem.Sizes.Large, compositionRule, SkyCadGlobalStuff.Session, FunctionCall)
                End If
                Dim CreateSystemFromTemplate As ElviNo.SkyCadRibbonItem = OpenSystemSectionTemplate.GetorCreateRibbonItem(, , "CreateSystemFromTemplate", , "Create system from template", SkyCadGlobalStuff.Session, "CreateSystemFromTemplate")

                Dim OpenSectionTemplate As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("Open section")
                Dim OpenSavedObject As ElviNo.SkyCadRibbonItem
                OpenSavedObject = OpenSectionTemplate.GetorCreateRibbonItem(, , "OpenComponent", , "Open item from Catalogue", Me, cstOpenSavedObject)

            End If
        End If

        ' The source object adds its own items after the ones above and returns the template to
        ' continue with. The Save, SaveAs and Close handling below works on the items it added.
        UIMenuAndRibbonTemplate = SourceSkyCadObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        Dim SaveButton As ElviNo.SkyCadRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Save")
        If SaveButton IsNot Nothing Then
            If IsShownFromCatalogue() Then
                ' Items shown from the catalogue get no Save at all; the whole button is removed
                ' from its section.
                SaveButton.ParentRibbonTabSection.RemoveRibbonItemByFunctionCall(SaveButton.FunctionCall)
            Else
                ' When the source is a graphical object, the row takes the source's place as the
                ' caller, so the command is routed through this row.
                For Each Caller As ElviNo.SkyCadInterfaces.ISkyCadMenuCaller In SaveButton.CallerObjects
                    If Caller Is SourceSkyCadObject Then
                        Dim SourceGraphicalObject As ElviNo.SkyCadGraphicalObject = TryCast(Caller, ElviNo.SkyCadGraphicalObject)
                        If SourceGraphicalObject IsNot Nothing Then
                            SaveButton.CallerObjects.Remove(Caller)
                            SaveButton.CallerObjects.Add(Me)
                        End If
                        ' The loop ends right after Remove/Add. Continuing a For Each over a
                        ' collection it has just changed would throw for standard .NET
                        ' collections.
                        Exit For
                    End If
                Next
            End If
        End If
        Dim SaveAsButton As ElviNo.SkyCadRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("SaveAs")
        If SaveAsButton IsNot Nothing Then
            For Each Caller As ElviNo.SkyCadInterfaces.ISkyCadMenuCaller In SaveAsButton.CallerObjects
                If Caller Is SourceSkyCadObject Then
                    Dim SourceGraphicalObject As ElviNo.SkyCadGraphicalObject = TryCast(Caller, ElviNo.SkyCadGraphicalObject)
                    If SourceGraphicalObject IsNot Nothing Then
                        SaveAsButton.CallerObjects.Remove(Caller)
                        SaveAsButton.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
        End If
        Dim CloseButton As ElviNo.SkyCadRibbonItem = UIMenuAndRibbonTemplate.GetRibbonItemByFunctionCall("Close")
        If CloseButton IsNot Nothing Then
            For Each Caller As ElviNo.SkyCadInterfaces.ISkyCadMenuCaller In CloseButton.CallerObjects
                If Caller Is SourceSkyCadObject Then
                    Dim SourceGraphicalObject As ElviNo.SkyCadGraphicalObject = TryCast(Caller, ElviNo.SkyCadGraphicalObject)
                    If SourceGraphicalObject IsNot Nothing Then
                        CloseButton.CallerObjects.Remove(Caller)
                        CloseButton.CallerObjects.Add(Me)
                    End If
                    Exit For
                End If
            Next
            ' In catalogue view, Close becomes "Hide from catalogue". Its callers are reset to
            ' this row alone, which overrides the retargeting just done.
            If IsShownFromCatalogue() Then
                CloseButton.IconName = "HideItem"
                CloseButton.ItemText = "Hide from catalogue."
                CloseButton.CallerObjects.Clear()
                CloseButton.CallerObjects.Add(Me)
            End If
        End If


        If SourceSkyCadWorkObject IsNot Nothing Then
            ' Or evaluates all three IsSubClassOf calls. Any one match adds the New sheet button.
            If SourceSkyCadWorkObject.Class.IsSubClassOf("Project") Or
                    SourceSkyCadWorkObject.Class.IsSubClassOf("Folder") Or
                    SourceSkyCadWorkObject.Class.IsSubClassOf("System") Then
                Dim SheetTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                SheetTab.MaxLargeItemsPerColumn = 1
                Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = SheetTab.GetOrCreateSection("Item creation")
                Dim SheetButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddSheetLarge", , "New sheet", Me, cstCreateSheet)
            End If
        End If

        Dim WorkSourceObject As ElviNo.SkyCadWorkObject = TryCast(SourceSkyCadObject, ElviNo.SkyCadWorkObject)
        ' Read-only work objects get no sub-item creation buttons.
        If WorkSourceObject IsNot Nothing AndAlso (WorkSourceObject.ReadOnly = False) Then

            Dim CompositionRules As ElviNo.SkyCadDictionary = WorkSourceObject.Class.AllCompositionRules

            If CompositionRules.Count > 0 Then
                Dim CreateAddTab As ElviNo.SkyCadRibbonTab = Nothing
                Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = Nothing
                For Each CompositionRule As ElviNo.SkyCadCompositionRule In CompositionRules.List
                    If CompositionRule.Hidden = False AndAlso CompositionRule.AllowUserCreate Then
                        ' The tab and section come from the first visible, user-creatable rule.
                        ' Later rules are placed in that same section even when their own
                        ' RibbonTab or RibbonTabSection differ.
                        If CreateAddTab Is Nothing Then
                            CreateAddTab = UIMenuAndRibbonTemplate.GetOrCreateTab(CompositionRule.RibbonTab)
                        End If
                        If ItemCreationSection Is Nothing Then
                            ItemCreationSection = CreateAddTab.GetOrCreateSection(CompositionRule.RibbonTabSection)
                        End If

                        Dim FunctionCall = ElviNo.SkyCadRibbonItem.GetComplexeFunctionCall(cstCreateSubItem, CompositionRule.ClassName)
                        ' The rule object itself is passed as the caption argument. The function
                        ' call encodes the class name, so one handler serves every rule.
                        Dim AddButton = ItemCreationSection.GetorCreateRibbonItem(, , CompositionRule.IconName, , CompositionRule, Me, FunctionCall)
                    End If
                Next
            End If

        End If

        If SourceSkyCadWorkObject IsNot Nothing Then
            If SourceSkyCadWorkObject.Class.IsSubClassOf("Terminal Strip") Then
                Dim CreateAddTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                CreateAddTab.MaxLargeItemsPerColumn = 1
                Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
                Dim AddGroundTerminalButton = ItemCreationSection.GetorCreateRibbonItem(, , "AddGroundTerminal", , "New ground terminal", SourceSkyCadWorkObject, "AddGroundTerminal")
            End If
        End If

        Dim SourceWorkObject As ElviNo.SkyCadWorkObject = TryCast(SourceSkyCadObject, ElviNo.SkyCadWorkObject)
        Dim SourceBlock As ElviNo.SkyCadGraphicalBlock = TryCast(SourceWorkObject, ElviNo.SkyCadGraphicalBlock)
        ' Graphical blocks are excluded from all the assignment commands below.
        If SourceWorkObject IsNot Nothing AndAlso SourceBlock Is Nothing Then
            ' And, not AndAlso, so CatalogueIDProperty is read even for root objects.
            If SourceWorkObject.IsRootObject = False And SourceWorkObject.CatalogueIDProperty IsNot Nothing Then
                Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                ' Catalogue, location and function assignment all share the "Assign functions"
                ' section of Home.
                Dim CatalogueSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignFromCatalogueButton As ElviNo.SkyCadRibbonItem =
                        CatalogueSection.GetorCreateRibbonItem(, , "CatalogueLarge", , "Assign from catalogue", Me, "AssignFromCatalogue")
            End If
            If SourceWorkObject.IsRootObject = False And SourceWorkObject.CanBeLocated Then
                Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim LocationSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignButton As ElviNo.SkyCadRibbonItem =
                        LocationSection.GetorCreateRibbonItem(, , "PanelLarge", , "Assign to location", Me, "AssignToLocation")
                ' Unassign is offered only when the object is in a location and is allowed to
                ' leave it.
                If SourceWorkObject.LocatedIn IsNot Nothing AndAlso SourceWorkObject.CanBeUnlocated Then
                    Dim UnregisterButton As ElviNo.SkyCadRibbonItem =
                            LocationSection.GetorCreateRibbonItem(, , "UnassignFromLocation", , "Unassign from location", Me, "UnassignFromLocation")
                End If
                ' Merge is added only when the current selection consists of locations.
                If AreSelectedItemsLocations() Then
                    Dim MergeButton As ElviNo.SkyCadRibbonItem =
                            LocationSection.GetorCreateRibbonItem(, , "MergeLocations", , "Merge locations", Me, "MergeLocations")
                End If
            End If
            If SourceWorkObject.IsRootObject = False Then
                Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                Dim AssociationSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Assign functions")
                Dim AssignToFunctionButton As ElviNo.SkyCadRibbonItem =
                        AssociationSection.GetorCreateRibbonItem(, , "FunctionLarge", , "Assign to function", SourceWorkObject, "AssignToFunction")
                If SourceWorkObject.AssociatedFunctions.Count > 0 Then
                    ' Unlike the other buttons, this one stays available with one or more callers,
                    ' so several selected objects can be unassigned at once.
                    Dim UnassignFunctionButton As ElviNo.SkyCadRibbonItem =
                            AssociationSection.GetorCreateRibbonItem(, ElviNo.SkyCadRibbonItem.MulipleCallersStatuses.allow_one_or_more_callers, "UnassignFunction", , "Unassign functions", SourceWorkObject, "UnassignFromFunction")
                End If

            End If

        End If

        ' Terminal strip, system and cabling commands apply only to root work objects that are a
        ' project or system.
        If SourceSkyCadObject.IsRootObject Then
            Dim SourceMajorComponent As ElviNo.SkyCadWorkObject = TryCast(SourceSkyCadObject, ElviNo.SkyCadWorkObject)

            If SourceMajorComponent IsNot Nothing Then
                If IsSelectedObjectProjectOrSystem() Then
                    Dim SystemTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                    Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = SystemTab.GetOrCreateSection("Item creation")
                    Dim AddTerminalStripToProjectOrSystem As ElviNo.SkyCadRibbonItem
                    AddTerminalStripToProjectOrSystem = ItemCreationSection.GetorCreateRibbonItem(, , "AddTerminalStripLarge", , "Add Terminal Strip", Me, "CreateTerminalStrip")
                    Dim AddingSystem As ElviNo.SkyCadRibbonItem
                    AddingSystem = ItemCreationSection.GetorCreateRibbonItem(, , "AddSystem", , "Add System", Me, "AddSystem")

                    Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
                    Dim ProcessSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Process functions")
                    Dim ProcessSystemButtom As ElviNo.SkyCadRibbonItem = ProcessSection.GetorCreateRibbonItem(, , "ProcessCabling", , "Process cabling", Me, "UpdateCabling")
                End If
            End If
        End If

        If IsExecuteQueryClassCatalogueQuery() Then
            Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim PartSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Part features")
            Dim OnLineCatalogueButton As ElviNo.SkyCadRibbonItem = PartSection.GetorCreateRibbonItem(, , "OnLineCatalogue", , "Reach online parts catalogue", Me, cstReachCommunityCatalogue)
        End If

        ' Options can be added only on a root object whose current revision is still a draft.
        If SourceSkyCadObject.ChildConfigurationTools IsNot Nothing AndAlso
                SourceSkyCadObject.IsRootObject() Then
            If SourceSkyCadObject.ChildConfigurationTools.CurrentRevision.Status = ElviNo.SkyCadRevision.RevisionStatus.Draft Then
                Dim ConfigurationManagementtab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
                Dim ConfigurationItemCreationSection As ElviNo.SkyCadRibbonTabSection = ConfigurationManagementtab.GetOrCreateSection("Item creation")
                Dim CreateOptionButton As ElviNo.SkyCadRibbonItem = ConfigurationItemCreationSection.GetorCreateRibbonItem(, , "CreateOptionLarge", , "Add Option", Me, "CreateOption")
            End If
        End If

        Dim ConfigurationTools As ElviNo.SkyCadConfigurationTools = TryCast(SourceSkyCadObject, ElviNo.SkyCadConfigurationTools)
        If ConfigurationTools IsNot Nothing Then
            ' When the configuration tools object itself is selected, the same Add Option command
            ' is offered, with the same draft rule applied through its root parent.
            If ConfigurationTools.Parent IsNot Nothing AndAlso ConfigurationTools.Parent.IsRootObject Then
                If ConfigurationTools.CurrentRevision.Status = ElviNo.SkyCadRevision.RevisionStatus.Draft Then
                    Dim ConfigurationManagementTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration Management")
                    Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = ConfigurationManagementTab.GetOrCreateSection("Item creation")
                    Dim CreateOptionButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "CreateOptionLarge", , "Add Option", Me, "CreateOption")
                End If
            End If
        End If

        Dim SourceTerminal As ElviNo.SkyCadTerminal = TryCast(SourceSkyCadObject, ElviNo.SkyCadTerminal)
        If SourceTerminal IsNot Nothing Then
            Dim TerminalStripToolsTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Terminal strip tools")
            Dim GeneralSection As ElviNo.SkyCadRibbonTabSection = TerminalStripToolsTab.GetOrCreateSection("General")
            ' ParentQuery is read without a null check, so a selected terminal is expected to come
            ' from a query. Grouping needs two or more selected callers.
            If ParentQuery.AllowMoveChildren Then
                Dim GroupSelection As ElviNo.SkyCadRibbonItem = GeneralSection.GetorCreateRibbonItem(, ElviNo.SkyCadRibbonItem.MulipleCallersStatuses.allow_two_or_more_callers, "GroupSelection", , "Group terminals", Me, cstGroupSelectedTerminals)
            End If
        End If

        If SourceSkyCadWorkObject IsNot Nothing Then
            If SourceSkyCadWorkObject.Class.IsSubClassOf("Terminal strip element") Then
                ' Insert commands need a parent terminal strip to insert into. Elements without
                ' one get none.
                If SourceSkyCadWorkObject.ParentTerminalStrip IsNot Nothing Then
                    Dim TerminalStripCreateAddTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                    Dim InsertSection As ElviNo.SkyCadRibbonTabSection = TerminalStripCreateAddTab.GetOrCreateSection("Insert")
                    Dim AddGroupMarkerButton As ElviNo.SkyCadRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminalStripGroupMarker", , "Insert group marker", Me, "InsertGroupMarker")
                    Dim AddTerminalButton As ElviNo.SkyCadRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminal", , "Insert terminal", Me, "InsertTerminal")
                    Dim AddEndStopButton As ElviNo.SkyCadRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddEndStop", , "Insert end stop", Me, "InsertEndStop")
                    Dim AddSeparatorButton As ElviNo.SkyCadRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddTerminalSeparator", , "Insert separator", Me, "InsertSeparator")
                    Dim AddGroundTerminalButton As ElviNo.SkyCadRibbonItem = InsertSection.GetorCreateRibbonItem(, , "AddGroundTerminal", , "Insert ground terminal", Me, "InsertGroudTerminal")
                End If
            End If
        End If

        ' Reset link appears only when the selected objects are linked.
        If AreSelectedObjectsLinked() Then
            Dim HomeTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
            Dim UnlinkSection As ElviNo.SkyCadRibbonTabSection = HomeTab.GetOrCreateSection("Unlink objects")
            Dim UnlinkButton As ElviNo.SkyCadRibbonItem = UnlinkSection.GetorCreateRibbonItem(, , "ResetLink", , "Reset link", Me, "ResetLink")
        End If

        ' The I/O list import is offered for projects and systems whether or not they are root
        ' objects.
        If IsSelectedObjectProjectOrSystem() Then
            Dim ImportExportTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
            ImportExportTab.MaxLargeItemsPerColumn = 1
            Dim PLCProcessSection As ElviNo.SkyCadRibbonTabSection = ImportExportTab.GetOrCreateSection("PLC Process")
            Dim ImportIOList As ElviNo.SkyCadRibbonItem = PLCProcessSection.GetorCreateRibbonItem(, , "ImportIOLarge", , "Import I/O list", Me, "ImportIOList", False)
        End If

        If IsSystemFolder Then
            Dim CreateAddTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
            Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
            Dim AddGraphicalGroupingButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddGraphicalGrouping", , "Add graphical grouping", Me, "AddGraphicalGroupingToSystemFolder")
        End If

        Dim SelectedRevision As ElviNo.SkyCadRevision = GetSelectedRevision()
        ' Fork is added only when the selected revision reports it can be forked. The button goes
        ' under Create/Add despite the variable name.
        If SelectedRevision IsNot Nothing Then
            If SelectedRevision.CanRevisionByForked Then
                Dim ConfigurationManagementTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = ConfigurationManagementTab.GetOrCreateSection("Item creation")
                Dim CreateRevisionButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "ForkRevision", , "Fork revision", Me, "ForkRevision")
            End If
        End If

        Dim SelectedRevisionItem As ElviNo.SkyCadObject = GetSelectedPertinentRevisionItem()
        ' Both revision buttons depend on the same CanAddRevision check, so they appear or
        ' disappear together.
        If SelectedRevisionItem IsNot Nothing Then
            If SelectedRevisionItem.CanAddRevision Then
                Dim CreateAddTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Create/Add")
                Dim ItemCreationSection As ElviNo.SkyCadRibbonTabSection = CreateAddTab.GetOrCreateSection("Item creation")
                Dim CreateRevisionButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddRevisionLarge", , "Add revision", Me, "CreateRevision")
                Dim CreateInternalRevisionButton As ElviNo.SkyCadRibbonItem = ItemCreationSection.GetorCreateRibbonItem(, , "AddInternalRevisionLarge", , "Add internal revision", Me, "CreateInternalRevision")
            End If
        End If

        ' Layout conversion is offered only when the row is shown in the heavy-layouts context and
        ' the source is a work object.
        If IsShownInContextOf("Show components with heavy layouts") Then
            If SourceSkyCadWorkObject IsNot Nothing Then
                Dim LayoutToolsTab As ElviNo.SkyCadRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Layout tools")
                Dim ConvertingSection As ElviNo.SkyCadRibbonTabSection = LayoutToolsTab.GetOrCreateSection("Convert")
                Dim ConvertBlockToImageButton As ElviNo.SkyCadRibbonItem = ConvertingSection.GetorCreateRibbonItem(, , "ConvertLayoutToImage", , "Convert block drawing objects to single image.", Me, "ConvertBlockToImage", False, , , , "Convert layout to image.")
            End If
        End If

        Return UIMenuAndRibbonTemplate
    End Function


End Class
