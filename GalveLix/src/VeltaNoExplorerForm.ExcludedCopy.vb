Imports ElviNo

Public Class VeltaNoExplorerForm
    Inherits VeltaNoForm

    Public Sub New(ByVal RootObject As VeltaNoObject, Optional ByVal InitialViewSetup As VeltaNoInterfaces.VeltaNoViewSetups = VeltaNoInterfaces.VeltaNoViewSetups.AsTree, _
                   Optional ByVal InitialGridViewSetup As VeltaNoInterfaces.TreeViewSetups = VeltaNoInterfaces.TreeViewSetups.NoTreeview, _
                   Optional ByVal EditPropertyName As String = "", _
                   Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing, _
                    Optional ByVal ActiveRibbonTab As String = "", Optional ByVal DefaultSelectAll As Boolean = False, _
                    Optional ByVal Modal As Boolean = False)
        MyBase.New(RootObject.Session)

        Me._InitialQuery = InitialQuery

        Me.InitialiseExplorerView(RootObject, InitialViewSetup, InitialGridViewSetup, _
                                  EditPropertyName, InitialQuery, ActiveRibbonTab, False, DefaultSelectAll, Modal)

        Me.FinaliseInitialisationForRootObject(RootObject, _
                                               InitialViewSetup, InitialGridViewSetup, EditPropertyName, _
                                               InitialQuery, _
                                               ActiveRibbonTab, False, DefaultSelectAll)

        Me._Initialising = False
    End Sub

    ''' <summary>
    ''' User-input mode is always modal and runs InitialQuery. The textbox starts with DefaultValue
    ''' and is overwritten by the label of each item the user selects.
    ''' </summary>
    Public Sub New(ByVal RootObject As ElviNo.VeltaNoObject, ByVal InitialQuery As ElviNo.VeltaNoExplorerQuery, _
                   Optional ByVal Prompt As String = "Enter value:", Optional ByVal DefaultValue As String = "")
        MyBase.New(RootObject.Session)

        Me._InitialQuery = InitialQuery

        Me.InitialiseExplorerView(RootObject, Nothing, ElviNo.VeltaNoInterfaces.TreeViewSetups.ExecuteQuery, _
                                  "", InitialQuery, "", True, False, True)
        Me.FinaliseInitialisationForRootObject(RootObject, Nothing, ElviNo.VeltaNoInterfaces.TreeViewSetups.ExecuteQuery, _
                                               "", InitialQuery, "", True, False)
        UserInputPanel.Prompt = Prompt
        UserInputPanel.TextBox.Text = DefaultValue
        Me._ForUserInput = True
        Me._Initialising = False
    End Sub

    ''' <summary>
    ''' Reuses an existing view instead of building a new one. No query, ribbon tab or user-input
    ''' panel is set up.
    ''' </summary>
    Public Sub New(ByVal SourceView As VeltaNoView)
        MyBase.New(SourceView.RootObject.Session)

        Me.InitialiseExplorerView(SourceView.RootObject, Nothing, ElviNo.VeltaNoInterfaces.TreeViewSetups.ExecuteQuery, _
                                  "", Nothing, "", False, False, False)
        Me._View = SourceView
        MainContainer.Controls.Add(View)
        View.Orientation = Orientation.Vertical

        MainContainer.BringToFront()
        MainContainer.Controls.Add(View)

        Me.Controls.Remove(FormRibbon)
        ' Removing and re-adding puts FormRibbon at the end of the Controls collection, which
        ' changes its docking order relative to MainContainer.
        Me.Controls.Add(FormRibbon)

        View.TreeView.RootRow.Selected = True
        MainView = View

        Me._Initialising = False
    End Sub

    Private Sub InitialiseExplorerView(ByVal RootObject As ElviNo.VeltaNoObject, ByVal InitialViewSetup As ElviNo.VeltaNoInterfaces.VeltaNoViewSetups, _
                                     ByVal InitialGridViewSetup As ElviNo.VeltaNoInterfaces.TreeViewSetups, _
                                     ByVal EditPropertyName As String, ByVal InitialQuery As ElviNo.VeltaNoExplorerQuery, _
                                     ByVal ActiveRibbonTab As String, ByVal ForUserInput As Boolean, ByVal DefaultSelectAll As Boolean, _
                                     ByVal Modal As Boolean)
        With Me
            .Text = "VeltaNo Explorer"
            .BackColor = Color.White

            Dim LimitMenuTabContainer As New Windows.Forms.PictureBox
            LimitMenuTabContainer.Height = 1
            LimitMenuTabContainer.BackColor = Color.FromArgb(255, 78, 78, 78)
            MainContainer.Controls.Add(LimitMenuTabContainer)
            LimitMenuTabContainer.Dock = DockStyle.Top
            LimitMenuTabContainer.BringToFront()


            If ForUserInput Then
                .Controls.Add(UserInputPanel)
            End If

            .Controls.Add(Statusbar)
            Statusbar.Dock = DockStyle.Bottom
            Statusbar.Height = 20
            Me.Controls.Remove(BottomPadding)
            Me.Controls.Remove(LeftPadding)
            Me.Controls.Remove(RightPadding)

            If VeltaNoGlobalStuff.Session.ShowRibbonItemTexts Then
                ' A wider minimum keeps the ribbon usable when item texts are shown, 1300 against
                ' 650 wide. The height minimum is 400 either way.
                Me.MinimumSize = New System.Drawing.Size(1300, 400)
            Else
                Me.MinimumSize = New System.Drawing.Size(650, 400)
            End If
            ' The size is remembered per query, keyed by InitialQuery, which may be Nothing.
            ' SetPopupDisplay runs later and can still override the width.
            Me.Size = VeltaNoGlobalStuff.Session.GetLastExplorerSize(InitialQuery)
            Me.StartPosition = FormStartPosition.CenterScreen

            Me.WasCalledModal = Modal

        End With
    End Sub

    Private Sub FinaliseInitialisationForRootObject(ByVal RootObject As ElviNo.VeltaNoObject, _
                                    ByVal InitialViewSetup As ElviNo.VeltaNoInterfaces.VeltaNoViewSetups, _
                                    ByVal InitialGridViewSetup As ElviNo.VeltaNoInterfaces.TreeViewSetups, _
                                    ByVal EditPropertyName As String, ByVal InitialQuery As ElviNo.VeltaNoExplorerQuery, _
                                    ByVal ActiveRibbonTab As String, ByVal ForUserInput As Boolean, ByVal DefaultSelectAll As Boolean)
        Me._View = New VeltaNoView(RootObject, InitialViewSetup, Nothing, Orientation.Vertical, Nothing, Nothing)
        View.Orientation = Orientation.Vertical

        MainContainer.BringToFront()
        MainContainer.Controls.Add(View)

        ' Move formribbon to front
        Me.Controls.Remove(FormRibbon)
        Me.Controls.Add(FormRibbon)

        View.TreeView.RootRow.Selected = True
        MainView = View

        SetPopupDisplay(InitialGridViewSetup, InitialViewSetup, EditPropertyName, InitialQuery, DefaultSelectAll)

        If ActiveRibbonTab <> "" Then
            Dim ActiveTab As VeltaNoRibbonTab = FormRibbon.RibbonTemplate.GetRibbonTabByName(ActiveRibbonTab, False)
            If ActiveTab IsNot Nothing Then
                FormRibbon.RibbonTemplate.ActiveTab = ActiveTab
            End If
        End If
    End Sub

#Region "Private properties and fields"

    Private ReadOnly Property View As VeltaNoView

    Private ReadOnly Property GridPreviewSplitter As New SplitContainer

    Public ReadOnly Property GridContainer As New VeltaNoContainer

    ''' <summary>
    ''' Set to true only if user canceled selection from the form ribbon
    ''' </summary>
    Public ReadOnly Property SelectionCancelled As Boolean = True

    Private ReadOnly Property UserInputPanel As New VeltaNoUserInputPanel
    Private ReadOnly Property ForUserInput As Boolean = False

    Public ReadOnly Property UserInputReturnValue As String
        Get
            Return UserInputPanel.TextBox.Text
        End Get
    End Property

    Public ReadOnly Property MainSelectedObject As VeltaNoObject

    Private Property WasCalledModal As Boolean = False

    ''' <summary>
    ''' Reports the Modal flag given to the constructor, not whether the form was actually shown
    ''' with ShowDialog. Ribbon building and ValidateSelection/CancelSelection rely on this flag.
    ''' </summary>
    Public Overrides ReadOnly Property Modal As Boolean
        Get
            Return WasCalledModal
        End Get
    End Property

    Private ReadOnly Property InitialQuery As VeltaNoExplorerQuery = Nothing
    Private _Initialising As Boolean = True
#End Region

#Region "Refreshing"
    Public Overrides Sub Refresh()
        ' Refresh is skipped while the form is hidden or the session suspends refreshing.
        If Not Visible Then Exit Sub
        If VeltaNoGlobalStuff.Session.SuspendRefresh Then Exit Sub
        MyBase.Refresh()
        If FormRibbon IsNot Nothing Then FormRibbon.Invalidate()
        ' With no root row left there is nothing to browse, so the form closes instead of
        ' refreshing.
        If View.TreeView.RootRow Is Nothing Then
            Close()
            Exit Sub
        End If
        View.Refresh()
        SetUndoRedoStatuses(FormRibbon.RibbonTemplate)
    End Sub
#End Region

    ''' <summary>
    ''' Only a modal form records the outcome. It clears SelectionCancelled and then closes. A
    ''' non-modal form just closes, so its SelectionCancelled stays at the default True.
    ''' </summary>
    Public Sub ValidateSelection()
        If Me.Modal Then
            _SelectionCancelled = False
            Close()
        Else
            Close()
        End If
    End Sub

    Public Sub CancelSelection()
        If Me.Modal Then
            _SelectionCancelled = True
            Close()
        Else
            Close()
        End If
    End Sub

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        InitialiseUserFunctionCall("ExplorerForm action", False)

        ' Handled calls exit here. Any other function call falls through to the base form.
        Select Case RibbonItem.FunctionCall
            Case "ValidateSelection"
                ValidateSelection()
                Exit Sub

            Case "CancelSelection"
                CancelSelection()
                Exit Sub

            Case cstOpenView
                OpenViewInEditor(RibbonItem)
                Exit Sub
        End Select
        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub

    Private Sub OpenViewInEditor(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        ' Without an open editor nothing opens and the form stays open.
        Dim EditorForm As VeltaNoEditorForm = VeltaNoForm.GetOpenedEditorForm()
        If EditorForm Is Nothing Then Exit Sub
        For Each SourceVeltaNoUiItem As VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            Dim SourceGridRow As VeltaNoGridRow = TryCast(SourceVeltaNoUiItem, VeltaNoGridRow)
            If SourceGridRow IsNot Nothing Then
                Dim SourceGraphicalElement As VeltaNoGraphicalElement = TryCast(SourceGridRow.SourceVeltaNoObject, VeltaNoGraphicalElement)
                ' A graphical element opens its top-level parent element. Any other grid row opens
                ' the row itself. Selected items that are not grid rows are skipped.
                Select Case SourceGraphicalElement IsNot Nothing
                    Case True
                        EditorForm.OpenView(SourceGraphicalElement.TopLevelParentGraphicalElement)
                    Case False
                        EditorForm.OpenView(DirectCast(SourceGridRow, VeltaNoInterfaces.IVeltaNoUIItem))

                End Select
            End If
        Next
        Close()
    End Sub

    Public Overrides Function OpenView(ByVal SourceObject As ElviNo.VeltaNoObject, _
                                      Optional ByVal ApplyFullZoom As Boolean = False, _
                                      Optional ByVal SkipRootSelection As Boolean = False) As ElviNo.VeltaNoInterfaces.IVeltaNoView
        Dim NewView As VeltaNoView = Nothing
        ' The form closes even when no editor is open. In that case the caller gets Nothing.
        Dim EditorForm As VeltaNoEditorForm = VeltaNoForm.GetOpenedEditorForm()
        If EditorForm IsNot Nothing Then
            NewView = DirectCast(EditorForm.OpenView(SourceObject, ApplyFullZoom, SkipRootSelection), VeltaNoView)
        End If
        Me.Close()
        Return NewView
    End Function

    Public Overrides Function OpenView(ByVal SourceGraphicalElement As ElviNo.VeltaNoGraphicalElement) As ElviNo.VeltaNoInterfaces.IVeltaNoView
        Return Nothing
    End Function

    Public Overrides Function OpenView(ByVal FullFilePath As String) As ElviNo.VeltaNoInterfaces.IVeltaNoView
        Dim EditorForm As VeltaNoEditorForm = VeltaNoForm.GetOpenedEditorForm()
        ' Unlike the object overload, this one closes the form only when an editor form is open.
        If EditorForm IsNot Nothing Then
            EditorForm.OpenView(FullFilePath)
            Me.Close()
        End If
        Return Nothing
    End Function

    Protected Overrides Sub ZoomAll()
        MainView.GraphicalDisplayZoomAll(True)
        VeltaNoGlobalStuff.Session.CloseUserFunctionCall("Zoom all", False)
    End Sub

    Protected Overrides Sub ZoomWindow(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)
        MainView.GraphicalDisplay.SetZoomWindow(RibbonItem)
    End Sub


#Region "Ribbon Setting"
    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New ElviNo.VeltaNoMenuAndRibbonTemplate
            FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
        End If
        ' Home is created before the base template is built, so sections added below always land
        ' on the same tab.
        Dim HomeTab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' "Open in new tab" is offered only while an editor form is open, since OpenViewInEditor
        ' needs one.
        If GetOpenedEditorForm() IsNot Nothing Then
            Dim OptionsBaseSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection(cstOpenView, "")
            Dim SourceRibbonItem As VeltaNoRibbonItem = OptionsBaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultiSelectionsOnly, False, "AddViewTabLarge", VeltaNoRibbonItem.Sizes.Large, "Open in new tab", Me, cstOpenView, True, False, Nothing, False, "")
        End If


        ' Each selected item adds its own ribbon entries. DirectCast throws unless every selected
        ' item implements IVeltaNoMenuCaller.
        For Each VeltaNoItem As VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            UIMenuAndRibbonTemplate = DirectCast(VeltaNoItem, VeltaNoInterfaces.IVeltaNoMenuCaller).GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Next

        RemovePasteIfNeeded(UIMenuAndRibbonTemplate)


        ' Make sure that selection options come first
        For Each NewTab As VeltaNoRibbonTab In UIMenuAndRibbonTemplate.Tabs

            Dim OptionsBaseSection As VeltaNoRibbonTabSection = NewTab.GetOrCreateSection("Selection", "")
            NewTab.Sections.Remove(OptionsBaseSection)
            NewTab.Sections.Insert(0, OptionsBaseSection)

            Dim SourceRibbonItem As VeltaNoRibbonItem

            ' OK appears only on modal forms. Cancel is added on every tab in both modes.
            If Modal Then
                OptionsBaseSection.MaxLargeItemsPerColumn = 1
                SourceRibbonItem = OptionsBaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.AnySelection, True, "OK", VeltaNoRibbonItem.Sizes.Large, "OK", Me, "ValidateSelection", False, False, Nothing, False, "")
            End If

            SourceRibbonItem = OptionsBaseSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.AnySelection, True, "Cancel", VeltaNoRibbonItem.Sizes.Large, "Cancel", Me, "CancelSelection", False, False, Nothing, False, "")

        Next

        ' Set connectionpoints ribbon items
        If GetSelectedConnectionPoints().Count > 1 Then
            Dim CatalogueToolsSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Connection points Tools", "")

            Dim ConnectionPointRibbonItem As VeltaNoRibbonItem = CatalogueToolsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.AnySelection, True, cstGroupConnectionPoints, VeltaNoRibbonItem.Sizes.Large, "Group connection points together", Me, cstGroupConnectionPoints, True, False, Nothing, False, "")
        End If


        UIMenuAndRibbonTemplate.PositionTabLast("Catalogue tools")

        Return UIMenuAndRibbonTemplate
    End Function

    Private Function SetExplorerFormRibbonItems() As VeltaNoMenuAndRibbonTemplate
        Dim UIMenuAndRibbonTemplate As New VeltaNoMenuAndRibbonTemplate

        Return UIMenuAndRibbonTemplate
    End Function

    Public Function GetSelectedVeltaNoObjects() As List(Of ElviNo.VeltaNoObject)
        Dim ReturnColl As New List(Of ElviNo.VeltaNoObject)
        For Each VeltaNoUiItem As VeltaNoInterfaces.IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ' Selected items without a source object are left out, so the list can be shorter than
            ' the selection.
            If VeltaNoUiItem.SourceVeltaNoObject IsNot Nothing Then
                ReturnColl.Add(VeltaNoUiItem.SourceVeltaNoObject)
            End If
        Next
        Return ReturnColl
    End Function

    Public Function GetParentOfSelectedValueHolders() As List(Of ElviNo.VeltaNoObject)
        Dim ReturnColl As New List(Of ElviNo.VeltaNoObject)
        ' Only the first selected item counts. The result is empty unless that item is a grid
        ' cell.
        Dim SelectedItems As List(Of VeltaNoInterfaces.IVeltaNoUIItem) = SelectedVeltaNoUIItems.InnerList
        If SelectedItems.Count > 0 Then
            Dim SourceCell As VeltaNoGridCell = TryCast(SelectedItems(0), VeltaNoGridCell)
            If SourceCell IsNot Nothing Then
                ReturnColl.Add(SourceCell.ParentRow.SourceVeltaNoObject)
            End If
        End If
        Return ReturnColl
    End Function

#End Region

#Region "Setting multiple views depending on setup"

    Private Sub SetPopupDisplay(ByVal TreeViewSetup As VeltaNoInterfaces.TreeViewSetups, ByVal InitialViewSetup As VeltaNoInterfaces.VeltaNoViewSetups, ByVal EditPropertyName As String, ByVal QueryToExecute As VeltaNoExplorerQuery, ByVal DefaultSelectAll As Boolean)

        ' Widen the popup in case of split
        If QueryToExecute IsNot Nothing Then
            ' This runs after the stored size was applied, so a split view whose query shows a
            ' grid always opens 1100 wide, whatever width was remembered.
            If InitialViewSetup = VeltaNoInterfaces.VeltaNoViewSetups.AsSplit And QueryToExecute.ShowAsGrid Then
                Me.Width = 1100
            End If
        End If


        Select Case TreeViewSetup
            Case VeltaNoInterfaces.TreeViewSetups.NoTreeview
                Exit Sub
            Case VeltaNoInterfaces.TreeViewSetups.EmptyTree
                'Fields are shown as properties-grid
                View.TreeView.RootRow.FieldsExpanded = True

                ' The value editor opens only when a property name is given and the root row has a
                ' matching cell.
                If Not EditPropertyName.Trim = "" Then
                    Dim TextCell As VeltaNoGridCell = View.TreeView.RootRow.GetCellFromValueHolderName(EditPropertyName)
                    If TextCell IsNot Nothing Then
                        TextCell.Selected = True
                        TextCell.ShowTextValueEditor(False)
                    End If
                End If

            Case VeltaNoInterfaces.TreeViewSetups.ImmediateFilterQuery, _
                    VeltaNoInterfaces.TreeViewSetups.ExecuteQuery, _
                    VeltaNoInterfaces.TreeViewSetups.ShowFieldsAndExecuteQuery

                Dim QueryName As String = ""
                If QueryToExecute IsNot Nothing Then
                    QueryName = QueryToExecute.Name
                End If

                ' The ribbon item is found by a function call built from "ExecuteQuery" and the
                ' query name. The name is empty when there is no query. If no item matches, no
                ' query runs and DefaultSelectAll is ignored.
                Dim FunctionCall As String = VeltaNoRibbonItem.GetComplexeFunctionCall("ExecuteQuery", QueryName)

                Dim RibbonItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(FunctionCall)

                If RibbonItem IsNot Nothing Then
                    RibbonItem.Status = VeltaNoRibbonItem.Statuses.Active
                    Dim NewQuery As VeltaNoGridRowExecutedQuery = View.TreeView.RootRow.ExecuteQuery(RibbonItem)

                    If TreeViewSetup = VeltaNoInterfaces.TreeViewSetups.ImmediateFilterQuery Then
                        ' Indexes the first executed query, so the root row must hold at least one
                        ' after ExecuteQuery above.
                        View.TreeView.RootRow.ExecutedQueries(0).RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    End If

                    ' Default selection
                    If DefaultSelectAll Then
                        ' Deselect everything
                        View.TreeView.RootRow.Selected = False
                        ' Rows are added without clearing the selection and without rebuilding the
                        ' ribbon each time. SetRibbon then rebuilds it once after the loop.
                        For Each SourceRow As VeltaNoGridRow In NewQuery.Rows
                            AddToSelectedItems(SourceRow, True, True, False)
                        Next
                        SetRibbon()
                    End If
                End If

                'Fields are shown as properties-grid
                If TreeViewSetup = VeltaNoInterfaces.TreeViewSetups.ShowFieldsAndExecuteQuery Then
                    View.TreeView.RootRow.FieldsExpanded = True
                End If
        End Select

        If Not MainView.Panel2Collapsed Then
            Try
                ' The splitter sits 30 pixels past the tree width. Assigning an out-of-range
                ' SplitterDistance throws, and that exception is ignored here.
                MainView.SplitterDistance = MainView.TreeView.Width + 30
            Catch ex As Exception
            End Try
        End If

    End Sub
#End Region

    Protected Overrides Sub InvalidateViews()
        Try
            If View IsNot Nothing Then View.Invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Set all views to idle
    ''' </summary>
    Public Overrides Sub SetToIdle(Optional ByVal SelectActiveTab As Boolean = True, Optional CloseGraphicalEditorUserFunctionCallRequired As Boolean = True)
        MyBase.SetToIdle(SelectActiveTab, CloseGraphicalEditorUserFunctionCallRequired)
        If MainView Is Nothing Then Exit Sub

        ' Cancel possible idle functions
        MainView.GraphicalDisplay.ResetAllIdleFunctions()
    End Sub

    Public Overrides Sub ResetIdleFunctions()
        ' Idle functions of the graphical display are reset before the base form resets its own.
        SetToIdle(True, True)
        MyBase.ResetIdleFunctions()
    End Sub


    Public Overrides Sub AddToSelectedItems(ByVal Item As ElviNo.VeltaNoInterfaces.IVeltaNoUIItem, Optional SkipSetRibbon As Boolean = False, Optional DontClearSelection As Boolean = False, Optional FromMultiSelection As Boolean = False)
        'Suspends layout while browsing through different fields
        Me.SuspendLayout()
        MyBase.AddToSelectedItems(Item, SkipSetRibbon, DontClearSelection, FromMultiSelection)

        ' Try to set the name as the text to insert
        If ForUserInput Then

            ' Only an item with a source object sets the text. Its label becomes the value
            ' returned through UserInputReturnValue.
            If Item IsNot Nothing AndAlso Item.SourceVeltaNoObject IsNot Nothing Then
                UserInputPanel.TextBox.Text = Item.SourceVeltaNoObject.DisplayedLabel(False)
            End If

        End If

        'remove the suspendlayout
        Me.ResumeLayout(False)
    End Sub

    Public Overrides Sub CloseView(ByVal CurrentView As VeltaNoView)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Set the width of the explorer form
    ''' </summary>
    ''' <remarks>The treeview width can change dynamically
    ''' </remarks>
    Public Overrides Sub SizeMainViewWidthAccordingToTreeView(ByVal TreeView As VeltaNoTreeView)
        Try
            ' Only the main view's tree resizes the splitter. Trees from other views are ignored.
            If TreeView.GetView Is MainView Then
                ' The splitter follows the tree width plus 20, with a floor of 200. For example, a
                ' tree 150 wide gives 170, which is raised to 200, and a tree 400 wide gives 420.
                Dim NewWidth As Integer = TreeView.Width + 20
                If NewWidth < 200 Then NewWidth = 200
                MainView.SplitterDistance = NewWidth
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub UpdateAllWorkObjectPropertyDisplay(ByVal ModifiedClass As ElviNo.VeltaNoClass)
        If MainView Is Nothing Then Exit Sub
        If MainView.TreeView Is Nothing Then Exit Sub

        MainView.TreeView.UpdateAllWorkObjectPropertyDisplay(ModifiedClass)
        MainView.TreeView.ResetDisplay(False)
    End Sub

    Public Overrides Sub FreezeGalveLixDisplay()
    End Sub

    Public Overrides Sub ThawGalveLixDisplay()
    End Sub

#Region "Form events"
    Private Sub VeltaNoExplorerForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If VeltaNoGlobalStuff.Session.OpenedUIs.Contains(Me) Then VeltaNoGlobalStuff.Session.OpenedUIs.Remove(Me)
        MainView.Dispose()
    End Sub

    ''' <summary>
    ''' When this is the last opened UI, closing it asks the session to quit. If Quit returns False
    ''' the close is cancelled and the size is not stored.
    ''' </summary>
    Private Sub VeltaNoExplorerForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If VeltaNoGlobalStuff.Session.OpenedUIs.Count = 1 Then
            e.Cancel = Not VeltaNoGlobalStuff.Session.Quit(False, "")
        End If
        If Not e.Cancel Then
            ' Only the Normal window size is stored, so a maximized or minimized form never
            ' overwrites the size remembered for this query.
            If Me.WindowState = FormWindowState.Normal Then
                ' Store bound last value
                VeltaNoGlobalStuff.Session.SetLastExplorerSize(InitialQuery, Me.Size)
            End If
        End If

    End Sub

    Private Sub VeltaNoExplorerForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        View.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll(False)
        If ForUserInput Then UserInputPanel.TextBox.Focus()
        ' Scrolls the tree back to the top on first display. Zooming also happens here because the
        ' control sizes are final only once the form is shown.
        MainView.TreeView.VerticalOffSet = 0
        MainView.TreeView.RefreshTreeView()
        If MainView IsNot Nothing AndAlso MainView.GraphicalDisplayContainer IsNot Nothing Then
            MainView.GraphicalDisplayContainer.ZoomAll(False)
        End If
    End Sub

#End Region

End Class
