' Runs the editor form's lifecycle. On load it sizes the main container and initialises the
' library editor, and once shown it places the splitter and selects the tree's root row. On
' closing it saves the active view's grid statuses and lets the session decide whether quitting
' goes ahead. Shortcut keys reach the library editor before the base form.
' GetOrOpenActiveSheetView reuses an active view only when its root object is a sheet; otherwise
' it opens the first sheet returned by the "Sheets" explorer query.
Imports ElviNo
Imports ElviNo.VeltaNoInterfaces

''' <summary>Base class for main Editor forms and dialogs.</summary>
Partial Public Class VeltaNoEditorForm
    Inherits VeltaNoForm
    Implements IVeltaNoMainEditor

#Region "Main container"

    ''' <summary>If no active view yet, open active sheet view.</summary>
    Private Function GetOrOpenActiveSheetView(ByVal ReferenceObject As VeltaNoWorkObject) As IVeltaNoView
        ' Each missing link in the reference, container or tray chain returns Nothing instead of
        ' throwing.
        If ReferenceObject Is Nothing OrElse ReferenceObject.RootWorkObject Is Nothing Then Return Nothing
        If MainEditorContainer Is Nothing Then Return Nothing
        If MainEditorContainer.ViewTray Is Nothing Then Return Nothing
        ' An active view that is not a sheet falls through to opening one.
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then
            Dim ActiveSheet As VeltaNoSheet = TryCast(MainEditorContainer.ViewTray.ActiveView.RootObject, VeltaNoSheet)
            If ActiveSheet IsNot Nothing Then Return MainEditorContainer.ViewTray.ActiveView
        End If
        'Get first Sheet
        If Not ReferenceObject.RootWorkObject.ExplorerQueries().ContainsKey("Sheets") Then Return Nothing
        Dim OpenableQuery As VeltaNoExplorerQuery = ReferenceObject.RootWorkObject.ExplorerQueries()("Sheets")
        Dim SelectedSheets As List(Of VeltaNoObject) = ShowExplorer(ReferenceObject.RootWorkObject, VeltaNoInterfaces.VeltaNoViewSetups.Sheets, VeltaNoInterfaces.TreeViewSetups.NoTreeView, "", OpenableQuery, True, "Object.Sheet", False, False, False, False)
        ' Only the first returned object is used; an empty or missing result, or a non-sheet first
        ' item, yields Nothing.
        If SelectedSheets Is Nothing OrElse SelectedSheets.Count = 0 Then Return Nothing
        Dim FirstSheet As VeltaNoSheet = TryCast(SelectedSheets(0), VeltaNoSheet)
        If FirstSheet Is Nothing Then Return Nothing
        Return OpenView(FirstSheet, False, True)
    End Function

#End Region

#Region "Shortcut keys"

    Public Overrides Sub ExecuteShortcutKeys(ByVal PressedKeys As HashSet(Of Integer))
        ' When the library editor reports the keys as handled, the base form never sees them.
        If LibraryEditor.ExecuteShortcutKeys(PressedKeys) Then Exit Sub
        MyBase.ExecuteShortcutKeys(PressedKeys)
    End Sub

#End Region

    Private Sub VeltaNoEditorForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If VeltaNoGlobalStuff.Session.OpenedUIs.Contains(Me) Then VeltaNoGlobalStuff.Session.OpenedUIs.Remove(Me)
        If MainView IsNot Nothing Then MainView.Dispose()
        ' MainView is disposed regardless, but tab views are disposed only when the whole
        ' container chain exists.
        If MainEditorContainer Is Nothing Then Exit Sub
        If MainEditorContainer.ViewTray Is Nothing Then Exit Sub
        If MainEditorContainer.ViewTray.ViewTabTray Is Nothing Then Exit Sub
        If MainEditorContainer.ViewTray.ViewTabTray.Tabs Is Nothing Then Exit Sub
        'Close Views
        For Each Tab As VeltaNoViewTab In MainEditorContainer.ViewTray.ViewTabTray.Tabs
            Tab.View.Dispose()
        Next
    End Sub

    Private Sub VeltaNoEditorForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Grid statuses are saved before Quit, so they are kept even if quitting is refused.
        If MainEditorContainer.ViewTray.ActiveView IsNot Nothing Then MainEditorContainer.ViewTray.ActiveView.SaveGridStatuses()
        ' A False result from Quit cancels the close and keeps the form open.
        e.Cancel = Not VeltaNoGlobalStuff.Session.Quit(False, "")
    End Sub

    Private Sub VeltaNoEditorForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MainEditorContainer.SetSizesOnFirstDisplay()
        MainEditorContainer.LibraryEditor.Initialise()
    End Sub

    Private Sub VeltaNoEditorForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Any exception is swallowed, so a failing step skips the remaining steps without stopping
        ' the form from showing.
        Try
            ' For a form 1200 wide the splitter sits at 950.
            MainEditorContainer.LowerSplitContainer.SplitterDistance = Me.Width - 250
            MainEditorContainer.MainView.TreeView.RootRow.Selected = True
            MainEditorContainer.LibraryEditor.SetThumbnailViewer(Nothing)
            MainEditorContainer.OptionsView.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub VeltaNoEditorForm_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        SetDarkScreenSizeAndTextIfNeeded()
    End Sub
End Class
