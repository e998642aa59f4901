' Lets the user pick one folder of a library through a form that hosts a library editor and adds
' OK and Cancel buttons to its ribbon. The constructor docks a new editor into the main container,
' marks the library selected and collapses every top-level folder, so the user makes a choice by
' expanding exactly one folder. Ribbon clicks reach ExecuteFunctionCall, which sends OK and Cancel
' to ValidateSelection and CancelSelection. These set the flag exposed as SelectionCancelled and
' close the form. Refresh and thumbnail layout are passed on to the hosted editor, and the
' interface colours are shared by all instances and follow the session's dark mode.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

Public Class VeltaNoLibrarySelector
    Inherits VeltaNoForm
    Implements IVeltaNoLibraryEditor
    Public Sub New(ByVal CurrentLibrary As VeltaNoLibrary)
        MyBase.New(CurrentLibrary.Session)
        ' The editor is created before CurrentLibrary is stored. Fill docking plus BringToFront
        ' put it above anything else already in MainContainer.
        _CurrentLibraryEditor = New VeltaNoLibraryEditor
        MainContainer.Controls.Add(_CurrentLibraryEditor)
        _CurrentLibrary = CurrentLibrary
        _CurrentLibraryEditor.Dock = DockStyle.Fill
        _CurrentLibraryEditor.BringToFront()
        CurrentLibrary.Selected = True
        MyBase.MinimumSize = New System.Drawing.Size(400, 300)
        ' Width is declared again in this class, so an unqualified Width here sets that
        ' auto-property rather than the form's size. Height and MinimumSize do act on the form.
        Width = 300
        Height = 700
        CurrentLibrary.ResetCashedValues(True, Nothing)
        ' Every top-level folder starts collapsed, so a validated selection always means a folder
        ' the user expanded in this form.
        CollapseAllFolders()
    End Sub

    Public ReadOnly Property CurrentLibrary As VeltaNoLibrary
        Get
            Return _CurrentLibrary
        End Get
    End Property
    Public Overrides ReadOnly Property LibraryEditor As IVeltaNoLibraryEditor
        Get
            Return _CurrentLibraryEditor
        End Get
    End Property
    Public ReadOnly Property SelectionCancelled As Boolean
        Get
            Return _SelectionCancelled
        End Get
    End Property

    Public Overrides Property BackColor As System.Drawing.Color Implements IVeltaNoLibraryEditor.BackColor
        Get
            Return _BackColor
        End Get
        Set(value As System.Drawing.Color)
            _BackColor = value
        End Set
    End Property


    Public ReadOnly Property CollapsedIcon As System.Drawing.Image Implements IVeltaNoLibraryEditor.CollapsedIcon
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ContourPen As System.Drawing.Pen Implements IVeltaNoLibraryEditor.ContourPen
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ExpendedIcon As System.Drawing.Image Implements IVeltaNoLibraryEditor.ExpendedIcon
        Get
            Return Nothing
        End Get
    End Property

    Public Property Font As Drawing.Font Implements IVeltaNoLibraryEditor.Font
        Get
            Return _Font
        End Get
        Set(value As Drawing.Font)
            _Font = value
        End Set
    End Property

    Public ReadOnly Property FontBrush As System.Drawing.SolidBrush Implements IVeltaNoLibraryEditor.FontBrush
        Get
            Return Nothing
        End Get
    End Property

    Public Property MouseOverObject As IVeltaNoUIItem Implements IVeltaNoLibraryEditor.MouseOverObject

    Public Property MultiPhaseItem As VeltaNoRibbonItem Implements IVeltaNoLibraryEditor.MultiPhaseItem

    ''' <summary>
    ''' Declaring Width here shadows the form's own Width inside this class.
    ''' </summary>
    Public Property Width As Integer Implements IVeltaNoLibraryEditor.Width

    Public Property GraphicalDisplayShown As Boolean Implements IVeltaNoLibraryEditor.GraphicalDisplayShown

    Public Property TreeViewShown As Boolean Implements IVeltaNoLibraryEditor.TreeViewShown
    Public ReadOnly Property ParentVeltaNoUI As IVeltaNoUI Implements IVeltaNoLibraryEditor.ParentVeltaNoUI
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SelectedLibraryFolder As VeltaNoLibraryFolder
        Get
            ' Scans AllLibraryFolders in list order and returns the first expanded folder, or
            ' Nothing when none is expanded.
            For Each LibraryFolder As VeltaNoLibraryFolder In CurrentLibrary.AllLibraryFolders.List
                If LibraryFolder.Expanded Then Return LibraryFolder
            Next
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property ExpandedFolders As VeltaNoDictionary
        Get
            ' Builds a new dictionary on every read, holding only expanded top-level folders as
            ' keys with empty values, so only Count is meaningful to callers.
            ExpandedFolders = New VeltaNoDictionary
            If CurrentLibrary Is Nothing Then Return ExpandedFolders
            For Each LibraryFolder As VeltaNoLibraryFolder In CurrentLibrary.LibraryFolders.List
                If LibraryFolder.Expanded Then ExpandedFolders.Add(LibraryFolder, "")
            Next
        End Get
    End Property

    Public Property SuspendRefresh As Boolean Implements IVeltaNoLibraryEditor.SuspendRefresh
        Get
            Return _SuspendRefresh
        End Get
        Set(value As Boolean)
            ' Every change is stored, and a change back to False triggers a refresh. Assigning the
            ' current value does nothing.
            If _SuspendRefresh = value Then Exit Property
            _SuspendRefresh = value
            If value = False Then
                Refresh()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The colour fields are Shared, so the first read by any instance initialises them for all
    ''' instances. Color.FromArgb never gives an empty colour, so the IsEmpty test only passes on
    ''' that first read.
    ''' </summary>
    Private ReadOnly Property BackGroundColor As System.Drawing.Color Implements IVeltaNoLibraryEditor.BackGroundColor
        Get
            If _StandardBackGroundColor.IsEmpty OrElse _DarkModeBackGroundColor.IsEmpty Then
                _StandardBackGroundColor = Drawing.Color.FromArgb(255, 210, 210, 210)
                _DarkModeBackGroundColor = Drawing.Color.FromArgb(255, 78, 78, 78)
            End If
            ' Reads dark mode from the global session on each call, so a mode change takes effect
            ' on the next paint without resetting the fields.
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeBackGroundColor
                Case Else
                    Return _StandardBackGroundColor
            End Select
        End Get
    End Property

    Private ReadOnly Property SelectedBackGroundColor As System.Drawing.Color Implements IVeltaNoLibraryEditor.SelectedBackGroundColor
        Get
            If _StandardSelectedBackGroundColor.IsEmpty OrElse _DarkModeSelectedBackGroundColor.IsEmpty Then
                ' An alpha of 150 makes the selection highlight partly transparent, so content
                ' drawn underneath stays visible. The mouse-over colours below use the same alpha.
                _StandardSelectedBackGroundColor = Drawing.Color.FromArgb(150, 210, 210, 210)
                _DarkModeSelectedBackGroundColor = Drawing.Color.FromArgb(150, 100, 100, 100)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeSelectedBackGroundColor
                Case Else
                    Return _StandardSelectedBackGroundColor
            End Select
        End Get
    End Property

    Private ReadOnly Property MouseOverBackGroundColor As System.Drawing.Color Implements IVeltaNoLibraryEditor.MouseOverBackGroundColor
        Get
            If _StandardMouseOverBackGroundColor.IsEmpty OrElse _DarkModeMouseOverBackGroundColor.IsEmpty Then
                _StandardMouseOverBackGroundColor = Drawing.Color.FromArgb(150, 200, 200, 200)
                _DarkModeMouseOverBackGroundColor = Drawing.Color.FromArgb(150, 90, 90, 90)
            End If
            Select Case VeltaNoGlobalStuff.Session.DarkMode
                Case True
                    Return _DarkModeMouseOverBackGroundColor
                Case Else
                    Return _StandardMouseOverBackGroundColor
            End Select
        End Get
    End Property


    Public Overrides Sub CloseView(CurrentView As VeltaNoView)

    End Sub

    Protected Overrides Sub InvalidateViews()

    End Sub

    Public Overrides Function OpenView(SourceObject As VeltaNoObject, Optional ApplyFullZoom As Boolean = False, Optional SkipRootSelection As Boolean = False) As IVeltaNoView
        Return Nothing
    End Function

    Public Overrides Function OpenView(SourceGraphicalElement As VeltaNoGraphicalElement) As IVeltaNoView
        Return Nothing
    End Function

    Public Overrides Function OpenView(FullFilePath As String) As IVeltaNoView
        Return Nothing
    End Function

    Public Overrides Sub SizeMainViewWidthAccordingToTreeView(TreeView As VeltaNoTreeView)

    End Sub

    Protected Overrides Sub ZoomAll()

    End Sub

    Protected Overrides Sub ZoomWindow(RibbonItem As VeltaNoRibbonItem)

    End Sub

    Public Sub SetThumbnailViewer(Optional CurrentLibrary As VeltaNoLibraryFolder = Nothing) Implements IVeltaNoLibraryEditor.SetThumbnailViewer

    End Sub

    Public Sub Invalidate() Implements IVeltaNoLibraryEditor.Invalidate

    End Sub

    Public Function IsActiveView() As Boolean Implements IVeltaNoLibraryEditor.IsActiveView
        Return False
    End Function

    Public Sub ReactToKeyPress(KeyCode As Keys) Implements IVeltaNoLibraryEditor.ReactToKeyPress

    End Sub

    Public Overrides Function GetRibbonTemplate(Optional UIMenuAndRibbonTemplate As VeltaNoMenuAndRibbonTemplate = Nothing) As VeltaNoMenuAndRibbonTemplate Implements IVeltaNoView.GetRibbonTemplate
        ' Only an outer call with no template creates one and installs it on FormRibbon. Nested
        ' calls add to the template they were given.
        If UIMenuAndRibbonTemplate Is Nothing Then
            UIMenuAndRibbonTemplate = New VeltaNoMenuAndRibbonTemplate
            FormRibbon.RibbonTemplate = UIMenuAndRibbonTemplate
        End If
        ' Creating Home before the base and item contributions puts it in the template even when
        ' none of them add to it.
        Dim Tab As VeltaNoRibbonTab = UIMenuAndRibbonTemplate.GetOrCreateTab("Home")
        UIMenuAndRibbonTemplate = MyBase.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        ' Each selected item's source object can add its own tabs and items. The template is
        ' passed along and reassigned at every step.
        For Each UIItem As IVeltaNoUIItem In SelectedVeltaNoUIItems.InnerList
            UIMenuAndRibbonTemplate = UIItem.SourceVeltaNoObject.GetRibbonTemplate(UIMenuAndRibbonTemplate)
        Next
        ' Reuses the Tab variable declared above. Each tab gets a Selection section, which is
        ' removed and reinserted at index 0 so it appears first.
        For Each Tab In UIMenuAndRibbonTemplate.Tabs
            Dim Section = Tab.GetOrCreateSection("Selection", "")
            Section.MaxLargeItemsPerColumn = 1
            Tab.Sections.Remove(Section)
            Tab.Sections.Insert(0, Section)
            If Me.Modal Then
                ' OK is only offered while the form is shown modally. Its function name
                ' "ValidateSelection" must match the case in ExecuteFunctionCall.
                Dim OkRibbonItem = Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleCall, True, "OK", VeltaNoRibbonItem.Sizes.Large, "OK", Me, "ValidateSelection", False, False, Nothing, False, "")
            End If
            ' Cancel is added in both modes. "CancelSelection" is routed by ExecuteFunctionCall.
            Dim CancelRibbonItem = Section.GetorCreateRibbonItem(VeltaNoRibbonItem.MulipleCallersStatuses.SingleCall, True, "Cancel", VeltaNoRibbonItem.Sizes.Large, "Cancel", Me, "CancelSelection", False, False, Nothing, False, "")
        Next
        ' Runs after all contributions so that Catalogue tools ends up as the last tab.
        UIMenuAndRibbonTemplate.PositionTabLast("Catalogue tools")
        Return UIMenuAndRibbonTemplate
    End Function

    Public Overrides Sub ExecuteFunctionCall(RibbonItem As VeltaNoRibbonItem, Optional MultiItems As Boolean = False)
        ' Runs before dispatch for every ribbon call, including those passed on to the base form.
        InitialiseUserFunctionCall("ExplorerForm action", False)
        Select Case RibbonItem.FunctionCall
            Case "ValidateSelection" : Me.ValidateSelection()
            Case "CancelSelection" : Me.CancelSelection()
            ' Any function name not handled here falls through to the base form.
            Case Else : MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
        End Select
    End Sub

    Public Sub ValidateSelection()
        If Me.Modal Then
            ' Select Case True takes the first case that holds. With two top-level folders
            ' expanded, the first warning shows and the form stays open. With none expanded,
            ' SelectedLibraryFolder is Nothing and the second warning shows. Only with exactly one
            ' expanded is the flag cleared and the form closed.
            Select Case True
                Case ExpandedFolders.Count > 1 : ShowMessage("Please make sure only one library folder is expanded.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Case SelectedLibraryFolder Is Nothing : ShowMessage("Please expand a library folder to select it.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Case Else
                    _SelectionCancelled = False
                    Close()
            End Select

        Else
            ' When not modal, the form closes and leaves the flag unchanged.
            Close()
        End If
    End Sub

    Public Sub CancelSelection()
        If Me.Modal Then
            ' The flag already defaults to True, so closing the form any other way also counts as
            ' cancelled.
            _SelectionCancelled = True
            Close()
        Else
            Close()
        End If
    End Sub

    Public Overrides Sub Refresh() Implements IVeltaNoLibraryEditor.Refresh
        ' Refreshes the form first and then the hosted editor. The SuspendRefresh setter relies on
        ' this when it is set back to False.
        MyBase.Refresh()
        LibraryEditor.Refresh()
    End Sub

    Public Sub SetThumbnailsPositions() Implements IVeltaNoLibraryEditor.SetThumbnailsPositions
        ' Thumbnail layout is handled entirely by the hosted editor.
        _CurrentLibraryEditor.SetThumbnailsPositions()
    End Sub

    Private Sub CollapseAllFolders()
        ' Only direct children in LibraryFolders are collapsed. Folders found only in
        ' AllLibraryFolders keep their state.
        If CurrentLibrary Is Nothing Then Exit Sub
        For Each LibraryFolder As VeltaNoLibraryFolder In CurrentLibrary.LibraryFolders.List
            LibraryFolder.Expanded = False
        Next
    End Sub

    Public Overrides Sub FreezeGalveLixDisplay()
        MyBase.FreezeGalveLixDisplay()
        ' MainView may be Nothing, so only the base form is frozen in that case. Thaw below
        ' follows the same order.
        If MainView IsNot Nothing Then MainView.FreezeGalveLixDisplay()
    End Sub

    Public Overrides Sub ThawGalveLixDisplay()
        MyBase.ThawGalveLixDisplay()
        If MainView IsNot Nothing Then MainView.ThawGalveLixDisplay()
    End Sub

    Public Shadows Function ExecuteShortcutKeys(PressedKeys As HashSet(Of Integer)) As Boolean Implements IVeltaNoLibraryEditor.ExecuteShortcutKeys
        Return False
    End Function

    Private Sub VeltaNoLibrarySelector_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Removes this form from the session's open UI list when it is disposed. The Contains
        ' check skips removal if it was never added.
        If VeltaNoGlobalStuff.Session.OpenedUIs.Contains(Me) Then VeltaNoGlobalStuff.Session.OpenedUIs.Remove(Me)
    End Sub

    Private _CurrentLibraryEditor As VeltaNoLibraryEditor
    Private _CurrentLibrary As VeltaNoLibrary
    ''' <summary>
    ''' Starts as True so that every exit except a valid modal OK reports a cancelled selection.
    ''' </summary>
    Private _SelectionCancelled As Boolean = True
    Private _BackColor As Color = MyBase.BackColor
    Private _SuspendRefresh As Boolean = False
    Private _Font As Drawing.Font
    Private Shared _DarkModeBackGroundColor, _StandardBackGroundColor As Color
    Private Shared _DarkModeSelectedBackGroundColor, _StandardSelectedBackGroundColor As Color
    Private Shared _DarkModeMouseOverBackGroundColor, _StandardMouseOverBackGroundColor As Color

    Private Sub VeltaNoLibrarySelector_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        ' LibraryEditor returns the hosted editor, so this reaches its SetThumbnailViewer and not
        ' this class's empty one. The same call is repeated on Shown and SizeChanged so the
        ' thumbnails are laid out for the current size.
        LibraryEditor.SetThumbnailViewer(Nothing)
    End Sub

    Private Sub VeltaNoLibrarySelector_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        LibraryEditor.SetThumbnailViewer(Nothing)
    End Sub

    Private Sub VeltaNoLibrarySelector_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        LibraryEditor.SetThumbnailViewer(Nothing)
    End Sub
End Class
