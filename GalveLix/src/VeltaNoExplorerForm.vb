Imports ElviNo
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo.VeltaNoInterfaces
Imports System.ComponentModel

''' <summary>
''' Manage project navigation for one or several work objects,
''' allows to reach parent or related work objects.
''' </summary>
Public Class VeltaNoExplorerForm
    Inherits VeltaNoForm
#Region "Variables"

    Private _MainSelectedObject As VeltaNoObject
    Private _GridPreviewSplitter As New SplitContainer
    Private _GridContainer As New VeltaNoContainer
    Private _SelectionCancelled As Boolean = True
    Private _UserInputPanel As New VeltaNoUserInputPanel
    Private _ForUserInput As Boolean = False
    Private _WasCalledModal As Boolean = False
    Private _InitialQuery As VeltaNoExplorerQuery = Nothing
    Private _View As VeltaNoView
    Private _Initialising As Boolean = True
#End Region

#Region "New"

    ''' <summary>
    ''' Main entry point. Builds the shell first and then the view, and clears _Initialising only
    ''' once both steps have run.
    ''' </summary>
    Public Sub New(ByVal RootObject As VeltaNoObject,
                   Optional ByVal InitialViewSetup As VeltaNoViewSetups = VeltaNoViewSetups.Default,
                   Optional ByVal InitialGridViewSetup As TreeViewSetups = TreeViewSetups.Default,
                   Optional ByVal EditPropertyName As String = "",
                   Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing,
                   Optional ByVal ActiveRibbonTab As String = "",
                   Optional ByVal DefaultSelectAll As Boolean = False,
                   Optional ByVal Modal As Boolean = False)

        MyBase.New(RootObject.Session)
        ' Stored so the closing handler saves the window size under the same query the size was
        ' read with. The view-wrapping constructor leaves the field unset.
        Me._InitialQuery = InitialQuery
        Me.InitialiseExplorerView(RootObject, InitialViewSetup, InitialGridViewSetup, EditPropertyName, InitialQuery, ActiveRibbonTab, False, DefaultSelectAll, Modal)
        Me.FinaliseInitialisationForRootObject(RootObject, InitialViewSetup, InitialGridViewSetup, EditPropertyName, InitialQuery, ActiveRibbonTab, False, DefaultSelectAll)
        Me._Initialising = False

    End Sub
    Public Sub New(ByVal RootObject As VeltaNoObject,
                   ByVal InitialQuery As VeltaNoExplorerQuery,
                   Optional ByVal Prompt As String = "Enter value:",
                   Optional ByVal DefaultValue As String = "")

        'Called to provide a user input (e.g. height of a circle) from property within grid view
        'Shows an input panel at the bottom of the explorer
        'UI called modal
        'Allowed selection modes a those of selection script editor
        MyBase.New(RootObject.Session)

        Me._InitialQuery = InitialQuery
        ' Input mode is always modal, so the OK item is offered and SelectionCancelled is
        ' meaningful to the caller.
        Me.InitialiseExplorerView(RootObject, VeltaNoViewSetups.Default, TreeViewSetups.Query, "", InitialQuery, "", True, False, True)
        Me.FinaliseInitialisationForRootObject(RootObject, VeltaNoViewSetups.Default, TreeViewSetups.Query, "", InitialQuery, "", True, False)

        Me.UserInputPanel.Prompt = Prompt
        Me.UserInputPanel.TextBox.Text = DefaultValue
        ' Set only after initialisation, so selections made while the view is built do not
        ' overwrite DefaultValue in the text box.
        Me._ForUserInput = True
        Me._Initialising = False

    End Sub
    ''' <summary>
    ''' Wraps an existing view. No query is run, no ribbon tab is chosen, and the form is not modal.
    ''' </summary>
    Public Sub New(ByVal SourceView As VeltaNoView)

        MyBase.New(SourceView.RootObject.Session)

        InitialiseExplorerView(SourceView.RootObject, VeltaNoViewSetups.Default, TreeViewSetups.Query, "", Nothing, "", False, False, False)

        Me._View = SourceView
        MainContainer.Controls.Add(Me.View)
        Me.View.Orientation = Orientation.Vertical
        Me.MainContainer.BringToFront()
        Me.MainContainer.Controls.Add(Me.View)
        ' Removing and re-adding puts the ribbon last in the Controls collection. Windows Forms
        ' docks from the end of the collection, so the ribbon claims its edge before the main
        ' container fills the rest.
        Me.Controls.Remove(Me.FormRibbon)
        Me.Controls.Add(Me.FormRibbon)
        Me.View.TreeView.RootRow.Selected = True
        Me.MainView = Me.View

        Me._Initialising = False

    End Sub

    Private Sub InitialiseExplorerView(ByVal RootObject As VeltaNoObject,
                                        ByVal InitialViewSetup As VeltaNoViewSetups,
                                        ByVal InitialGridViewSetup As TreeViewSetups,
                                        ByVal EditPropertyName As String,
                                        ByVal InitialQuery As VeltaNoExplorerQuery,
                                        ByVal ActiveRibbonTab As String,
                                        ByVal ForUserInput As Boolean,
                                        ByVal DefaultSelectAll As Boolean,
                                        ByVal Modal As Boolean)
        Text = "VeltaNo Explorer"

        BackColor = Color.White
        Dim i As New PictureBox
        i.Height = 1
        i.BackColor = Color.FromArgb(255, 78, 78, 78)
        ' One-pixel dark line docked along the top of the main container.
        Me.MainContainer.Controls.Add(i)
        i.Dock = DockStyle.Top
        i.BringToFront()

        ' The input panel is added only in input mode, before the status bar.
        If ForUserInput Then Me.Controls.Add(Me.UserInputPanel)
        Me.Controls.Add(Me.Statusbar)
        Me.Statusbar.Dock = DockStyle.Bottom
        Me.Statusbar.Height = 20
        Me.Controls.Remove(Me.BottomPadding)
        Me.Controls.Remove(Me.LeftPadding)
        Me.Controls.Remove(Me.RightPadding)
        If Session.ShowRibbonItemTexts Then
            'Minimumsize of explorer with text in ribbon item: 1300 wide to fit the ribbon
            Me.MinimumSize = New Size(1300, 400)
        Else
            'Minimumsize of explorer with only icon in ribbon item
            Me.MinimumSize = New Size(650, 400)
        End If
        ' MinimumSize is set first, so a stored size smaller than the minimum is raised to it.
        Me.Size = VeltaNoGlobalStuff.Session.GetLastExplorerSize(InitialQuery)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Recorded here because the Modal override returns this flag, not how the form was
        ' actually shown.
        WasCalledModal = Modal

    End Sub
    Private Sub FinaliseInitialisationForRootObject(ByVal RootObject As VeltaNoObject,
                                        ByVal InitialViewSetup As VeltaNoViewSetups,
                                        ByVal InitialGridViewSetup As TreeViewSetups,
                                        ByVal EditPropertyName As String,
                                        ByVal InitialQuery As VeltaNoExplorerQuery,
                                        ByVal ActiveRibbonTab As String,
                                        ByVal ForUserInput As Boolean,
                                        ByVal DefaultSelectAll As Boolean)

        _View = New VeltaNoView(RootObject,
                               InitialViewSetup, Nothing, Orientation.Vertical, Nothing, Nothing, True)

        View.Orientation = Orientation.Vertical
        Me.MainContainer.BringToFront()
        Me.MainContainer.Controls.Add(View)
        Me.Controls.Remove(Me.FormRibbon)
        ' Same re-docking step as in the view-wrapping constructor, so the ribbon docks before the
        ' main container.
        Me.Controls.Add(Me.FormRibbon)

        ' Selecting the root row first means DefaultSelectAll has to remove it from the selection
        ' afterwards.
        View.TreeView.RootRow.Selected = True
        Me.MainView = View

        SetPopupDisplay(InitialGridViewSetup, InitialViewSetup, EditPropertyName, InitialQuery, DefaultSelectAll, True)
        ' An unknown tab name is ignored and the default tab stays active.
        If ActiveRibbonTab <> "" Then
            Dim r As VeltaNoRibbonTab = FormRibbon.RibbonTemplate.GetRibbonTabByName(ActiveRibbonTab, False)
            If r IsNot Nothing Then
                FormRibbon.RibbonTemplate.ActiveTab = r
            End If
        End If

    End Sub

#End Region

#Region "Property"

    Private ReadOnly Property View As VeltaNoView
        Get
            Return _View
        End Get
    End Property

    Private ReadOnly Property GridPreviewSplitter() As SplitContainer
        Get
            Return _GridPreviewSplitter
        End Get
    End Property

    Public ReadOnly Property GridContainer() As VeltaNoContainer
        Get
            Return Me._GridContainer
        End Get
    End Property
    Public ReadOnly Property SelectionCancelled As Boolean
        Get
            Return _SelectionCancelled
        End Get
    End Property

    Private ReadOnly Property UserInputPanel As VeltaNoUserInputPanel
        Get
            Return _UserInputPanel
        End Get
    End Property
    Private ReadOnly Property ForUserInput As Boolean
        Get
            Return _ForUserInput
        End Get
    End Property
    Public ReadOnly Property UserInputReturnValue As String
        Get
            Return UserInputPanel.TextBox.Text
        End Get
    End Property

    Public ReadOnly Property MainSelectedObject() As VeltaNoObject
        Get
            Return Me._MainSelectedObject
        End Get
    End Property
    Private Property WasCalledModal As Boolean
        Get
            Return _WasCalledModal
        End Get
        Set(value As Boolean)
            _WasCalledModal = value
        End Set
    End Property
    ''' <summary>
    ''' True only when the caller asked for it. This decides whether OK exists and whether
    ''' SelectionCancelled is updated.
    ''' </summary>
    Public Overrides ReadOnly Property Modal As Boolean
        Get
            Return WasCalledModal
        End Get

    End Property

    Private ReadOnly Property InitialQuery As VeltaNoExplorerQuery
        Get
            Return Me._InitialQuery
        End Get
    End Property

#End Region

#Region "Methods"

    Public Overrides Sub Refresh()

        ' Refresh is skipped while hidden or while the session suspends refreshes.
        If Not Visible Then Exit Sub
        If Session.SuspendRefresh Then Exit Sub

        MyBase.Refresh()

        If FormRibbon IsNot Nothing Then
            FormRibbon.Invalidate()
        End If

        ' A missing root row means the displayed root object is gone, so the form closes instead
        ' of refreshing.
        If View.TreeView.RootRow Is Nothing Then
            'The root object seems to have been deleted. It therefore makes no sense to continue displaying this form and we will close it 
            Me.Close()
        Else
            View.Refresh()
            SetUndoRedoStatuses(FormRibbon.RibbonTemplate)
        End If

    End Sub
    Public Sub ValidateSelection()

        ' Outside modal use the flag is never changed and stays True, so non-modal callers must
        ' not rely on it.
        If Modal Then
            _SelectionCancelled = False
            Me.Close()
        Else

            Me.Close()

        End If

    End Sub
    Public Sub CancelSelection()

        If Modal Then
            _SelectionCancelled = True
            Me.Close()
        Else

            Me.Close()

        End If

    End Sub

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)

        ' Opens the user function call before dispatch. Unhandled calls go to the base form.
        InitialiseUserFunctionCall("ExplorerForm action", False)

        Select Case RibbonItem.FunctionCall
            Case "ValidateSelection"
                ValidateSelection()
            Case "CancelSelection"
                CancelSelection()
            Case "OpenView"
                OpenViewInEditor(RibbonItem)
            Case Else
                MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select

    End Sub

    Private Sub OpenViewInEditor(ByVal RibbonItem As VeltaNoRibbonItem)

        Dim VeltaNoForm As VeltaNoEditorForm = GetOpenedEditorForm()
        ' With no editor open nothing happens and the explorer stays open.
        If VeltaNoForm Is Nothing Then Exit Sub

        For Each i As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            ' Only grid rows are opened. Selected cells are skipped.
            Dim RowItem As VeltaNoGridRow = TryCast(i, VeltaNoGridRow)
            If RowItem IsNot Nothing Then
                Dim GraphicalElement As VeltaNoGraphicalElement = TryCast(RowItem.SourceVeltaNoObject, VeltaNoGraphicalElement)
                Select Case True
                    Case GraphicalElement IsNot Nothing
                        ' Graphical elements open their top-level parent rather than the element
                        ' itself.
                        VeltaNoForm.OpenView(GraphicalElement.TopLevelParentGraphicalElement)
                    Case Else
                        VeltaNoForm.OpenView(RowItem)
                End Select
            End If
        Next

        Me.Close()

    End Sub
    ''' <summary>
    ''' Closes even when no editor is open, and returns Nothing in that case.
    ''' </summary>
    Public Overrides Function OpenView(ByVal SourceObject As VeltaNoObject, Optional ByVal ApplyFullZoom As Boolean = False, Optional ByVal SkipRootSelection As Boolean = False) As IVeltaNoView

        Dim ViewCreated As VeltaNoView = Nothing
        Dim VeltaNoForm As VeltaNoEditorForm = GetOpenedEditorForm()
        If VeltaNoForm IsNot Nothing Then
            ViewCreated = VeltaNoForm.OpenView(SourceObject, ApplyFullZoom, SkipRootSelection)
        End If

        Me.Close()
        Return ViewCreated

    End Function
    Public Overrides Function OpenView(ByVal SourceGraphicalElement As VeltaNoGraphicalElement) As IVeltaNoView

        'We don't open graphical elements from explorer form
        Return Nothing

    End Function
    Public Overrides Function OpenView(ByVal FullFilePath As String) As IVeltaNoView

        Dim VeltaNoForm As VeltaNoEditorForm = GetOpenedEditorForm()
        If VeltaNoForm IsNot Nothing Then
            ' Here the form closes only when an editor received the file. The result is always
            ' Nothing.
            VeltaNoForm.OpenView(FullFilePath)
            Me.Close()
        End If
        Return Nothing

    End Function

    Protected Overrides Sub ZoomAll()

        MainView.GraphicalDisplayZoomAll(True)
        Session.CloseUserFunctionCall("Zoom all", False)

    End Sub
    Protected Overrides Sub ZoomWindow(ByVal RibbonItem As ElviNo.VeltaNoRibbonItem)

        MainView.GraphicalDisplay.SetZoomWindow(RibbonItem)

    End Sub

    Public Overrides Function GetRibbonTemplate(Optional ByVal UIMenuAndRibbonTemplate As ElviNo.VeltaNoMenuAndRibbonTemplate = Nothing) As ElviNo.VeltaNoMenuAndRibbonTemplate

        ' Without a supplied template a new one is created and becomes the form ribbon's template.
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New ElviNo.VeltaNoMenuAndRibbonTemplate
            FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
        End If

        Dim HomeTab As ElviNo.VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")

        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)

        ' "Open in new tab" appears only while an editor form is open to receive the view.
        If GetOpenedEditorForm() IsNot Nothing Then
            Dim HomeSectionOpen As ElviNo.VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("OpenView", "")
            Dim OpenViewItem As VeltaNoRibbonItem = HomeSectionOpen.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.MultiItemsAllowed, False, "AddViewTabLarge", VeltaNoRibbonItem.Sizes.One, "Open in new tab", Me, "OpenView", True, False, Nothing, False, "")
        End If

        For Each i As IVeltaNoUIItem In Me.SelectedVeltaNoUIItems.InnerList
            ' Every selected item must be an IVeltaNoMenuCaller, otherwise DirectCast throws.
            UIMenuAndRibbonTemplate = DirectCast(i, IVeltaNoMenuCaller).GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Next

        RemovePasteIfNeeded(UIMenuAndRibbonTemplate)
        For Each TabToManage As VeltaNoRibbonTab In UIMenuAndRibbonTemplate.Tabs
            ' Removing and re-inserting at index 0 makes Selection the first section on every tab,
            ' whether it was just created or already existed.
            Dim SelectionSection As VeltaNoRibbonTabSection = TabToManage.GetOrCreateSection("Selection", "")
            TabToManage.Sections.Remove(SelectionSection)
            TabToManage.Sections.Insert(0, SelectionSection)

            ' OK exists only in modal use. Cancel is added on every tab in both modes.
            If Modal Then
                SelectionSection.MaxLargeItemsPerColumn = 1
                Dim OkItem As VeltaNoRibbonItem = SelectionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleItemOfManyAllowed,
            True, "OK", VeltaNoRibbonItem.Sizes.One, "OK", Me,
            "ValidateSelection", False, False, Nothing, False, "")
            End If

            Dim CancelItem As VeltaNoRibbonItem = SelectionSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleItemOfManyAllowed,
            True, "Cancel", VeltaNoRibbonItem.Sizes.One, "Cancel", Me,
            "CancelSelection", False, False, Nothing, False, "")
        Next


        ' Grouping needs at least two connection points.
        If Me.GetSelectedConnectionPoints.Count > 1 Then
            Dim ConnectionPointsSection As VeltaNoRibbonTabSection = HomeTab.GetOrCreateSection("Connection points Tools", "")
            ConnectionPointsSection.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleItemOfManyAllowed, True, cstGroupConnectionPoints, VeltaNoRibbonItem.Sizes.One, "Group connection points together", Me, cstGroupConnectionPoints, True, False, Nothing, False, "")
        End If

        UIMenuAndRibbonTemplate.PositionTabLast("Catalogue tools")

        Return UIMenuAndRibbonTemplate

    End Function
    Private Function SetExplorerFormRibbonItems() As VeltaNoMenuAndRibbonTemplate

        Dim RibbonItems As New VeltaNoMenuAndRibbonTemplate
        Return RibbonItems

    End Function

    ''' <summary>
    ''' Items without a source object are left out, so the list can be shorter than the selection.
    ''' </summary>
    Public Function GetSelectedVeltaNoObjects() As List(Of VeltaNoObject)

        Dim SelectedVeltaNoData As New List(Of VeltaNoObject)
        For Each i As IVeltaNoUIItem In Me.SelectedVeltaNoUIItems.InnerList
            If i.SourceVeltaNoObject IsNot Nothing Then SelectedVeltaNoData.Add(i.SourceVeltaNoObject)
        Next

        Return SelectedVeltaNoData

    End Function

    ''' <summary>
    ''' Looks only at the first selected item. The result is empty when nothing is selected or that
    ''' item is not a cell, and never holds more than one object.
    ''' </summary>
    Public Function GetParentOfSelectedValueHolders() As List(Of VeltaNoObject)

        Dim RootObject As New List(Of VeltaNoObject)
        Dim SelectedGridItems As List(Of IVeltaNoUIItem) = SelectedVeltaNoUIItems.InnerList
        If SelectedGridItems.Count > 0 Then
            Dim SelectedValueHolder As VeltaNoGridCell = TryCast(SelectedGridItems(0), VeltaNoGridCell)
            If SelectedValueHolder IsNot Nothing Then
                RootObject.Add(SelectedValueHolder.ParentRow.SourceVeltaNoObject)
            End If
        End If

        Return RootObject

    End Function

    Private Sub SetPopupDisplay(ByVal TreeViewSetup As TreeViewSetups,
                                ByVal InitialViewSetup As VeltaNoViewSetups,
                                ByVal EditPropertyName As String,
                                ByVal QueryToExecute As VeltaNoExplorerQuery,
                                ByVal DefaultSelectAll As Boolean,
                                Optional ByVal NoThreadingOnQuery As Boolean = False)

        If QueryToExecute IsNot Nothing Then
            ' Tree plus grid needs more room, so the width is forced to 1100 regardless of the
            ' stored size.
            If InitialViewSetup = VeltaNoViewSetups.ShowAllWithTree And QueryToExecute.ShowAsGrid Then Me.Width = 1100
        End If

        Select Case TreeViewSetup

            Case TreeViewSetups.Default
                ' Leaves before the splitter adjustment at the end.
                Exit Sub

            Case TreeViewSetups.Expanded

                View.TreeView.RootRow.FieldsExpanded = True
                If EditPropertyName.Trim <> "" Then
                    Dim PropertyItem As VeltaNoGridCell = View.TreeView.RootRow.GetCellFromValueHolderName(EditPropertyName)
                    If PropertyItem IsNot Nothing Then
                        PropertyItem.Selected = True
                        ' Selects the named property and opens its text editor at once. An unknown
                        ' name does nothing.
                        PropertyItem.ShowTextValueEditor(False)
                    End If
                End If

            Case TreeViewSetups.Query, TreeViewSetups.NewQuery, TreeViewSetups.QueryExpanded

                Dim QueryName As String = ""
                If QueryToExecute IsNot Nothing Then QueryName = QueryToExecute.Name
                ' With no query the name is empty. If no ribbon item matches the built call, no
                ' query runs and nothing is preselected.
                Dim FunctionCall As String = VeltaNoRibbonItem.GetComplexeFunctionCall("ExecuteQuery", QueryName)
                Dim ExecuteQueryItem As VeltaNoRibbonItem = FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall(FunctionCall)
                If ExecuteQueryItem IsNot Nothing Then
                    ExecuteQueryItem.Status = VeltaNoRibbonItem.Statuses.Checked
                    Dim NewQueryExecution As VeltaNoGridRowExecutedQuery = View.TreeView.RootRow.ExecuteQuery(ExecuteQueryItem, NoThreadingOnQuery)
                    ' Expects the query just run to be the first entry in ExecutedQueries.
                    If TreeViewSetup = TreeViewSetups.NewQuery Then View.TreeView.RootRow.ExecutedQueries(0).RowDisplayType = VeltaNoGridRowExecutedQuery.RowDisplayTypes.GridRow
                    If DefaultSelectAll Then
                        For Each RowToSelect As VeltaNoGridRow In NewQueryExecution.Rows
                            ' Adds rows without clearing the selection and without rebuilding the
                            ' ribbon each time. The root row is excluded.
                            If RowToSelect IsNot View.TreeView.RootRow Then AddToSelectedItems(RowToSelect, True, True)
                        Next
                        ' Drops the root row selected during initialisation, then builds the
                        ' ribbon once for the whole selection.
                        SelectedVeltaNoUIItems.Remove(View.TreeView.RootRow)
                        Me.SetRibbon()
                    End If
                End If
                If TreeViewSetup = TreeViewSetups.QueryExpanded Then View.TreeView.RootRow.FieldsExpanded = True

            Case Else
                ' The other setups callers name (Single, Partial, RestrictDown, ...) show the query
                ' they are given, as Query does.
                If QueryToExecute IsNot Nothing Then
                    SetPopupDisplay(TreeViewSetups.Query, InitialViewSetup, EditPropertyName, QueryToExecute, DefaultSelectAll, NoThreadingOnQuery)
                    Exit Sub
                End If

        End Select

        If MainView.Panel2Collapsed = False Then
            Try
                ' Tree width plus 30, e.g. 400 gives 430. A value the splitter rejects is ignored
                ' and the distance stays as it was.
                MainView.SplitterDistance = MainView.TreeView.Width + 30
            Catch ex As Exception
            End Try
        End If

    End Sub

    Protected Overrides Sub InvalidateViews()

        Try

            If View IsNot Nothing Then View.Invalidate()

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub SetToIdle(Optional ByVal SelectActiveTab As Boolean = True, Optional ByVal CloseGraphicalEditorUserFunctionCallRequired As Boolean = True)
        MyBase.SetToIdle(SelectActiveTab, CloseGraphicalEditorUserFunctionCallRequired)

        If MainView Is Nothing Then Exit Sub
        MainView.GraphicalDisplay.ResetAllIdleFunctions()

    End Sub

    Public Overrides Sub ResetIdleFunctions()

        ' Goes idle before the base reset runs.
        SetToIdle()
        MyBase.ResetIdleFunctions()

    End Sub

    Public Overrides Sub AddToSelectedItems(Item As IVeltaNoUIItem, Optional SkipSetRibbon As Boolean = False, Optional DontClearSelection As Boolean = False, Optional FromMultiSelection As Boolean = False)

        ' Layout is suspended during selection, and ResumeLayout(False) does not force an
        ' immediate layout pass.
        Me.SuspendLayout()

        MyBase.AddToSelectedItems(Item, SkipSetRibbon, DontClearSelection, FromMultiSelection)
        ' In input mode the text box shows the label of the item added last that has a source
        ' object.
        If ForUserInput AndAlso Item IsNot Nothing AndAlso Item.SourceVeltaNoObject IsNot Nothing Then Me.UserInputPanel.TextBox.Text = Item.SourceVeltaNoObject.DisplayedLabel(False)

        Me.ResumeLayout(False)

    End Sub

    Public Overrides Sub CloseView(ByVal CurrentView As VeltaNoView)

        Me.Close()

    End Sub

    Public Overrides Sub SizeMainViewWidthAccordingToTreeView(ByVal TreeView As VeltaNoTreeView)
        Try
            If TreeView.GetView Is MainView Then
                ' Tree width plus 20, at least 200, e.g. 150 gives 200 and 300 gives 320. Only the
                ' main view is resized, and rejected values are ignored.
                Dim t As Integer = TreeView.Width + 20

                If t < 200 Then t = 200
                MainView.SplitterDistance = t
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

        MyBase.FreezeGalveLixDisplay()

    End Sub

    Public Overrides Sub ThawGalveLixDisplay()
        MyBase.ThawGalveLixDisplay()

    End Sub

#End Region

#Region "Private events"

    Private Sub VeltaNoExplorerForm_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' Unregisters from the session so it no longer counts as an open UI.
        If Session.OpenedUIs.Contains(Me) Then Session.OpenedUIs.Remove(Me)
        MainView.Dispose()
    End Sub
    Private Sub VeltaNoExplorerForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' If this is the last open UI, closing quits the session. A refused quit cancels the
        ' close.
        If Session.OpenedUIs.Count = 1 Then e.Cancel = Not Session.Quit(False, "")
        If Not e.Cancel Then
            ' Only a normal-state size is stored, so maximised or minimised bounds are never
            ' remembered, and nothing is saved if the close was cancelled.
            If Me.WindowState = FormWindowState.Normal Then Session.SetLastExplorerSize(Me.InitialQuery, Me.Size)
        End If

    End Sub
    Private Sub VeltaNoExplorerForm_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        ' Zooming happens here rather than in the constructor, once the form has its final size.
        View.GraphicalDisplay.ParentVeltaNoContainer.ZoomAll(False)
        If ForUserInput Then Me.UserInputPanel.TextBox.Focus()

        ' Scrolls the tree back to the top before redrawing it.
        MainView.TreeView.VerticalOffSet = 0
        MainView.TreeView.RefreshTreeView()
        If MainView IsNot Nothing AndAlso MainView.GraphicalDisplayContainer IsNot Nothing Then
            MainView.GraphicalDisplayContainer.ZoomAll(False)
        End If

    End Sub

#End Region

End Class
