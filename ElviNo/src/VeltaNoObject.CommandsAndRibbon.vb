Imports System.Windows.Forms
Imports WW.Cad.Model

Partial Public Class VeltaNoObject
    Inherits VeltaNoBaseObject
    Implements VeltaNoInterfaces.IVeltaNoMenuCaller

    ''' <summary>This function is being overriden by the autohrized actual objects to execute function calls to relevant functions</summary>
    Public Overridable Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoMenuCaller.ExecuteFunctionCall
        ' Each command except ShowID runs inside an Initialise/Close pair that uses the same name.
        Select Case RibbonItem.FunctionCall
            Case cstDelete
                ' Deletion runs only when the ribbon reports no idle function in progress.
                ' Otherwise the command does nothing.
                If RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.ParentRibbon.GetCurrentIdleFunction = "" Then
                    InitialiseUserFunctionCall(cstDelete, True)

                    ' Every caller object is deleted inside one function-call bracket. It opens
                    ' with refresh suspended and closes with a forced refresh.
                    For Each FC As VeltaNoInterfaces.IVeltaNoMenuCaller In RibbonItem.CallerObjects
                        Dim AsVeltaNoObject As VeltaNoObject = TryCast(FC, VeltaNoObject)
                        If AsVeltaNoObject IsNot Nothing Then
                            AsVeltaNoObject.DeleteObject()
                        End If
                    Next

                    CloseUserFunctionCall(cstDelete, True)
                End If
            Case cstCut
                If RibbonItem.CallerObjects.IndexOf(Me) = RibbonItem.CallerObjects.Count - 1 Then
                    'Clear at first cut call only and not at last - it'b because one could ctrl-click other objects to cut, in which case the first call makes the others the Selectedobjects.
                    Session.ClipBoard.Clear()
                End If
                InitialiseUserFunctionCall(cstCut)
                Cut()
                CloseUserFunctionCall(cstCut)
            Case cstCopy
                InitialiseUserFunctionCall(cstCopy)
                ProcessCopySelectedObjects()
                CloseUserFunctionCall(cstCopy)
            Case cstPaste, cstPasteWithOptions
                ' A ReadOnly object shows the message and skips the paste entirely.
                If IsObjectEditableForUser("The current projects revision is locked.  Can't paste object.") Then
                    If RibbonItem.FunctionCall = cstPaste Then
                        Session.InitialiseUserFunctionCall(cstPaste, True)
                        ProcessPaste()
                        Session.CloseUserFunctionCall(cstPaste)
                    Else
                        Session.InitialiseUserFunctionCall(cstPasteWithOptions, True)
                        Paste()
                        Session.CloseUserFunctionCall(cstPasteWithOptions)
                    End If
                End If
            Case cstMakeConfigurable
                If IsObjectEditableForUser("The current projects revision is locked.  Can't create configuration context.") Then
                    InitialiseUserFunctionCall(cstMakeConfigurable)
                    MakeConfigurable(True)
                    CloseUserFunctionCall(cstMakeConfigurable)
                End If
            Case cstExplore
                InitialiseUserFunctionCall(cstExplore)
                Explore()
                CloseUserFunctionCall(cstExplore)
            Case cstCreateOption
                InitialiseUserFunctionCall(cstCreateOption)
                CreateOption()
                CloseUserFunctionCall(cstCreateOption)
            Case cstShowID
                ShowID()
        End Select
    End Sub
    Private Sub ProcessPaste()
        ' Without an active UI the paste runs directly. With a UI it goes through the threaded
        ' paste process.
        If Session.ActiveUI Is Nothing Then
            Paste(False, False)
        Else
            Dim ThreadedProcess As VeltaNoUserPasteThreadingProcess = New VeltaNoUserPasteThreadingProcess(Me)
            ThreadedProcess.Close()
        End If
    End Sub
    Private Sub ProcessCopySelectedObjects()
        ' Every copy starts from an empty clipboard.
        Session.ClipBoard.Clear()
        If Session.ActiveUI Is Nothing Then
            Copy()
        Else
            Dim ThreadedProcess As VeltaNoUserCopyThreadingProcess = New VeltaNoUserCopyThreadingProcess(Me)
            ThreadedProcess.Close()
        End If
    End Sub
    Protected Overridable Sub ShowID()
        ' Without an active UI, ShowID does nothing.
        If Session.ActiveUI Is Nothing Then Exit Sub
        ' Every "/" in the ID becomes a line break, so "a/b" is shown on two lines.
        Session.ActiveUI.ShowMessage(ID.Replace("/", "<br>"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    Public Overridable Sub CreateOption()
        ' An option is created only for objects that have child configuration tools. Otherwise
        ' nothing happens.
        If ChildConfigurationTools IsNot Nothing Then
            Dim N As VeltaNoOption = New VeltaNoOption(ChildConfigurationTools.BaseLineOption, "")
        End If
    End Sub
    Public Overridable Sub Explore(Optional PropertyName As String = "")
        ' ActiveUI is used without a check, so a UI must be present before this is called.
        Session.ActiveUI.ShowExplorer(CorrespondingExplorableObject, VeltaNoInterfaces.VeltaNoViewSetups.VeltaNoObjectPropertySetup, VeltaNoInterfaces.TreeViewSetups.NoRootStandardSetup, PropertyName, Nothing, True)
    End Sub
    Public Overridable Function IsObjectEditableForUser(ByVal MessageToDisplay As String) As Boolean
        If [ReadOnly] Then
            Session.ShowMessage(MessageToDisplay, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Else
            Return True
        End If
    End Function
    '#############################################
    '##  RIBBON TEMPLATE RELATED FUNCTIONS
    '#############################################
    Public Overridable Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements VeltaNoInterfaces.IVeltaNoMenuCaller.GetRibbonTemplate
        ' Reusing the template passed in lets several callers add their items to one ribbon. A new
        ' template is built otherwise.
        Dim SearchableRibbonTemplate As VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            SearchableRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
        Else
            SearchableRibbonTemplate = UIMenuAndRibbonTemplate
        End If
        Dim EditTab As VeltaNoRibbonTab = SearchableRibbonTemplate.GetOrCreateTab("Home")

        'Add the edit tabs
        Dim EditSection As VeltaNoRibbonTabSection = EditTab.GetOrCreateSection("Edit")
        'Delete
        If Not IsRootObject And AllowDelete Then
            ' Delete and Cut are offered only for non-root objects that allow delete. Copy and
            ' Paste below depend only on AllowCutCopyPaste. Paste does not accept multiple
            ' callers.
            Dim DeleteRibbonItem As VeltaNoRibbonItem = EditSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, True, "DeleteIcon", VeltaNoRibbonItem.Sizes.Medium, cstDelete, Me, cstDelete, )
            If AllowCutCopyPaste Then
                Dim CutRibbonItem As VeltaNoRibbonItem = EditSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, , "CutIcon", VeltaNoRibbonItem.Sizes.Medium, cstCut, Me, cstCut, )
            End If
        End If

        If AllowCutCopyPaste Then
            Dim CopyRibbonItem As VeltaNoRibbonItem = EditSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Allowed, , "CopyIcon", VeltaNoRibbonItem.Sizes.Medium, cstCopy, Me, cstCopy, )
            Dim PasteRibbonItem As VeltaNoRibbonItem = EditSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, , "PasteIcon", VeltaNoRibbonItem.Sizes.Medium, cstPaste, Me, cstPaste, )
        End If

        'Add Explore tab
        Dim ViewSection As VeltaNoRibbonTabSection = EditTab.GetOrCreateSection("OpenView")
        Dim ExploreRibbonItem As VeltaNoRibbonItem = ViewSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, , cstExplore, VeltaNoRibbonItem.Sizes.Medium, cstExplore, Me, cstExplore, )

        'Put the section back into the same location if at all possible
        Dim UndoPrevSection As VeltaNoRibbonTabSection = EditTab.GetOrCreateSection("Undo/Redo")
        Dim EditSectionIndex As Integer = EditTab.Sections.IndexOf(UndoPrevSection)

        EditTab.Sections.Remove(EditSection) 'First isolate
        ' Example: with sections [Undo/Redo, X, Edit], the Undo/Redo index is 0. Removing Edit
        ' leaves two sections, so Edit is inserted at 1, giving [Undo/Redo, Edit, X].
        ' GetOrCreateSection creates Undo/Redo if it is missing.
        If EditSectionIndex < EditTab.Sections.Count Then
            EditTab.Sections.Insert(EditSectionIndex + 1, EditSection) 'Reinsert after the tab just before
        Else
            EditTab.Sections.Add(EditSection)
        End If
        ' An Edit section with no items is dropped so that no empty section is shown.
        If EditSection.RibbonItems.Count = 0 Then EditTab.Sections.Remove(EditSection)

        If Not (RootObject Is Nothing) Then
            ' A root that can receive configuration but carries no tools yet has no tabs to add.
            If ShouldConfigurationManagementTabsBeShown() AndAlso RootObject.ChildConfigurationTools IsNot Nothing Then
                SearchableRibbonTemplate = RootObject.ChildConfigurationTools.GetRibbonTemplate(SearchableRibbonTemplate)
            End If
        End If

        'Add a DEBUG tab and Section
        If Session.TestDataExportAllowed Then
            Dim DebugSection As VeltaNoRibbonTabSection = EditTab.GetOrCreateSection("Debug")
            Dim ShowIDItem As VeltaNoRibbonItem = DebugSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.Disallowed, , "VeltaNoIcon", VeltaNoRibbonItem.Sizes.Large, "Show ID", Me, cstShowID)
        End If

        Return SearchableRibbonTemplate
    End Function
    ''' <summary>
    ''' Library roots never show configuration tabs, whatever their configuration state.
    ''' </summary>
    Private Function ShouldConfigurationManagementTabsBeShown() As Boolean
        Dim AsLib As VeltaNoLibrary = TryCast(RootObject, VeltaNoLibrary)
        If AsLib IsNot Nothing Then
            Return False
        Else
            If RootObject.CarriesConfigurationTools Then
                Return True
            Else
                Return RootObject.CanObjectReceiveConfiguration 'When the parent Is Not yet configurable But this object can carry configuration.
            End If
        End If
    End Function

    Public Overridable Function CheckBoxValue() As CheckBoxValues
        Return CheckBoxValues.None
    End Function
    Public Overridable Sub CheckBoxClicked()
        ' The value-changed event is raised inside the bracket, so it is part of this user
        ' function call.
        InitialiseUserFunctionCall("CheckBoxClicked")
        'next is to raise the value changed event at root level.
        RaiseEvent_ObjectValueChanged()
        CloseUserFunctionCall("CheckBoxClicked")
    End Sub
    Public Shared Function VeltaNoTypeTest(ByVal SourceObject As VeltaNoBaseObject, ByVal TypeToTestOn As System.Type) As Boolean
        'Testing that the object corresponds to Type, else that it inherits from that object.
        If SourceObject Is Nothing Then Return False
        If TypeToTestOn Is Nothing Then Return False
        Try
            Select Case True
                Case SourceObject.GetType Is TypeToTestOn
                    Return True
                ' IsSubclassOf is False for an interface the type implements, so interfaces never
                ' match here. Any exception also gives False.
                Case SourceObject.GetType.IsSubclassOf(TypeToTestOn)
                    Return True
                Case Else
                    Return False
            End Select
        Catch Ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This returns Nothing when the first valid cloned sibling is not a VeltaNoObject.
    ''' </summary>
    Public Function RefreshObject() As VeltaNoObject
        Return TryCast(Me.GetFirstValidClonedSibbling(), VeltaNoObject)
    End Function
    ''' <summary>
    ''' ProcessedObjects is keyed by ID and stops endless recursion between cloned siblings that
    ''' list each other. The ID generated on the first call is handed down, so the whole cloned
    ''' family ends up with one CommonID.
    ''' </summary>
    Public Sub ResetCommonIds(Optional ByVal ProcessedObjects As HashSet(Of String) = Nothing, Optional IdValue As String = "")
        If ProcessedObjects Is Nothing Then ProcessedObjects = New HashSet(Of String)
        'This functions takes a family of object and resets their CommonID, mostly for configuration related purposes.
        If ProcessedObjects.Contains(ID) Then Exit Sub
        ProcessedObjects.Add(ID)

        ' A new sub ID is generated only on the call that is not given a value to copy.
        If (IdValue = "") Then
            Me._CommonID = GenerateSubID()
        Else
            Me._CommonID = IdValue
        End If

        For Each C As VeltaNoObject In Me.ClonedSiblings.List
            If Not ProcessedObjects.Contains(C.ID) Then
                C.ResetCommonIds(ProcessedObjects, _CommonID)
            End If
        Next
    End Sub
    Public Overrides Sub ResetValidationStatus(Optional ByRef ObjectsWithCashedResetSoFar As HashSet(Of String) = Nothing, Optional ByRef ObjectsWithValidationStatusResetSoFar As HashSet(Of String) = Nothing)
        ' Both sets are ByRef and are shared across the whole recursion. The query cache is
        ' cleared only when a set is created, that is on the top-level call and not on recursive
        ' calls.
        If ObjectsWithCashedResetSoFar Is Nothing Then
            ObjectsWithCashedResetSoFar = New HashSet(Of String)
            VeltaNoQueryResult.CashedQueryResults.Clear()
        End If
        If ObjectsWithValidationStatusResetSoFar Is Nothing Then
            ObjectsWithValidationStatusResetSoFar = New HashSet(Of String)
            VeltaNoQueryResult.CashedQueryResults.Clear()
        End If

        ResetCashedValues(False, ObjectsWithCashedResetSoFar)
        ' This guard is keyed by ObjectUndoID and stops cycles between clones, child links and
        ' relational links. ResetCashedValues above still runs on every visit, including repeat
        ' visits.
        If ObjectsWithValidationStatusResetSoFar.Contains(ObjectUndoID) Then Exit Sub
        ObjectsWithValidationStatusResetSoFar.Add(ObjectUndoID)
        Me._StandardValidationCalculated = False
        Me._FullConfValidationCalculated = False

        ' A file-backed object whose load is not yet resolved keeps its validation flags cleared.
        ' Its clones, links and cached IDs are then left untouched.
        If Me.FilePath <> "" And LoadResolved = False Then
            Exit Sub
        End If
        'First Clones that should be reset (App Level Links and Objects)
        Dim ClonedObjects As Dictionary(Of String, VeltaNoBaseObject) = Me.GetClonedFamily()
        For Each kvp As KeyValuePair(Of String, VeltaNoBaseObject) In ClonedObjects
            Dim Value As VeltaNoBaseObject = kvp.Value
            If Value Is Me Then Continue For

            Value.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
        Next

        'This must be done in reverse order to account for hidden link changes within component arrays.
        Dim Index As Integer = _Children.Count - 1
        Do While Index >= 0
            Dim LinkVar As VeltaNoCompositionLink = TryCast(_Children.List(Index), VeltaNoCompositionLink)
            ' Entries that are not composition links are skipped.
            If LinkVar Is Nothing Then
            Else
                LinkVar.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
            End If
            Index -= 1
        Loop

        Dim IndexRel As Integer = _RelationalLinks.Count - 1
        Do While IndexRel >= 0
            Dim LinkVar As VeltaNoRelationalLink = TryCast(_RelationalLinks.List(IndexRel), VeltaNoRelationalLink)
            If LinkVar Is Nothing Then
            Else
                LinkVar.ResetValidationStatus(ObjectsWithCashedResetSoFar, ObjectsWithValidationStatusResetSoFar)
            End If
            IndexRel -= 1
        Loop

        ' Cached ID values are reset last, after every clone and link has been processed.
        ResetCashedIDValues()
    End Sub
    ''' <summary>
    ''' This returns False when the cached links and objects could not be reset, or when a
    ''' file-backed object is not load-resolved. In the second case the base reset has already run.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If ResetCachedLinksAndObjects(AlreadyResetObjects) = False Then Return False
        MyBase.ResetCashedValues(ResetChildrenCash)
        If FilePath.Trim <> "" Then
            If LoadResolved = False Then Return False
        End If

        'Sub cleaning
        If VeltaNoQueryResult.QueryresultsRefreshing = False Then  'This is seriously slowing down this object reseting when some queries results are being refreshed, the queries should handle reset on their own, this code is only for non-cashed result.
            If ResetChildrenCash Then
                VeltaNoQueryResult.CashedQueryResults.ResetRelevantQueries(Me)
                VeltaNoConnectionGroup.ClearCashedConnectionGroups()
            End If
        End If

        ' The junction cache is shared and is cleared on every call, whether or not children are
        ' reset.
        VeltaNoTerminalJunction.CashedJunctionsConnectedTo.Clear()

        Me._ParentCashed = False
        Me._CashedChildren = Nothing
        Me._ChildrenWorkObjects = Nothing 'Workobject Only ... placed here to avoid multiple declarations.
        ' Recursion into children happens only when ResetChildrenCash is set, and it passes the
        ' same AlreadyResetObjects set along.
        If ResetChildrenCash Then
            For Each CompoLink As VeltaNoCompositionLink In Me._Children.List
                If Not (CompoLink.Child Is Nothing) Then CompoLink.Child.ResetCashedValues(True, AlreadyResetObjects)
            Next
        End If
        Me._CashedRootObject = Nothing
        Me._CashedSettings = Nothing
        Me._FirstRevision = Nothing
        Me._LastRevision = Nothing

        Return True
    End Function
    ''' <summary>
    ''' Every use in this class pairs this call with CloseUserFunctionCall under the same name.
    ''' </summary>
    Public Function InitialiseUserFunctionCall(ByVal FunctionCall As String, Optional SuspendRefresh As Boolean = False) As Boolean Implements VeltaNoInterfaces.IVeltaNoMenuCaller.InitialiseUserFunctionCall
        Return VeltaNoSession.SharedInitialiseFunctionCall(FunctionCall, SuspendRefresh)
    End Function
    Public Sub CloseUserFunctionCall(ByVal FunctionCall As String, Optional ForceRefresh As Boolean = False) Implements VeltaNoInterfaces.IVeltaNoMenuCaller.CloseUserFunctionCall
        VeltaNoSession.SharedCloseFunctionCall(FunctionCall, ForceRefresh)
    End Sub


    ''' <summary>
    ''' Setting names are appended to the list passed in, and duplicates are not filtered.
    ''' </summary>
    Public Overridable Function GetDisplayedColumnNames(Optional ColumnNamesSoFar As List(Of String) = Nothing) As List(Of String)
        'Override to display only certain columns
        If ColumnNamesSoFar Is Nothing Then ColumnNamesSoFar = New List(Of String)
        For Each S As VeltaNoSetting In Me.Settings.List
            ColumnNamesSoFar.Add(S.Name)
        Next
        Return ColumnNamesSoFar
    End Function
    ''' <summary>Makes the current object configurable</summary>
    ''' <param name="RefreshGUIs">if True, calls Sessions.RefreshGui at the end of the function</param>
    Public Sub MakeConfigurable(Optional ByVal RefreshGUIs As Boolean = False)
        ' Nothing is done for objects that already carry tools or are revision locked.
        If CarriesConfigurationTools Then Exit Sub 'Already has tools.
        If (IsObjectRevisionLocked(Nothing) = VeltaNoBaseObject.RevisionLockStatuses.Locked) Then Exit Sub

        Dim Tools As VeltaNoConfigurationTools = New VeltaNoConfigurationTools(Me, )
        'OK ... this creates this object as configurable.
        Me.ResetValidationStatus()
        If RefreshGUIs = True Then VeltaNoGlobalStuff.Session.RefreshGUIs()
    End Sub
    Public Sub AddAsChildConfigurationTools(ByVal ConfigurationTools As VeltaNoConfigurationTools)
        'A configuration tools was crerate for this object and this initialises the link to it.
        Me.SaveObjectForUndo(False)
        Me._ChildConfigurationTools = ConfigurationTools
    End Sub
    Protected Function CanObjectReceiveConfiguration() As Boolean
        Dim IsOwnerConfigurable As Boolean = True
        ' IsOwnerConfigurable is always True, so this returns False whenever the object already
        ' carries configuration tools. Otherwise the answer is the type's own configurability.
        If IsOwnerConfigurable = Me.CarriesConfigurationTools Then Return False
        Return IsObjectTypeConfigurable
    End Function
    ''' <summary> Recursively finds the unclosed revision of the underlying configuration tools </summary>
    ''' <param name="OpenRevisionsSoFar">Revisions non in Closed status found so far</param>
    ''' <returns>All unclosed revisions found in the hierarchy of configuration tools</returns>
    Public Function GetUnclosedRevisionsOfLowerLevelConfigurationTools(ByVal CallerConfigurationTools As VeltaNoConfigurationTools, Optional ByVal OpenRevisionsSoFar As List(Of VeltaNoRevision) = Nothing) As List(Of VeltaNoRevision)
        'Recursively calls to this function.  We have to do this in order to avoid recursing on repetitive code in children.
        If OpenRevisionsSoFar Is Nothing Then OpenRevisionsSoFar = New List(Of VeltaNoRevision)
        For Each Link As VeltaNoCompositionLink In Me._Children.List
            ' The caller's own tools are skipped so that the walk does not descend back into them.
            If Not Link.Child Is CallerConfigurationTools And Link.Child IsNot Nothing Then
                Dim AsRev As VeltaNoRevision = TryCast(Link.Child, VeltaNoRevision)
                If AsRev IsNot Nothing Then
                    ' Only revisions marked as current and not Closed are collected. Every
                    ' non-null child, revisions included, is still recursed into.
                    If AsRev.IsCurrentRevision = True And AsRev.Status <> VeltaNoRevision.RevisionStatus.Closed Then OpenRevisionsSoFar.Add(AsRev)
                End If
                OpenRevisionsSoFar = Link.Child.GetUnclosedRevisionsOfLowerLevelConfigurationTools(CallerConfigurationTools, OpenRevisionsSoFar)
            End If
        Next
        Return OpenRevisionsSoFar
    End Function
    Public Sub UpdateConnectionsOnAllTopMostGraphicalObjects()
        Dim AsWorkObject As VeltaNoWorkObject = TryCast(Me.RootObject, VeltaNoWorkObject)
        ' Only work-object roots have their top-level graphical objects updated.
        If AsWorkObject Is Nothing Then Exit Sub
        For Each AGraphicalObject As VeltaNoGraphicalObject In AsWorkObject.ChildrenGraphicalObjects.List
            AGraphicalObject.UpdateConnections()
        Next
    End Sub
    ''' <summary>
    ''' A True result means the caller may go on. False is returned when the user cancels or closes
    ''' the dialog, or when the save itself fails. An unchanged object returns True without asking.
    ''' </summary>
    Public Overridable Function CheckForSave(Optional ForceSave As Boolean = False) As Boolean
        If Me.ObjectHasChanged = True Then
            If ForceSave Then
                'Try to save the object.
                Return Me.Save(FilePath, True)
            Else
                Dim ReponseToSave As DialogResult = Session.ShowMessage("Save changes for " & DisplayedLabel & "?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                Select Case ReponseToSave
                    Case DialogResult.Yes
                        'Try to save the object.
                        Return Me.Save(FilePath, True)
                    Case DialogResult.No
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Else
            Return True
        End If
    End Function
    Public Overrides Sub ResetObjectHasChanged()
        ' Upgraded objects keep their changed flag, and the flag on their links is left as well.
        If HasUpgraded Then Exit Sub 'This to cover a minimum number of ocasions
        MyBase.ResetObjectHasChanged()
        For Each Link As VeltaNoRelationalLink In Me._RelationalLinks.List
            Link.ResetObjectHasChanged()
        Next
        For Each Link As VeltaNoCompositionLink In Me._Children.List
            Link.ResetObjectHasChanged()
        Next
    End Sub
    ''' <summary>
    ''' The key is checked before searching the list. An unknown link gives -1.
    ''' </summary>
    Public Function GetDictionaryIndexforRelation(ByVal Link As VeltaNoRelationalLink) As Integer
        If Me._RelationalLinks.ContainsKey(Link.ID) Then
            Return Me._RelationalLinks.List.IndexOf(Link)
        Else
            Return -1 'link not found
        End If
    End Function

    Public Function GetDictionaryIndexforChildren(ByVal Link As VeltaNoCompositionLink) As Integer
        If Me._Children.ContainsKey(Link.ID) Then
            Return Me._Children.List.IndexOf(Link)
        Else
            Return -1 'link not found
        End If
    End Function
    Public Function GetDictionaryIndexforParents(ByVal Link As VeltaNoCompositionLink) As Integer
        If Me._Parents.ContainsKey(Link.ID) Then
            Return Me._Parents.List.IndexOf(Link)
        Else
            Return -1 'link not found
        End If
    End Function
    Public Overrides Sub SetContext(ByVal ContextObject As VeltaNoObject)
        'We set this at SketchMode = Instanciated.  Should be executed at top most parent.
        If Me.IsRootObject Then
            MyBase.SetContext(Me)
        Else
            MyBase.SetContext(ContextObject)
        End If
    End Sub

    ''' <summary>
    ''' An object with no parents returns at once. Its own child configuration tools are therefore
    ''' never added, because that check comes after the parent check.
    ''' </summary>
    Public Overrides Function GetHigherLevelConfigurationTools(Optional ByVal ConfigurationToolsFoundSoFar As VeltaNoDictionary = Nothing, Optional ByVal TopMostClonedObject As VeltaNoObject = Nothing) As VeltaNoDictionary
        'Looks for ConfToolsUnder, assignement has to be done in the callers before, used to stop recursion if some configuration info is on higher level.
        If ConfigurationToolsFoundSoFar Is Nothing Then ConfigurationToolsFoundSoFar = New VeltaNoDictionary
        If Me._Parents.Count = 0 Then Return ConfigurationToolsFoundSoFar

        If Me._ChildConfigurationTools IsNot Nothing Then ConfigurationToolsFoundSoFar.Add(Me._ChildConfigurationTools, "")
        For Each TParent As VeltaNoCompositionLink In Me._Parents.List
            ConfigurationToolsFoundSoFar = TParent.GetHigherLevelConfigurationTools(ConfigurationToolsFoundSoFar, TopMostClonedObject)
        Next
        Return ConfigurationToolsFoundSoFar
    End Function
    ''' <summary>
    ''' Both carriers are replaced with new instances, then the reset cascades into the child tools.
    ''' </summary>
    Public Sub ResetRootConfiguration()
        Me._ValidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForValidOptions)
        Me._InvalidForOptions = New VeltaNoConfigurationCarrier(Me, VeltaNoConfigurationCarrier.Types.ForInvalidOptions)
        If Me._ChildConfigurationTools IsNot Nothing Then
            Me._ChildConfigurationTools.ResetRootConfiguration()
        End If
    End Sub

#Region "Position related sub"
    Public Overridable Function MoveChild(ByVal Child As VeltaNoObject, ByVal ObjectAtRequestedPosition As VeltaNoObject, Optional ByVal RefreshUI As Boolean = True) As Boolean
        'Sets the new position for projects, routings and shapewaysall
        If Me.RootObject IsNot Nothing AndAlso Me.RootObject(True).IsPackage Then
            VeltaNoGlobalStuff.Session.ShowMessage(Me.RootObject.DisplayedLabel & " is in read-only mode because it is part of a VeltaNo package.  You must import it within your standard environment to be able to modify it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        ElseIf IsObjectRevisionLocked() = RevisionLockStatuses.Locked Then
            VeltaNoGlobalStuff.Session.ShowMessage(Me.DisplayedLabel & " is revision locked.  Can't paste object.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' A child that is not in Children is refused. Moving a child onto its own position
        ' succeeds without marking the object changed.
        If Not Children.ContainsKey(Child.ID) Then Return False
        If Child Is ObjectAtRequestedPosition Then
            Return True
        Else
            Dim Sequence = GetOrCreateLinkPositions(VeltaNoSequence.Types.CompositionLink)
            Sequence.SetOrder(Child, ObjectAtRequestedPosition, RefreshUI)
            SetObjectHasChanged()
            ' The order has changed, so cached children and the child caches below them are reset.
            Me.ResetCashedValues(True)

            If RefreshUI Then
                RaiseEvent_ObjectChildrenChanged()
                ' The value-changed event is raised Children.Count times, each time on whatever
                ' child is at index 0 at that moment.
                For Index As Integer = Children.Count - 1 To 0 Step -1 'Very important to go backwards because the index order is changed at every move.
                    Dim FirstChild As VeltaNoObject = Children.List(0) 'Always taking index 0, i.e. first of list to enforce
                    FirstChild.RaiseEvent_ObjectValueChanged()
                Next
            End If
            Return True
        End If
    End Function
    Public Overridable Function SetChildrenOrder(ByVal OrderedChildren As VeltaNoDictionary) As Boolean
        Dim LinkPositionObject As VeltaNoSequence = Me.GetOrCreateLinkPositions(VeltaNoSequence.Types.CompositionLink)
        ' This returns False when no sequence object is available.
        If LinkPositionObject IsNot Nothing Then Return LinkPositionObject.SetChildrenOrder(OrderedChildren)
        Return False
    End Function
    Public Sub MoveLinkedObject(ByVal LinkedObjectToMove As VeltaNoObject, ByVal PositionBefore As VeltaNoObject)
        'If the 2 objects are not linked then exit 
        If Not Me.LinkedObjects.ContainsKey(LinkedObjectToMove.ID) Then Exit Sub
        'Sets the new position for routings, terminaljunctions and shapewaysall
        Dim Sequence As VeltaNoSequence = Me.GetOrCreateLinkPositions(VeltaNoSequence.Types.GeneralLink)
        Sequence.SetOrder(LinkedObjectToMove, PositionBefore, True)
        ' The cached links and objects are dropped after reordering.
        Me._CashedLinksAndObjects = Nothing
    End Sub

    Protected Overridable Function GetOrCreateLinkPositions(ByVal LinkPositionType As VeltaNoSequence.Types) As VeltaNoSequence
        ' An existing sequence of this type is reused. Otherwise a new one is built over Children
        ' or over LinkedObjects.
        Dim LinkPositionObject As VeltaNoSequence = Me.GetSequencingObjectIfItExists(LinkPositionType)
        If LinkPositionObject IsNot Nothing Then Return LinkPositionObject
        'The relevant positioning object can be stand by or in the children of a work object (routing that connect to components within routings.
        'If not we create it.
        Dim PositionMemberList As VeltaNoDictionary = Nothing
        Select Case LinkPositionType
            Case VeltaNoSequence.Types.CompositionLink
                PositionMemberList = Children
            Case VeltaNoSequence.Types.GeneralLink
                PositionMemberList = LinkedObjects()
        End Select
        Return New VeltaNoSequence(Me, LinkPositionType, PositionMemberList)
    End Function
    ''' <summary>
    ''' Each pass scans the children for sequencing objects of the requested type. A duplicate of
    ''' the first one found is deleted, and the scan then stops and starts over instead of
    ''' enumerating a list that the deletion may have changed.
    ''' </summary>
    Protected Function GetSequencingObjectIfItExists(ByVal Type As VeltaNoSequence.Types) As VeltaNoSequence
        'Cleaning on the way
        Dim LinkPositionObject As VeltaNoSequence = Nothing
        Dim CaughtError As Boolean = False
        Do
            For Each Ob As VeltaNoObject In Me.Children.List
                Dim AsLinkPosition As VeltaNoSequence = TryCast(Ob, VeltaNoSequence)
                If AsLinkPosition IsNot Nothing Then
                    If AsLinkPosition.Type = Type Then
                        If LinkPositionObject Is Nothing Then
                            LinkPositionObject = AsLinkPosition
                        ElseIf AsLinkPosition IsNot LinkPositionObject Then
                            AsLinkPosition.DeleteFromLoad() 'This should never happen but just in case
                            CaughtError = True
                            Exit For
                        End If
                    End If
                End If
            Next
            ' The loop ends once no sequence of this type exists, or once a whole pass finds no
            ' duplicate. A pass that deleted something always runs the scan again.
            If LinkPositionObject Is Nothing Or CaughtError = False Then Exit Do
            CaughtError = False
        Loop

        Return LinkPositionObject
    End Function
#End Region

    ''' <summary>
    ''' The following function is an overrideable function that gets called every time that this object is increasing the count of its children.
    ''' It can be used to emulate the object content is actualy ... it is currently used in posting air balloon changes on projects.
    ''' </summary>
    ''' <param name="PastedObjects"></param>
    Public Overridable Sub JustGotPasted(ByVal PastedObjects As System.Collections.Generic.List(Of VeltaNoObject), Optional ByVal Instanciated As Boolean = False, Optional ByVal FromCut As Boolean = False)
        'Does nothing by default
    End Sub
    Public Sub ClearParents()
        _Parents.Clear()
    End Sub
    Public Overrides Function Supersedes(ByVal ClonedObject As VeltaNoBaseObject) As Boolean
        Dim ClonedObjectAsVeltaNoObject As VeltaNoObject = TryCast(ClonedObject, VeltaNoObject)
        If ClonedObjectAsVeltaNoObject Is Nothing Then Return False

        ' Only the first pair of links that share a cached parent decides the result. When no
        ' parent is shared, the result is False.
        For Each Link As VeltaNoCompositionLink In Me._Parents.List
            For Each ClonedLink As VeltaNoCompositionLink In ClonedObjectAsVeltaNoObject._Parents.List
                If (Link.CashedParent Is ClonedLink.CashedParent) Then
                    Return Link.Supersedes(ClonedLink)
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' This gives -1 when the link is not among the children.
    ''' </summary>
    Public Function ChildLinkIndex(ByVal Link As VeltaNoCompositionLink) As Integer
        'Returns zero-based index.
        Return Me._Children.List.IndexOf(Link)
    End Function
End Class
