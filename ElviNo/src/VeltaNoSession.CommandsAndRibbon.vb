' Serves the session's ribbon commands, settings-backed properties, queries and environment,
' project and work-object lookups. A ribbon click reaches ExecuteFunctionCall, which turns the
' item's elementary function call into a private handler, usually between
' InitialiseUserFunctionCall and CloseUserFunctionCall; any call it does not match goes to the
' base class. GetRibbonTemplate builds items whose function-call constants ExecuteFunctionCall
' dispatches, such as cstDisplayeTimeMachine and cstOpenEnvironment. Shared state includes the
' Environments dictionary, the Children list and the cached keyboard-shortcut setting.
' InitiateSpaceOccupationGraphicsPathCollections briefly switches each work object through its
' compatible configurations and then restores the original one.
Imports System.Drawing
Imports RalraRia
Imports WW


<Serializable>
Public Class VeltaNoSession
    Inherits VeltaNoObject

#Region "Properties"


    ''' <summary>
    ''' Stored as text in the setting named cstVeltaNoSettingLibraryFolderOrderDisplay. The getter
    ''' returns 0 when that setting is missing or its text does not convert to an Integer; for
    ''' example, "abc" makes CInt throw, and the Catch returns 0.
    ''' </summary>
    Public Property LibraryFolderOrder As Integer
        Get
            Dim ApplicationOrderToolTipsSetting As VeltaNoSetting
            ApplicationOrderToolTipsSetting = Me.GetSettingByName(cstVeltaNoSettingLibraryFolderOrderDisplay)
            If ApplicationOrderToolTipsSetting Is Nothing Then Return 0
            Try
                Return CInt(ApplicationOrderToolTipsSetting(True))
            Catch ex As Exception
                Return 0
            End Try
        End Get
        Set(value As Integer)
            ' The comparison goes through the getter, so when the setting is missing, assigning 0
            ' exits here and any other value exits at the next check; nothing is written in either
            ' case.
            If value = Me.LibraryFolderOrder Then Exit Property
            Dim ApplicationOrderToolTipsSetting As VeltaNoSetting
            ApplicationOrderToolTipsSetting = Me.GetSettingByName(cstVeltaNoSettingLibraryFolderOrderDisplay)
            If ApplicationOrderToolTipsSetting Is Nothing Then Exit Property
            ApplicationOrderToolTipsSetting(True) = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Lazily caches the keyboard-shortcut setting. If the lookup finds no setting, or finds one
    ''' holding the marker "MustInitialise", the first opened UI is asked to initialise it. With no
    ''' UI open, the cache keeps whatever the lookup returned.
    ''' </summary>
    Public Property KeyboardShortcuts As String
        Get
            If Me._CashedKeyboardShortcutsSetting Is Nothing Then
                Me._CashedKeyboardShortcutsSetting = GetSettingByName(cstKeyBoardShortcutsSetting)
                ' Once the cache holds a setting, later reads return its value without repeating
                ' the lookup or this marker check.
                If Me._CashedKeyboardShortcutsSetting Is Nothing OrElse Me._CashedKeyboardShortcutsSetting(True) = "MustInitialise" Then
                    If Me.OpenedUIs.Count > 0 Then
                        Dim UI As IVeltaNoUI
                        UI = Me.OpenedUIs(0)
                        Me._CashedKeyboardShortcutsSetting = UI.InitialiseKeyboardShortcutSetting
                    End If
                End If
            End If
            ' An empty string comes back only when neither the lookup nor a UI produced a setting.
            If _CashedKeyboardShortcutsSetting Is Nothing Then Return ""
            Return _CashedKeyboardShortcutsSetting(True)
        End Get
        Set(value As String)
            ' Equal values are skipped so that an unchanged assignment writes nothing.
            If value = Me.KeyboardShortcuts Then Exit Property
            Me._CashedKeyboardShortcutsSetting = GetSettingByName(cstKeyBoardShortcutsSetting)
            If Me._CashedKeyboardShortcutsSetting Is Nothing OrElse Me._CashedKeyboardShortcutsSetting(True) = "MustInitialise" Then
                If Me.OpenedUIs.Count > 0 Then
                    Dim UI As IVeltaNoUI
                    UI = Me.OpenedUIs(0)
                    Me._CashedKeyboardShortcutsSetting = UI.InitialiseKeyboardShortcutSetting
                End If
            End If
            Me._CashedKeyboardShortcutsSetting(True) = value
            ' Clearing the cache after the write makes the next read fetch the setting by name
            ' again.
            Me._CashedKeyboardShortcutsSetting = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Thin wrapper over _SessionInitialised; private, so only session code can read or change it.
    ''' </summary>
    Private Property SessionInitialised As Boolean
    Get
        Return Me._SessionInitialised
    End Get
    Set(ByVal value As Boolean)
        Me._SessionInitialised = value
    End Set
    End Property

#End Region


#Region "Query"

    ''' <summary>
    ''' Answers two families of query labels from the session's children and passes all other labels
    ''' to the base class. Results go into the supplied QueryResult's ResultList, and that same
    ''' object is returned.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim ObjectList As New List(Of VeltaNoObject)
        Select Case BaseQuery
            Case "ENVIRONMENTS", "GETENVIRONMENTS"
                QueryResult.ResultList = Me.GetEnvironments
            ' ToUpper is evaluated at run time, so this label matches "GETWORKOBJECTS".
            Case "WORKOBJECTS", "GetWorkObjects".ToUpper
                QueryResult.ResultList = Me.GetWorkObjects
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

#End Region 

#Region "Functional"


    ''' <summary>
    ''' Places the new environment under CurrentEnvironmentsPath and passes Overwrite to the
    ''' constructor, which receives False for its other flags.
    ''' </summary>
    Public Function CreateEnvironment(ByVal EnvironmentName As String, Optional ByVal Overwrite As Boolean = False) As VeltaNoEnvironment
        Dim NewEnvironment As New VeltaNoEnvironment(Me, EnvironmentName, Me.CurrentEnvironmentsPath, False, False, Overwrite, False)
        Return NewEnvironment
    End Function
    ''' <summary>
    ''' Returns one entry per subdirectory of CurrentEnvironmentsPath, in the order GetDirectories
    ''' yields them. A directory that IsEnvironmentLoaded matches reuses the loaded instance rather
    ''' than loading it a second time. A directory for which LoadEnvironment returns Nothing is left
    ''' out.
    ''' </summary>
    Public Function LoadEnvironments() As List(Of VeltaNoObject)
        Dim ObjectList As New List(Of VeltaNoObject)
        Dim LoadedEnvironment As VeltaNoEnvironment
        For Each Directory As String In System.IO.Directory.GetDirectories(Me.CurrentEnvironmentsPath)
            LoadedEnvironment = Me.IsEnvironmentLoaded(Directory)
            If LoadedEnvironment Is Nothing Then
                LoadedEnvironment = VeltaNoEnvironment.LoadEnvironment(Me, Directory)
                If LoadedEnvironment IsNot Nothing Then ObjectList.Add(LoadedEnvironment)
            Else
                ObjectList.Add(LoadedEnvironment)
            End If
        Next
        Return ObjectList
    End Function

    ''' <summary>
    ''' Unlike LoadEnvironments, this reads no disk; it filters the session's direct children with
    ''' VeltaNoTypeTest.
    ''' </summary>
    Public Function GetEnvironments() As List(Of VeltaNoObject)
        Dim ObjectList As New List(Of VeltaNoObject)
        For Each ChildObject As VeltaNoObject In Me.Children.List
            If VeltaNoTypeTest(ChildObject, GetType(VeltaNoEnvironment)) Then
                ObjectList.Add(ChildObject)
            End If
        Next
        Return ObjectList
    End Function
    ''' <summary>
    ''' Linear search of Environments. Paths are compared after Trim and ToUpper, so " c:\env\a"
    ''' matches "C:\Env\A". Otherwise the text must be identical, so "C:\Env\A\" and "C:\Env\A" do
    ''' not match.
    ''' </summary>
    Private Function IsEnvironmentLoaded(ByVal EnvironmentPath As String) As VeltaNoEnvironment
        For Each KeyValuePair As KeyValuePair(Of String, VeltaNoEnvironment) In Me.Environments
            Dim Environment As VeltaNoEnvironment = KeyValuePair.Value
            If Environment.EnvironmentPath.Trim.ToUpper = EnvironmentPath.Trim.ToUpper Then Return Environment
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The name goes to the constructor and is then set again through the class's "Name" property.
    ''' That happens before the CreationError check, so a failed project returns Nothing after its
    ''' name was already set.
    ''' </summary>
    Public Function CreateProject(Optional ByVal Name As String = "", Optional ByVal EnvironmentName As String = "") As VeltaNoProject
        Dim ResultingProject As New VeltaNoProject(Me, Name, EnvironmentName, False, False, False)
        ResultingProject.Class("Name", True).SetValue(ResultingProject, Name, True, False)
        If ResultingProject.CreationError Then Return Nothing
        Return ResultingProject
    End Function

    ''' <summary>
    ''' Scans direct children only; nested work objects are not visited.
    ''' </summary>
    Public Function GetWorkObjects() As List(Of VeltaNoObject)
        Dim Objectlist As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        Dim workObject As VeltaNoWorkObject 
        For Each Child As VeltaNoObject In Me.Children.List
            ' TryCast also accepts subclasses of VeltaNoWorkObject.
            workObject = TryCast(Child, VeltaNoWorkObject)
            If workObject IsNot Nothing Then Objectlist.Add(Child)
        Next
        Return Objectlist
    End Function

    Public Function GetProjects() As List(Of VeltaNoObject)
        Dim ObjectList As List(Of VeltaNoObject) = New List(Of VeltaNoObject)
        For Each OneChild As VeltaNoObject In Me.Children.List
            ' Exact type comparison, or a VeltaNoProject. Unlike GetWorkObjects, other children whose
            ' type derives from VeltaNoWorkObject (a system, a library) are not included.
            If OneChild.GetType Is GetType(VeltaNoWorkObject) OrElse TypeOf OneChild Is VeltaNoProject Then
                ObjectList.Add(OneChild)
            End If
        Next
        Return ObjectList
    End Function

    ''' <summary>
    ''' Does nothing when the session has no current Environment; otherwise the environment resets
    ''' the cross-reference block caches of all its libraries.
    ''' </summary>
    Public Sub ResetCurrentLibraryCrossReferenceBlocksCash()
        If Me.Environment Is Nothing Then Exit Sub
        Me.Environment.ResetCrossReferenceBlockCashesForAllLibraries()
    End Sub

#End Region
   
#Region "Execute Function Call"


    ''' <summary>
    ''' Dispatches on the item's elementary function call, not on the item itself. Where
    ''' InitialiseUserFunctionCall returns False, the guarded action and its matching
    ''' CloseUserFunctionCall are both skipped.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Dim FunctionCall As String
        FunctionCall = RibbonItem.GetElementaryFunctionCall
        Select Case FunctionCall
            Case cstExit
                Me.Quit(False, "")
            Case cstOpenVeltaNoWorkObject
                Me.LoadWorkObject("", False, Nothing)
            Case cstOpenEnvironment
                Me.OpenEnvironment("")
            Case cstUndo
                ' Undo and Redo change the model without redrawing, so each is followed by a GUI
                ' refresh.
                Me.Undo(False)
                Me.RefreshGUIs()
            Case cstRedo
                Me.Redo()
                Me.RefreshGUIs()
            Case cstCreateSubItem
                ' The user function call is named after the composition rule's class, e.g.
                ' "CreateSubItem:Project", but it is closed under cstCreateSubItem.
                If Me.InitialiseUserFunctionCall("CreateSubItem:" & RibbonItem.CompositionRule.ClassName, False) Then
                    Me.AddWorkObject(RibbonItem.CompositionRule.ClassName)
                    Me.CloseUserFunctionCall(cstCreateSubItem, False)
                End If
            Case cstShowOrHideConnectionPoints
                ' The result of InitialiseUserFunctionCall is not checked here, so the toggle runs
                ' in every case; ShowOrHideConnectionPoints also closes a user function call
                ' itself.
                Me.InitialiseUserFunctionCall(cstShowOrHideConnectionPoints, False)
                Me.ShowOrHideConnectionPoints(RibbonItem)
                Me.CloseUserFunctionCall(cstShowOrHideConnectionPoints, False)

            Case cstShowSpaceOccupation
                If Me.InitialiseUserFunctionCall(cstShowSpaceOccupation, False) Then
                    Me.SetSpaceOccupationGraphicsPaths(RibbonItem)
                    Me.CloseUserFunctionCall(cstShowSpaceOccupation, False)
                End If
            Case cstSetPrinter
                Me.SetPrinter("")
            Case cstSetPortraitOrientation
                Me.SetPortraitOrientation()
            Case cstSetLandscapeOrientation
                Me.SetLandscapeOrientation()
            Case cstVersionInfo
                Me.DisplayVersionInfo()
            Case cstCreateProjectFromTemplate
                If Me.InitialiseUserFunctionCall(cstCreateProjectFromTemplate, False) Then
                    Me.CreateFromTemplate("Project")
                    Me.CloseUserFunctionCall(cstCreateProjectFromTemplate, False)
                End If
            Case cstCreateSystemFromTemplate
                If Me.InitialiseUserFunctionCall(cstCreateSystemFromTemplate, False) Then
                    Me.CreateFromTemplate("System")
                    Me.CloseUserFunctionCall(cstCreateSystemFromTemplate, False)
                End If
            Case cstShowCableIndicators
                Me.SetShowCableIndicators(RibbonItem)
            Case cstHighLightWiredConnections
                ' Highlighting needs no state change here, only a redraw.
                Me.RefreshGUIs()

            Case cstStretchConnections
                Me.SetStretchConnectionsSetting(RibbonItem)

            Case cstSetPrintToMonochrome
                Me.PrintToMonochromeItemClicked(RibbonItem)


            Case cstShowExternalConnections
                If Me.InitialiseUserFunctionCall(cstShowExternalConnections, False) Then
                    Me.ShowExternalWiresItemClicked(RibbonItem)
                    Me.CloseUserFunctionCall(cstShowExternalConnections, False)
                Else
                    RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                End If

            Case cstEnableExtensionAxisSnap
                Me.ExtensionAxisSnapClicked()

            Case cstSaveAll
                Me.SaveAll()
                ' After saving, every opened UI view is invalidated so that it repaints.
                Me.InvalidateAllOpenedUIViews()
            Case cstDisplayeTimeMachine
                Me.RestoreFileFromTimeMachine()
            Case Else
                ' The base class always receives False for MultiItems, whatever value arrived
                ' here.
                MyBase.ExecuteFunctionCall(RibbonItem, False)
        End Select

    End Sub

    ''' <summary>
    ''' Needs both an active UI and an environment. The time-machine object is cleared first;
    ''' TimeMachine is then read again, and the method stops if it is Nothing. The user picks
    ''' through the "Stored files" explorer query, and only the first selected object is restored,
    ''' provided it is a stored file.
    ''' </summary>
    Private Sub RestoreFileFromTimeMachine()
        If Me.ActiveUI Is Nothing Then Exit Sub
        If Me.Environment Is Nothing Then Exit Sub
        Me.Environment.ClearTimeMachineObject()
        If Me.Environment.TimeMachine Is Nothing Then Exit Sub
        Dim StoredFilesQuery As VeltaNoExplorerQuery = Me.Environment.TimeMachine.ExplorerQueries(Nothing)("Stored files")
        Dim ObjectList3 As List(Of VeltaNoObject) = Me.ActiveUI.ShowExplorer(Me.Environment.TimeMachine, , , , StoredFilesQuery)
        If ObjectList3 Is Nothing OrElse ObjectList3.Count = 0 Then Exit Sub
        Dim StoredFile As VeltaNoTimeMachineStoredFile
        StoredFile = TryCast(ObjectList3(0), VeltaNoTimeMachineStoredFile)
        If StoredFile Is Nothing Then Exit Sub
        StoredFile.Restore(True)
    End Sub

    ''' <summary>
    ''' Saving everything reuses the auto-save routine, with True passed to LaunchAutoSave.
    ''' </summary>
    Private Sub SaveAll()
        Me.LaunchAutoSave(True)
    End Sub

    Private Sub ExtensionAxisSnapClicked()
        ' Flips the current value; the ribbon item's status is not consulted.
        Me.ExtensionAxisSnap = Not Me.ExtensionAxisSnap
    End Sub

    ''' <summary>
    ''' The ribbon item's status already reflects the click: Active maps to True, and every other
    ''' status maps to False.
    ''' </summary>
    Private Sub ShowExternalWiresItemClicked(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                Me.ShowExternalWires = True
            Case Else
                Me.ShowExternalWires = False
        End Select
    End Sub

    ''' <summary>
    ''' Same status mapping as ShowExternalWiresItemClicked, applied to PrintToMonochrome.
    ''' </summary>
    Private Sub PrintToMonochromeItemClicked(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                Me.PrintToMonochrome = True
            Case Else
                Me.PrintToMonochrome = False
        End Select
    End Sub

    ''' <summary>
    ''' Same status mapping, applied to StretchConnection.
    ''' </summary>
    Private Sub SetStretchConnectionsSetting(ByVal StretchConnectionsRibbonItem As VeltaNoRibbonItem)
        Select Case StretchConnectionsRibbonItem.Status
            Case VeltaNoRibbonItem.Statuses.Active
                Me.StretchConnection = True
            Case Else
                Me.StretchConnection = False
        End Select
    End Sub

    ''' <summary>
    ''' Only refreshes the GUIs; the ribbon item's status is not read here.
    ''' </summary>
    Private Sub SetShowCableIndicators(ByVal RibbonItem As VeltaNoRibbonItem)
        Me.RefreshGUIs()
    End Sub

    ''' <summary>
    ''' Resolves the class by name in the current environment and opens a file dialog at its
    ''' catalogue's path. The method exits if the class has no catalogue, the dialog returns
    ''' Nothing, or the chosen file does not exist. Only the first loaded object is processed, and
    ''' only if it is a work object; it is then renumbered, given reset object IDs and a reset
    ''' validation status, in that order.
    ''' </summary>
    Private Sub CreateFromTemplate(Optional ByVal ClassName As String = "Project")
        Dim ProjectTemplateClass As VeltaNoClass
        ProjectTemplateClass = Me.Environment.GetClassByName(ClassName)
        If ProjectTemplateClass.Catalogue Is Nothing Then Exit Sub
        Dim Path As String = Me.ActiveUI.ShowOpenFileDialog(ProjectTemplateClass.Catalogue.Path, "", "")
        If Path Is Nothing OrElse System.IO.File.Exists(Path) = False Then Exit Sub
        Dim ResultList As List(Of VeltaNoObject) = Me.LoadWorkObject(Path, False, Nothing)
        If ResultList.Count = 0 Then Exit Sub
        Dim WorkObject As VeltaNoWorkObject = TryCast(ResultList(0), VeltaNoWorkObject)
        If WorkObject Is Nothing Then Exit Sub
        WorkObject.RenumberForCatalogue()
        WorkObject.ResetObjectID(Me)
        WorkObject.ResetValidationStatus()
    End Sub

    ''' <summary>
    ''' Without an active UI, a plain message box shows StarterAppVersion. Otherwise
    ''' Prompts.Variables is cleared, so that only "Version" is present when the message keyed
    ''' "VeltaNoSession_DisplayVersionInfo" is built.
    ''' </summary>
    Private Sub DisplayVersionInfo()
        If Session.ActiveUI Is Nothing Then
            Me.ShowMessage("Version used: " & StarterAppVersion, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk)
            Exit Sub
        End If
        Me.Prompts.Variables.Clear()
        Me.Prompts.Variables.Add("Version", Me.Version)
        Me.ActiveUI.ShowMessage(Me.Messages.GetMessage("VeltaNoSession_DisplayVersionInfo"))
    End Sub

    ''' <summary>
    ''' An Inactive item only triggers a redraw. When active, a space-occupation threading process
    ''' is created for this session and closed before the redraw.
    ''' </summary>
    Private Sub SetSpaceOccupationGraphicsPaths(ByVal RibbonItem As VeltaNoRibbonItem)
        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Inactive Then
            Me.RefreshGUIs()
            Exit Sub
        End If
        Dim SpaceOccupationThreadIngProcess As New VeltaNoSpaceOccupationThreadIngProcess(Me)
        SpaceOccupationThreadIngProcess.Close()
        Me.RefreshGUIs()
    End Sub

    ''' <summary>
    ''' Does nothing unless ShowSpaceOccupation is set. For each child work object it first computes
    ''' paths of top-level graphical elements for the current configuration. It then collects
    ''' distinct compatible configurations from all sub-objects, activates each in turn and computes
    ''' alternative-configuration paths, and finally restores the original configuration. GUIs are
    ''' refreshed only when FromOption is True.
    ''' </summary>
    Public Sub InitiateSpaceOccupationGraphicsPathCollections(Optional ByVal FromOption As Boolean = False)
        If Me.ShowSpaceOccupation = False Then Exit Sub
        For Each WorkObject As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Dim WorkObjectSubObjects As VeltaNoDictionary
            WorkObjectSubObjects = WorkObject.GetSubVeltaNoObjectsCollection(Nothing, False, False)
            Dim GraphicalElementsList As New List(Of VeltaNoGraphicalElement)
            For Each WorkObjectSubObject As VeltaNoObject In WorkObjectSubObjects.List
                Dim GraphicalElement As VeltaNoGraphicalElement
                GraphicalElement = TryCast(WorkObjectSubObject, VeltaNoGraphicalElement)
                If GraphicalElement Is Nothing Then Continue For
                ' Only elements that are their own top-level parent are processed; nested elements
                ' are skipped.
                If GraphicalElement IsNot GraphicalElement.TopLevelParentGraphicalElement Then Continue For
                GraphicalElement.WatermarkDrawingObjects.Clear()
                GraphicalElement.SetPositionedGraphicsPath(VeltaNoPhantomDrawingObjects.Purposes.ForValidConfiguration)
                GraphicalElementsList.Add(GraphicalElement)
            Next
            Dim ConfigurationList As New Dictionary(Of String, List(Of VeltaNoOption))
            Dim WorkObjectSubObjects2 As VeltaNoDictionary = WorkObject.GetSubObjectsCollection(WorkObject, Nothing, False, False, False)
            For Each SubObject As VeltaNoBaseObject In WorkObjectSubObjects2.List
                Dim CompatibleListOfListOfConfigurations As List(Of List(Of String))
                CompatibleListOfListOfConfigurations = SubObject.GetCompatibleConfigurations()
                ' Each list's key is its option IDs concatenated (each ID ends with its separator),
                ' so IDs "A/" and "B/" give "A/B/". A key already present is skipped, so each
                ' configuration is drawn once.
                For Each CompatibleListOfConfigurations As List(Of String) In CompatibleListOfListOfConfigurations
                    Dim KeyString As String = ""
                    For Each OneString As String In CompatibleListOfConfigurations
                        KeyString &= OneString
                    Next
                    If ConfigurationList.ContainsKey(KeyString) = False Then
                        Dim OptionList As List(Of VeltaNoOption) = New List(Of VeltaNoOption)
                        For Each ConfigurationString As String In CompatibleListOfConfigurations
                            Dim Option1 As VeltaNoOption = WorkObject.ChildConfigurationTools.GetOptionFromID(ConfigurationString)
                            ' IDs that GetOptionFromID cannot resolve are dropped. IDs "A/" and
                            ' "X/", with X unknown, give key "A/X/" and a list holding only option
                            ' A; a list with no resolved options is still stored under its key.
                            If Option1 IsNot Nothing Then OptionList.Add(WorkObject.ChildConfigurationTools.GetOptionFromID(ConfigurationString))
                        Next
                        ConfigurationList.Add(KeyString, OptionList)
                    End If
                Next
            Next

            ' Snapshots the current configuration before any option is activated, so that it can
            ' be reloaded once every alternative has been drawn.
            Dim StoredconfigurationOnTheFly As VeltaNoStoredConfiguration = WorkObject.ConfigurationTools(Nothing, False).StoreConfiguration(False)
            For Each KeyValuPair As KeyValuePair(Of String, List(Of VeltaNoOption)) In ConfigurationList
                Dim OptionList2 As List(Of VeltaNoOption) = KeyValuPair.Value
                ' Reactivating the baseline before each configuration keeps options from the
                ' previous configuration from carrying over.
                WorkObject.ConfigurationTools(Nothing, False).BaseLineOption.Activate(True, False)
                For Each ListOption As VeltaNoOption In OptionList2
                    ' Invalid options are left inactive, so a configuration may be drawn with only
                    ' part of its options.
                    If ListOption.IsValid(False, False) = True Then ListOption.Activate(True, True)
                Next
                ' The same top-level-parent filter is applied to sub-elements, and their paths are
                ' computed for alternative configurations rather than for the valid one.
                For Each GraphicalElement As VeltaNoGraphicalElement In GraphicalElementsList
                    Dim GraphicalElementSubObjects As VeltaNoDictionary = GraphicalElement.GetSubVeltaNoObjectsCollection(Nothing, False, False)
                    For Each GraphicalElementSubelement As VeltaNoObject In GraphicalElementSubObjects.List
                        Dim GraphicalSubElement As VeltaNoGraphicalElement = TryCast(GraphicalElementSubelement, VeltaNoGraphicalElement)
                        If GraphicalSubElement Is Nothing Then Continue For
                        If GraphicalSubElement IsNot GraphicalSubElement.TopLevelParentGraphicalElement Then Continue For
                        GraphicalSubElement.SetPositionedGraphicsPath(VeltaNoPhantomDrawingObjects.Purposes.ForAlternativeConfigurations)
                    Next
                Next
            Next
            ' Loading restores the snapshot taken before the loop; deleting afterwards removes the
            ' temporary stored configuration.
            StoredconfigurationOnTheFly.LoadConfiguration()
            StoredconfigurationOnTheFly.DeleteObject(False, True, False, False)
        Next
        If FromOption = True Then Me.RefreshGUIs()
    End Sub
    ''' <summary>
    ''' Sets ConnectionPointsDisplay on VeltaNoGlobalStuff.Session, not on Me: True when the item is
    ''' Active, False otherwise.
    ''' </summary>
    Private Sub ShowOrHideConnectionPoints(ByVal RibbonItem As VeltaNoRibbonItem)
        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active Then
            VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = True
        Else
            VeltaNoGlobalStuff.Session.ConnectionPointsDisplay = False
        End If
        ' Cached values are reset so that the display change takes effect.
        VeltaNoGlobalStuff.Session.ResetCashedValues(True)
        ' Closes under the item's own FunctionCall.
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall(RibbonItem.FunctionCall, False)
    End Sub

#End Region

 
#Region "Ribbon Template"


    ''' <summary>
    ''' Fills the supplied template, or a new one, by letting the base class add its items first. It
    ''' then removes Delete, Cut, Copy and Paste from the Home edit section and adds the Time
    ''' machine and Open environment items. Since removal follows the base call, items the base
    ''' placed in that section are removed.
    ''' </summary>
    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate
        Dim MenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            MenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Else
            MenuAndRibbonTemplate = UIMenuAndRibbonTemplate
        End If
        MenuAndRibbonTemplate = MyBase.GetRibbonTemplate(MenuAndRibbonTemplate)
        Dim HomeTab As VeltaNoRibbonTab = MenuAndRibbonTemplate.GetOrCreateTab("Home")
        ' Tab and section names come from Prompts, so the matched section depends on the prompt
        ' text.
        Dim CreateAddTab As VeltaNoRibbonTab = MenuAndRibbonTemplate.GetOrCreateTab(Me.Prompts.GetPrompt("CreateAddRibbonTabName"))

        Dim EditHomeTabSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection(Me.Prompts.GetPrompt("EditRibbonTabSectionName"), "")
        Dim DeleteRibbonItem As VeltaNoRibbonItem = EditHomeTabSection.GetRibbonItemByFunctionCall(cstDelete)
        If DeleteRibbonItem IsNot Nothing Then EditHomeTabSection.RemoveRibbonItemByFunctionCall(cstDelete)
        Dim CutRibbonItem As VeltaNoRibbonItem = EditHomeTabSection.GetRibbonItemByFunctionCall(cstCut)
        If CutRibbonItem IsNot Nothing Then EditHomeTabSection.RemoveRibbonItemByFunctionCall(cstCut)
        Dim CopyRibbonItem As VeltaNoRibbonItem = EditHomeTabSection.GetRibbonItemByFunctionCall(cstCopy)
        If CopyRibbonItem IsNot Nothing Then EditHomeTabSection.RemoveRibbonItemByFunctionCall(cstCopy)
        Dim PasteRibbonItem As VeltaNoRibbonItem = EditHomeTabSection.GetRibbonItemByFunctionCall(cstPaste)
        If PasteRibbonItem IsNot Nothing Then EditHomeTabSection.RemoveRibbonItemByFunctionCall(cstPaste)

        Dim TimeMachineHomeTabSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Time machine", "")
        ' Its function call, cstDisplayeTimeMachine, is dispatched to RestoreFileFromTimeMachine.
        ' Multiple callers are allowed here, whereas the open-environment item disallows them.
        TimeMachineHomeTabSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "TimeMachineLarge", VeltaNoRibbonItem.Sizes.Large, "Restore file from Time Machine.", Me, cstDisplayeTimeMachine, True, False, Nothing, False, "Time machine")
        ' cstOpenEnvironment, which ExecuteFunctionCall routes to OpenEnvironment.
        CreateAddTab.GetOrCreateSection("Open section", "").GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, True, "OpenEnvironment", VeltaNoRibbonItem.Sizes.Large, "Open environment", Me, cstOpenEnvironment, True, False, Nothing, False, "")

        Return MenuAndRibbonTemplate
    End Function

#End Region


#Region "Actions"

    ''' <summary>
    ''' Returns Nothing when the class is unknown. A class with subclasses asks the user to choose
    ''' one through the "SubClassList" explorer query; a cancelled choice, or a first selection that
    ''' is not a class, also returns Nothing. The object is created from the chosen class's name.
    ''' </summary>
    Public Function AddWorkObject(ByVal ClassName As String) As VeltaNoWorkObject
        Dim WorkObjectClass As VeltaNoClass
        WorkObjectClass = Me.Environment.GetClassByName(ClassName)
        If WorkObjectClass Is Nothing Then Return Nothing
        If WorkObjectClass.SubClasses.Count > 0 Then
            Dim EQ As VeltaNoExplorerQuery = WorkObjectClass.Environment(True).GetNativeQueryForObjet(WorkObjectClass, Nothing)("SubClassList")
            Dim ObjectList As List(Of VeltaNoObject) = Session.ActiveUI.ShowExplorer(WorkObjectClass, , , , EQ)
            If ObjectList Is Nothing OrElse ObjectList.Count = 0 Then Return Nothing
            WorkObjectClass = TryCast(ObjectList(0), VeltaNoClass)
            If WorkObjectClass Is Nothing Then Return Nothing
        End If
        Return VeltaNoWorkObject.CreateNewWorkObject(Me, WorkObjectClass.Name, Nothing, False)
    End Function

    ''' <summary>
    ''' Calls Close on every environment held in Environments, in dictionary order.
    ''' </summary>
    Public Sub CloseEnvironments()
        For Each KeyValuePair As KeyValuePair(Of String, VeltaNoEnvironment) In Me.Environments
            Dim Environment As VeltaNoEnvironment = KeyValuePair.Value
            Environment.Close()
        Next
    End Sub

#End Region


    
End Class
