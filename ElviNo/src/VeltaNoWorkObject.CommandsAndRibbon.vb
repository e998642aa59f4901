' Keeps a work object's cached values, its ribbon layout and its ribbon command handling in step.
' ResetCashedValues drops the object's cached fields once the base reset succeeds, and
' ResetValidationStatus also empties the catalogue-ID lists held by the root work object.
' GetRibbonTemplate fills a shared VeltaNoMenuAndRibbonTemplate through GetOrCreate calls, so tabs
' and sections added here, by SetPrintRibbonItems and by the base class merge rather than repeat.
' Each item it creates carries a function-call string, and ExecuteFunctionCall later switches on
' that string, usually bracketing the action with an Initialise/CloseUserFunctionCall pair. Calls
' it does not match fall through to the base class.
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject
    ''' <summary>
    ''' Clears this object's fields only after the base reset returns True; a False from the base is
    ''' passed straight back and nothing here is touched. AlreadyResetObjects is passed ByRef to the
    ''' base unchanged, so any tracking of already-visited objects happens there. Returns True once
    ''' every field below is reset.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        ' Boolean "Cashed" flags go back to False and cached collections and definitions go to
        ' Nothing, so each value is rebuilt on next use rather than reused.
        _ListItemBlockCashed = False
        _CashedConnectionPorts = Nothing
        _CashedConnectionPortGroups = Nothing
        _LinkedWorkBlocksCashed = False
        _CashedCrossReferenceWorkBlocks = Nothing
        _ChildrenGraphicalObjectsCashed = False
        _WorkIdPropertyCashed = False
        _CatalogueIDPropertyCashed = False
        ' The image is disposed before its reference is dropped so its resources are released now,
        ' and _ImagedCashed is cleared so a new image is built.
        If _CashedImage IsNot Nothing Then _CashedImage.Dispose()
        _CashedImage = Nothing
        _ImagedCashed = False
        _CashedLinkedWorkBlocks = Nothing
        ' The numeric quantity cache cannot be Nothing, so it is set to -1, which differs from any
        ' real count of zero or more.
        _CashedQuantity = -1
        _CashedStoredOrderNumberPropertyDefinition = Nothing
        _CashedModifyBuiltSystemPropertyDefinition = Nothing
        _IsAssemblyCashed = False
        _VirtualPartCashed = False
        _GroundCashed = False
        _CashedChildrenIOs = Nothing
        _ChildrenLayouts = Nothing
        _CashedExistingProperties = Nothing
        _CashedWorkIDFrozenPropertyDefinition = Nothing
        _CashedSubElementsToLayout = Nothing
        _FirstLayoutBlockCashed = False
        _CashedChildrenLocations = Nothing
        _CashedChildrenCables = Nothing
        _CashedChildrenConnectors = Nothing
        _IsProjectOrSubProjectCashed = False
        _CashedDisplayedPropertyDefinition = Nothing
        _CashedNavigationObjects = Nothing
        _CashedChildrenWires = Nothing
        _CashedQuantityPropertyDefinition = Nothing
        _CashedChildrenSystems = Nothing
        _ShowWorkIDValueOnChildrenSubPartsPropertyDefinition = Nothing
        _CashedAllSheets = Nothing
        _CashedChildrenSpliceJunctions = Nothing
        _CashedLocatedIn = Nothing
        _CashedAssociatedFunctions = Nothing
        _CashedLinkedLoneConnectionPointBlocks = Nothing
        ' The wire dictionary is emptied before the field is released, so any other holder of the
        ' same instance also sees it empty.
        If _CashedWireListByConnectedPorts IsNot Nothing Then
            _CashedWireListByConnectedPorts.Clear()
            _CashedWireListByConnectedPorts = Nothing
        End If
        _CashedAllFoldersAndSheets = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Empties _BomCashes in place and keeps the instance; if it is Nothing, nothing happens.
    ''' ResetValidationStatus calls this on the root work object.
    ''' </summary>
    Public Sub ResetCashedListOfWorkObjectsByCatalogueID()
        If _BomCashes IsNot Nothing Then _BomCashes.Clear()
    End Sub

    ''' <summary>
    ''' After the base reset, clears the catalogue-ID lists of the root work object rather than this
    ''' object. A validation change on any object under a root therefore invalidates the root's
    ''' shared lists. With no root, only the base reset runs.
    ''' </summary>
    Public Overrides Sub ResetValidationStatus(Optional ByRef ObjectsWithCashedResetSoFar As HashSet(Of String) = Nothing, Optional ByRef ObjectsWithValidationStatusResetSoFar As HashSet(Of String) = Nothing)
        MyBase.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
        If RootWorkObject IsNot Nothing Then RootWorkObject.ResetCashedListOfWorkObjectsByCatalogueID()
    End Sub

    ''' <summary>
    ''' Adds the visible property names of this object's class to the list passed in, or to a new
    ''' list when none is given. Names already present are skipped, so sharing one list across
    ''' several objects gives their union in first-seen order. Example: given ["Name"] with visible
    ''' properties "Name" and "Quantity", the result is ["Name", "Quantity"].
    ''' </summary>
    Public Overrides Function GetDisplayedColumnNames(Optional ColumnNamesSoFar As List(Of String) = Nothing) As List(Of String)

        If ColumnNamesSoFar Is Nothing Then ColumnNamesSoFar = New List(Of String)
        For Each VH As VeltaNoInterfaces.IVeltaNoValueHolder In [Class].AllPropertyDefinitions.List
            If Not ColumnNamesSoFar.Contains(VH.Name) Then
                If VH.IsVisibleValueHolder Then ColumnNamesSoFar.Add(VH.Name)
            End If
        Next
        Return ColumnNamesSoFar
    End Function

    ''' <summary>
    ''' Adds this object's items to the given template, creating one when Nothing is passed. Because
    ''' tabs, sections and items come from GetOrCreate calls, repeated names such as "Home" or
    ''' "Import/Export" reuse the same entry. The base template is applied after the root and
    ''' renumbering items but before the Convert section.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Dim HomeTabRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        Dim WorkobjectFunctionsRibbonSection As VeltaNoRibbonTabSection
        Dim RibbonItem As VeltaNoRibbonItem
        ' Save, Close, Save as and all import/export items need AllowSave and a
        ' CatalogueIDProperty. The browse, navigate, renumber, print and revision items further
        ' down do not depend on this block.
        If AllowSave AndAlso CatalogueIDProperty IsNot Nothing Then
            ' The value is compared without trimming, so a catalogue ID made only of spaces still
            ' gets Save and Close here. The import/export test below trims it and would skip.
            If CatalogueIDProperty.GetValue(Me, True) <> "" Then
                WorkobjectFunctionsRibbonSection = HomeTabRibbon.GetOrCreateSection("Work object functions", "")
                ' With two large items per column, Close (root only) and Save stack in one column.
                WorkobjectFunctionsRibbonSection.MaxLargeItemsPerColumn = 2
                If IsRootObject Then
                    RibbonItem = WorkobjectFunctionsRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, "CloseFile", VeltaNoRibbonItem.Sizes.Large, cstClose, Me, cstClose, True, False, Nothing, False, "")
                End If
                RibbonItem = WorkobjectFunctionsRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstSave, VeltaNoRibbonItem.Sizes.Large, cstSave, Me, cstSave, True, False, Nothing, False, "")
            End If
            ' Save as is offered for every class except the exact name "Layout block", even when
            ' the catalogue ID is empty.
            If [Class].Name <> "Layout block" Then
                WorkobjectFunctionsRibbonSection = HomeTabRibbon.GetOrCreateSection("Work object functions", "")
                RibbonItem = WorkobjectFunctionsRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstSaveAs, VeltaNoRibbonItem.Sizes.Large, "Save as...", Me, cstSaveAs, True, False, Nothing, False, "")
            End If
            If CatalogueIDProperty IsNot Nothing Then
                Dim CatalogueID As String = CatalogueIDProperty.GetValue(Me, True)
                ' Import/export items need a non-blank trimmed catalogue ID, an object that is not
                ' a VeltaNoLibrary and a non-blank FilePath.
                If CatalogueID.Trim <> "" And Not TypeOf Me Is VeltaNoLibrary Then
                    If FilePath.Trim <> "" Then

                        ' Environment(True).IsPackage decides which one of the two items is added:
                        ' a packaging (export) item when it is False, or an import item when it is
                        ' True.
                        If Not Environment(True).IsPackage Then
                            'Work object creation environment
                            Dim ImportExportTabRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
                            ImportExportTabRibbon.MaxLargeItemsPerColumn = 1
                            Dim PackagingRibbon As VeltaNoRibbonTabSection = ImportExportTabRibbon.GetOrCreateSection("Package work object", "")
                            Dim PackagingRibbonItem As VeltaNoRibbonItem = PackagingRibbon.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ExportItemLarge", VeltaNoRibbonItem.Sizes.Large, "Package " & [Class].Name & " for deployment", Me, cstPackageWorkObject, True, False, Nothing, False, "")
                        Else
                            'Standard (purchased package) environment
                            Dim ImportExportTabRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
                            ImportExportTabRibbon.MaxLargeItemsPerColumn = 1
                            Dim UnpackagingRibbon As VeltaNoRibbonTabSection = ImportExportTabRibbon.GetOrCreateSection("Packaged work object", "")
                            Dim UnpackagingRibbonItem As VeltaNoRibbonItem = UnpackagingRibbon.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ImportItemLarge", VeltaNoRibbonItem.Sizes.Large, "Import " & [Class].Name & " into Standard environment.", Me, cstImportPackage, True, False, Nothing, False, "")
                        End If
                        ' DWG and DXF export are added for root objects in either environment.
                        If IsRootObject Then
                            Dim ImportExportTabRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Import/Export")
                            ImportExportTabRibbon.MaxLargeItemsPerColumn = 1
                            Dim ExportingRibbon As VeltaNoRibbonTabSection = ImportExportTabRibbon.GetOrCreateSection("Export work object", "")
                            Dim DWGExportingRibbonItem As VeltaNoRibbonItem = ExportingRibbon.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ExportDWG", VeltaNoRibbonItem.Sizes.Large, "Export " & [Class].Name & " to DWG files", Me, cstExportWorkObjectToDWG, True, False, Nothing, False, "")
                            Dim DXFExportingRibbonItem As VeltaNoRibbonItem = ExportingRibbon.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ExportDXF", VeltaNoRibbonItem.Sizes.Large, "Export " & [Class].Name & " to DXF files", Me, cstExportWorkObjectToDXF, True, False, Nothing, False, "")
                        End If
                    End If
                End If
            End If
        End If
        ' Browse link appears whenever HasFilledLinkTypeProperty is True, whatever AllowSave or
        ' the catalogue ID hold.
        If HasFilledLinkTypeProperty() Then
            Dim BrowseToolssRibbonSection As VeltaNoRibbonTabSection = HomeTabRibbon.GetOrCreateSection("Browse functions", "")
            Dim Ribbon As VeltaNoRibbonItem = BrowseToolssRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "BrowseLinkLarge", VeltaNoRibbonItem.Sizes.Large, "Browse link", Me, cstBrowseLink, True, False, Nothing, False, "")
        End If
        If IsNavigationalObject Then
            Dim BrowseToolssRibbonSection As VeltaNoRibbonTabSection = HomeTabRibbon.GetOrCreateSection(cstNavigate, "")
            RibbonItem = BrowseToolssRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstNavigate, VeltaNoRibbonItem.Sizes.Large, cstNavigate, Me, cstNavigate, True, False, Nothing, False, "")
        End If
        ' IsSubClassOf("Project", True) also accepts classes derived from Project. The item is
        ' bound to RootWorkObject, so the command runs on the root, and its Active/Inactive state
        ' is set at once from the root's ModifyBuiltSystem.
        If RootWorkObject IsNot Nothing AndAlso RootWorkObject.Class.IsSubClassOf("Project", True) Then
            Dim RenunbeeringRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            Dim ModifyBuildSystemRibbonSection As VeltaNoRibbonTabSection = RenunbeeringRibbon.GetOrCreateSection("Modififcation state", "")
            Dim ModifySystemRibbonItem As VeltaNoRibbonItem = ModifyBuildSystemRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "InModification", VeltaNoRibbonItem.Sizes.Large, "Flag project as 'Built'", RootWorkObject, cstModifyBuiltSystem, True, True, Nothing, False, "")
            RootWorkObject.SetModifyBuiltSystemItemState(ModifySystemRibbonItem)
        End If

        WorkobjectFunctionsRibbonSection = HomeTabRibbon.GetOrCreateSection("OpenView", "")
        ' SetPrintRibbonItems is Overridable, and its returned template replaces the current one
        ' for every step below.
        UIMenuAndRibbonTemplate = SetPrintRibbonItems(UIMenuAndRibbonTemplate)
        ' Unlike the check above, this needs the root class name to be exactly "Project" or
        ' "System", so derived classes get no renumbering items. All four items are bound to
        ' RootWorkObject.
        If RootWorkObject IsNot Nothing AndAlso (RootWorkObject.Class.Name = "Project" Or RootWorkObject.Class.Name = "System") Then
            Dim RenunbeeringRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Renumbering process")
            RenunbeeringRibbon.MaxLargeItemsPerColumn = 1
            Dim RenunbeeringRibbonSection As VeltaNoRibbonTabSection = RenunbeeringRibbon.GetOrCreateSection("Main", "")
            Dim RenumberAllRibbonItem As VeltaNoRibbonItem = RenunbeeringRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumber, VeltaNoRibbonItem.Sizes.Large, "Renumber all", RootWorkObject, cstRenumber, False, False, Nothing, False, "")
            Dim RenunbeeringSpecificRibbonSection As VeltaNoRibbonTabSection = RenunbeeringRibbon.GetOrCreateSection("Specific", "")
            Dim RenumberSheetsRibbonItem As VeltaNoRibbonItem = RenunbeeringSpecificRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumberSheets, VeltaNoRibbonItem.Sizes.Large, "Sheet renumbering", RootWorkObject, cstRenumberSheets, False, False, Nothing, False, "")
            Dim RenumberWiresRibbonRibbonItem As VeltaNoRibbonItem = RenunbeeringSpecificRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumberWires, VeltaNoRibbonItem.Sizes.Large, "Wire renumbering/Processing", RootWorkObject, cstRenumberWires, False, False, Nothing, False, "")
            Dim RenumberComponentsRibbonItem As VeltaNoRibbonItem = RenunbeeringSpecificRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, False, cstRenumberComponents, VeltaNoRibbonItem.Sizes.Large, "Component renumbering", RootWorkObject, cstRenumberComponents, False, False, Nothing, False, "")
        End If
        ' Revision reset is only offered on root objects.
        If IsRootObject Then
            Dim ConfigManagementRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Configuration management")
            Dim RevisionRibbonSection As VeltaNoRibbonTabSection = ConfigManagementRibbon.GetOrCreateSection("Revision", "")
            RibbonItem = RevisionRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "ResetRevision", VeltaNoRibbonItem.Sizes.Large, "Reset all revisions to current revision.", Me, cstResetRevisions, True, False, Nothing, False, "")
        End If
        ' Items the base class adds land in the tabs and sections already created here.
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        ' The name is trimmed and upper-cased, so " project " also matches, but only on a root
        ' object.
        If IsRootObject AndAlso [Class] IsNot Nothing AndAlso [Class].Name.Trim.ToUpper = "PROJECT" Then
            Dim ConvertSystemRibbonSection As VeltaNoRibbonTabSection = HomeTabRibbon.GetOrCreateSection("Convert", "")
            RibbonItem = ConvertSystemRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, cstConvertProjectToSystem, VeltaNoRibbonItem.Sizes.Large, "Convert Project to System", Me, cstConvertProjectToSystem, True, False, Nothing, False, "")
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Sets the item Active when IsAssembly is True and Inactive otherwise; the Select Case on a
    ''' Boolean acts as an If/Else.
    ''' </summary>
    Public Sub SetMakeAssemblyItemState(RibbonItem As VeltaNoRibbonItem)
        Select Case IsAssembly

            Case True

                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active

            Case Else

                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive

        End Select
    End Sub

    ''' <summary>
    ''' Mirrors SetMakeAssemblyItemState using ModifyBuiltSystem. GetRibbonTemplate calls it on the
    ''' root so the toggle reflects the root's state.
    ''' </summary>
    Public Sub SetModifyBuiltSystemItemState(RibbonItem As VeltaNoRibbonItem)
        Select Case ModifyBuiltSystem

            Case True

                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active

            Case Else

                RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive

        End Select
    End Sub

    ''' <summary>
    ''' Only root objects get print items; for any other object the template comes back unchanged.
    ''' Set printer and monochrome are bound to Session, not Me, so Session handles "SetPrinter" and
    ''' "PrintToMonochrome", and Session sets the monochrome item's initial status. Print document
    ''' stays bound to this object.
    ''' </summary>
    Public Overridable Function SetPrintRibbonItems(UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate) As VeltaNoMenuAndRibbonTemplate
        'Printing related ribbon items
        If IsRootObject Then
            Dim PrintingRibbon As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Print")
            PrintingRibbon.MaxLargeItemsPerColumn = 1
            Dim PrinterSettingsRibbonSection As VeltaNoRibbonTabSection = PrintingRibbon.GetOrCreateSection("Printer settings", "")
            Dim PrinterSettingsRibbonItem As VeltaNoRibbonItem = PrinterSettingsRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "SetPrinter", VeltaNoRibbonItem.Sizes.Large, "Set printer", Session, "SetPrinter", True, False, Nothing, False, "")
            Dim MonochromePrintingItem As VeltaNoRibbonItem = PrinterSettingsRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "MonochromePrinting", VeltaNoRibbonItem.Sizes.Large, "Print to monochrome", Session, "PrintToMonochrome", True, True, Nothing, False, "")
            Session.SetPrintToMonochromeStatus(MonochromePrintingItem)
            Dim PrintDocumentRibbonSection As VeltaNoRibbonTabSection = PrintingRibbon.GetOrCreateSection("Print", "")
            Dim PrintRibbonItem As VeltaNoRibbonItem = PrintDocumentRibbonSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, cstPrintDocument, VeltaNoRibbonItem.Sizes.Large, "Print document", Me, cstPrintDocument, True, False, Nothing, False, "")
        End If

        Return UIMenuAndRibbonTemplate
    End Function

    ''' <summary>
    ''' Dispatches on the item's elementary function call. Some cases act only when the Boolean from
    ''' InitialiseUserFunctionCall is True, and then skip both the action and the close call when it
    ''' is False; others call initialise, action and close regardless. MultiItems is not read here
    ''' and is always passed to the base as False.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)

        Select Case RibbonItem.GetElementaryFunctionCall

            Case cstSave

                Save(True, True, True, False, False)

            Case cstSaveAs

                SaveAs(True)

            ' The four renumber cases differ only in the request string passed to
            ' ProcessRenumberUserRequest; full renumbering passes Nothing.
            Case cstRenumber

                InitialiseUserFunctionCall(cstRenumber, True)
                ProcessRenumberUserRequest(Nothing)
                CloseUserFunctionCall(cstRenumber, False)

            Case cstRenumberSheets

                InitialiseUserFunctionCall(cstRenumberSheets, True)
                ProcessRenumberUserRequest("Renumber Sheet")
                CloseUserFunctionCall(cstRenumberSheets, False)

            Case cstRenumberWires

                InitialiseUserFunctionCall(cstRenumberWires, True)
                ProcessRenumberUserRequest("Renumber Equipotential by connected ports")
                CloseUserFunctionCall(cstRenumberWires, False)

            Case cstRenumberComponents

                InitialiseUserFunctionCall(cstRenumberComponents, True)
                ProcessRenumberUserRequest("Renumber Work field classes")
                CloseUserFunctionCall(cstRenumberComponents, False)

            Case cstAssignFromCatalogue

                AssignFromCatalogue(Nothing)

            Case cstAssignToLocation

                AssignToLocation(Nothing)

            Case cstBrowseLink

                BrowseLink()

            Case cstClose

                ' Close goes through Session's initialise/close pair and passes True to both,
                ' while most other cases here pass False when closing.
                Session.InitialiseUserFunctionCall(cstClose, True)
                CloseObject(True)
                Session.CloseUserFunctionCall(cstClose, True)

            Case cstNavigate

                ' Every open UI view is invalidated after navigation so they redraw against the
                ' new state.
                Navigate(Nothing)
                Session.InvalidateAllOpenedUIViews()

            Case cstPrintDocument

                PrintDocument()

            Case cstCreateTerminalStrip

                Session.InitialiseUserFunctionCall(cstCreateTerminalStrip, True)
                CreateTerminalStrip()
                Session.CloseUserFunctionCall(cstCreateTerminalStrip, False)

            Case cstModifyBuiltSystem

                Session.InitialiseUserFunctionCall(cstModifyBuiltSystem, True)
                ' The ribbon item is passed in, so SetModifyState receives the toggle that was
                ' clicked.
                SetModifyState(RibbonItem)
                Session.CloseUserFunctionCall(cstModifyBuiltSystem, False)

            Case cstMakeAssembly

                ' Unlike the cases above, assembly commands pass False when initialising.
                Session.InitialiseUserFunctionCall(cstMakeAssembly, False)
                MakeAssembly(RibbonItem)
                Session.CloseUserFunctionCall(cstMakeAssembly, False)

            Case cstAddAssemblySubPart

                Session.InitialiseUserFunctionCall(cstAddAssemblySubPart, False)
                AddAssemblySubPart()
                Session.CloseUserFunctionCall(cstAddAssemblySubPart, False)

            Case cstPackageWorkObject

                ' Packaging runs with no initialise/close bracket.
                ExportWorkObject()

            Case cstImportPackage

                ' The import and its close call run only when initialisation succeeds.
                If Session.InitialiseUserFunctionCall(cstImportPackage, False) Then
                    ImportToStandardEnvironment()
                    Session.CloseUserFunctionCall(cstImportPackage, False)
                End If

            Case cstExportWorkObjectToDWG

                If Session.InitialiseUserFunctionCall(cstExportWorkObjectToDWG, False) Then
                    ExportToDWG()
                    Session.CloseUserFunctionCall(cstExportWorkObjectToDWG, False)
                End If

            Case cstExportWorkObjectToDXF

                If Session.InitialiseUserFunctionCall(cstExportWorkObjectToDXF, False) Then
                    ExportToDXF()
                    Session.CloseUserFunctionCall(cstExportWorkObjectToDXF, False)
                End If

            Case cstResetRevisions

                ' Revisions are reset only after a successful initialise, and the close call
                ' passes True.
                If Session.InitialiseUserFunctionCall(cstResetRevisions, False) Then
                    ResetRevisions()
                    Session.CloseUserFunctionCall(cstResetRevisions, True)
                End If

            Case cstConvertProjectToSystem

                ' Uses this object's own initialise/close pair rather than Session's, and converts
                ' only when initialisation returns True.
                If InitialiseUserFunctionCall(cstConvertProjectToSystem, True) Then
                    ConvertProjectToSystem()
                    CloseUserFunctionCall(cstConvertProjectToSystem, True)
                End If

            Case cstAssignToFunction

                InitialiseUserFunctionCall(cstAssignToFunction, True)
                AssignWorkObjectToFunctions()
                CloseUserFunctionCall(RibbonItem.FunctionCall, False)

            Case cstUnassignFromFunction

                Session.InitialiseUserFunctionCall(cstUnassignFromFunction, True)
                UnassignWorkObjectFromFunction()
                CloseUserFunctionCall(RibbonItem.FunctionCall, False)

            Case Else

                ' Any call not matched above, including those for base-class items, is handled by
                ' the base class.
                MyBase.ExecuteFunctionCall(RibbonItem, False)

        End Select
    End Sub
End Class
