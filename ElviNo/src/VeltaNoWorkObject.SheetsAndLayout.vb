' Adds sheet creation, hierarchy walks, layout and copy handling, catalogue-file naming and PLC
' channel upkeep to VeltaNoWorkObject. Many members gather objects by walking the work-object
' tree: direct children through ChildrenWorkObjects, deeper levels through recursion that passes
' one dictionary along and adds to it. ChildrenIOs and ChildrenLocations keep lazily built caches
' that share state with the rest of the class through their backing fields. Several overridable
' members do nothing or return empty values here so that derived work objects can supply
' behaviour.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

#Region "INITIAL SHEET CREATION"
    'Uses a query to allow methodological user sheet selection 
    Public Function CreateSheets() As VeltaNoDictionary
        ' The Shift state is read once on entry, before the explorer dialog opens, so the decision
        ' to ask for a sheet count depends on the key held when the command started.
        Dim KeyboardIsShiftPressed = False
        If My.Computer.Keyboard.ShiftKeyDown Then
            KeyboardIsShiftPressed = True
        End If
        ' A default sheet class on the root skips the explorer entirely, so the user is asked to
        ' pick a size only when no default exists.
        Dim CurrentSheetMap As VeltaNoClass = RootWorkObject.DefaultSheetSize
        Dim TargetClass As VeltaNoClass

        If CurrentSheetMap Is Nothing Then

            Dim sheetClass As VeltaNoClass = Environment(True).GetClassByName("Sheet")

            Dim CurrentEnvironment As VeltaNoObject = Environment(True)
            Dim query As VeltaNoExplorerQuery = CurrentEnvironment.ExplorerQueries(Nothing)("Sheet sizes")

            Dim res As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(CurrentEnvironment, VeltaNoInterfaces.VeltaNoViewSetups.ReadWriteView, _
                VeltaNoInterfaces.TreeViewSetups.TreeView, "", query, True, "", False, False, False, False)
            ' Cancelling, picking nothing, or picking an object that is not a class derived from
            ' "Sheet" returns Nothing. Only the first selected item is looked at.
            If res Is Nothing OrElse res.Count = 0 Then Return Nothing
            Dim cls As VeltaNoClass = TryCast(res(0), VeltaNoClass)
            If cls Is Nothing Then
                Return Nothing
            Else
                If Not cls.IsSubClassOf(sheetClass.Name, True) Then
                    Return Nothing
                Else
                    TargetClass = cls
                End If
            End If
        Else
            TargetClass = CurrentSheetMap
        End If
        Dim numberOfSheets As Integer = 1

        If KeyboardIsShiftPressed Then
            Try
                ' If the entry cannot be converted to an integer, the warning is shown and
                ' numberOfSheets keeps its value of 1, so one sheet is still created.
                numberOfSheets = CInt(Session.GetUserInput_OLD("Enter the number of sheets you wish to create:", "1", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk))
            Catch ex As Exception
                Session.ShowMessage("Incorrect value entered!  Please enter a number.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        ' Zero or a negative count aborts with Nothing rather than an empty dictionary. For
        ' example, entering 3 runs the loop three times.
        If numberOfSheets < 1 Then Return Nothing
        Dim Result As New VeltaNoDictionary
        For i As Integer = 1 To numberOfSheets
            Dim SheetToUse As VeltaNoSheet = CreateNewWorkObject(Me, TargetClass.Name, Nothing, False)
            ' Sheets that CreateNewWorkObject fails to build are skipped, so the dictionary can
            ' hold fewer sheets than were requested.
            If SheetToUse IsNot Nothing Then Result.Add(SheetToUse, "")
        Next
        Return Result
    End Function
#End Region

#Region "WiringImport"
    ''' <summary>
    ''' Walks up the parent chain to the ancestor that sits directly under the root. For Root &gt; A
    ''' &gt; B &gt; Me it returns A, and if Me's parent is the root it returns Me. Me is also
    ''' returned when there is no root, or when the chain ends before reaching the root.
    ''' </summary>
    Public Function GetFirstSystemElement() As VeltaNoWorkObject
        Dim R As VeltaNoWorkObject
        If RootWorkObject Is Nothing Then
            R = Me
        Else
            Dim TargetWorkObject As VeltaNoWorkObject = Me
            'jusquà ce que jattaque RootWorkObject
            While True
                If TargetWorkObject.ParentWorkObject Is RootWorkObject Then
                    R = TargetWorkObject
                    Exit While
                Else
                    TargetWorkObject = TargetWorkObject.ParentWorkObject
                    If TargetWorkObject Is Nothing Then
                        R = Me
                        Exit While
                    End If
                End If
            End While
        End If
        Return R
    End Function

    Public Sub DeleteForVeltaNoLibraryUpgradeV1_0_12()
        IsDeleted = True
    End Sub
    Public Sub ImportConnectivity()
        VeltaNoWiringImporter.ImportWiringFromFile(Me, "")
    End Sub

    ''' <summary>
    ''' Searches only direct children, comparing work IDs after trimming and upper-casing both
    ''' sides, so " ab1" matches "AB1". When CurrentClass is given, a match must also derive from
    ''' that class, and a match that fails this check lets the search continue. Without
    ''' CurrentClass, the first matching ID wins. Children without a work ID property are skipped,
    ''' and Nothing is returned when nothing matches.
    ''' </summary>
    Public Function GetChildWorkObjectByWorkID(ByVal WorkIDValue As String, Optional CurrentClass As VeltaNoClass = Nothing) As VeltaNoWorkObject
        For Each WorkObjFound As VeltaNoWorkObject In ChildrenWorkObjects.List
            If WorkObjFound.WorkIDProperty Is Nothing Then Continue For
            Dim CurWorkID = WorkObjFound.WorkIDProperty.GetValue(WorkObjFound, True).Trim.ToUpper
            Dim SearchedWorkID = WorkIDValue.Trim.ToUpper
            If CurWorkID = SearchedWorkID Then
                Dim CurrentClassAgreement = True
                ' CurrentClassAgreement is always True, so this branch is taken exactly when a
                ' class filter was supplied.
                If CurrentClassAgreement = (CurrentClass IsNot Nothing) Then
                    If WorkObjFound.[Class].IsSubClassOf(CurrentClass.Name, True) Then Return WorkObjFound
                Else
                    Return WorkObjFound
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing at this level. Derived work objects override it to move their own children onto
    ''' NewPart.
    ''' </summary>
    Public Overridable Sub TransfertPertinentChildrenToNewPart(ByVal NewPart As VeltaNoWorkObject)
    End Sub
#End Region

#Region "METHODS FOR VIEWER"
    ''' <summary>
    ''' For the "Terminal junctions" query, a terminal strip element whose parent strip can renumber
    ''' terminals shows the strip's column layout. In every other case the layout stored on the
    ''' class is used.
    ''' </summary>
    Public Overrides Function GetTreeViewColumnOrderAndDisplay(ExplorerQueryName As String) As String
        Dim R As String = [Class].GetTreeViewColumnOrderAndDisplay(ExplorerQueryName)
        If ExplorerQueryName = "Terminal junctions" Then
            If [Class].IsSubClassOf("Terminal strip element", True) Then
                If ParentTerminalStrip IsNot Nothing Then
                    If ParentTerminalStrip.CanRenumberTerminals() Then R = ParentTerminalStrip.GetTreeViewColumnOrderAndDisplay(ExplorerQueryName)
                End If
            End If
        End If
        Return R
    End Function

    ''' <summary>
    ''' Mirrors the getter, so that a column layout is written to the same owner it is read from:
    ''' the parent strip in the renumbering case, otherwise the class.
    ''' </summary>
    Public Overrides Sub SetTreeViewColumnOrderAndDisplay(ExplorerQueryName As String, Value As String)
        If ExplorerQueryName = "Terminal junctions" Then
            If [Class].IsSubClassOf("Terminal strip element", True) Then
                If ParentTerminalStrip IsNot Nothing Then
                    If ParentTerminalStrip.CanRenumberTerminals Then
                        ParentTerminalStrip.SetTreeViewColumnOrderAndDisplay(ExplorerQueryName, Value)
                        Exit Sub
                    End If
                End If
            End If
        End If

        [Class].SetTreeViewColumnOrderAndDisplay(ExplorerQueryName, Value)
    End Sub
#End Region

#Region "PLC IO IMPORT"

    Public Function ImportIOList(ByVal CurrentLibrary As VeltaNoLibrary) As Integer
        ' The import runs inside the process object created here. Close is called before its
        ' imported-IO count is read, and that count is returned.
        Dim R As New VeltaNoIOImportThreadingProcess(Me, "")
        R.Close()
        Return R.NumberOfImportedIOs
    End Function
#End Region

#Region "IOs, I., and O.s EVALUATIONS"
    ''' <summary>
    ''' The cache is built on first access from direct children only. It holds connection port
    ''' groups whose Type names a class derived from "PLC IO"; groups whose type has no matching
    ''' class are left out. Until the backing field is cleared, later calls return the same
    ''' dictionary without rescanning.
    ''' </summary>
    Public ReadOnly Property ChildrenIOs As VeltaNoDictionary
        Get
            If _CashedChildrenIOs Is Nothing Then
                _CashedChildrenIOs = New VeltaNoDictionary
                For Each LocalWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim LocalConnectionPortGroupObject = TryCast(LocalWorkObject, VeltaNoConnectionPortGroup)
                    If LocalConnectionPortGroupObject IsNot Nothing Then
                        Dim LocalIOClass As VeltaNoClass = Environment(True).GetClassByName(LocalConnectionPortGroupObject.Type)
                        If LocalIOClass IsNot Nothing Then
                            If LocalIOClass.IsSubClassOf("PLC IO", True) Then _CashedChildrenIOs.Add(LocalConnectionPortGroupObject, "")
                        End If
                    End If
                Next
            End If
            If _CashedChildrenIOs Is Nothing Then _CashedChildrenIOs = New VeltaNoDictionary
            Return _CashedChildrenIOs
        End Get
    End Property

    ''' <summary>
    ''' Lazily caches the direct children that are locations, in the same way as ChildrenIOs, and
    ''' always returns a dictionary, which may be empty.
    ''' </summary>
    Public ReadOnly Property ChildrenLocations As VeltaNoDictionary
        Get
            If _CashedChildrenLocations Is Nothing Then
                _CashedChildrenLocations = New VeltaNoDictionary
                For Each LocalWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim CurrentLocation = TryCast(LocalWorkObject, VeltaNoLocation)
                    If CurrentLocation IsNot Nothing Then _CashedChildrenLocations.Add(CurrentLocation, "")
                Next
            End If
            If _CashedChildrenLocations Is Nothing Then _CashedChildrenLocations = New VeltaNoDictionary
            Return _CashedChildrenLocations
        End Get
    End Property

    ''' <summary>
    ''' Returns the IOs that GetAllIOs yields for the given class name ("I-O" by default) and that
    ''' have no parent PLC. The result is a new dictionary on every call.
    ''' </summary>
    Public Function UnassignedIOs(Optional ByVal ClassName As String = "I-O") As VeltaNoDictionary
        Dim R As New VeltaNoDictionary
        For Each CurIO As VeltaNoPLCIO In GetAllIOs(ClassName)
            If CurIO.ParentPLC Is Nothing Then R.Add(CurIO, "")
        Next
        Return R
    End Function
#End Region

#Region "ELEMENTS TO LAYOUT"
    ''' <summary>
    ''' Lists layout blocks that could still be placed for SourceLayoutBlock, adding them to the
    ''' dictionary passed in. When the source block has a parent location and this object is located
    ''' somewhere, the containing location's candidates are gathered first. Blocks already used as a
    ''' sub-layout anywhere under the root are then excluded. Next, this object's own descendants
    ''' are scanned.
    ''' </summary>
    Public Overridable Function ElementsToLayout(ByVal SourceLayoutBlock As VeltaNoLayoutBlock, _
                                                 Optional ByVal CurrentlyListedLayouts As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If CurrentlyListedLayouts Is Nothing Then CurrentlyListedLayouts = New VeltaNoDictionary
        If SourceLayoutBlock.ParentLocation IsNot Nothing Then
            If LocatedIn(False) IsNot Nothing Then
                CurrentlyListedLayouts = LocatedIn(False).ElementsToLayout(SourceLayoutBlock, CurrentlyListedLayouts)
            End If
        End If

        Dim AlreadyListedLayouts As New HashSet(Of VeltaNoLayoutBlock)
        If RootWorkObject IsNot Nothing Then
            For Each CurWorkObject As VeltaNoWorkObject In RootWorkObject.AllWorkObjects(Nothing, False, False).List
                For Each LayoutBlock As VeltaNoLayoutBlock In CurWorkObject.ChildrenLayouts.List
                    ' SetQuery runs on every layout block before its SubLayouts are read, so that
                    ' the exclusion set reflects each block's current sub-layouts.
                    LayoutBlock.SetQuery()
                    For Each SubLayout As VeltaNoLayoutBlock In LayoutBlock.SubLayouts.List
                        AlreadyListedLayouts.Add(SubLayout)
                    Next
                Next
            Next
        End If

        For Each CurWorkObject As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
            For Each LayoutBlock As VeltaNoLayoutBlock In CurWorkObject.ChildrenLayouts.List
                ' A candidate must not be the source itself, must not already have a layout
                ' instance, must not be a sub-layout, and its owner must sit in the same location
                ' as this object.
                If LayoutBlock IsNot SourceLayoutBlock AndAlso LayoutBlock.LayoutInstance Is Nothing Then
                    If Not AlreadyListedLayouts.Contains(LayoutBlock) Then
                        If LayoutBlock.ParentWorkObject IsNot Nothing AndAlso LayoutBlock.ParentWorkObject.LocatedIn(False) Is LocatedIn(False) Then
                            CurrentlyListedLayouts.Add(LayoutBlock, "")
                        End If
                    End If
                End If
            Next
        Next
        Return CurrentlyListedLayouts
    End Function

    'elements not owner by location are not coppied. We need to handle this behavior
    Public Overrides Sub Copy(Optional ByVal ClearCopiedObjectList As Boolean = False, Optional ByVal ForceCTRLPressed As Boolean = False)
        ' The base copy runs first. Then every work object that owns the source of one of this
        ' object's layout instances is added to the clipboard's secondary objects and copied too.
        ' Passing False keeps the current copy list instead of clearing it, so those owners join
        ' the same clipboard content.
        MyBase.Copy(ClearCopiedObjectList, ForceCTRLPressed)
        For Each CurrentLayout As VeltaNoLayoutBlock In ChildrenLayouts.List
            For Each CurrentLayoutInstance As VeltaNoLayoutInstance In CurrentLayout.ChildrenLayoutInstances.List
                Session.ClipBoard.SecondaryObjects.Add(CurrentLayoutInstance.InstanceOf.ParentWorkObject)
                CurrentLayoutInstance.InstanceOf.ParentWorkObject.Copy(False, True)
            Next
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Returns an empty dictionary here. Overrides pair this with RestoredSavedSubStructure to save
    ''' and then restore their own sub-structure.
    ''' </summary>
    Public Overridable Function StoreSubStructure() As VeltaNoDictionary
        Return New VeltaNoDictionary
    End Function

    Public Overridable Sub RestoredSavedSubStructure(StoredSubStructure As VeltaNoDictionary)
        ' Do Nothing
    End Sub

    ''' <summary>
    ''' Links this object to SourceLocation through "Locatedin", but only if it is locatable and is
    ''' not itself the location. Its cached values, and those of every connected cable, are then
    ''' reset so that derived connectivity is recomputed. Any exception is caught and dropped, so
    ''' the caller receives no error.
    ''' </summary>
    Public Overridable Sub Locate(ByVal SourceLocation As VeltaNoLocation)
        Try
            If IsLocatable AndAlso SourceLocation IsNot Me Then
                LinkWith(SourceLocation, "Locatedin", Nothing, True)
                ResetCashedValues(True, Nothing)
                'Ensure sub connectivity transfert
                For Each LinkedCable As VeltaNoCable In GetConnectedCables().List
                    LinkedCable.ResetCashedValues(True, Nothing)
                Next
            End If
        Catch ex As Exception
            'Erreur lors du déplacement
        End Try
    End Sub

#Region "GRAPHICAL BLOCK GENERATION"
    'Returns the graphical block needed to represent the work object
    'Returns nothing if unable to build the block
    Public Overridable Function GenerateGraphicalBlock(ByVal ChannelsToInclude As VeltaNoDictionary) As VeltaNoWorkBlock
        ' No block is built without an active UI, a current library, and at least one channel.
        If Session.ActiveUI Is Nothing Then Return Nothing
        If Session.CurrentLibrary Is Nothing Then Return Nothing
        If ChannelsToInclude Is Nothing OrElse ChannelsToInclude.Count = 0 Then Return Nothing
        'Le fichier à charger spécifie quels ports doivent être enlevés
        Dim BaseGraphicalBlockPath = Session.CurrentLibrary.GetGraphicalObjectForClass([Class])
        Dim BaseGraphicalBlock = TryCast(BaseGraphicalBlockPath, VeltaNoWorkBlock)
        If BaseGraphicalBlock Is Nothing Then Return Nothing

        ' The library's block is reloaded from its own file, so the channels and settings below
        ' are applied to a separate object and not to the library's block.
        Dim TempBlock = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session.SavingFolder, BaseGraphicalBlock.GetFullFilePath(Nothing), False, "", False, False, True), VeltaNoWorkBlock)

        If TempBlock Is Nothing Then Return Nothing
        TempBlock.WorkObjectClass = [Class]
        TempBlock.AddChannelsToWorkBlock(ChannelsToInclude, False)
        TempBlock.DrawContour = True
        ' The new block's default part number is taken from this object's catalogue ID.
        TempBlock.DefaultPartNumber = CatalogueIDProperty.GetValue(Me, True)
        Return TempBlock
    End Function

#End Region

#Region "CHANNEL ADD"
    ''' <summary>
    ''' Returns a list holding a single group: the connection port groups that have at least one
    ''' port. Nothing is returned when there is no active UI or when no group has ports.
    ''' </summary>
    Public Overridable Function GetChannelsGroupToGenerate() As List(Of VeltaNoDictionary)
        If Session.ActiveUI Is Nothing Then Return Nothing
        Dim R As List(Of VeltaNoDictionary) = Nothing
        Dim TemporaryDictionary As New VeltaNoDictionary
        For Each CurrentChildGroupPorts As VeltaNoConnectionPortGroup In ConnectionPortGroups.List
            If CurrentChildGroupPorts.GroupedConnectionPorts.Count > 0 Then TemporaryDictionary.Add(CurrentChildGroupPorts, "")
        Next
        If TemporaryDictionary.Count = 0 Then Return Nothing
        R = New List(Of VeltaNoDictionary)
        R.Add(TemporaryDictionary)
        Return R
    End Function

    ''' <summary>
    ''' The ribbon call decides the channel class. A class derived from "PLC IO" produces a
    ''' VeltaNoPLCIO. Any other class produces a plain connection port group with FlowThrough set to
    ''' True.
    ''' </summary>
    Public Overridable Function AddChannel(ByVal RibbonItemFunctionCall As String) As VeltaNoConnectionPortGroup
        Dim ChannelClass = VeltaNoPLCModule.GetIOTypeClassBasedOnFunctionCall(Me, RibbonItemFunctionCall)
        Dim NewChannel As VeltaNoConnectionPortGroup = Nothing
        Select Case ChannelClass.IsSubClassOf("PLC IO", True)
            Case True
                NewChannel = New VeltaNoPLCIO(Me, ChannelClass, False)
            Case False
                NewChannel = New VeltaNoConnectionPortGroup(Me, "Connection port group", ChannelClass, False)
                NewChannel.FlowThrough = True
        End Select
        Return NewChannel
    End Function

#End Region

#Region "LINKED FILES"
    ''' <summary>
    ''' Builds the file name, or the full catalogue path, from the catalogue ID after system
    ''' characters have been replaced with underscores. An empty string is returned when the object
    ''' has no catalogue ID property.
    ''' </summary>
    Public Function GetFilePathOrNameFromCatalogueID(Optional ByVal FileNameOnly As Boolean = False) As String
        If CatalogueIDProperty Is Nothing Then Return ""
        Dim SystemSafeCatalogueID = VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(CatalogueIDProperty.GetValue(Me, True))
        Dim R As String = ""
        If FileNameOnly Then
            R = SystemSafeCatalogueID
        Else
            ' The full path is the catalogue folder, a separator, the sanitised ID and
            ' cstVeltaNoFileExtension.
            R = [Class].Catalogue.Path & System.IO.Path.DirectorySeparatorChar & SystemSafeCatalogueID & cstVeltaNoFileExtension
        End If
        Return R
    End Function

    ''' <summary>
    ''' Makes the catalogue ID follow a file name. Both values are sanitised and compared without
    ''' regard to case or surrounding spaces, and the ID is overwritten only when they differ.
    ''' SynchronisingCatalogueIDWithFilePath is set only while the update runs. The final ID is
    ''' returned in every case.
    ''' </summary>
    Public Function SetCatalogueIDValueFromFileName(ByVal FilePathOrFileName As String) As String
        If CatalogueIDProperty Is Nothing Then Return ""
        Dim SystemSafeCatalogueID = VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(CatalogueIDProperty.GetValue(Me, True))
        Dim SystemSafeFileName = VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(System.IO.Path.GetFileNameWithoutExtension(FilePathOrFileName))
        If SystemSafeCatalogueID.Trim.ToUpper <> SystemSafeFileName.Trim.ToUpper Then
            SynchronisingCatalogueIDWithFilePath = True
            CatalogueIDProperty.SetValue(Me, SystemSafeFileName, True, False)
            If Not LazyLoadAllowed Then
                'When loading object the ID of the object will be updated.  We therefore need to update the
                'link ID to reflect the change
                Dim OriginalID = _ObjectID
                ' The new sub ID, together with the recorded old-to-new correspondence, lets
                ' existing links that use the old ID be remapped.
                _ObjectID = VeltaNoBaseObject.GenerateSubID()
                SetIDCorrespondency(OriginalID, _ObjectID)
            End If
            SynchronisingCatalogueIDWithFilePath = False
        End If
        Return CatalogueIDProperty.GetValue(Me, True)
    End Function

    ''' <summary>
    ''' Compares the sanitised catalogue ID with the sanitised file name, ignoring case, surrounding
    ''' spaces and the extension. If no name is passed, the object's FilePath is used. For example,
    ''' "Abc.ext" matches an ID of " abc". It returns False when there is no catalogue ID property.
    ''' </summary>
    Public Function DoesCatalogueIDValueMatchesFileName(Optional ByVal FilePathOrName As String = Nothing) As Boolean
        If FilePathOrName Is Nothing Then FilePathOrName = FilePath
        FilePathOrName = System.IO.Path.GetFileNameWithoutExtension(FilePathOrName)
        If CatalogueIDProperty Is Nothing Then Return False
        Dim SystemSafeCatalogueID = VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(CatalogueIDProperty.GetValue(Me, True))
        Dim SystemSafeFileName = VeltaNoFileSystem.ReplaceSystemCharactersWithUnderscore(FilePathOrName)
        If SystemSafeCatalogueID.Trim.ToUpper <> SystemSafeFileName.Trim.ToUpper Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    ''' <summary>
    ''' A negative quantity is reset to "0", an optional warning is shown, and False is returned;
    ''' for example, -2 becomes 0. A quantity that cannot be converted to an integer raises an
    ''' exception, which is caught, and True is returned.
    ''' </summary>
    Protected Overridable Function EnsureSufficientQuantity(Optional ByVal DisplayMessage As Boolean = True) As Boolean
        Dim R As Boolean = True
        Try
            If QuantityPropertyDefinition IsNot Nothing Then
                If CInt(QuantityPropertyDefinition.GetValue(Me, False)) < 0 Then
                    If DisplayMessage Then Session.ShowMessage("Quantity can not be less than 0", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    QuantityPropertyDefinition.SetValue(Me, "0", True, False)
                    R = False
                End If
            End If
        Catch ex As Exception
        End Try
        Return R
    End Function

#Region "LAYOUT CHILD INSTANCE CLEANING"
    ''' <summary>
    ''' Deletes the layout instance of each child layout block when the top-most location of the
    ''' instance's location differs from this object's top-most location. It also deletes the
    ''' instance when this object is not located anywhere. Blocks without an instance, without an
    ''' instance location, or without a top-most location are left alone.
    ''' </summary>
    Private Sub UpdateLayoutInstancesIfNeeded()
        For Each LocalLayoutBlock As VeltaNoLayoutBlock In ChildrenLayouts.List
            Select Case (LocalLayoutBlock.LayoutInstance Is Nothing)
                Case True
                    Continue For
            End Select
            Select Case (LocalLayoutBlock.LayoutInstance.LocatedIn(False) Is Nothing)
                Case True
                    Continue For
            End Select
            Select Case (LocalLayoutBlock.LayoutInstance.LocatedIn(False).TopMostLocation IsNot Nothing)
                Case True
                    If LocatedIn(False) IsNot Nothing Then
                        If LocalLayoutBlock.LayoutInstance.LocatedIn(False).TopMostLocation IsNot LocatedIn(False).TopMostLocation Then LocalLayoutBlock.LayoutInstance.DeleteObject(True, False, False, False)
                    Else
                        LocalLayoutBlock.LayoutInstance.DeleteObject(True, False, False, False)
                    End If
            End Select
        Next

    End Sub
#End Region

#Region "Cabling"
    Public Sub UpdateCabling()
        ' Only the root object updates cables. On any other object this call does nothing.
        If Not IsRootObject Then Exit Sub
        For Each LocalCable As VeltaNoCable In GetAllCables()
            LocalCable.UpdateCablingV2()
        Next
    End Sub
#End Region

    ''' <summary>
    ''' For each cable, every linked cable-indicator block flags the connections beneath it. Any
    ''' exception stops the pass silently.
    ''' </summary>
    Public Sub UpdateConnectionWireTextsDisplay()
        Try
            Dim AllCables = GetAllCables()
            If AllCables.Count > 0 Then
                For Each CurCable As VeltaNoCable In AllCables
                    For Each LocalWorkBlock As VeltaNoWorkBlock In CurCable.LinkedWorkBlocks.List
                        Dim LocalCableIndicator = TryCast(LocalWorkBlock, VeltaNoCableIndicator)
                        If LocalCableIndicator IsNot Nothing Then LocalCableIndicator.FlagConnectionsUnderItself(Nothing)
                    Next
                Next

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For PLC classes, child links to PLC modules and nested PLCs are removed first. The loop runs
    ''' backwards so that each removal does not shift entries that have not been visited yet. Every
    ''' cached child IO then has its connection, module block and all "Required..." assignment
    ''' fields cleared. The function returns True in every case.
    ''' </summary>
    Public Overridable Function CleanSubStructure() As Boolean
        If [Class].IsSubClassOf("PLC", True) Then
            For i As Integer = _Children.Count - 1 To 0 Step -1
                Dim CurrentCompositionLink = TryCast(_Children.List(i), VeltaNoCompositionLink)
                If CurrentCompositionLink IsNot Nothing AndAlso (TryCast(CurrentCompositionLink.Child, VeltaNoPLCModule) IsNot Nothing OrElse TryCast(CurrentCompositionLink.Child, VeltaNoPLC) IsNot Nothing) Then
                    RemoveChildFromDataStructure(CurrentCompositionLink)
                End If
            Next
        End If
        For Each CurrentPLCIO As VeltaNoPLCIO In ChildrenIOs.List
            With CurrentPLCIO
                CurrentPLCIO(True) = ""
                .ConnectedTo = Nothing
                .RequiresTerminals = False
                .RequiredItemTag = ""
                .ModuleBlock = Nothing
                .RequiredWireNumbers = ""
                .RequiredLocation = ""
                .RequiredOwnerPLC = ""
                .RequiredModuleName = ""
                .RequiredJunctionBoxName = ""
                .RequiredTerminals = ""
                .RequiredLocationForConnectedItem = ""
            End With
        Next
        Return True
    End Function

    Public Sub MarkLoadResolvedOnObjects()
        ' When lazy loading is allowed, the marking is skipped because it is treated as already
        ' done.
        If LazyLoadAllowed Then Exit Sub        'Job already done
        For Each CurObject As VeltaNoBaseObject In GetSubObjectsCollection(Me, Nothing, False, False, False).List
            CurObject.LoadResolved = True
        Next
    End Sub

    ''' <summary>
    ''' Collects terminal strips recursively, adding them to one accumulator: the strips of this
    ''' object when it is a location, then those of its child locations, then those of its child
    ''' systems.
    ''' </summary>
    Public Function AllTerminalStrips(Optional ByVal AlreadyListedTerminalStrips As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedTerminalStrips Is Nothing Then AlreadyListedTerminalStrips = New VeltaNoDictionary
        Dim CurrentLocation = TryCast(Me, VeltaNoLocation)
        If CurrentLocation IsNot Nothing Then
            For Each LocalTerminalStrip As VeltaNoTerminalStrip In CurrentLocation.ChildrenTerminalStrips.List
                AlreadyListedTerminalStrips.Add(LocalTerminalStrip, "")
            Next
        End If

        For Each CurLocation As VeltaNoLocation In ChildrenLocations.List
            AlreadyListedTerminalStrips = CurLocation.AllTerminalStrips(AlreadyListedTerminalStrips)
        Next

        For Each CurrentSystem As VeltaNoSystem In ChildrenSystems.List
            AlreadyListedTerminalStrips = CurrentSystem.AllTerminalStrips(AlreadyListedTerminalStrips)
        Next

        Return AlreadyListedTerminalStrips
    End Function

    ''' <summary>
    ''' Adds each direct child PLC together with the PLCs nested under it, then recurses into child
    ''' systems. Locations are not walked here.
    ''' </summary>
    Public Function AllPLCs(Optional ByVal AlreadyListedPLCs As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedPLCs Is Nothing Then AlreadyListedPLCs = New VeltaNoDictionary

        For Each CurrentWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim CurrentPLC = TryCast(CurrentWorkObject, VeltaNoPLC)
            If CurrentPLC IsNot Nothing Then
                AlreadyListedPLCs.Add(CurrentPLC, "")
                AlreadyListedPLCs = CurrentPLC.AllPLCs(AlreadyListedPLCs)
            End If
        Next

        For Each CurrentSystem As VeltaNoSystem In ChildrenSystems.List
            AlreadyListedPLCs = CurrentSystem.AllPLCs(AlreadyListedPLCs)
        Next
        Return AlreadyListedPLCs
    End Function

    ''' <summary>
    ''' Adds each child location and its sub-locations in depth-first order, then recurses through
    ''' child systems with the same accumulator.
    ''' </summary>
    Public Function AllLocations(Optional ByVal AlreadyListedLocations As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        If AlreadyListedLocations Is Nothing Then AlreadyListedLocations = New VeltaNoDictionary

        For Each CurrentLocation As VeltaNoLocation In ChildrenLocations.List
            AlreadyListedLocations.Add(CurrentLocation, "")
            AlreadyListedLocations = CurrentLocation.AllLocations(AlreadyListedLocations)
        Next

        For Each CurrentSystem As VeltaNoSystem In ChildrenSystems.List
            AlreadyListedLocations = CurrentSystem.AllLocations(AlreadyListedLocations)
        Next
        Return AlreadyListedLocations
    End Function

    ''' <summary>
    ''' Returns a new dictionary of all connectors found among AllWorkObjects. The parameter is not
    ''' read.
    ''' </summary>
    Public Function AllConnectors(Optional ByVal AlreadyListedConnectors As VeltaNoDictionary = Nothing) As VeltaNoDictionary
        Dim R As New VeltaNoDictionary
        For Each CurrentSystem As VeltaNoWorkObject In AllWorkObjects(Nothing, False, False).List
            Dim CurrentConnector = TryCast(CurrentSystem, VeltaNoConnector)
            If CurrentConnector IsNot Nothing Then R.Add(CurrentConnector, "")
        Next
        Return R
    End Function

    Private Sub EnsureMinimalTerminalPresenceOnAllTerminalStrips()
        For Each CurrentTerminalStrip As VeltaNoTerminalStrip In AllTerminalStrips(Nothing).List
            CurrentTerminalStrip.EnsureMinimalTerminalPresence()
        Next
    End Sub

    Protected Sub ResetCashedValuesForLinkedWorkBlocks()
        ' Clears the cached values of every work block linked to this object, so that drawings
        ' recompute from current data.
        For Each CurrentWorkBlock As VeltaNoWorkBlock In LinkedWorkBlocks.List
            CurrentWorkBlock.ResetCashedValues(True, Nothing)
        Next
    End Sub

    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
    End Function

    ''' <summary>
    ''' Returns the first direct child PLC. If there is none, it creates a child of class "PLC". It
    ''' returns Nothing if an exception occurs or if the created object is not a VeltaNoPLC.
    ''' </summary>
    Public Function GetOrCreatePLC() As VeltaNoPLC
        Try
            For Each CurrentChild As VeltaNoWorkObject In ChildrenWorkObjects.List
                Dim CurrentPLC = TryCast(CurrentChild, VeltaNoPLC)
                If CurrentPLC IsNot Nothing Then Return CurrentPLC
            Next
            Return TryCast(CreateNewWorkObject(Me, "PLC", Nothing, False), VeltaNoPLC)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Forces ForcedValue onto each direct child property whose definition is the very same
    ''' instance as ReferencePropertyDefinition; an equal but separate definition does not match.
    ''' Children that are not composition links to properties are skipped.
    ''' </summary>
    Public Sub ForceValueForProperties(ByVal ReferencePropertyDefinition As VeltaNoPropertyDefinition, ByVal ForcedValue As String)
        For i As Integer = _Children.Count - 1 To 0 Step -1
            Dim CurrentCompositionLink = TryCast(_Children.List(i), VeltaNoCompositionLink)
            If CurrentCompositionLink Is Nothing Then Continue For
            Dim CurrentChildProperty = TryCast(CurrentCompositionLink.Child, VeltaNoProperty)
            If CurrentChildProperty Is Nothing Then Continue For
            If CurrentChildProperty.Definition Is ReferencePropertyDefinition Then CurrentChildProperty.ForceValue(ForcedValue)
        Next
    End Sub
End Class
