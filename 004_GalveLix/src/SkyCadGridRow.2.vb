#Region " Imports "

Imports System.Windows.Forms.Control
Imports System.Windows.Forms.Cursors

Imports ElviNo
Imports ElviNo.SkyCadNativeFiles
Imports ElviNo.SkyCadGlobalStuff
Imports ElviNo.SkyCadFileTools
Imports ElviNo.SkyCadInterfaces

Imports WW.Cad.Model

#End Region 'Imports

Partial Public Class SkyCadGridRow
    Implements ISkyCadGridRowItem, ISkyCadMenuCaller

#Region "Constants"

    Private Const cstCreateSubItem As String = "CreateSubItem"

#End Region 'Constants

#Region " Functions "

#Region "Externes calls"

    Private Sub AssignFromCatalogue()

        Dim SourceWorkObject As SkyCadWorkObject = TryCast(SourceSkyCadObject, SkyCadWorkObject)
        If SourceWorkObject Is Nothing Then Exit Sub

        ' The package check and the revision check both run before the explorer opens, so the
        ' user is never asked to pick a part that would then be refused.
        If SourceWorkObject.RootObject IsNot Nothing AndAlso
           SourceWorkObject.RootObject.Environment(True).IsPackage Then
            Session.ShowMessage(SourceWorkObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a " &
                                "SkyCAD package.  You must import it within your standard environment to be able to modify it.",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If SourceWorkObject.IsObjectRevisionLocked(SourceWorkObject.ConfigurationTools(Nothing, False), False) = SkyCadBaseObject.RevisionLockStatuses.RevisionClosed Then
            SourceWorkObject.Session.ShowMessage(
                "Can't assign from catalogue when the revision is closed.  Create a new revision for " &
                "<strong>" & SourceWorkObject.RootObject.DisplayedLabel(False) & "</strong> to be " &
                "able to assign a different part number.",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The explorer is single-select, and only the first returned object is used.
        Dim ExplorerQuery As SkyCadExplorerQuery = SourceWorkObject.Class.ExplorerQueries()("Catalogue")
        Dim SelectedObjects As List(Of SkyCadObject) =
            SourceSkyCadObject.Session.ActiveUI.ShowExplorer(SourceWorkObject.Class,
                                                             SkyCadViewSetups.Root,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim CatalogueObject As SkyCadWorkObject = Nothing
        CatalogueObject = TryCast(SelectedObjects(0), SkyCadWorkObject)
        If CatalogueObject Is Nothing OrElse
           Not CatalogueObject.Class.IsSubClassOf(SourceWorkObject.Class.Name, True) Then
            SourceSkyCadObject.Session.ActiveUI.ShowMessage("Incorrect selection.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The selection is copied before it is cleared, because clearing it would also empty
        ' the list being walked. Every item, including rows whose source is not a work object,
        ' is added back after its assignment, so the selection and ribbon end up as they
        ' started but show the refreshed objects.
        Dim SelectedUIItems As New List(Of ISkyCadUIItem)(GetView.ParentSkyCadUI.SelectedSkyCadUIItems.InnerList)
        GetView.ParentSkyCadUI.SelectedSkyCadUIItems.Clear()

        For Each UIItem As ISkyCadUIItem In SelectedUIItems
            Dim WorkObject As SkyCadWorkObject =
                TryCast(UIItem.SourceSkyCadObject, SkyCadWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignFromCatalogue(CatalogueObject)

                Dim GridRow As SkyCadGridRow = TryCast(UIItem, SkyCadGridRow)
                If GridRow IsNot Nothing Then
                    GridRow.RefreshSourceObject()
                End If
            End If
            GetView.ParentSkyCadUI.AddToSelectedItems(UIItem, True, True)
        Next

        GetView.ParentSkyCadUI.SetRibbon()

    End Sub

    Private Sub AssignFunctionToWorkObject()

        Dim ExplorerQuery As SkyCadExplorerQuery =
            SourceSkyCadObject.RootObject.ExplorerQueries()("Functions")
        Dim SelectedObjects As List(Of SkyCadObject) =
            SourceSkyCadObject.Session.ActiveUI.ShowExplorer(SourceSkyCadObject.RootObject,
                                                             SkyCadViewSetups.Explorer,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim FunctionObject As SkyCadWorkObject = TryCast(SelectedObjects(0), SkyCadWorkObject)
        If FunctionObject Is Nothing OrElse
           Not FunctionObject.Class.IsSubClassOf("Function", True) Then
            SourceSkyCadObject.Session.ActiveUI.ShowMessage("The selected object must be a function.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The function is assigned to every selected row whose source is a work object. Other
        ' rows are skipped.
        For Each UIItem As ISkyCadUIItem In GetView.ParentSkyCadUI.SelectedSkyCadUIItems.InnerList
            Dim WorkObject As SkyCadWorkObject =
                TryCast(UIItem.SourceSkyCadObject, SkyCadWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignToFunction(FunctionObject)
            End If
        Next

    End Sub

    Private Sub AssignLocationToWorkObject()

        Dim SourceWorkObject As SkyCadWorkObject = TryCast(SourceSkyCadObject, SkyCadWorkObject)
        If SourceWorkObject Is Nothing Then Exit Sub

        If SourceWorkObject.RootObject IsNot Nothing AndAlso
           SourceWorkObject.RootObject.Environment(True).IsPackage Then
            Session.ShowMessage(SourceWorkObject.RootObject.DisplayedLabel(False) & " is in read-only mode because it is part of a " &
                                "SkyCAD package.  You must import it within your standard environment to be able to modify it.",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The revision is checked on the row's own object. That check does not cover the other
        ' selected items that are assigned below.
        If SourceWorkObject.IsObjectRevisionLocked(SourceWorkObject.ConfigurationTools(Nothing, False), False) = SkyCadBaseObject.RevisionLockStatuses.RevisionClosed Then
            SourceWorkObject.Session.ShowMessage(
                "Can't assign to a location when the revision is closed.  Create a new revision for " &
                "<strong>" & SourceWorkObject.RootObject.DisplayedLabel(False) & "</strong> to be " &
                "able to assign to a different location.",
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim ExplorerQuery As SkyCadExplorerQuery =
            SourceSkyCadObject.RootObject.ExplorerQueries()("All Locations")
        Dim SelectedObjects As List(Of SkyCadObject) =
            SourceSkyCadObject.Session.ActiveUI.ShowExplorer(SourceSkyCadObject.RootObject,
                                                             SkyCadViewSetups.Root,
                                                             TreeViewSetups.SingleSelect,
                                                             "",
                                                             ExplorerQuery,
                                                             True,
                                                             "")
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Exit Sub

        Dim LocationObject As SkyCadLocation = Nothing
        LocationObject = TryCast(SelectedObjects(0), SkyCadLocation)
        If LocationObject Is Nothing Then
            SourceSkyCadObject.Session.ActiveUI.ShowMessage("The selected object must be a location.",
                                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim SelectedItems As SkyCadSelectedUIItemList = GetView.ParentSkyCadUI.SelectedSkyCadUIItems

        ' The loop runs from the last selected item to the first. If an assignment drops an
        ' entry from the selection, the indices still to be visited stay valid.
        For I As Integer = SelectedItems.Count - 1 To 0 Step -1
            Dim WorkObject As SkyCadWorkObject =
                TryCast(SelectedItems.InnerList(I).SourceSkyCadObject, SkyCadWorkObject)
            If WorkObject IsNot Nothing Then
                WorkObject.AssignToLocation(LocationObject)
            End If
        Next

        GetView.ParentSkyCadUI.SetRibbon()

    End Sub

    Private Sub UnassignWorkObjectFromLocation()
        ' Any answer other than Yes, including closing the dialog, cancels the whole
        ' operation.
        If Session.ShowMessage(
                    "You are about to unassign one or more components from their " &
                    "location.<br><br><strong>If these components were placed on a " &
                    "panel layout, they will be removed from it.</strong><br><br>" &
                    "Do you wish to continue?",
                    Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Information) <> DialogResult.Yes Then Exit Sub
        Dim SelectedItems As SkyCadSelectedUIItemList = GetView.ParentSkyCadUI.SelectedSkyCadUIItems
        ' The loop runs backwards for the same reason as in location assignment: unlinking can
        ' change rows and the selection while the loop is running.
        For I As Integer = SelectedItems.Count - 1 To 0 Step -1
            Dim WorkObject As SkyCadWorkObject =
                TryCast(SelectedItems.InnerList(I).SourceSkyCadObject, SkyCadWorkObject)
            ' Components that have no location are skipped.
            If WorkObject IsNot Nothing AndAlso WorkObject.LocatedIn(False) IsNot Nothing Then
                WorkObject.UnlinkFrom(WorkObject.LocatedIn(False))
            End If
        Next
        GetView.ParentSkyCadUI.SetRibbon()
    End Sub

    Private Sub ApplyQueryOnObject(RibbonItem As SkyCadRibbonItem)
        Dim OldView As SkyCadView = TryCast(GetView, SkyCadView)
        Dim ExecuteInNewView As Boolean = False
        ' The first matching case wins, so a new view is only possible from the main view of
        ' an editor form, and only for an active shortcut. Shift inverts the query's
        ' ShowAsGrid flag: a grid query with Shift held runs in this view, and a non-grid
        ' query with Shift held opens a new one.
        Select Case True
            Case OldView Is Nothing
                ExecuteInNewView = False
            Case OldView.ParentSkyCadEditorForm Is Nothing
                ExecuteInNewView = False
            Case RibbonItem.Status <> SkyCadRibbonItem.Statuses.ActiveShortcut
                ExecuteInNewView = False
            Case (OldView Is OldView.ParentSkyCadEditorForm.MainView)
                If My.Computer.Keyboard.ShiftKeyDown Then
                    ExecuteInNewView = Not RibbonItem.ExplorerQuery.ShowAsGrid
                Else
                    ExecuteInNewView = RibbonItem.ExplorerQuery.ShowAsGrid
                End If
        End Select
        If Not ExecuteInNewView Then
            ExecuteQuery(RibbonItem)
        Else
            Dim ExplorerQuery As SkyCadExplorerQuery = Nothing
            If SourceSkyCadObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                ExplorerQuery = SourceSkyCadObject.ExplorerQueries()(RibbonItem.ExplorerQuery.Name)
            End If
            Dim NewView As SkyCadView = Nothing
            ' An existing tab is reused only when its root row shows this same object and its
            ' first executed query is the same query instance. The comparison is by reference,
            ' not by name.
            For Each Tab As SkyCadViewTab In OldView.ParentSkyCadEditorForm.MainEditorContainer.ViewTray.ViewTabTray.Tabs
                If Tab.View.TreeViewShown AndAlso
                   Tab.View.TreeView.RootRow.SourceSkyCadObject Is SourceSkyCadObject Then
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
                OldView.ParentSkyCadEditorForm.MainEditorContainer.ViewTray.AddView(SourceSkyCadObject, ExplorerQuery, True)
            End If
            GetView.ParentSkyCadUI.SetRibbon()
        End If
    End Sub

    Private Function AddFromCatalogue(
            SourceObject As SkyCadObject,
            Optional ByVal RequiredClassName As String = "") As Boolean

        ' When no class matches RequiredClassName, the user picks one from the work field
        ' class list. Cancelling that list, or picking something that is not a class, returns
        ' False.
        Dim ClassObject As SkyCadClass = SourceSkyCadObject.Environment(True).GetClassByName(RequiredClassName)
        If ClassObject Is Nothing Then

            Dim ExplorerQuery As SkyCadExplorerQuery =
                SourceObject.Environment(True).ExplorerQueries()("Work field class list")
            Dim SelectedObjects As List(Of SkyCadObject) =
                GetView.ParentSkyCadUI.ShowExplorer(SourceObject.Environment(True),
                                                    SkyCadViewSetups.Explorer,
                                                    TreeViewSetups.SingleSelect,
                                                    "",
                                                    ExplorerQuery,
                                                    True,
                                                    "")
            If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Return False

            ClassObject = TryCast(SelectedObjects(0), SkyCadClass)
            If ClassObject Is Nothing Then Return False

        End If

        Dim WorkObject As SkyCadWorkObject =
            TryCast(SourceObject, SkyCadWorkObject)
        Dim Session As SkyCadSession = TryCast(SourceObject, SkyCadSession)
        Dim CreatedObjects As List(Of SkyCadObject)

        ' A work object source takes precedence. The chosen class is only used when the source
        ' is a session.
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

        Dim CreatedWorkObject As SkyCadWorkObject =
            TryCast(CreatedObjects(0), SkyCadWorkObject)
        If CreatedWorkObject Is Nothing Then Return False

        ' This is the global session's LastCreatedObject, which is the object
        ' SelectLastCreatedObject selects further down.
        SkyCadGlobalStuff.Session.LastCreatedObject = CreatedWorkObject

        Dim Success As Boolean = True

        Dim QuerySetting As SkyCadSetting = CreatedWorkObject.Class.GetOverloadedSettingByName("Catalogue query")

        ' Creation already succeeded, so a class without a "Catalogue query" setting still
        ' returns True.
        If QuerySetting Is Nothing Then Return Success

        Dim TreeView As SkyCadTreeView = Nothing
        Dim RibbonItem As SkyCadRibbonItem = Nothing

        ' The session root always opens the "Work Objects" query. Other objects open the query
        ' named by the class setting.
        Select Case SourceSkyCadObject Is SourceSkyCadObject.Session
            Case True
                RibbonItem =
                    ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.FormRibbon.RibbonTemplate.
                    GetRibbonItemByFunctionCall("ExecuteQuery|Work Objects")
            Case Else
                RibbonItem =
                    ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.FormRibbon.RibbonTemplate.
                    GetRibbonItemByFunctionCall("ExecuteQuery|" & QuerySetting.Value)
        End Select
        If RibbonItem Is Nothing Then Return Success

        ' Only an inactive shortcut is clicked, so a query that is already showing is not
        ' clicked a second time.
        If RibbonItem.Status = SkyCadRibbonItem.Statuses.InactiveShortcut Then
            RibbonItem.IconOrMenuClicked()
        End If
        SubRowsExpanded = True

        ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.SelectLastCreatedObject()

        ' The second collection reclaims objects whose finalizers ran during
        ' WaitForPendingFinalizers.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()

        Return Success

    End Function

    Private Sub CreateSubItem(RibbonItem As SkyCadRibbonItem)

        ' When this call returns False, nothing is created and the closing call at the end is
        ' not reached. On every other path, the closing call is reached.
        If Not Session.InitialiseUserFunctionCall("CreateSubItem:" & RibbonItem.CompositionRule.ClassName, True) Then Exit Sub
        Dim SourceWorkObject As SkyCadWorkObject = TryCast(SourceSkyCadObject, SkyCadWorkObject)
        If SourceWorkObject IsNot Nothing Then

            ' The text passed here is the message for the locked case.
            If SourceWorkObject.IsObjectEditableForUser("'" & SourceWorkObject.DisplayedLabel(False) &
                  "' is revision locked.  Can't create " &
                  RibbonItem.CompositionRule.ClassName & ".") Then

                If RibbonItem.CompositionRule IsNot Nothing Then

                    Session.LastCreatedObject =
                        SourceWorkObject.AddWorkObject(RibbonItem.CompositionRule.ClassName)

                    If Session.LastCreatedObject IsNot Nothing Then
                        SubRowsExpanded = True
                    End If

                    Dim EditorForm As SkyCadEditorForm = TryCast(GetView.ParentSkyCadUI, SkyCadEditorForm)

                    ' A separate view tab for the new graphical object is only opened when the
                    ' command comes from the main view of an editor form.
                    If EditorForm IsNot Nothing AndAlso GetView Is EditorForm.MainEditorContainer.MainView Then

                        Dim GraphicalObject As SkyCadGraphicalObject = TryCast(Session.LastCreatedObject, SkyCadGraphicalObject)

                        If GraphicalObject IsNot Nothing Then
                            EditorForm.MainEditorContainer.ViewTray.AddView(GraphicalObject, True)
                        End If

                    End If

                End If

            End If

        End If
        Session.CloseUserFunctionCall(cstCreateSubItem)
    End Sub

    Private Sub CreateCataloguePart()

        Dim SourceCatalogue As SkyCadClassCatalogue = TryCast(SourceSkyCadObject, SkyCadClassCatalogue)

        If SourceCatalogue Is Nothing Then Exit Sub

        If Not SourceCatalogue.ParentClass.CatalogueIDPropertyExists Then Exit Sub

        Dim ResultPart As New SkyCadWorkObject(SourceCatalogue, SourceCatalogue.ParentClass.Name)
        ' The catalogue's cached values are reset after the part is created, so later reads
        ' see the new part.
        SourceCatalogue.ResetCashedValues()

    End Sub

    Public Function ExecuteQuery(RibbonItem As SkyCadRibbonItem,
                                 Optional ByVal NoThreadingOnQuery As Boolean = False) As SkyCadGridRowExecutedQuery Implements ISkyCadGridRowItem.ExecuteQuery

        Dim NewExecutedQuery As SkyCadGridRowExecutedQuery = Nothing

        Select Case RibbonItem.Status

            Case SkyCadRibbonItem.Statuses.ActiveShortcut

                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = True

                ' Holding Ctrl keeps the queries already executed, so the new result is added
                ' next to them. In a modal form they are always replaced.
                If Not My.Computer.Keyboard.CtrlKeyDown OrElse
                   ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.Modal Then
                    RemoveExecutedQueries()
                End If

                If SourceSkyCadObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                    If ParentQuery IsNot Nothing Then
                        Dim ParentForm As SkyCadForm =
                            SkyCadControlDisplayTools.GetParentSkyCadForm(ParentQuery.ParentTreeView)
                        ' While the parent form is still initialising, the query runs on the
                        ' calling thread instead of through the threading process.
                        If ParentForm IsNot Nothing AndAlso ParentForm.Initialising Then NoThreadingOnQuery = True
                    End If

                    Dim NewExplorerQuery As SkyCadExplorerQuery = Nothing
                    If SourceSkyCadObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then
                        NewExplorerQuery = SourceSkyCadObject.ExplorerQueries()(RibbonItem.ExplorerQuery.Name)
                    End If

                    If NewExplorerQuery IsNot Nothing Then
                        ' The threaded branch takes its result from the process and jumps past
                        ' the direct AddExecutedQuery call, so the query is never added twice.
                        If NoThreadingOnQuery Then
                        Else
                            Dim Process As New SkyCadTreeViewQueryExecutionThreadingProcess(Me, NewExplorerQuery)

                            NewExecutedQuery = TryCast(Process.ReturnValue, SkyCadGridRowExecutedQuery)

                            Process.Close()
                            GoTo EndOfGetQueryResultForEachListviewItem

                        End If
                        NewExecutedQuery = TryCast(AddExecutedQuery(NewExplorerQuery), SkyCadGridRowExecutedQuery)

                    End If

EndOfGetQueryResultForEachListviewItem:

                End If

                ' Refresh stays suspended while queries are removed and added, so the tree is
                ' redrawn once here rather than for every change.
                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = False
                ParentQuery.ParentTreeView.ResetDisplay()

            Case SkyCadRibbonItem.Statuses.InactiveShortcut

                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = True

                ' If the query is not known to this object, the function leaves here.
                If Not SourceSkyCadObject.ExplorerQueries.ContainsKey(RibbonItem.ExplorerQuery.Name) Then Exit Function

                Dim ExplorerQueries As Dictionary(Of String, SkyCadExplorerQuery) =
                    SourceSkyCadObject.ExplorerQueries()

                Dim CurrentQuery As SkyCadExplorerQuery = ExplorerQueries(RibbonItem.ExplorerQuery.Name)
                Dim ExecutedQuery As SkyCadGridRowExecutedQuery =
                    GetCorrespondingExecutedQuery(CurrentQuery)

                Dim SuppressExecutedQueries As Boolean = False

                ' The count is read before the removal below. If only one executed query is
                ' left, the row is collapsed.
                If ExecutedQueries.Count = 1 Then SubRowsExpanded = False

                If ExecutedQuery IsNot Nothing Then
                    ExecutedQuery.Remove()
                End If


                ParentQuery.ParentTreeView.SuspendTreeViewRefresh = False
                ParentQuery.ParentTreeView.ResetDisplay()

        End Select

        ' The user function call is closed under the ribbon item's own function call name.
        ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.CloseUserFunctionCall(RibbonItem.FunctionCall)

        Return NewExecutedQuery

    End Function

    Private Sub CreateExcelDocumentExport()
        ' A row without a parent row exports nothing. The export is built from the parent
        ' row's refreshed object, not from this row's object.
        If ParentQuery.ParentRow Is Nothing Then Exit Sub
        Dim RefreshedObject As SkyCadObject = ParentQuery.ParentRow.SourceSkyCadObject.RefreshObject()
        If RefreshedObject Is Nothing Then Exit Sub
        Dim ExcelExport As SkyCadExcelExport = Nothing
        ' An Excel export already defined on the query is reused. A new one is created only
        ' when the query has none.
        For Each DocumentExport As SkyCadDocumentExport In ParentQuery.SourceQuery.ExportFormats()
            ExcelExport = TryCast(DocumentExport, SkyCadExcelExport)
            If ExcelExport IsNot Nothing Then Exit For
        Next
        If ExcelExport Is Nothing Then
            ExcelExport = DirectCast(
                    ParentQuery.SourceQuery.CreateExportFormat(SkyCadExplorerQuery.ExportTypes.ExcelFile),
                    SkyCadExcelExport)
        End If
        ExcelExport.GenerateExportDocument(RefreshedObject)
    End Sub

    Private Sub CreateCSVDocumentExport()
        If ParentQuery.ParentRow Is Nothing Then Exit Sub
        Dim RefreshedObject As SkyCadObject = ParentQuery.ParentRow.SourceSkyCadObject.RefreshObject()
        If RefreshedObject Is Nothing Then Exit Sub
        Dim CSVExport As SkyCadCSVExport = Nothing
        ' An existing CSV export on the query is reused in the same way.
        For Each DocumentExport As SkyCadDocumentExport In ParentQuery.SourceQuery.ExportFormats()
            CSVExport = TryCast(DocumentExport, SkyCadCSVExport)
            If CSVExport IsNot Nothing Then Exit For
        Next
        If CSVExport Is Nothing Then
            CSVExport = DirectCast(
                ParentQuery.SourceQuery.CreateExportFormat(SkyCadExplorerQuery.ExportTypes.CSVFile),
                SkyCadCSVExport)
        End If
        CSVExport.GenerateExportDocument(RefreshedObject)
    End Sub

    Private Sub RemoveExecutedQueries()
        Dim SkyCadRibbon As SkyCadRibbon =
            ParentQuery.ParentTreeView.ParentSkyCadContainer.ParentSkyCadForm.FormRibbon
        ' All ribbon buttons of the executed queries are first reset to inactive, so no button
        ' stays lit for a query that is about to be removed.
        For Each ExecutedQuery As SkyCadGridRowExecutedQuery In ExecutedQueries
            Dim QueryButton As SkyCadRibbonItem =
                SkyCadRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(
                    "ExecuteQuery|" & ExecutedQuery.SourceQuery.Name)
            If QueryButton IsNot Nothing Then
                QueryButton.Status = SkyCadRibbonItem.Statuses.InactiveShortcut
            End If
        Next
        ' Removal runs in its own backward index loop rather than a For Each. Entries leaving
        ' ExecutedQueries then cannot shift the ones not yet visited, and the collection is
        ' not modified while it is being enumerated.
        For I As Integer = ExecutedQueries.Count To 1 Step -1
            Dim ExecutedQuery As SkyCadGridRowExecutedQuery = ExecutedQueries.Item(I - 1)
            ExecutedQuery.Remove()
        Next
    End Sub

#End Region 'Externes calls

#End Region 'Functions

End Class
