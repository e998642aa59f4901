' Routes ribbon commands for a grid row to the row's own handlers, choosing the handler by the
' elementary function-call string of the clicked ribbon item. Most editing commands sit between
' InitialiseUserFunctionCall and CloseUserFunctionCall, with the same command name passed to both.
' Where the Initialise result is tested, a False result skips both the work and the Close. The
' private helpers act on the row's source object or on the current UI selection: they turn layouts
' of selected work objects into images, create or fork revisions, open the community catalogue in
' the browser, merge selected locations into one chosen location, and add a graphical grouping to
' a system folder. Several helpers end by setting SubRowsExpanded so the row shows its children
' after the change.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.CompilerServices
Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces

Partial Public Class VeltaNoGridRow
	Implements IVeltaNoGridRowItem, IVeltaNoMenuCaller

#Region "Declarations"

#End Region	'Declarations


#Region "Custom tools"
    ''' <summary>
    ''' The string from GetElementaryFunctionCall is matched against literals and cst constants, and
    ''' the first matching Case wins. A string that matches no Case does nothing. For
    ''' "ExecuteQuery", the whole ribbon item is passed on to ApplyQueryOnObject, so that handler
    ''' gets more than the bare command name.
    ''' </summary>
    Public Sub ExecuteFunctionCall(RibbonItem As ElviNo.VeltaNoRibbonItem, Optional MultiItems As Boolean = False) Implements IVeltaNoMenuCaller.ExecuteFunctionCall
        Select Case RibbonItem.GetElementaryFunctionCall
            Case "ExecuteQuery"
                ApplyQueryOnObject(RibbonItem)
            Case "CreateExcelExport"
                ' The export runs only when InitialiseUserFunctionCall returns True.
                If InitialiseUserFunctionCall("CreateExcelExport", False) Then
                    CreateExcelDocumentExport()
                End If
            Case "CreateCSVExport"
                If InitialiseUserFunctionCall("CreateCSVExport", False) Then
                    CreateCSVDocumentExport()
                End If
            Case "Save"
                Save(False)
            Case "SaveAs"
                SaveAs()
            Case "Close"
                Close()
            Case cstCreateCataloguePart
                CreateCataloguePart()
            Case cstCreateSubItem
                CreateSubItem(RibbonItem)
            Case cstOpenProject
                ' Here the editability check comes before Initialise. A locked object shows the
                ' message built from its displayed label, and neither Initialise nor Close runs.
                ' Initialise's result is not tested, so once the object passes the check the
                ' catalogue add goes ahead.
                If SourceVeltaNoObject.IsObjectEditableForUser("'" & SourceVeltaNoObject.DisplayedLabel(False) & "' is revision locked.  Can't add object from catalogue.") Then
                    InitialiseUserFunctionCall(cstOpenProject, False)
                    AddFromCatalogue(SourceVeltaNoObject, "Project")
                    CloseUserFunctionCall(cstOpenProject, False)
                End If
            Case "OpenSystem"
                If InitialiseUserFunctionCall("OpenSystem", False) Then
                    ' Initialise runs before the editability check here, so CloseUserFunctionCall
                    ' runs whether or not the object is editable.
                    If SourceVeltaNoObject.IsObjectEditableForUser("'" & SourceVeltaNoObject.DisplayedLabel(False) & "' is revision locked.  Can't add object from catalogue.") Then
                        AddFromCatalogue(SourceVeltaNoObject, "System")
                    End If
                    CloseUserFunctionCall("OpenSystem", False)
                End If
            ' Same sequence as opening a project, except AddFromCatalogue gets an empty type
            ' string instead of "Project" or "System".
            Case cstOpenSavedObject
                If SourceVeltaNoObject.IsObjectEditableForUser("'" & SourceVeltaNoObject.DisplayedLabel(False) & "' is revision locked.  Can't add object from catalogue.") Then
                    InitialiseUserFunctionCall(cstOpenSavedObject, False)
                    AddFromCatalogue(SourceVeltaNoObject, "")
                    CloseUserFunctionCall(cstOpenSavedObject, False)
                End If
            Case "AssignToTerminalStrip"
                AssignJunctionToTerminalStrip()
            Case "CreateOption"
                ' There are two paths. An object that carries configuration tools creates the
                ' option on its child tools, with False passed to Initialise and Close. Otherwise
                ' the object itself is cast to VeltaNoConfigurationTools, and True is passed. In
                ' both paths the options view is shown only after a successful Initialise, and
                ' only when the view and its parent UI exist.
                If SourceVeltaNoObject.CarriesConfigurationTools Then
                    If InitialiseUserFunctionCall("CreateOption", False) Then
                        SourceVeltaNoObject.ChildConfigurationTools.CreateOption()
                        CloseUserFunctionCall("CreateOption", False)
                        If GetView IsNot Nothing AndAlso GetView.ParentVeltaNoUI IsNot Nothing Then GetView.ParentVeltaNoUI.ShowOptionsView()
                    End If
                Else
                    Dim Junction = TryCast(SourceVeltaNoObject, VeltaNoConfigurationTools)
                    If Junction IsNot Nothing Then
                        If InitialiseUserFunctionCall("CreateOption", True) Then
                            Junction.CreateOption()
                            CloseUserFunctionCall("CreateOption", True)
                            If GetView IsNot Nothing AndAlso GetView.ParentVeltaNoUI IsNot Nothing Then GetView.ParentVeltaNoUI.ShowOptionsView()
                        End If
                    End If
                End If
            Case "AssignToLocation"
                ' These assignment commands initialise through the source object's session with
                ' True and close through the row's Session with False. Initialise's result is
                ' ignored, so the assignment runs either way.
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignToLocation", True)
                AssignLocationToWorkObject()
                Session.CloseUserFunctionCall("AssignToLocation", False)
            Case "UnassignFromLocation"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("UnassignFromLocation", True)
                UnassignWorkObjectFromLocation()
                Session.CloseUserFunctionCall("UnassignFromLocation", False)
            Case "AssignToFunction"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignToFunction", True)
                AssignFunctionToWorkObject()
                Session.CloseUserFunctionCall("AssignToFunction", False)
            Case "AssignFromCatalogue"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("AssignFromCatalogue", True)
                AssignFromCatalogue()
                Session.CloseUserFunctionCall("AssignFromCatalogue", False)
            Case "CreateTerminalStrip"
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall("CreateTerminalStrip", True)
                CreateTerminalStrip()
                Session.CloseUserFunctionCall("CreateTerminalStrip", False)
            Case cstSelectTerminalsBasedOnNet
                ' Selecting terminals by net and clearing queries run without any Initialise or
                ' Close bracket.
                SelectTerminalsBasedOnNet()
            Case cstGroupSelectedTerminals
                SourceVeltaNoObject.Session.InitialiseUserFunctionCall(cstGroupSelectedTerminals, True)
                GroupSelectedTerminals()
                Session.CloseUserFunctionCall(cstGroupSelectedTerminals, False)
            Case cstClearQueries
                RemoveQueriesForCurrentRow()
            Case "ResetLink"
                InitialiseUserFunctionCall("ResetLink", False)
                ResetLinkedObjects()
                CloseUserFunctionCall("ResetLink", False)
            Case "UpdateCabling"
                ' CreateOption and UpdateCabling are among the few commands that close with True
                ' after opening with True.
                If InitialiseUserFunctionCall("UpdateCabling", True) Then
                    UpdateCabling()
                    CloseUserFunctionCall("UpdateCabling", True)
                End If
            Case "CreateCable"
                InitialiseUserFunctionCall("CreateCable", True)
                CreateCable()
                CloseUserFunctionCall("CreateCable", False)
            Case "ImportIOList"
                ' Only the Initialise call is made in this branch; the import runs when it returns
                ' True.
                If InitialiseUserFunctionCall("ImportIOList", True) Then ImportPLCIOList()
            Case "ImportConnectivity"
                InitialiseUserFunctionCall("ImportConnectivity", False)
                ImportConnectivity()
                CloseUserFunctionCall("ImportConnectivity", False)
            Case cstCreateSheet
                ' The sheet command opens with False but closes with True. The ribbon item is
                ' passed to CreateSheet.
                InitialiseUserFunctionCall(cstCreateSheet, False)
                CreateSheet(RibbonItem)
                CloseUserFunctionCall(cstCreateSheet, True)
            Case "AddAssemblySubPart"
                InitialiseUserFunctionCall("AddAssemblySubPart", False)
                AddAssemblySubPart()
                CloseUserFunctionCall("AddAssemblySubPart", False)
            Case "AddSystem"
                If InitialiseUserFunctionCall("AddSystem", True) Then
                    AddSystem(RibbonItem)
                    CloseUserFunctionCall("AddSystem", False)
                End If
            ' All four module kinds share one handler, which receives the ribbon item so it has
            ' the clicked kind.
            Case "AddDOModule", "AddDIModule", "AddAOModule", "AddAIModule"
                AddPLCModule(RibbonItem)
            Case "InsertGroupMarker"
                ' Each insert command passes a fixed item-type label to InsertInTerminalStrip. The
                ' Case strings must match the ribbon's function calls exactly, including
                ' "InsertGroudTerminal" as spelled.
                InitialiseUserFunctionCall("InsertGroupMarker", True)
                InsertInTerminalStrip("Group marker")
                CloseUserFunctionCall("InsertGroupMarker", False)
            Case "InsertTerminal"
                InitialiseUserFunctionCall("InsertTerminal", True)
                InsertInTerminalStrip("Terminal")
                CloseUserFunctionCall("InsertTerminal", False)
            Case "InsertEndStop"
                InitialiseUserFunctionCall("InsertEndStop", True)
                InsertInTerminalStrip("End stop")
                CloseUserFunctionCall("InsertEndStop", False)
            Case "InsertSeparator"
                InitialiseUserFunctionCall("InsertSeparator", True)
                InsertInTerminalStrip("Separator")
                CloseUserFunctionCall("InsertSeparator", False)
            Case "InsertGroudTerminal"
                InitialiseUserFunctionCall("InsertGroudTerminal", True)
                InsertInTerminalStrip("Ground terminal")
                CloseUserFunctionCall("InsertGroudTerminal", False)
            Case "AddGraphicalGroupingToSystemFolder"
                If InitialiseUserFunctionCall("AddGraphicalGroupingToSystemFolder", True) Then
                    AddGraphicalGroupingToSystemFolder(RibbonItem)
                    CloseUserFunctionCall("AddGraphicalGroupingToSystemFolder", False)
                End If
            Case cstHideFromCatalogue
                InitialiseUserFunctionCall(cstHideFromCatalogue, True)
                HideSelectedItemsFromCatalogue()
                CloseUserFunctionCall(cstHideFromCatalogue, False)
            Case "MergeLocations"
                InitialiseUserFunctionCall("MergeLocations", False)
                TryMergeLocations()
                CloseUserFunctionCall("MergeLocations", False)
            Case cstReachCommunityCatalogue
                ReachCommunityCatalogue()
            Case "ForkRevision"
                ' The three revision commands close with True and run their work only when
                ' Initialise succeeds. CreateRevision's flag tells a regular revision from an
                ' internal one.
                If InitialiseUserFunctionCall("ForkRevision", False) Then
                    ForkRevision()
                    CloseUserFunctionCall("ForkRevision", True)
                End If
            Case "CreateRevision"
                If InitialiseUserFunctionCall("CreateRevision", False) Then
                    CreateRevision(False)
                    CloseUserFunctionCall("CreateRevision", True)
                End If
            Case "CreateInternalRevision"
                If InitialiseUserFunctionCall("CreateInternalRevision", False) Then
                    CreateRevision(True)
                    CloseUserFunctionCall("CreateInternalRevision", True)
                End If
            Case "ConvertBlockToImage"
                If InitialiseUserFunctionCall("ConvertBlockToImage", False) Then
                    ConvertLayoutsToImagesForSelectedParts()
                    CloseUserFunctionCall("ConvertBlockToImage", True)
                End If
        End Select
    End Sub

    Private Sub ConvertLayoutsToImagesForSelectedParts()
        ' Each link from ParentQuery up to ParentVeltaNoForm is checked in turn. Any Nothing exits
        ' silently with no message.
        Dim IsObjectNothing As Boolean = ParentQuery Is Nothing
        If IsObjectNothing Then
            Exit Sub
        End If
        IsObjectNothing = ParentQuery.ParentTreeView Is Nothing
        If IsObjectNothing Then
            Exit Sub
        End If
        IsObjectNothing = ParentQuery.ParentTreeView.ParentVeltaNoContainer Is Nothing
        If IsObjectNothing Then
            Exit Sub
        End If
        IsObjectNothing = ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm Is Nothing
        If IsObjectNothing Then
            Exit Sub
        End If
        ' Only selected items whose source is a VeltaNoWorkObject with a non-blank FilePath are
        ' collected. Trim means a path of spaces alone counts as blank. Each object is stored as a
        ' key with an empty-string value.
        Dim Dictionnary As New VeltaNoDictionary
        For Each VeltaNoUIItem As IVeltaNoUIItem In ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SelectedVeltaNoUIItems.InnerList
            Dim RootWorkObject As VeltaNoWorkObject = TryCast(VeltaNoUIItem.SourceVeltaNoObject, VeltaNoWorkObject)
            If RootWorkObject IsNot Nothing AndAlso RootWorkObject.FilePath.Trim <> "" Then
                Dictionnary.Add(RootWorkObject, "")
            End If
        Next

        If Dictionnary.Count > 0 Then
            ' The threading process is built from the collected objects and then closed right
            ' away. With nothing collected, no process is created.
            Dim ThreadingProcess As New VeltaNoLayoutsToImagesThreadingProcess(Dictionnary)
            ThreadingProcess.Close()
        End If
    End Sub

    ''' <summary>
    ''' Any exception is shown to the user and is not rethrown.
    ''' </summary>
    Private Sub CreateRevision(Optional ForInternalRevision As Boolean = False)
        Try
            Dim SelectedRevisionItem = GetSelectedPertinentRevisionItem()
            Dim RootWorkObject = TryCast(SelectedRevisionItem, VeltaNoWorkObject)
            ' Work goes ahead only when the selection is a work object whose configuration tools'
            ' parent is a root object. Any other selection returns with no message.
            If RootWorkObject Is Nothing OrElse Not RootWorkObject.ConfigurationTools(Nothing, False).Parent(False).IsRootObject Then Return
            Dim SourceRevision As VeltaNoObject = Nothing
            Dim RevisionItem = TryCast(SelectedRevisionItem, VeltaNoRevision)
            Dim Revision = TryCast(SelectedRevisionItem, VeltaNoRevision)
            ' Select Case True takes the first Case whose condition holds. A root object with
            ' child configuration tools is its own source revision. If no Case matches,
            ' SourceRevision stays Nothing and is passed to CreateRevision as it is.
            Select Case True
                Case SelectedRevisionItem.IsRootObject AndAlso SelectedRevisionItem.ChildConfigurationTools IsNot Nothing
                    SourceRevision = SelectedRevisionItem
                Case Revision IsNot Nothing
                    SourceRevision = Revision
                Case RevisionItem IsNot Nothing
                    SourceRevision = RevisionItem.ConfigurationTools(Nothing, False).CurrentRevision
            End Select
            Dim InternalRevisionName = ""
            ' A regular revision passes an empty name; an internal one passes "Internal revision"
            ' as the last argument.
            If ForInternalRevision Then InternalRevisionName = "Internal revision"
            RootWorkObject.ConfigurationTools(Nothing, False).CreateRevision("", SourceRevision, True, False, InternalRevisionName)
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue creating the revision." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ForkRevision()
        Dim SelectedRevision = GetSelectedRevision()
        ' Nothing happens when no revision is selected or when CanRevisionByForked reports False.
        If SelectedRevision Is Nothing OrElse Not SelectedRevision.CanRevisionByForked Then Exit Sub
        Dim ConfigurationTools = SelectedRevision.ConfigurationTools(Nothing, False)
        If ConfigurationTools Is Nothing Then Exit Sub
        Dim NewRevision As VeltaNoRevision = Nothing
        ' The fork is a revision named "Revision branch" created from the selected revision. If
        ' the result is a branch, its first revision becomes the current revision.
        Dim RevisionBranch = TryCast(ConfigurationTools.CreateRevision("", SelectedRevision, True, False, "Revision branch"), VeltaNoRevisionBranch)
        If RevisionBranch IsNot Nothing Then
            Dim RevisionsInBranch = RevisionBranch.GetRevisions(Nothing)
            ' If the branch is empty or not a VeltaNoRevisionBranch, the current revision stays as
            ' it was. Validation is still reset and the rows are still expanded.
            If RevisionsInBranch.Count > 0 Then
                NewRevision = TryCast(RevisionsInBranch.Item(0), VeltaNoRevision)
            End If
        End If
        If NewRevision IsNot Nothing Then
            ConfigurationTools.CurrentRevision = NewRevision
        End If
        ' Validation status is reset on the configuration tools' parent whether or not a new
        ' current revision was set.
        ConfigurationTools.Parent(False).ResetValidationStatus(Nothing, Nothing)
        SubRowsExpanded = True
    End Sub

    Private Sub ReachCommunityCatalogue()
        Try
            ' Process.Start with an address opens the system's default browser. A failure is shown
            ' as a message and not rethrown.
            Process.Start("https://community.example/parts-catalogue")
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting your default browser to reach the on-line VeltaNo Community Catalogue." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Non-location selections are ignored. An exception anywhere in the merge is shown to the user.
    ''' </summary>
    Private Sub TryMergeLocations()
        If Not AreSelectedItemsLocations() Then Exit Sub
        Dim VeltaNoUI = GetView.ParentVeltaNoUI
        Try
            Dim ParentWorkObject As VeltaNoWorkObject = Nothing
            Dim MergedLocations As New VeltaNoDictionary
            ' The first location found sets ParentWorkObject. Any later location with a different
            ' RootWorkObject shows a warning and exits before anything is merged. For example,
            ' with locations A and B under project P and C under project Q, A sets P, B passes,
            ' and C stops the merge.
            For Each SelectedItem As IVeltaNoUIItem In VeltaNoUI.SelectedVeltaNoUIItems.InnerList
                Dim Location = TryCast(SelectedItem.SourceVeltaNoObject, VeltaNoLocation)
                If Location IsNot Nothing Then
                    MergedLocations.Add(Location, "")
                    Select Case True
                        Case ParentWorkObject Is Nothing
                            ParentWorkObject = Location.RootWorkObject
                        Case Location.RootWorkObject IsNot ParentWorkObject
                            VeltaNoUI.ShowMessage("Selected locations must belong to the same root Project/System.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Exit Sub
                    End Select
                End If
            Next
            ' Reached with Nothing only when none of the selected items was a location.
            If ParentWorkObject Is Nothing Then Exit Sub
            Dim AllLocationsExplorerQuery As VeltaNoExplorerQuery = Nothing
            ' The explorer is filtered with the "All Locations" query when the root object has
            ' one; otherwise Nothing is passed.
            If ParentWorkObject.ExplorerQueries(Nothing).ContainsKey("All Locations") Then AllLocationsExplorerQuery = ParentWorkObject.ExplorerQueries(Nothing).Item("All Locations")
            Dim LocationCandidates = VeltaNoUI.ShowExplorer(ParentWorkObject, VeltaNoViewSetups.TreeView, TreeViewSetups.SelectItems, "", AllLocationsExplorerQuery, True, "", False, False, False, False)
            If LocationCandidates Is Nothing OrElse LocationCandidates.Count = 0 Then Exit Sub
            ' Only the first picked candidate is used as the merge target. A non-location pick
            ' ends the command.
            Dim NewLocation = TryCast(LocationCandidates.Item(0), VeltaNoLocation)
            If NewLocation Is Nothing Then Exit Sub
            ' Refresh stays suspended while the merges run. It is cleared again both after the
            ' loop and in the Catch, so a failing merge does not leave refresh off.
            VeltaNoGlobalStuff.Session.SuspendRefresh = True
            For Each Location As VeltaNoLocation In MergedLocations.List
                ' The target is skipped if it was itself selected, so it is never merged with
                ' itself. For example, if A, B and C are selected and B is picked, A and C merge
                ' with B.
                If Location Is NewLocation Then Continue For
                Location.MergeWith(NewLocation)
            Next
            VeltaNoGlobalStuff.Session.SuspendRefresh = False
        Catch ex As Exception
            VeltaNoGlobalStuff.Session.SuspendRefresh = False
            VeltaNoUI.ShowMessage("There was an issue merging the selected locations." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AddGraphicalGroupingToSystemFolder(RibbonItem As ElviNo.VeltaNoRibbonItem)
        ' IsSystemFolder guards the cast below, so SystemFolder is used without its own Nothing
        ' check.
        If Not IsSystemFolder() Then Exit Sub
        Dim SystemFolder As VeltaNoFolder = TryCast(SourceVeltaNoObject, VeltaNoFolder)
        Dim GraphicalGrouping = SystemFolder.CreateGrouping()
        If GraphicalGrouping Is Nothing Then Exit Sub
        ' DirectCast throws InvalidCastException if GetView is not a VeltaNoView.
        Dim VeltaNoView = DirectCast(GetView, VeltaNoView)
        ' The new grouping opens as a view in the editor's view tray only when the view has a
        ' parent editor form.
        If VeltaNoView.ParentVeltaNoEditorForm IsNot Nothing Then
            VeltaNoView.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.AddView(GraphicalGrouping, False)
        End If
        ' The sheets query item is found through the ribbon template that holds the clicked item.
        ' If it is awaiting execution, it is clicked.
        Dim SheetItem = RibbonItem.ParentRibbonTabSection.ParentRibbonTab.ParentRibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|Sheets")
        If GraphicalGrouping IsNot Nothing AndAlso SheetItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.AwaitingExecution Then
            SheetItem.IconOrMenuClicked()
        End If
        ' This check is separate from the one above, so if the first click leaves the item
        ' Updated, it is clicked a second time.
        If SheetItem.Status = ElviNo.VeltaNoRibbonItem.Statuses.Updated Then
            SheetItem.IconOrMenuClicked()
        End If
        ' The row is expanded so the new grouping shows under the folder.
        SubRowsExpanded = True
    End Sub
#End Region	'Custom tools

End Class
