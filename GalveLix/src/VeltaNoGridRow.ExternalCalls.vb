' Runs the ribbon and menu actions a grid row offers on its source object and on the rows selected
' in the parent UI. These actions assign catalogue parts, functions and locations, unassign
' locations, create sub-items and catalogue parts, show or remove explorer query results under the
' row, and export query results to Excel or CSV. The assign actions follow one pattern: guard
' checks, a single-select explorer picker opened with ShowExplorer, a check on the first picked
' object, then the change applied to each selected work object. ExecuteQuery and
' RemoveExecutedQueries keep the row's ExecutedQueries collection in step with each query button's
' Active or Inactive shortcut status. They also wrap tree changes in SuspendTreeViewRefresh and
' ResetDisplay.
#Region " Imports "

Imports System.Windows.Forms.Control
Imports System.Windows.Forms.Cursors

Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces

Imports WW.Cad.Model

#End Region 'Imports

Partial Public Class VeltaNoGridRow
    Implements IVeltaNoGridRowItem, IVeltaNoMenuCaller

#Region "Constants"

    ''' <summary>
    ''' Key passed to Session.CloseUserFunctionCall as the last step of CreateSubItem.
    ''' </summary>
    Private Const cstCreateSubItem As String = "CreateSubItem"

#End Region 'Constants

#Region " Functions "

#Region "Externes calls"

    ''' <summary>
    ''' Assigns one catalogue part, picked by the user, to every selected row's work object. It acts
    ''' only when the source is a work object whose root is not in a package and whose revision is
    ''' not closed. The picker uses the "Catalogue" query of the source's class. The pick is
    ''' accepted only if its class is a subclass of the source's class, checked with
    ''' IsSubClassOf(..., True).
    ''' </summary>
    Private Sub AssignFromCatalogue()

        Dim SourceWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If SourceWorkObject Is Nothing Then Exit Sub

        ' Objects under a package root are read-only, so the user is told to import the package
        ' before any change is attempted.
        If SourceWorkObject.RootObject IsNot Nothing AndAlso
           SourceWorkObject.RootObject.Environment(True).IsPackage Then
            Session.ShowMessage(SourceWorkObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a " &
                                "VeltaNo package.  You must import it within your standard environment to be able to modify it.",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Only the RevisionClosed status blocks the action; every other lock status falls through
        ' to the picker.
        If SourceWorkObject.IsObjectRevisionLocked(SourceWorkObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.RevisionClosed Then
            SourceWorkObject.Session.ShowMessage(
                "Can't assign from catalogue when the revision is closed.  Create a new revision for " &
                "<strong>" & SourceWorkObject.RootObject.DisplayedLabel(False) & "</strong> to be " &
                "able to assign a different part number.",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim ExplorerQuery As VeltaNoExplorerQuery = SourceWorkObject.Class.ExplorerQueries()("Catalogue")
        Dim SelectedObjects As List(Of VeltaNoObject) =
            SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceWorkObject.Class,
                                                             VeltaNoViewSetups.Root,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        ' A cancelled picker gives Nothing or an empty list, and both end the action without a
        ' message.
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim CatalogueObject As VeltaNoWorkObject = Nothing
        ' With SingleSelect, only the first returned object is used.
        CatalogueObject = TryCast(SelectedObjects(0), VeltaNoWorkObject)
        If CatalogueObject Is Nothing OrElse
           Not CatalogueObject.Class.IsSubClassOf(SourceWorkObject.Class.Name, True) Then
            SourceVeltaNoObject.Session.ActiveUI.ShowMessage("Incorrect selection.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The selection is copied before it is cleared, because the loop re-adds every item.
        ' Enumerating the live list while clearing and re-adding it would fail.
        Dim SelectedUIItems As New List(Of IVeltaNoUIItem)(GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList)
        GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.Clear()

        For Each UIItem As IVeltaNoUIItem In SelectedUIItems
            Dim WorkObject As VeltaNoWorkObject =
                TryCast(UIItem.SourceVeltaNoObject, VeltaNoWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignFromCatalogue(CatalogueObject)

                Dim GridRow As VeltaNoGridRow = TryCast(UIItem, VeltaNoGridRow)
                If GridRow IsNot Nothing Then
                    ' Only grid rows are refreshed, so the grid shows the values the new catalogue
                    ' part brought in.
                    GridRow.RefreshSourceObject()
                End If
            End If
            ' Each item is re-added whether or not it held a work object, so the user's selection
            ' is the same after the action.
            GetView.ParentVeltaNoUI.AddToSelectedItems(UIItem, True, True)
        Next

        ' The ribbon is rebuilt because the selection was cleared and refilled.
        GetView.ParentVeltaNoUI.SetRibbon()

    End Sub

    ''' <summary>
    ''' Assigns one picked function to each selected work object. The picker runs the root object's
    ''' "Functions" query. A pick that is not a work object of a class derived from "Function" is
    ''' rejected with a message.
    ''' </summary>
    Private Sub AssignFunctionToWorkObject()

        Dim ExplorerQuery As VeltaNoExplorerQuery =
            SourceVeltaNoObject.RootObject.ExplorerQueries()("Functions")
        Dim SelectedObjects As List(Of VeltaNoObject) =
            SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoObject.RootObject,
                                                             VeltaNoViewSetups.Explorer,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim FunctionObject As VeltaNoWorkObject = TryCast(SelectedObjects(0), VeltaNoWorkObject)
        If FunctionObject Is Nothing OrElse
           Not FunctionObject.Class.IsSubClassOf("Function", True) Then
            SourceVeltaNoObject.Session.ActiveUI.ShowMessage("The selected object must be a function.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The selection is not changed here, so the loop reads the live selection list directly.
        For Each UIItem As IVeltaNoUIItem In GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems.InnerList
            Dim WorkObject As VeltaNoWorkObject =
                TryCast(UIItem.SourceVeltaNoObject, VeltaNoWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignToFunction(FunctionObject)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Assigns one picked location to each selected work object. It uses the same package and
    ''' closed-revision guards as AssignFromCatalogue. The picker runs the root object's "All
    ''' Locations" query, and only a VeltaNoLocation pick is accepted.
    ''' </summary>
    Private Sub AssignLocationToWorkObject()

        Dim SourceWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If SourceWorkObject Is Nothing Then Exit Sub

        If SourceWorkObject.RootObject IsNot Nothing AndAlso
           SourceWorkObject.RootObject.Environment(True).IsPackage Then
            Session.ShowMessage(SourceWorkObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a " &
                                "VeltaNo package.  You must import it within your standard environment to be able to modify it.",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If SourceWorkObject.IsObjectRevisionLocked(SourceWorkObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.RevisionClosed Then
            SourceWorkObject.Session.ShowMessage(
                "Can't assign to a location when the revision is closed.  Create a new revision for " &
                "<strong>" & SourceWorkObject.RootObject.DisplayedLabel(False) & "</strong> to be " &
                "able to assign to a different location.",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim ExplorerQuery As VeltaNoExplorerQuery =
            SourceVeltaNoObject.RootObject.ExplorerQueries()("All Locations")
        Dim SelectedObjects As List(Of VeltaNoObject) =
            SourceVeltaNoObject.Session.ActiveUI.ShowExplorer(SourceVeltaNoObject.RootObject,
                                                             VeltaNoViewSetups.Root,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim LocationObject As VeltaNoLocation = Nothing
        LocationObject = TryCast(SelectedObjects(0), VeltaNoLocation)
        If LocationObject Is Nothing Then
            SourceVeltaNoObject.Session.ActiveUI.ShowMessage("The selected object must be a location.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim SelectedItems As VeltaNoSelectedUIItemList = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems

        ' The selection is walked backwards by index. If an item at or after the current position
        ' leaves the selection during AssignToLocation, the indices still to be visited stay
        ' valid.
        For I As Integer = SelectedItems.Count - 1 To 0 Step -1
            Dim WorkObject As VeltaNoWorkObject =
                TryCast(SelectedItems.InnerList(I).SourceVeltaNoObject, VeltaNoWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignToLocation(LocationObject)
            End If
        Next

        ' The ribbon is refreshed so location-dependent commands match the new assignments.
        GetView.ParentVeltaNoUI.SetRibbon()

    End Sub

    ''' <summary>
    ''' Unlinks each selected work object from the location it is in, after the user confirms. Any
    ''' answer other than Yes cancels the action, because panel layout placements are lost.
    ''' </summary>
    Private Sub UnassignWorkObjectFromLocation()
        If Session.ShowMessage(
                    "You are about to unassign one or more components from their " &
                    "location.<br><br><strong>If these components were placed on a " &
                    "panel layout, they will be removed from it.</strong><br><br>" &
                    "Do you wish to continue?",
                    Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Information) <> DialogResult.Yes Then Exit Sub
        Dim SelectedItems As VeltaNoSelectedUIItemList = GetView.ParentVeltaNoUI.SelectedVeltaNoUIItems
        ' The selection is walked backwards for the same reason as in AssignLocationToWorkObject.
        For I As Integer = SelectedItems.Count - 1 To 0 Step -1
            Dim WorkObject As VeltaNoWorkObject =
                TryCast(SelectedItems.InnerList(I).SourceVeltaNoObject, VeltaNoWorkObject)
            ' Items that have no location are skipped.
            If WorkObject IsNot Nothing AndAlso WorkObject.LocatedIn(False) IsNot Nothing Then
                WorkObject.UnlinkFrom(WorkObject.LocatedIn(False))
            End If
        Next
        GetView.ParentVeltaNoUI.SetRibbon()
    End Sub

    ''' <summary>
    ''' Decides whether a query button shows its results under this row or in a separate view tab.
    ''' Select Case True takes the first case that holds. No view, no editor form, or a status other
    ''' than ActiveShortcut means the query runs in place. On the form's main view, ShowAsGrid
    ''' chooses a new view and Shift inverts that choice. For example, with ShowAsGrid True: no
    ''' Shift gives a new view, and Shift held gives in place.
    ''' </summary>
    Private Sub ApplyQueryOnObject(RibbonItem As VeltaNoRibbonItem)
        Dim OldView As VeltaNoView = TryCast(GetView, VeltaNoView)
        Dim ExecuteInNewView As Boolean = False
        Select Case True
            Case OldView Is Nothing
                ExecuteInNewView = False
            Case OldView.ParentVeltaNoEditorForm Is Nothing
                ExecuteInNewView = False
            Case RibbonItem.Status <> VeltaNoRibbonItem.Statuses.ActiveShortcut
                ExecuteInNewView = False
            ' No case matches when the row is in a secondary view of the editor form, so
            ' ExecuteInNewView stays False.
            Case (OldView Is OldView.ParentVeltaNoEditorForm.MainView)
                If My.Computer.Keyboard.ShiftKeyDown Then
                    ExecuteInNewView = Not RibbonItem.ExplorerQuery.ShowAsGrid
                Else
                    ExecuteInNewView = RibbonItem.ExplorerQuery.ShowAsGrid
                End If
        End Select
        If Not ExecuteInNewView Then
            ExecuteQuery(RibbonItem)
        Else
            Dim ExplorerQuery As VeltaNoExplorerQuery = Nothing
            ' If this object has no query with the button's name, ExplorerQuery stays Nothing.
            ' That Nothing is then used both for the tab match and for AddView.
            If SourceVeltaNoObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                ExplorerQuery = SourceVeltaNoObject.ExplorerQueries()(RibbonItem.ExplorerQuery.Name)
            End If
            Dim NewView As VeltaNoView = Nothing
            ' An existing tab is reused when it shows a tree rooted on this same object and the
            ' first query executed there is this same query instance. That tab is activated
            ' instead of opening a new one.
            For Each Tab As VeltaNoViewTab In OldView.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.ViewTabTray.Tabs
                If Tab.View.TreeViewShown AndAlso
                   Tab.View.TreeView.RootRow.SourceVeltaNoObject Is SourceVeltaNoObject Then
                    If Tab.View.TreeView.RootRow.ExecutedQueries.Count > 0 Then
                        If Tab.View.TreeView.RootRow.ExecutedQueries(0).SourceQuery Is ExplorerQuery Then
                            NewView = Tab.View
                            Tab.Activate()
                            Exit For
                        End If
                    End If
                End If
            Next
            If NewView Is Nothing Then
                ' A new view is opened only when no tab matched.
                OldView.ParentVeltaNoEditorForm.MainEditorContainer.ViewTray.AddView(SourceVeltaNoObject, ExplorerQuery, True)
            End If
            GetView.ParentVeltaNoUI.SetRibbon()
        End If
    End Sub

    ''' <summary>
    ''' Creates a work object from a catalogue and returns True once something was created. It
    ''' returns False on a cancelled picker, a pick that is not a class, an unsupported source, or
    ''' an empty result. The class comes from RequiredClassName when the environment knows that
    ''' name; otherwise the user picks it from the "Work field class list" query. Afterwards, if the
    ''' created object's class has a "Catalogue query" setting, the matching query button is
    ''' switched on and the new object is selected in the grid.
    ''' </summary>
    Private Function AddFromCatalogue(
            SourceObject As VeltaNoObject,
            Optional ByVal RequiredClassName As String = "") As Boolean

        Dim ClassObject As VeltaNoClass = SourceVeltaNoObject.Environment(True).GetClassByName(RequiredClassName)
        If ClassObject Is Nothing Then

            Dim ExplorerQuery As VeltaNoExplorerQuery =
                SourceObject.Environment(True).ExplorerQueries()("Work field class list")
            Dim SelectedObjects As List(Of VeltaNoObject) =
                GetView.ParentVeltaNoUI.ShowExplorer(SourceObject.Environment(True),
                                                    VeltaNoViewSetups.Explorer,
                                                    TreeViewSetups.SingleSelect,
                                                    "",
                                                    ExplorerQuery,
                                                    True,
                                                    "")
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Return False

            ClassObject = TryCast(SelectedObjects(0), VeltaNoClass)
            If ClassObject Is Nothing Then Return False

        End If

        Dim WorkObject As VeltaNoWorkObject =
            TryCast(SourceObject, VeltaNoWorkObject)
        ' This local Session hides the shared Session, which is why the shared one is written out
        ' in full further down.
        Dim Session As VeltaNoSession = TryCast(SourceObject, VeltaNoSession)
        Dim CreatedObjects As List(Of VeltaNoObject)

        ' A work object source takes precedence over a session source. Note that only the session
        ' branch passes the chosen class.
        Select Case True
            Case WorkObject IsNot Nothing
                CreatedObjects = WorkObject.AddFromCatalogue()
            Case Session IsNot Nothing
                CreatedObjects = Session.LoadWorkObject("", False, ClassObject)
            Case Else
                Return False
        End Select
        If CreatedObjects Is Nothing Then Return False
        If CreatedObjects.Count = 0 Then Return False

        Dim CreatedWorkObject As VeltaNoWorkObject =
            TryCast(CreatedObjects(0), VeltaNoWorkObject)
        If CreatedWorkObject Is Nothing Then Return False

        ' The new object is recorded as LastCreatedObject, which SelectLastCreatedObject reads at
        ' the end.
        VeltaNoGlobalStuff.Session.LastCreatedObject = CreatedWorkObject

        Dim Success As Boolean = True

        Dim QuerySetting As VeltaNoSetting = CreatedWorkObject.Class.GetOverloadedSettingByName("Catalogue query")

        ' Without the setting, creation still counts as success, but the grid is not touched.
        If QuerySetting Is Nothing Then Return Success

        Dim TreeView As VeltaNoTreeView = Nothing
        Dim RibbonItem As VeltaNoRibbonItem = Nothing

        ' When the row's source is the session itself, the fixed "Work Objects" button is used.
        ' Otherwise the button is looked up as "ExecuteQuery|" plus the setting value, for example
        ' "ExecuteQuery|Parts" for a value of "Parts".
        Select Case SourceVeltaNoObject Is SourceVeltaNoObject.Session
            Case True
                RibbonItem =
                    ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate.
                    GetRibbonItemByFunctionCall("ExecuteQuery|Work Objects")
            Case Else
                RibbonItem =
                    ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon.RibbonTemplate.
                    GetRibbonItemByFunctionCall("ExecuteQuery|" & QuerySetting.Value)
        End Select
        ' A missing button is not a failure; the object already exists.
        If RibbonItem Is Nothing Then Return Success

        ' Only an inactive shortcut is clicked, so results already shown are left as they are.
        If RibbonItem.Status = VeltaNoRibbonItem.Statuses.InactiveShortcut Then
            RibbonItem.IconOrMenuClicked()
        End If
        ' The row's sub-rows are expanded so the new object is visible before it is selected.
        SubRowsExpanded = True

        ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.SelectLastCreatedObject()

        ' Collect, then wait for finalizers, then collect again. Objects released by finalizers
        ' are reclaimed in the second pass.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()

        Return Success

    End Function

    ''' <summary>
    ''' Adds a child work object of the class named by the button's composition rule, inside a user
    ''' function call. If that call cannot be initialised, nothing happens. The source must be a
    ''' work object editable by the user; otherwise the revision-locked message passed in is used. A
    ''' graphical child created from the main view of an editor form is also opened in its own view
    ''' tab.
    ''' </summary>
    Private Sub CreateSubItem(RibbonItem As VeltaNoRibbonItem)

        If Not Session.InitialiseUserFunctionCall("CreateSubItem:" & RibbonItem.CompositionRule.ClassName, True) Then Exit Sub
        Dim SourceWorkObject As VeltaNoWorkObject = TryCast(SourceVeltaNoObject, VeltaNoWorkObject)
        If SourceWorkObject IsNot Nothing Then

            If SourceWorkObject.IsObjectEditableForUser("'" & SourceWorkObject.DisplayedLabel(False) &
                  "' is revision locked.  Can't create " &
                  RibbonItem.CompositionRule.ClassName & ".") Then

                If RibbonItem.CompositionRule IsNot Nothing Then

                    Session.LastCreatedObject =
                        SourceWorkObject.AddWorkObject(RibbonItem.CompositionRule.ClassName)

                    ' Sub-rows are expanded only when a child was actually created.
                    If Session.LastCreatedObject IsNot Nothing Then
                        SubRowsExpanded = True
                    End If

                    Dim EditorForm As VeltaNoEditorForm = TryCast(GetView.ParentVeltaNoUI, VeltaNoEditorForm)

                    ' Rows in secondary views never open a tab for the new child.
                    If EditorForm IsNot Nothing AndAlso GetView Is EditorForm.MainEditorContainer.MainView Then

                        Dim GraphicalObject As VeltaNoGraphicalObject = TryCast(Session.LastCreatedObject, VeltaNoGraphicalObject)

                        If GraphicalObject IsNot Nothing Then
                            EditorForm.MainEditorContainer.ViewTray.AddView(GraphicalObject, True)
                        End If

                    End If

                End If

            End If

        End If
        Session.CloseUserFunctionCall(cstCreateSubItem)
    End Sub

    ''' <summary>
    ''' Adds a part to a class catalogue when the row's source is a VeltaNoClassCatalogue and its
    ''' parent class has a catalogue ID property. The part is built by constructing a
    ''' VeltaNoWorkObject against the catalogue and the parent class name. The catalogue's cached
    ''' values are then reset so later reads are rebuilt.
    ''' </summary>
    Private Sub CreateCataloguePart()

        Dim SourceCatalogue As VeltaNoClassCatalogue = TryCast(SourceVeltaNoObject, VeltaNoClassCatalogue)

        If SourceCatalogue Is Nothing Then Exit Sub

        If Not SourceCatalogue.ParentClass.CatalogueIDPropertyExists Then Exit Sub

        Dim ResultPart As New VeltaNoWorkObject(SourceCatalogue, SourceCatalogue.ParentClass.Name)
        SourceCatalogue.ResetCashedValues()

    End Sub

    ''' <summary>
    ''' Toggles one query's results under this row according to the button's status. ActiveShortcut
    ''' runs the query and returns the new executed query. InactiveShortcut removes the matching
    ''' results and returns Nothing, as any other status does. Both paths close the user function
    ''' call named by the button.
    ''' </summary>
    Public Function ExecuteQuery(RibbonItem As VeltaNoRibbonItem,
                                 Optional ByVal NoThreadingOnQuery As Boolean = False) As VeltaNoGridRowExecutedQuery

        Dim NewExecutedQuery As VeltaNoGridRowExecutedQuery = Nothing

        Select Case RibbonItem.Status

            Case VeltaNoRibbonItem.Statuses.ActiveShortcut

                ' Tree refresh stays suspended while rows change and is restored before
                ' ResetDisplay redraws the tree once.
                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = True

                ' Holding Ctrl keeps earlier query results and adds this one beside them, but not
                ' on a modal form, where results are always replaced.
                If Not My.Computer.Keyboard.CtrlKeyDown OrElse
                   ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.Modal Then
                    RemoveExecutedQueries()
                End If

                If SourceVeltaNoObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                    If ParentQuery IsNot Nothing Then
                        Dim ParentForm As VeltaNoForm =
                            VeltaNoControlDisplayTools.GetParentVeltaNoForm(ParentQuery.ParentTreeView)
                        ' While the form is initialising, the query always runs synchronously on
                        ' the calling thread.
                        If ParentForm IsNot Nothing AndAlso ParentForm.Initialising Then NoThreadingOnQuery = True
                    End If

                    Dim NewExplorerQuery As VeltaNoExplorerQuery = Nothing
                    If SourceVeltaNoObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                        NewExplorerQuery = SourceVeltaNoObject.ExplorerQueries()(RibbonItem.ExplorerQuery.Name)
                    End If

                    If NewExplorerQuery IsNot Nothing Then
                        ' When NoThreadingOnQuery is set, the empty branch falls through to the
                        ' synchronous AddExecutedQuery below. Otherwise the threading process
                        ' produces the result.
                        If NoThreadingOnQuery Then
                        Else
                            Dim Process As New VeltaNoTreeViewQueryExecutionThreadingProcess(Me, NewExplorerQuery)

                            NewExecutedQuery = TryCast(Process.ReturnValue, VeltaNoGridRowExecutedQuery)

                            Process.Close()
                            ' The jump skips the synchronous AddExecutedQuery, so the threaded
                            ' result is not added a second time.
                            GoTo EndOfGetQueryResultForEachListviewItem

                        End If
                        NewExecutedQuery = TryCast(AddExecutedQuery(NewExplorerQuery), VeltaNoGridRowExecutedQuery)

                    End If

EndOfGetQueryResultForEachListviewItem:

                End If

                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = False
                ParentQuery.ParentTreeView.ResetDisplay()

            Case VeltaNoRibbonItem.Statuses.InactiveShortcut

                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = True

                ' If the query is not known to this object, nothing is removed.
                If Not SourceVeltaNoObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then GoTo EndOfRemoveQueryResult

                Dim ExplorerQueries As Dictionary(Of String, VeltaNoExplorerQuery) =
                    SourceVeltaNoObject.ExplorerQueries()

                Dim CurrentQuery As VeltaNoExplorerQuery = ExplorerQueries(RibbonItem.ExplorerQuery.Name)
                Dim ExecutedQuery As VeltaNoGridRowExecutedQuery =
                    GetCorrespondingExecutedQuery(CurrentQuery)

                Dim SuppressExecutedQueries As Boolean = False

                ' When the single remaining executed query is about to be removed, the row is
                ' collapsed because no sub-rows will be left. For example, Count 1 collapses the
                ' row, while Count 2 keeps it open.
                If ExecutedQueries.Count = 1 Then SubRowsExpanded = False

                If ExecutedQuery IsNot Nothing Then
                    ExecutedQuery.Remove()
                End If

EndOfRemoveQueryResult:
                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = False
                ParentQuery.ParentTreeView.ResetDisplay()

        End Select

        ' Runs for every status, including an unknown query name, so the function call opened for
        ' this button is closed.
        ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.CloseUserFunctionCall(RibbonItem.FunctionCall)

        Return NewExecutedQuery

    End Function

    ''' <summary>
    ''' Exports the parent row's refreshed object using this query's Excel format. The first Excel
    ''' format already on the query is reused; otherwise one is created. The action stops when there
    ''' is no parent row or the refresh returns Nothing. DirectCast throws if the created format is
    ''' not a VeltaNoExcelExport.
    ''' </summary>
    Private Sub CreateExcelDocumentExport()
        If ParentQuery.ParentRow Is Nothing Then Exit Sub
        Dim RefreshedObject As VeltaNoObject = ParentQuery.ParentRow.SourceVeltaNoObject.RefreshObject()
        If RefreshedObject Is Nothing Then Exit Sub
        Dim ExcelExport As VeltaNoExcelExport = Nothing
        For Each DocumentExport As VeltaNoDocumentExport In ParentQuery.SourceQuery.ExportFormats()
            ExcelExport = TryCast(DocumentExport, VeltaNoExcelExport)
            If ExcelExport IsNot Nothing Then Exit For
        Next
        If ExcelExport Is Nothing Then
            ExcelExport = DirectCast(
                    ParentQuery.SourceQuery.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.ExcelFile),
                    VeltaNoExcelExport)
        End If
        ExcelExport.GenerateExportDocument(RefreshedObject)
    End Sub

    ''' <summary>
    ''' Same flow as the Excel export, but with the query's first CSV format or a newly created one.
    ''' </summary>
    Private Sub CreateCSVDocumentExport()
        If ParentQuery.ParentRow Is Nothing Then Exit Sub
        Dim RefreshedObject As VeltaNoObject = ParentQuery.ParentRow.SourceVeltaNoObject.RefreshObject()
        If RefreshedObject Is Nothing Then Exit Sub
        Dim CSVExport As VeltaNoCSVExport = Nothing
        For Each DocumentExport As VeltaNoDocumentExport In ParentQuery.SourceQuery.ExportFormats()
            CSVExport = TryCast(DocumentExport, VeltaNoCSVExport)
            If CSVExport IsNot Nothing Then Exit For
        Next
        If CSVExport Is Nothing Then
            CSVExport = DirectCast(
                ParentQuery.SourceQuery.CreateExportFormat(VeltaNoExplorerQuery.ExportTypes.CSVFile),
                VeltaNoCSVExport)
        End If
        CSVExport.GenerateExportDocument(RefreshedObject)
    End Sub

    ''' <summary>
    ''' Hides every result shown under this row. The buttons are switched to InactiveShortcut in a
    ''' separate pass before any removal, so the For Each does not run over a collection that is
    ''' changing. Removal then counts down from Count and reads index I - 1. This keeps the
    ''' remaining indices valid if each Remove takes its query out of ExecutedQueries.
    ''' </summary>
    Private Sub RemoveExecutedQueries()
        Dim VeltaNoRibbon As VeltaNoRibbon =
            ParentQuery.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.FormRibbon
        For Each ExecutedQuery As VeltaNoGridRowExecutedQuery In ExecutedQueries
            Dim QueryButton As VeltaNoRibbonItem =
                VeltaNoRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(
                    "ExecuteQuery|" & ExecutedQuery.SourceQuery.Name)
            If QueryButton IsNot Nothing Then
                QueryButton.Status = VeltaNoRibbonItem.Statuses.InactiveShortcut
            End If
        Next
        For I As Integer = ExecutedQueries.Count To 1 Step -1
            Dim ExecutedQuery As VeltaNoGridRowExecutedQuery = ExecutedQueries.Item(I - 1)
            ExecutedQuery.Remove()
        Next
    End Sub

#End Region 'Externes calls

#End Region 'Functions

End Class
