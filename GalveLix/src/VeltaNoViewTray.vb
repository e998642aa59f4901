' A fill-docked, dark panel that hosts views behind tabs. An inner fill-docked panel holds the
' view content, and a VeltaNoViewTabTray built with this tray supplies the tab list and the active
' tab. Each AddView overload first searches the existing tabs for a matching view to activate,
' optionally zooming it to fit, and builds a new VeltaNoViewTab only when nothing matches. The
' graphical-element overload falls through to the object overload. ClearInvalidObjects and Refresh
' walk the tabs from last to first so that removing a tab does not shift the indexes still to be
' visited.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Public Class VeltaNoViewTray
    Inherits Panel

#Region "Constructors"

    ''' <summary>
    ''' The view container is already in Controls when the tab tray is constructed with a reference
    ''' to this tray.
    ''' </summary>
    Public Sub New()
        _ViewContainer = New Panel
        _ViewContainer.Dock = DockStyle.Fill
        Me.Controls.Add(_ViewContainer)
        _ViewTabTray = New VeltaNoViewTabTray(Me)
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.FromArgb(255, 78, 78, 78)
    End Sub

#End Region 'Constructors

#Region "Properties"

    Public ReadOnly Property ViewTabTray() As VeltaNoViewTabTray
        Get
            Return _ViewTabTray
        End Get
    End Property

    Private _ViewTabTray As VeltaNoViewTabTray

    Public ReadOnly Property ViewContainer As Panel
        Get
            Return _ViewContainer
        End Get
    End Property

    Private _ViewContainer As Panel

    Public ReadOnly Property ActiveView() As VeltaNoView
        Get
            If ViewTabTray.ActiveTab IsNot Nothing Then
                Return ViewTabTray.ActiveTab.View
            Else
                ' With no active tab, the tray must sit inside a VeltaNoMainEditorContainer. If it
                ' does not, the fallback returns Nothing and MainView is read from it.
                Return ParentMainEditorContainer.MainView
            End If
        End Get
    End Property

    Public ReadOnly Property RemovingInvalidObjects() As Boolean
        Get
            Return _RemovingInvalidObjects
        End Get
    End Property

    ''' <summary>
    ''' This flag is True only while ClearInvalidObjects runs. The read-only property lets other
    ''' code tell when tabs are being removed in bulk.
    ''' </summary>
    Private _RemovingInvalidObjects As Boolean

    Public ReadOnly Property ParentMainEditorContainer() As VeltaNoMainEditorContainer
        Get
            ' Starts at Parent and climbs to the top. TryCast lets subclasses of
            ' VeltaNoMainEditorContainer match.
            Dim Walker As Control = Me.Parent
            While Walker IsNot Nothing
                Dim CurrentContainer As VeltaNoMainEditorContainer = TryCast(Walker, VeltaNoMainEditorContainer)
                If CurrentContainer IsNot Nothing Then
                    Return CurrentContainer
                End If
                Walker = Walker.Parent
            End While
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParentEditorForm() As VeltaNoEditorForm
        Get
            ' Returns Nothing when the nearest VeltaNoForm is not a VeltaNoEditorForm.
            Return TryCast(VeltaNoControlDisplayTools.GetParentVeltaNoForm(Me), VeltaNoEditorForm)
        End Get
    End Property

#End Region 'Properties

#Region "Public Methods"

    ''' <summary>
    ''' An existing tab is reused only when the element is a VeltaNoGraphicalObject and a tab with a
    ''' shown graphical display has a root item whose source is the element's top-level parent
    ''' element. That view is zoomed to fit only when the element's context position lies outside
    ''' the displayed area.
    ''' </summary>
    Public Function AddView(ByVal SourceGraphicalElement As VeltaNoGraphicalElement, Optional ByVal SkipRootSelection As Boolean = True) As VeltaNoView
        Dim SourceGraphicalObject As VeltaNoGraphicalObject = TryCast(SourceGraphicalElement, VeltaNoGraphicalObject)
        If SourceGraphicalObject IsNot Nothing Then
            'Try and find an existing view for this graphical element
            For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
                'Test if the root object is displayed
                If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing Then
                    If CurrentTab.View.GraphicalDisplayShown Then
                        If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing Then
                            If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement Is SourceGraphicalElement.TopLevelParentGraphicalElement Then
                                CurrentTab.Activate(False)
                                If Not CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem.IsPointWithinDisplayedArea(SourceGraphicalElement.GetContextPosition(SourceGraphicalElement.GetNaturalGraphicalContext(Nothing, Nothing), False, 0)) Then
                                    CurrentTab.View.GraphicalDisplayContainer.ZoomAll(False)
                                End If
                                Return CurrentTab.View
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' Otherwise the object overload is called with no query, with multiple views allowed and
        ' with full zoom turned on.
        Return AddView(CType(SourceGraphicalElement, VeltaNoObject), Nothing, True, True, SkipRootSelection)
    End Function

    Public Function AddView(ByVal RootObject As VeltaNoObject, Optional ByVal InitialQuery As VeltaNoExplorerQuery = Nothing, Optional ByVal AllowMultipleViews As Boolean = True, Optional ByVal ApplyFullZoom As Boolean = False, Optional ByVal SkipRootSelection As Boolean = False) As VeltaNoView
        'Follow any links to get at the true explorable object
        RootObject = RootObject.CorrespondingExplorableObject
        'Get the top level parent if that is a graphical element but not a graphical object
        Dim RootGraphicalEditorObject As VeltaNoGraphicalElement = Nothing
        Dim RootGraphicalElement As VeltaNoGraphicalElement = TryCast(RootObject, VeltaNoGraphicalElement)
        If RootGraphicalElement IsNot Nothing Then
            ' A nested element is replaced by its top-level parent object, so the view opens on
            ' the whole drawing rather than on the part.
            RootGraphicalEditorObject = RootGraphicalElement.TopLevelParentGraphicalObject
            If RootGraphicalEditorObject IsNot RootGraphicalElement Then
                RootObject = RootGraphicalEditorObject
            End If
        End If
        Dim RootGraphicalObject As VeltaNoGraphicalObject = TryCast(RootGraphicalEditorObject, VeltaNoGraphicalObject)
        'Try to find the graphical element, if it is on the graphical editor workspace
        If (Not AllowMultipleViews) Or RootGraphicalObject IsNot Nothing Then
            For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
                If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing Then
                    If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalElement Is RootGraphicalEditorObject Then
                        If CurrentTab.View.GraphicalDisplayShown Then
                            CurrentTab.Activate(False)
                            If ApplyFullZoom Then
                                CurrentTab.View.GraphicalDisplayContainer.ZoomAll(False)
                            End If
                            Return CurrentTab.View
                        End If
                    End If
                End If
            Next
        End If
        'Try and find an existing view for this object
        For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
            ' The second pass needs the same root object and an executed query on the root row
            ' whose SourceQuery is the very same InitialQuery reference. A tab whose root row has
            ' no executed queries never matches in this pass.
            If CurrentTab.View.RootObject Is RootObject Then
                'Test for the initial query
                For Each CurrentlyExecutedQuery As VeltaNoGridRowExecutedQuery In CurrentTab.View.TreeView.RootRow.ExecutedQueries
                    If CurrentlyExecutedQuery.SourceQuery Is InitialQuery Then
                        CurrentTab.Activate(False)
                        If ApplyFullZoom Then
                            CurrentTab.View.GraphicalDisplayContainer.ZoomAll(False)
                        End If
                        Return CurrentTab.View
                    End If
                Next
            End If
        Next
        ' The third pass drops the query test, so with AllowMultipleViews False any tab showing
        ' the same root object is reused.
        If Not AllowMultipleViews Then
            For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
                If CurrentTab.View.RootObject Is RootObject Then
                    CurrentTab.Activate(False)
                    If ApplyFullZoom Then
                        CurrentTab.View.GraphicalDisplayContainer.ZoomAll(False)
                    End If
                    Return CurrentTab.View
                End If
            Next
        End If
        'Start a new tab, it doesn't exist here
        Dim NewTab As New VeltaNoViewTab(ViewTabTray, RootObject, Me, VeltaNoViewSetups.None, InitialQuery, SkipRootSelection)
        NewTab.Activate(SkipRootSelection)
        ViewTabTray.SuspendDraw = False
        Return NewTab.View
    End Function

    Public Function AddView(ByVal SourceUIItem As IVeltaNoUIItem, Optional ByVal AllowMultipleViews As Boolean = True) As VeltaNoView
        ' Only the root object reference is compared. Queries and expanded state are not checked
        ' when reusing a tab here.
        Dim SourceGraphicalObject As VeltaNoGraphicalObject = TryCast(SourceUIItem.SourceVeltaNoObject, VeltaNoGraphicalObject)
        If (Not AllowMultipleViews) Or SourceGraphicalObject IsNot Nothing Then
            'Try to find the graphical element, if it is on the graphical editor workspace
            For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
                If CurrentTab.View.RootObject Is SourceUIItem.SourceVeltaNoObject Then
                    CurrentTab.Activate(False)
                    Return CurrentTab.View
                End If
            Next
        End If
        'Start a new tab, it doesn't exist here
        ViewTabTray.SuspendDraw = True
        Dim NewTab As New VeltaNoViewTab(ViewTabTray, SourceUIItem.SourceVeltaNoObject, Me, VeltaNoViewSetups.None, Nothing, False)
        'Set up the same query and expanded state
        Dim SourceRow As VeltaNoGridRow = TryCast(SourceUIItem, VeltaNoGridRow)
        If SourceRow IsNot Nothing Then
            'Remove the existing root row executed queries (the initial ones)
            If NewTab.View.TreeView.RootRow.ExecutedQueries.Count > 0 Then
                For index As Integer = NewTab.View.TreeView.RootRow.ExecutedQueries.Count - 1 To 0 Step -1
                    Dim CurrentInitialQuery As VeltaNoGridRowExecutedQuery = NewTab.View.TreeView.RootRow.ExecutedQueries(index)
                    Dim QueryToExecute As VeltaNoRibbonItem = ParentEditorForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|" & CurrentInitialQuery.SourceQuery.Name)
                    If QueryToExecute IsNot Nothing Then
                        QueryToExecute.IconOrMenuClicked()
                    End If
                Next
            End If
            ' The source row's expanded state is captured now and written to the new root row once
            ' all the queries have been replayed.
            Dim SourceExpanded As Boolean = SourceRow.SubRowsExpanded
            'Apply the executed queries
            For index As Integer = SourceRow.ExecutedQueries.Count - 1 To 0 Step -1
                Dim CurrentExecutedQuery As VeltaNoGridRowExecutedQuery = SourceRow.ExecutedQueries(index)
                Dim QueryToExecute As VeltaNoRibbonItem = NewTab.View.ParentVeltaNoForm.FormRibbon.RibbonTemplate.GetRibbonItemByFunctionCall("ExecuteQuery|" & CurrentExecutedQuery.SourceQuery.Name)
                If QueryToExecute IsNot Nothing Then
                    QueryToExecute.IconOrMenuClicked()
                    'Copy the display type of the root row
                    If NewTab.View.TreeView.RootRow.ExecutedQueries.Count > 0 Then
                        NewTab.View.TreeView.RootRow.ExecutedQueries(0).RowDisplayType = CurrentExecutedQuery.RowDisplayType
                    End If
                End If
            Next
            NewTab.View.TreeView.RootRow.SubRowsExpanded = SourceExpanded
        End If
        NewTab.Activate(False)
        ViewTabTray.SuspendDraw = False
        Return NewTab.View
    End Function

    Public Sub ClearInvalidObjects()
        ' The flag is set only around this loop. The count-down walk keeps the indexes valid when
        ' tabs are removed.
        _RemovingInvalidObjects = True
        'Remove tabs for deleted objects, with a count down loop
        For index As Integer = (ViewTabTray.Tabs.Count - 1) To 0 Step -1
            Dim CurrentTab As VeltaNoViewTab = ViewTabTray.Tabs(index)
            ' Each tab is refreshed before its root object is checked. A tab is removed when its
            ' root object is Nothing or IsValid(False, False) returns False.
            CurrentTab.RefreshTab()
            If CurrentTab.RootObject Is Nothing OrElse (Not CurrentTab.RootObject.IsValid(False, False)) Then
                CurrentTab.Remove(False)
            End If
        Next
        _RemovingInvalidObjects = False
    End Sub

    Public Function IsHandleFromGraphicalDisplay(ByVal HWnd As IntPtr) As Boolean
        For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
            ' Returns True as soon as any tab's graphical display owns the given native window
            ' handle, and False when none does.
            If CurrentTab.View.GraphicalDisplay.Handle = HWnd Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Sub Refresh()
        Try
            For index As Integer = (ViewTabTray.Tabs.Count - 1) To 0 Step -1
                ' This guard handles the tab list shrinking by more than one during the loop,
                ' because refreshing or removing one tab may drop others.
                If index <= ViewTabTray.Tabs.Count - 1 Then
                    Dim CurrentTab As VeltaNoViewTab = ViewTabTray.Tabs(index)
                    CurrentTab.RefreshTab()
                    CurrentTab.View.Refresh()
                    ' A tab whose tree root row, or that row's source object, is gone is removed.
                    ' The active tab is cleared if it was this one, and then the view is disposed.
                    If CurrentTab.View.TreeView.RootRow Is Nothing OrElse CurrentTab.View.TreeView.RootRow.SourceVeltaNoObject Is Nothing Then
                        CurrentTab.Remove(False)
                        If ViewTabTray.ActiveTab Is CurrentTab Then
                            ViewTabTray.ActiveTab = Nothing
                        End If
                        CurrentTab.View.Dispose()
                    End If
                End If
            Next
            ViewTabTray.Refresh()
        Catch ex As Exception
            'Handle any corruption
        End Try
        ' Any exception in the tab pass ends that pass silently, but the base panel is still
        ' refreshed.
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Returns Nothing both when there is no active view and when the active view's graphical
    ''' display has no main object.
    ''' </summary>
    Public Function GetDisplayedGraphicalObject() As VeltaNoGraphicalObject
        If ActiveView Is Nothing Then
            Return Nothing
        End If
        If ActiveView.GraphicalDisplay.MainVeltaNoGraphicalObject IsNot Nothing Then
            Return ActiveView.GraphicalDisplay.MainVeltaNoGraphicalObject
        End If
        Return Nothing
    End Function

    Public Function GetViewFromRootGraphicalObject(ByVal SourceGraphicalObject As VeltaNoGraphicalObject) As VeltaNoView
        'Look for an existing view that shows this graphical element (in its entirety)
        For Each CurrentTab As VeltaNoViewTab In ViewTabTray.Tabs
            If CurrentTab.View IsNot Nothing AndAlso CurrentTab.View.GraphicalDisplayShown Then
                If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem IsNot Nothing Then
                    ' Unlike AddView, this compares SourceVeltaNoGraphicalObject, and only on tabs
                    ' that have a view with a shown graphical display. It returns the first such
                    ' tab's view.
                    If CurrentTab.View.GraphicalDisplay.RootGraphicalEditorItem.SourceVeltaNoGraphicalObject Is SourceGraphicalObject Then
                        Return CurrentTab.View
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

#End Region 'Public Methods

End Class
